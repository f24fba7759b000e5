' Downloads the binary value in column C04 of ImageTable, picked by A01 and A02, into a file under
' the given folder's Image subfolder named after the trimmed A02. The bytes are read in pieces
' into a temporary file with a "Down" suffix. That file is then copied over the final file and
' deleted, so the final file is replaced only after the read loop finishes. Failures are reported
' through ErrMessage and a False result.
Imports System.IO

Public Class BImages

    Public Function fun_fileDown(ByRef DB As ClassDB, ByVal byfileName As String, ByVal bystrA01 As String, ByVal bystrA02 As String, ByRef ErrMessage As String) As Boolean

        Dim ImageSQL As String
        Dim desFile As String
        Dim updesFile As String
        Dim strField As String = "C04"
        Dim tableName As String = "ImageTable"
        ' Each READTEXT call fetches at most 131072 bytes (262144 \ 2).
        Dim Cln As Integer = 262144 \ 2
        Dim IsDown As Boolean = False

        ErrMessage = ""
        Try
            Dim WhereSQL As String

            updesFile = byfileName & "\Image\" & Fun_Days.Trim(bystrA02) & "Down"
            desFile = byfileName & "\Image\" & Fun_Days.Trim(bystrA02)

            ' A leftover temporary file has its attributes reset first, because DeleteFile throws
            ' on a read-only file.
            If My.Computer.FileSystem.FileExists(updesFile) Then
                Dim fileInfo As New System.IO.FileInfo(updesFile)
                fileInfo.Attributes = System.IO.FileAttributes.Normal
                My.Computer.FileSystem.DeleteFile(updesFile)
            End If

            WhereSQL = " A01={0} and A02={1}"
            WhereSQL = String.Format(WhereSQL, DB.sqlstr(bystrA01, False), DB.sqlstr(bystrA02, False))

            ImageSQL = "SELECT DATALENGTH(" & strField & ") FROM " & tableName & " WHERE " & WhereSQL

            DB.objCmd.CommandText = ImageSQL
            Dim len As Object
            len = DB.objCmd.ExecuteScalar()

            ' A missing row or a NULL column skips the read loop entirely.
            If Not len Is Nothing AndAlso len IsNot System.DBNull.Value Then

                Dim readLen As Integer, iLen As Integer = CInt(len)
                Dim readSQL As String
                readSQL = "DECLARE @ptrval varbinary(16) SELECT @ptrval = TEXTPTR(" & strField & ") FROM " & tableName & " WHERE " & WhereSQL & _
                          " READTEXT " & tableName & "." & strField & " @ptrval {0} {1}" 'READTEXT 返回部分文本的值,從它們所在文件中的指定位置開始。

                readLen = 0
                Dim bytes() As Byte, segLen As Integer
                Using fb As New FileStream(updesFile, FileMode.Create)
                    Do While readLen < iLen
                        ' Worked example: for 300000 bytes the loop reads 131072 at offset 0, then
                        ' 131072 at offset 131072, then the remaining 37856 at offset 262144.
                        segLen = IIf(iLen - readLen >= Cln, Cln, iLen - readLen)
                        DB.objCmd.CommandText = String.Format(readSQL, readLen, segLen)
                        bytes = DB.objCmd.ExecuteScalar()
                        fb.Write(bytes, 0, bytes.Length)
                        readLen += segLen
                    Loop
                    fb.Close()
                End Using
            End If


            ' The attribute reset lets CopyFile overwrite a target that was read-only.
            If My.Computer.FileSystem.FileExists(desFile) Then
                Dim fileInfo As New System.IO.FileInfo(desFile)
                fileInfo.Attributes = System.IO.FileAttributes.Normal
            End If
            My.Computer.FileSystem.CopyFile(updesFile, desFile, True)
            My.Computer.FileSystem.DeleteFile(updesFile)
            IsDown = True
        Catch ex As Exception
            ' The caller receives Err.Description, not ex.Message.
            ErrMessage = Err.Description
            IsDown = False
        End Try
        Return IsDown
    End Function

End Class
