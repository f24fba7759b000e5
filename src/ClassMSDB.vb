Imports System.Data.SqlClient
''' <summary>
''' Wraps one SqlConnection with a shared command and adapter. The constructor only stores the
''' connection string; Open applies it, opens the connection and binds objCmd with a 600-second
''' timeout, returning False with rMsg set on failure. Close disposes all three.
''' </summary>
Public Class ClassMSDB

    Public Cn As SqlConnection = New SqlConnection
    Public objCmd As SqlCommand = New SqlCommand
    Public objAdapt As SqlDataAdapter = New SqlDataAdapter

    Private strConnTemp As String

    Public Sub New(ByVal rDataBase As String)
        strConnTemp = rDataBase
    End Sub

    Public Function Close()
        objAdapt.Dispose()
        objCmd.Dispose()
        Cn.Close()
        Cn.Dispose()
        Return ""
    End Function

    Public Function Open(ByRef rMsg As String) As Boolean
        Try
            Cn.ConnectionString = strConnTemp
            Cn.Open()
            objCmd.Connection = Cn
            objCmd.CommandTimeout = 600
            Open = True

        Catch ex As Exception
            rMsg = Err.Description
            Open = False
        End Try
    End Function

End Class
