' Stand-in for the web services that Bfun calls: the TinyURL shortener (api-create.php, for
' fun_tinyUrl and fun_tinyUrl_OrderSelect) and the Mitake SMS gateway (api/mtk/SmSend, for
' fun_get_Http_MitakeAPI). One HttpListener on 127.0.0.1 only.
' Usage: Stub.WebServices PORT [account=password ...]   (the SMS accounts it accepts)
Imports System
Imports System.Collections.Generic
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Module WebServices
    Private ReadOnly dicAccounts As New Dictionary(Of String, String)
    ''' <summary>
    ''' Short codes live only in these in-memory maps and are lost when the process stops, unlike a
    ''' real shortener, whose links persist.
    ''' </summary>
    Private ReadOnly dicShort As New Dictionary(Of String, String)      'code -> url
    Private ReadOnly dicLong As New Dictionary(Of String, String)       'url -> code
    Private lngMsgID As Long = 1000000000
    Private strBase As String

    Sub Main(args As String())
        strBase = "http://127.0.0.1:" & CInt(args(0)) & "/"
        For i As Integer = 1 To args.Length - 1
            Dim kv As String() = args(i).Split("="c)
            dicAccounts(kv(0)) = kv(1)
        Next
        Dim listener As New HttpListener
        listener.Prefixes.Add(strBase)
        listener.Start()
        Console.WriteLine("listening " & strBase)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                Answer(ctx)
            Catch ex As Exception
                Reply(ctx, 500, ex.Message)
            End Try
        Loop
    End Sub

    Private Function Query(ctx As HttpListenerContext) As Dictionary(Of String, String)
        Dim q As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each part As String In ctx.Request.Url.Query.TrimStart("?"c).Split("&"c)
            If part = "" Then Continue For
            Dim i As Integer = part.IndexOf("="c)
            Dim name As String = If(i < 0, part, part.Substring(0, i))
            q(Uri.UnescapeDataString(name)) = If(i < 0, "", Uri.UnescapeDataString(part.Substring(i + 1).Replace("+", " ")))
        Next
        Return q
    End Function

    Private Sub Answer(ctx As HttpListenerContext)
        Dim path As String = ctx.Request.Url.AbsolutePath
        Dim q = Query(ctx)
        If path = "/api-create.php" Then
            ' Shortener: the same URL always gets the same short URL.
            Dim target As Uri = Nothing
            If Not q.ContainsKey("url") OrElse Not Uri.TryCreate(q("url"), UriKind.Absolute, target) OrElse
               (target.Scheme <> "http" AndAlso target.Scheme <> "https") Then
                Reply(ctx, 400, "Error")
                Return
            End If
            Dim code As String = Nothing
            SyncLock dicShort
                If Not dicLong.TryGetValue(q("url"), code) Then
                    code = (dicShort.Count + 1).ToString("x6")
                    dicShort(code) = q("url")
                    dicLong(q("url")) = code
                End If
            End SyncLock
            ' The short URL points back at this local listener's /tinyurl/ path, unlike TinyURL,
            ' whose short links are on its own public host.
            Reply(ctx, 200, strBase & "tinyurl/" & code)
        ElseIf path.StartsWith("/tinyurl/") Then
            ' A short URL sends the browser on to the URL it was made for.
            Dim url As String = Nothing
            If dicShort.TryGetValue(path.Substring(9), url) Then
                ctx.Response.Redirect(url)
                ctx.Response.Close()
            Else
                Reply(ctx, 404, "Error")
            End If
        ElseIf path = "/api/mtk/SmSend" Then
            Reply(ctx, 200, SmSend(q))
        Else
            Reply(ctx, 404, "Error")
        End If
    End Sub

    ' The gateway's codes: e account/password wrong, v invalid mobile number, 5 message text wrong,
    ' 1 sent on to the carrier.
    Private Function SmSend(q As Dictionary(Of String, String)) As String
        Dim pass As String = Nothing
        Dim strCode As String
        If Not q.ContainsKey("username") OrElse Not dicAccounts.TryGetValue(q("username"), pass) OrElse
           Not q.ContainsKey("password") OrElse pass <> q("password") Then
            strCode = "e"
        ElseIf Not q.ContainsKey("dstaddr") OrElse Not Regex.IsMatch(q("dstaddr"), "^09[0-9]{8}$") Then
            strCode = "v"
        ElseIf Not q.ContainsKey("smbody") OrElse q("smbody").Trim = "" OrElse q("smbody").Length > 333 Then
            strCode = "5"
        Else
            Console.WriteLine("sms " & q("dstaddr") & " " & q("smbody"))
            Return "[1]" & vbCrLf & "msgid=" & Threading.Interlocked.Increment(lngMsgID) & vbCrLf & "statuscode=1" & vbCrLf
        End If
        Return "[1]" & vbCrLf & "statuscode=" & strCode & vbCrLf
    End Function

    Private Sub Reply(ctx As HttpListenerContext, status As Integer, text As String)
        Dim body As Byte() = Encoding.UTF8.GetBytes(text)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "text/plain; charset=utf-8"
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub
End Module
