Imports DynamicPPSAPIFunctions

Module Program

    Const Endpoint As String = "http://127.0.0.1:8765"

    Function Api(method As String, route As String) As PPSAPIBase
        Dim request As New PPSAPIBase(Endpoint, "SN-1001", "42", "sync-secret", method)
        request.SetEndpoint(Endpoint)
        request.SetRoute(route)
        request.SetTokens("consumer", "consumer-secret", "token", "token-secret")
        Return request
    End Function

    Sub Main()
        Dim server As New PPSApiStub(Endpoint & "/", "consumer-secret", "token-secret", "sync-secret")
        server.Start()

        Dim post = Api("POST", "records/7")
        post.SetContentType("application/json")
        post.SetParams(New Dictionary(Of String, Object) From {{"name", "Pump A"}, {"count", 3}}, "FORM")
        Dim posted As Dictionary(Of String, Object) = post.SendRequest()
        Console.WriteLine("POST answered: method {0}, contentType {1}, length {2}", posted("method"), posted("contentType"), posted("length"))

        Dim [get] = Api("GET", "records/7")
        [get].SetParams(New Dictionary(Of String, Object) From {{"fields", "all"}}, "QUERY")
        Dim record As Dictionary(Of String, Object) = [get].SendRequest()
        Console.WriteLine("GET record: name {0}, count {1}", record("name"), record("count"))

        Dim put = Api("PUT", "files/1")
        put.SetContentType("application/octet-stream")
        put.SetBinaryParameter(New Byte() {10, 20, 30, 40, 50, 60, 70, 80})
        Dim putAnswer As Dictionary(Of String, Object) = put.SendRequest()
        Console.WriteLine("PUT answered: length {0}", putAnswer("length"))

        Dim download = Api("GET", "files/1")
        download.ReturnTypeByte(True)
        download.AddRangeHeaders(2, 5)
        Dim bytes As Byte() = download.SendRequest()
        Console.WriteLine("GET bytes 2-5: {0}", String.Join(" ", bytes))

        server.Stop()
    End Sub

End Module
