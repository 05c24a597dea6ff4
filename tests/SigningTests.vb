Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports DynamicPPSAPIFunctions
Imports Xunit

Public Class SigningTests

    Private Shared Function Signed(syncsecret As String) As PPSAPIBase
        Dim api As New PPSAPIBase("http://unused", "SN1", "C1", syncsecret)
        api.SetEndpoint("http://127.0.0.1:8080")
        api.SetRoute("items")
        api.SetTokens("ck", "cs", "tk", "ts")
        api.SetParams(New Dictionary(Of String, Object) From {{"page", "2"}}, "QUERY")
        api.GenerateHeader()
        Return api
    End Function

    Private Shared Sub AssertSignedWith(api As PPSAPIBase, key As String)
        Dim expected = Convert.ToBase64String(
            New HMACSHA1(Encoding.ASCII.GetBytes(key)).ComputeHash(Encoding.ASCII.GetBytes(api.GetSignatureBase())))
        Dim header As String = api.GetAuthHeader()
        Assert.Equal(expected, HttpUtility.UrlDecode(Regex.Match(header, "oauth_signature=""([^""]*)""").Groups(1).Value))
    End Sub

    <Fact>
    Public Sub SignsMethodEndpointWithoutPortRouteOAuthFieldsAndQuery()
        Dim api = Signed("ss")

        Assert.Matches("^GET&http://127\.0\.0\.1/items&oauth_nonce=[0-9a-zA-Z]{30}&oauth_timestamp=\d+" &
                       "&oauth_consumer_key=ck&oauth_token=tk&oauth_signature_method=HMAC-SHA1&page=2$", api.GetSignatureBase())
        Assert.Equal(api.GetSignatureBase(), api.GetAuthString())
        Assert.StartsWith("OAuth oauth_nonce=""", api.GetAuthHeader())
        Assert.Equal("http://127.0.0.1:8080/items", api.fullUrl)
        AssertSignedWith(api, "cs&ts&ss")
    End Sub

    <Theory>
    <InlineData("", "cs&ts&")>
    <InlineData(Nothing, "cs&ts")>
    Public Sub EmptySyncSecretKeepsThirdKeySegmentButNothingDropsIt(syncsecret As String, key As String)
        AssertSignedWith(Signed(syncsecret), key)
    End Sub

End Class
