' Builds and sends HTTP requests to a remote API, signing each one with an OAuth-style HMAC-SHA1
' Authorization header and adding system and sync-cycle ID headers. A caller constructs the
' object, configures endpoint, route, tokens, parameters, content type and response format through
' the setters, then calls SendRequest. SendRequest calls GenerateHeader, which builds the full URL
' and passes a port-stripped copy to Authenticate for signing. It then encodes query or form data
' or a binary body and returns a dictionary parsed from JSON, a byte array, or a plain string.
' Debug logging to daily text files depends on a registry value read once per instance.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.IO

Public Class PPSAPIBase

    Private sFunction As String
    Private route As String = ""
    ''' <summary>
    ''' Query parameters go into the signature base unencoded and onto the URL encoded. In
    ''' SendRequest they take precedence over form parameters and the binary body.
    ''' </summary>
    Private queryParams As New Dictionary(Of String, Object)
    Private formParams As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Sent only when neither query nor form parameters are set.
    ''' </summary>
    Private binaryParameter As Byte()
    Private testing As Boolean = False
    ''' <summary>
    ''' Set by GenerateHeader to endpoint plus normalised route, without the query string.
    ''' </summary>
    Public fullUrl As String
    ''' <summary>
    ''' Nonces already issued by this instance; Authenticate regenerates until it gets an unseen
    ''' one, and the list grows by one per signed request.
    ''' </summary>
    Private usedNonces As New ArrayList

    ''' <summary>
    ''' Results of the most recent Authenticate call, exposed through the three getters.
    ''' </summary>
    Private authHeader As String
    Private signatureBase As String
    Private authString As String

    Private method As String = "GET"
    Private endpoint As String

    Private token As String = ""
    Private tokensecret As String
    Private consumertoken As String = ""
    Private consumersecret As String

    Private paramString As String
    ''' <summary>
    ''' Json and ReturnTypeByte clear each other's flag when set true; when both are false
    ''' SendRequest returns the raw response string.
    ''' </summary>
    Private jsonDecode As Boolean = True
    Private byteDecode As Boolean = False

    Private url As String
    Private serialno As String

    Private synccycleid As String = ""
    Private syncsecret As String = ""
    Private contentType As String
    Private sync As New DynamicPPSAPIFunctions
    ''' <summary>
    ''' Read once at construction; only the value "1" turns on logging.
    ''' </summary>
    Private ReadOnly DebugMode As String = DynamicPPSAPIFunctions.GetRegValue("SOFTWARE\Lanvorio\PPSSync", "usedebug")

    Private useRangeHeader As Boolean = False
    Private rangeFrom As Integer = 0
    Private rangeTo As Integer?

    ''' <summary>
    ''' The method is uppercased so later comparisons with "PUT" and "POST" match. A Nothing sync
    ''' secret makes Authenticate use a two-part signing key. The url argument is overwritten by
    ''' GenerateHeader with the endpoint.
    ''' </summary>
    Public Sub New(inurl As String, inserialno As String, insynccycleid As String,
                   Optional insyncsecret As String = Nothing,
                   Optional inMethod As String = "GET")
        url = inurl
        serialno = inserialno
        synccycleid = insynccycleid
        syncsecret = insyncsecret
        method = inMethod.ToUpper

        If DebugMode = "1" Then
            ' The sync secret is logged only as "***" when present.
            WriteToFile("url-:" & url & ":" & " serialno-:" & serialno & ":" & " synccycleid-:" & synccycleid & ":" & " syncsecret-:" & If(String.IsNullOrEmpty(syncsecret), "", "***") & ":" & " method-:" & method & ":", "testauthlog")
        End If

    End Sub

    ''' <summary>
    ''' Omitting intTo requests an open-ended range starting at intFrom.
    ''' </summary>
    Public Sub AddRangeHeaders(intFrom As Integer, Optional intTo As Integer? = Nothing)

        useRangeHeader = True
        rangeFrom = intFrom
        rangeTo = intTo

    End Sub

    ''' <summary>
    ''' The setters that return Me allow chained calls; with no declared return type they return
    ''' Object.
    ''' </summary>
    Public Function SetEndpoint(inendpoint As String)
        endpoint = inendpoint
        Return Me
    End Function

    Public Function SetMethod(inmethod As String)
        method = inmethod.ToUpper
        Return Me
    End Function

    Public Function SetRoute(inroute As String)
        route = inroute
        Return Me
    End Function

    ''' <summary>
    ''' inmethod is matched case-insensitively and any value other than QUERY or FORM is ignored.
    ''' The caller's dictionary itself is stored, so later changes to it affect the request.
    ''' </summary>
    Public Sub SetParams(inparams As Dictionary(Of String, Object), inmethod As String)
        Select Case inmethod.ToUpper
            Case "QUERY"
                queryParams = inparams
            Case "FORM"
                formParams = inparams
        End Select

    End Sub

    Public Sub SetBinaryParameter(aryBytes As Byte())

        binaryParameter = aryBytes

    End Sub


    Public Function GetAuthHeader()
        Return authHeader
    End Function

    Public Function GetSignatureBase()
        Return signatureBase
    End Function

    Public Function GetAuthString()
        Return authString
    End Function

    ''' <summary>
    ''' Json(False) leaves byteDecode as it was.
    ''' </summary>
    Public Function Json(inJson As Boolean)
        If inJson Then
            byteDecode = False
        End If

        jsonDecode = inJson
        Return Me
    End Function

    Public Sub ReturnTypeByte(blnReturnResponseInBytes As Boolean)

        If blnReturnResponseInBytes Then
            jsonDecode = False
        End If
        byteDecode = blnReturnResponseInBytes

    End Sub


    Public Function SetContentType(inContentType)
        contentType = inContentType
        Return Me
    End Function

    ''' <summary>
    ''' Arguments arrive consumer pair first, then token pair.
    ''' </summary>
    Public Function SetTokens(inconsumertoken As String, inconsumersecret As String, intoken As String, intokensecret As String)
        token = intoken
        tokensecret = intokensecret
        consumertoken = inconsumertoken
        consumersecret = inconsumersecret
        Return Me
    End Function

    ''' <summary>
    ''' Builds the signature base as METHOD&amp;url&amp;params, signs it with the joined secrets and
    ''' returns the finished "OAuth ..." header value.
    ''' </summary>
    Private Function Authenticate(inurl As String)

        Dim signature
        Dim key

        ' Seconds since the Unix epoch, from UTC.
        Dim time As Long = New DateTimeOffset(DateTime.UtcNow).ToUnixTimeSeconds

        Dim nonce As String = ""
        Do
            Dim glyphs As String = "0123456789abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
            Dim random As New Random()
            Dim sb As New System.Text.StringBuilder()

            ' Each nonce is 30 characters drawn from the glyph string.
            For i As Integer = 1 To 30
                Dim c As Integer = random.Next(0, 61)
                sb.Append(glyphs.Substring(c, 1))
            Next

            nonce = sb.ToString()

        Loop While usedNonces.Contains(nonce)

        usedNonces.Add(nonce)

        ' These five entries form the start of the parameter string, in the order they are
        ' enumerated; no sorting or percent-encoding is applied before signing.
        Dim uparams As New Dictionary(Of String, Object) From {
                {"oauth_nonce", nonce},
                 {"oauth_timestamp", time},
                {"oauth_consumer_key", consumertoken},
                {"oauth_token", token},
                {"oauth_signature_method", "HMAC-SHA1"}
            }

        'create param string
        paramString = ""
        For Each kvp As KeyValuePair(Of String, Object) In uparams
            paramString += kvp.Key & "=" & kvp.Value.ToString & "&"
        Next

        'additional query params
        If queryParams.Count > 0 Then
            For Each qrPair In queryParams
                ' Query values are appended raw here, while DataToQueryString URL-encodes them for
                ' the actual URL.
                paramString += qrPair.Key & "=" & qrPair.Value & "&"
            Next
        End If

        ' Drops the trailing "&"; the five oauth entries guarantee the string is never empty.
        paramString = paramString.Substring(0, paramString.Length - 1)
        signatureBase = method & "&" & inurl & "&" & paramString

        authString = signatureBase
        If syncsecret IsNot Nothing Then
            ' Any non-Nothing sync secret, even an empty one, gives a three-part key.
            key = consumersecret & "&" & tokensecret & "&" & syncsecret
        Else
            key = consumersecret & "&" & tokensecret
        End If
        signature = HashThis(signatureBase, key)

        ' Added only after hashing, so the signature is not part of its own input.
        uparams.Add("oauth_signature", signature)

        authHeader = ""
        For Each pair As KeyValuePair(Of String, Object) In uparams
            ' Every key in uparams starts with "oauth", so all six become quoted, URL-encoded
            ' header fields separated by commas.
            If pair.Key.Substring(0, 5) = "oauth" Then
                authHeader += pair.Key & "=" & Chr(34) & HttpUtility.UrlEncode(pair.Value) & Chr(34) & ","
            End If
        Next

        authHeader = authHeader.Substring(0, authHeader.Length - 1)
        authHeader = "OAuth " & authHeader

        Return authHeader

    End Function

    ''' <summary>
    ''' Both strings are converted with ASCIIEncoding; the 20-byte HMAC-SHA1 digest is returned as
    ''' 28 Base64 characters.
    ''' </summary>
    Public Function HashThis(inSignatureBaseStr As String, inSignatureKey As String) As String

        Dim encoding As New ASCIIEncoding()
        Dim key As Byte() = encoding.GetBytes(inSignatureKey)
        Dim hmac As New HMACSHA1(key)

        Dim signatureBaseBytes As Byte() = encoding.GetBytes(inSignatureBaseStr)

        Return Convert.ToBase64String(hmac.ComputeHash(signatureBaseBytes))

    End Function

    Public Function GenerateHeader()

        ' The endpoint replaces whatever URL the constructor received.
        url = endpoint
        Dim tempRoute As String = route

        If tempRoute <> "" Then
            ' A route given as "items" becomes "/items"; an empty route adds nothing.
            If tempRoute.Substring(0, 1) <> "/" Then
                tempRoute = "/" & tempRoute
            End If
        End If

        ' Only a trailing ":digits" port is removed for signing: an endpoint ending in ":8443"
        ' with route "items" is signed without the port, while fullUrl keeps ":8443/items".
        Dim base = Regex.Replace(url, "\:[0-9]+$", "") & tempRoute
        url += tempRoute
        fullUrl = url
        Return Authenticate(base)

    End Function

    ''' <summary>
    ''' Only one source is encoded: query parameters when any exist, otherwise the form parameters
    ''' whose values are strings; other form values are skipped.
    ''' </summary>
    Private Function DataToQueryString() As String

        Dim md As New ArrayList
        If queryParams.Count > 0 Then
            For Each kvq As KeyValuePair(Of String, Object) In queryParams
                md.Add(kvq.Key + "=" + HttpUtility.UrlEncode(kvq.Value))
            Next
        ElseIf formParams.Count > 0 Then

            For Each kvq As KeyValuePair(Of String, Object) In formParams
                If TypeOf (kvq.Value) Is String Then
                    md.Add(kvq.Key + "=" + HttpUtility.UrlEncode(kvq.Value))
                End If
            Next

        End If

        ' An empty list yields an empty string.
        Return String.Join("&", TryCast(md.ToArray(GetType(String)), String()))

    End Function

    Public Function SendRequest()

        Dim header As New ArrayList
        Dim contentLength = Nothing
        Dim contentValue = Nothing
        Dim body As Byte() = Nothing

        authHeader = GenerateHeader()
        ' Resets url to the un-parameterised fullUrl before any query string is appended.
        url = fullUrl 'update for GET parameters
        If DebugMode = "1" Then
            WriteToFile("authheader = :" & authHeader & ": url = :" & url & ":", "synctestlog")
        End If

        Dim dataToPost = DataToQueryString()

        If queryParams.Count > 0 Then
            url += "?" + dataToPost

        ElseIf formParams.Count > 0 Then

            ' The JSON path serialises the whole form dictionary, including non-string values that
            ' the urlencoded path leaves out.
            If contentType = "application/json" Then
                Dim serializer = New JavaScriptSerializer
                Dim jsonContent = serializer.Serialize(formParams)
                body = Encoding.UTF8.GetBytes(jsonContent)
                contentLength = body.Length
            Else
                ' The urlencoded form body is encoded with the system default code page rather
                ' than UTF-8.
                body = Encoding.Default.GetBytes(dataToPost)
                contentLength = body.Length
            End If
            If contentType IsNot Nothing Then
                contentValue = contentType
            Else
                ' Form data without an explicit content type is sent as urlencoded.
                contentValue = "application/x-www-form-urlencoded"
            End If
        ElseIf binaryParameter IsNot Nothing Then

            body = binaryParameter
            contentLength = body.Length

            ' A binary body with no content type set is sent without a Content-Type header.
            If contentType IsNot Nothing Then
                contentValue = contentType
            End If

        End If

        header.Add("Authorization: " & authHeader)
        header.Add("PPS-SystemID: " & serialno)
        header.Add("PPS-SyncCycleID: " & synccycleid)

        ' ServicePointManager is process-wide, so this sets TLS 1.2 for every later request in the
        ' process.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Dim request As HttpWebRequest = WebRequest.Create(url)
        If useRangeHeader Then
            If rangeTo.HasValue Then
                request.AddRange(rangeFrom, rangeTo.Value)
            Else
                request.AddRange(rangeFrom)
            End If
        End If
        request.Method = method

        For x As Integer = 0 To header.Count - 1
            request.Headers.Add(header(x))
        Next

        ' PUT and POST without a body send an explicit Content-Length of 0.
        If Not IsNothing(contentLength) Then
            request.ContentLength = contentLength
        ElseIf method = "PUT" OrElse method = "POST" Then
            request.ContentLength = 0
        End If

        If Not IsNothing(contentValue) Then
            request.ContentType = contentValue
        End If

        ' The stream must be written before GetResponse is called.
        If Not IsNothing(body) Then
            'add form params
            Dim postBody As System.IO.Stream = request.GetRequestStream
            postBody.Write(body, 0, body.Length)
            postBody.Close()
        End If

        Dim response As WebResponse
        ' Any failure, including a non-success status that makes GetResponse throw a WebException,
        ' is logged and turned into a Nothing return.
        Try
            response = request.GetResponse
        Catch ex As Exception
            WriteToFile("API Exception = :" & ex.Message & ":", "sendrequest - Error from web response")
            Return Nothing

        End Try

        If jsonDecode = True Then

            Dim stream = response.GetResponseStream
            Dim reader As New StreamReader(stream)
            Dim responseString = reader.ReadToEnd
            response.Close()

            ' MaxJsonLength is raised so large responses deserialise; the top level must be a JSON
            ' object to fit the dictionary type.
            Dim serializer = New JavaScriptSerializer With {
                .MaxJsonLength = Int32.MaxValue
            }
            Return serializer.Deserialize(Of Dictionary(Of String, Object))(responseString)
        ElseIf byteDecode = True Then

            Dim httpWebResponse As HttpWebResponse
            httpWebResponse = TryCast(response, HttpWebResponse)

            ' A 204 No Content response returns Nothing instead of an empty array.
            If httpWebResponse.StatusCode = HttpStatusCode.NoContent Then
                response.Close()
                Return Nothing
            Else
                Dim streamByte = response.GetResponseStream()
                Dim s = New MemoryStream()
                streamByte.CopyTo(s)

                Dim abytes() As Byte = s.ToArray()
                response.Close()
                Return abytes
            End If
        End If

        ' Read the stream
        Dim rstream = response.GetResponseStream
        Dim rreader As New StreamReader(rstream)
        Dim rresponseString = rreader.ReadToEnd
        response.Close()

        Return rresponseString

    End Function

    ''' <summary>
    ''' Appends one timestamped line to a file named from the sync location, "logs\", the log name
    ''' and the day in ddMMyyyy form, giving one file per log name per day. The sync location must
    ''' end with a path separator because it is joined directly.
    ''' </summary>
    Public Sub WriteToFile(inString As String, inLogFile As String)

        Dim currentTime As DateTime = Now
        Dim datePart As String

        datePart = currentTime.ToString("ddMMyyyy")
        Dim SynchLocation As String = DynamicPPSAPIFunctions.GetRegValue("SOFTWARE\Lanvorio\PPSSync", "synclocation")

        Dim strFileSpec As String = SynchLocation & "logs\" & inLogFile & datePart & ".txt"

        Dim objWriter As System.IO.StreamWriter
        objWriter = My.Computer.FileSystem.OpenTextFileWriter(strFileSpec, True)
        objWriter.WriteLine(inString & " - " & currentTime.ToString("dd MM yyyy HH:mm:ss.fff"))
        objWriter.Close()

    End Sub
End Class
