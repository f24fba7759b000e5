' Stand-in for WMI (System.Management), which Mono does not implement, for Bfun.CheckPrintQueue.
' It answers "SELECT * FROM Win32_PrintJob" from a plain stand-in for the Windows print spooler:
' every file in the folder named by the environment variable DRARELIX_SPOOL is one print job,
' and the file's name is the job's Document.
Imports System.Collections.Generic
Imports System.IO

Namespace System.Management

    Public Class ManagementObjectSearcher
        Implements IDisposable

        Private ReadOnly strQuery As String

        Public Sub New(queryString As String)
            strQuery = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim jobs As New ManagementObjectCollection
            If Not strQuery.Trim.ToUpperInvariant.EndsWith("FROM WIN32_PRINTJOB") Then
                Throw New NotSupportedException("The print spooler stand-in answers only Win32_PrintJob: " & strQuery)
            End If
            Dim spool As String = Environment.GetEnvironmentVariable("DRARELIX_SPOOL")
            If Not String.IsNullOrEmpty(spool) AndAlso Directory.Exists(spool) Then
                For Each f As String In Directory.GetFiles(spool)
                    Dim job As New ManagementObject
                    job.Properties.Add("Document", New PropertyData(Path.GetFileName(f)))
                    jobs.Add(job)
                Next
            End If
            Return jobs
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementObject
        Public ReadOnly Property Properties As New Dictionary(Of String, PropertyData)(StringComparer.OrdinalIgnoreCase)
    End Class

    Public Class PropertyData
        Public Sub New(value As Object)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Object
    End Class

End Namespace
