' A stand-in for the PPS sync API server, not that server: it checks each request's signature the way
' PPSAPIBase builds it, stores what is sent under the request's path and answers GETs with it.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports System.Web.Script.Serialization

Public Class PPSApiStub

    Private ReadOnly listener As New HttpListener
    Private ReadOnly key As String
    Private ReadOnly stored As New Dictionary(Of String, Tuple(Of Byte(), String))

    Public Sub New(prefix As String, consumersecret As String, tokensecret As String, Optional syncsecret As String = Nothing)
        listener.Prefixes.Add(prefix)
        key = consumersecret & "&" & tokensecret & If(syncsecret Is Nothing, "", "&" & syncsecret)
    End Sub

    Public Sub Start()
        listener.Start()
        Dim worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Serve()
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            Answer(context.Request, context.Response)
            context.Response.Close()
        End While
    End Sub

    Private Function SignatureMatches(request As HttpListenerRequest) As Boolean
        Dim pairs As New List(Of String)
        Dim signature As String = Nothing
        For Each field As Match In Regex.Matches(If(request.Headers("Authorization"), ""), "(\w+)=""([^""]*)""")
            Dim value = HttpUtility.UrlDecode(field.Groups(2).Value)
            If field.Groups(1).Value = "oauth_signature" Then
                signature = value
            ElseIf field.Groups(1).Value.StartsWith("oauth_") Then
                pairs.Add(field.Groups(1).Value & "=" & value)
            End If
        Next
        For Each name As String In request.QueryString.AllKeys
            pairs.Add(name & "=" & request.QueryString(name))
        Next
        Dim base = request.HttpMethod & "&" & request.Url.Scheme & "://" & request.Url.Host & request.Url.AbsolutePath & "&" & String.Join("&", pairs)
        Dim expected = Convert.ToBase64String(New HMACSHA1(Encoding.ASCII.GetBytes(key)).ComputeHash(Encoding.ASCII.GetBytes(base)))
        Return signature = expected
    End Function

    Private Sub Answer(request As HttpListenerRequest, response As HttpListenerResponse)
        If Not SignatureMatches(request) Then
            response.StatusCode = 401
            Return
        End If
        Dim path = request.Url.AbsolutePath
        Dim body As Byte()
        If request.HttpMethod = "GET" Then
            Dim entry As Tuple(Of Byte(), String) = Nothing
            SyncLock stored
                stored.TryGetValue(path, entry)
            End SyncLock
            If entry Is Nothing OrElse entry.Item1.Length = 0 Then
                response.StatusCode = 204
                Return
            End If
            body = entry.Item1
            response.ContentType = entry.Item2
            Dim range = Regex.Match(If(request.Headers("Range"), ""), "^bytes=(\d+)-(\d*)$")
            If range.Success Then
                Dim first = CInt(range.Groups(1).Value)
                Dim last = If(range.Groups(2).Value = "", body.Length - 1, Math.Min(CInt(range.Groups(2).Value), body.Length - 1))
                body = body.Skip(first).Take(last - first + 1).ToArray()
                response.StatusCode = 206
            End If
        Else
            Dim received As New IO.MemoryStream
            request.InputStream.CopyTo(received)
            SyncLock stored
                stored(path) = Tuple.Create(received.ToArray(), request.ContentType)
            End SyncLock
            Dim query As New Dictionary(Of String, Object)
            For Each name As String In request.QueryString.AllKeys
                query(name) = request.QueryString(name)
            Next
            Dim answer As New Dictionary(Of String, Object) From {
                {"method", request.HttpMethod}, {"route", path}, {"query", query},
                {"systemId", request.Headers("PPS-SystemID")}, {"syncCycleId", request.Headers("PPS-SyncCycleID")},
                {"contentType", request.ContentType}, {"length", received.Length}}
            body = Encoding.UTF8.GetBytes(New JavaScriptSerializer().Serialize(answer))
            response.ContentType = "application/json"
        End If
        response.ContentLength64 = body.Length
        response.OutputStream.Write(body, 0, body.Length)
    End Sub

End Class
