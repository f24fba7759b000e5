' Converts Chinese text between simplified and traditional characters using StrConv, and returns
' the input unchanged if the conversion throws.
Partial Public Class Bislogic
    Dim Pri_TBA110C01 As String = "B"
    Dim Pri_TBA110C02 As String = "3"
    Dim Pri_TBA110C03 As String = "B"
    Dim Pri_TBA110C04 As String = "2"
    Dim Pri_TBA110C05 As String = "0"
    Dim Pri_TBA110C06 As String = "0"
    Dim Pri_TBA110C07 As String = "6"
    Dim Pri_TBA110C08 As String = ""
    Dim Pri_TBA110C09 As String = "0"
    Dim Pri_TBA110C10 As String = "0"
    Dim Pri_TBA110C11 As String = "0"
    Dim Pri_TBA110C12 As String = ""
    Dim Pri_TBA110C13 As String = ""

    Public Function pu_twcn(ByVal cTextTW As String) As String
        Try
            ' &H804 is the Simplified Chinese (PRC) locale ID; passing it keeps the conversion
            ' independent of the machine's current culture.
            pu_twcn = StrConv(cTextTW, VbStrConv.SimplifiedChinese, &H804)
        Catch ex As Exception
            ' Any exception falls back to the original text instead of propagating to the caller.
            pu_twcn = cTextTW
        End Try
        Exit Function
    End Function

    Public Function pu_codingUnite(ByVal cTextTW As String) As String
        Try
            ' Uses the same locale as pu_twcn but converts the other way, from simplified to
            ' traditional.
            pu_codingUnite = StrConv(cTextTW, VbStrConv.TraditionalChinese, &H804)
        Catch ex As Exception
            pu_codingUnite = cTextTW
        End Try
        Exit Function
    End Function

End Class
