' Stand-in for Microsoft.VisualBasic.Strings.StrConv's Chinese conversions, which Mono refuses
' (PlatformNotSupportedException), for Bislogic.pu_twcn and pu_codingUnite. SimplifiedChinese and
' TraditionalChinese go through OpenCC (the opencc command, configurations t2s.json and s2t.json);
' every other conversion goes on to Microsoft.VisualBasic.Strings.StrConv.
Imports System.Diagnostics
Imports System.Text
Imports Microsoft.VisualBasic

Namespace DrareLix

    Public Module StrConvModule

        Public Function StrConv(ByVal str As String, ByVal Conversion As VbStrConv, Optional ByVal LocaleID As Integer = 0) As String
            Dim config As String
            Select Case Conversion
                Case VbStrConv.SimplifiedChinese : config = "t2s.json"
                Case VbStrConv.TraditionalChinese : config = "s2t.json"
                Case Else : Return Strings.StrConv(str, Conversion, LocaleID)
            End Select
            If String.IsNullOrEmpty(str) Then Return str

            Dim psi As New ProcessStartInfo("opencc", "-c " & config)
            psi.UseShellExecute = False
            psi.RedirectStandardInput = True
            psi.RedirectStandardOutput = True
            psi.StandardOutputEncoding = Encoding.UTF8
            Using p As Process = Process.Start(psi)
                Dim input As Byte() = New UTF8Encoding(False).GetBytes(str)
                p.StandardInput.BaseStream.Write(input, 0, input.Length)
                p.StandardInput.Close()
                Dim result As String = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New InvalidOperationException("opencc -c " & config & " failed.")
                Return result
            End Using
        End Function

    End Module

End Namespace
