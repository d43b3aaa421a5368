''' <summary>
''' Checks that the site at the address in CDN_SITE_URL answers with status 404, either with the
''' not-found page or with an empty body. GetPage fetches a path and returns the status, passing the
''' body back through a ByRef argument. The last test writes a file into the system folder under
''' CDN_SITE_DIR before its request and deletes it afterwards.
''' </summary>
Public Class NotFoundTests

    Private Shared Function GetPage(pathAndQuery As String, ByRef body As String) As HttpStatusCode
        Dim request As HttpWebRequest = CType(WebRequest.Create(Environment.GetEnvironmentVariable("CDN_SITE_URL") & pathAndQuery), HttpWebRequest)
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch e As WebException When e.Response IsNot Nothing
            response = CType(e.Response, HttpWebResponse)
        End Try
        Using reader As New StreamReader(response.GetResponseStream(), Text.Encoding.UTF8)
            body = reader.ReadToEnd()
        End Using
        response.Close()
        Return response.StatusCode
    End Function

    <Fact>
    Public Sub AMissingPageGetsTheNotFoundPageAtItsOwnAddress()
        Dim body As String = Nothing
        Assert.Equal(HttpStatusCode.NotFound, GetPage("/nothere.aspx", body))
        Assert.Contains("您访问的页面不存在！", body)
    End Sub

    <Fact>
    Public Sub AnAddressHoldingAListedCharacterGetsABare404()
        Dim body As String = Nothing
        Assert.Equal(HttpStatusCode.NotFound, GetPage("/no'here.aspx", body))
        Assert.Equal("", body)
    End Sub

    <Fact>
    Public Sub AnErrorThatIsNoNotFoundGetsABare404()
        Dim system As String = Path.Combine(Environment.GetEnvironmentVariable("CDN_SITE_DIR"), "system")
        Directory.CreateDirectory(system)
        File.WriteAllText(Path.Combine(system, "broken.xml"), "<root />")
        Dim body As String = Nothing
        Try
            Assert.Equal(HttpStatusCode.NotFound, GetPage("/systemList.aspx", body))
            Assert.Equal("", body)
        Finally
            File.Delete(Path.Combine(system, "broken.xml"))
        End Try
    End Sub

End Class
