' Stand-in for Excel automation (Microsoft.Office.Interop.Excel), for Bfun.GetExcelToPDF. Only the
' members the project calls. The PDF export hands on to LibreOffice
' (soffice --headless --convert-to pdf), which does the conversion.
Imports System
Imports System.Diagnostics
Imports System.IO

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFixedFormatType
        xlTypePDF = 0
        xlTypeXPS = 1
    End Enum

    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks

        ''' <summary>
        ''' Does nothing in this stub, while Excel's Quit shuts the Excel application down.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbooks
        Public Function Open(Filename As String) As Workbook
            If Not File.Exists(Filename) Then Throw New FileNotFoundException("Excel could not find the file.", Filename)
            Return New Workbook(Filename)
        End Function

        ''' <summary>
        ''' Empty here; Excel's Workbooks.Close closes every open workbook.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class Workbook
        Private ReadOnly strPath As String

        Public Sub New(path As String)
            strPath = path
        End Sub

        Public Sub ExportAsFixedFormat(Type As XlFixedFormatType, Filename As String)
            ' XPS export is refused here, though Excel can export XPS.
            If Type <> XlFixedFormatType.xlTypePDF Then Throw New NotSupportedException("Only PDF export is available.")
            Dim outDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(outDir)
            Try
                Dim psi As New ProcessStartInfo("soffice", String.Format("-env:UserInstallation=file://{0}/profile --headless --convert-to pdf --outdir ""{0}"" ""{1}""", outDir, strPath))
                psi.UseShellExecute = False
                psi.RedirectStandardOutput = True
                psi.RedirectStandardError = True
                Using p As Process = Process.Start(psi)
                    Dim errText As String = p.StandardError.ReadToEnd()
                    p.StandardOutput.ReadToEnd()
                    p.WaitForExit()
                    Dim pdf As String = Path.Combine(outDir, Path.GetFileNameWithoutExtension(strPath) & ".pdf")
                    If p.ExitCode <> 0 OrElse Not File.Exists(pdf) Then Throw New IOException("The workbook could not be exported as PDF. " & errText)
                    File.Copy(pdf, Filename, True)
                End Using
            Finally
                Directory.Delete(outDir, True)
            End Try
        End Sub
    End Class

End Namespace
