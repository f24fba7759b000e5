''' <summary>
''' Builds text by repeating a string or a line break a given number of times, each function
''' concatenating in a simple loop.
''' </summary>
Module Fun_Print
    Public Function SpaceFlag(AA As Integer, add1 As Integer, Optional val1 As String = "-") As String
        Dim cReturn As String = ""
        Dim i As Integer
        ' Repeats val1 AA+add1 times, so AA 3 and add1 2 give "-----"; a total of zero or less
        ' returns an empty string.
        For i = 1 To AA + add1
            cReturn += val1
        Next
        SpaceFlag = cReturn
    End Function
    ''' <summary>
    ''' 字符串，重复times1的次数
    ''' </summary>
    ''' <param name="str1"></param>
    ''' <param name="times1"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ReStr(str1 As String, times1 As Integer) As String
        Dim x As New String("")
        Dim i As Integer
        ' A times1 of zero or less leaves x empty.
        For i = 0 To times1 - 1
            x += str1
        Next
        Return x
    End Function
    ''' <summary>
    ''' 换行，行数
    ''' </summary>
    ''' <param name="AA"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LineS(AA As Integer) As String
        Dim cReturn As String = ""
        Dim i As Integer
        For i = 1 To AA
            cReturn += vbNewLine
        Next
        LineS = cReturn
    End Function


End Module
