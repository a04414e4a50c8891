Imports System.IO
Imports System.Net
Imports System.Net.Http

' The render and transfer methods against tests/site, served for real.
Public Class WebTests
    Implements IClassFixture(Of SiteFixture)

    ''' <summary>
    ''' The fixture, and so the running site, is shared by all tests of the class, while each test
    ''' gets its own client.
    ''' </summary>
    Private ReadOnly _site As SiteFixture
    Private ReadOnly _client As HttpClient

    Public Sub New(ByVal site As SiteFixture)
        _site = site
        _client = site.NewClient()
    End Sub

    Private Function GetPage(ByVal url As String) As String
        ' Blocks on the task result. A status other than OK fails the test with the response body
        ' as the message.
        Dim response As HttpResponseMessage = _client.GetAsync(url).Result
        Dim body As String = response.Content.ReadAsStringAsync().Result
        Assert.True(response.StatusCode = HttpStatusCode.OK, url & ": " & body)
        Return body
    End Function

    Private Function ImageSrc(ByVal html As String) As String
        ' Takes the first img tag's src and decodes entities, so "&amp;" becomes "&" before the
        ' patterns below are matched.
        Return WebUtility.HtmlDecode(Regex.Match(html, "<img [^>]*src=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value)
    End Function

    Private Function GetImage(ByVal url As String, ByVal contentType As String) As Byte()
        Dim response As HttpResponseMessage = _client.GetAsync(url).Result
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Equal(contentType, response.Content.Headers.ContentType.MediaType)
        Return response.Content.ReadAsByteArrayAsync().Result
    End Function

    Private Shared Function IsPng(ByVal bytes As Byte()) As Boolean
        ' Checks the first two bytes of the PNG signature.
        Return bytes.Length > 8 AndAlso bytes(0) = &H89 AndAlso bytes(1) = Asc("P"c)
    End Function

    <Fact>
    Public Sub HandlerServesTheSessionImageOnceWithTheMapAfterTheImage()
        Dim html As String = GetPage("Session.aspx")
        Dim src As String = ImageSrc(html)
        ' A fresh 32-digit hex session key with Delete=T.
        Assert.Matches("^MiviToImage\.aspx\?SessionID=[0-9a-f]{32}&Delete=T$", src)
        ' The map must follow directly after the img tag that names it in usemap.
        Assert.Matches("(?is)<img [^>]*usemap=""#Chart1_MAP""[^>]*>\s*<map NAME=""Chart1_MAP"">.*<AREA SHAPE=rect COORDS=""1,2,30,40"" HREF=""more.aspx"" TITLE=""More"">.*</map>", html)
        ' The chart held in the serializer's Value was loaded at Init.
        Assert.Contains("TITLE=""Tested header""", html)

        ' The first request for the src must return a PNG.
        Assert.True(IsPng(GetImage(src, "image/png")))
        ' Delete=T freed the session entry.
        Assert.Empty(_client.GetAsync(src).Result.Content.ReadAsByteArrayAsync().Result)
    End Sub

    <Fact>
    Public Sub HandlerServesTheCachedImage()
        Dim src As String = ImageSrc(GetPage("Cache.aspx"))
        ' Same shape as the session URL, but with a CacheID key.
        Assert.Matches("^MiviToImage\.aspx\?CacheID=[0-9a-f]{32}&Delete=T$", src)
        Assert.True(IsPng(GetImage(src, "image/png")))
    End Sub

    <Fact>
    Public Sub ApplicationWideFileTransferReusesOneFileUntilTheChartChanges()
        Dim src As String = ImageSrc(GetPage("FileTransfer.aspx"))
        ' In application-wide file transfer the file name is fixed per page and control, not
        ' random.
        Dim m As Match = Regex.Match(src, "^MiviToImage\.aspx\?FileID=(MiviToTemp/__Page_Chart1\.png)$")
        Assert.True(m.Success, src)
        Dim file As String = Path.Combine(_site.SiteDir, m.Groups(1).Value)
        Assert.True(IsPng(GetImage(src, "image/png")))
        ' The file's last-write time is set about ten minutes ahead and serves as its expiry time.
        Assert.True(System.IO.File.GetLastWriteTime(file) > DateTime.Now.AddMinutes(9))

        ' While the file has not expired, the next request serves it as it is.
        System.IO.File.WriteAllBytes(file, New Byte() {1, 2, 3})
        ' With the file unchanged in name and its expiry still ahead, the page keeps the same src.
        ' The handler then serves the three placeholder bytes, showing no new render took place.
        System.IO.File.SetLastWriteTime(file, DateTime.Now.AddMinutes(5))
        Assert.Equal(src, ImageSrc(GetPage("FileTransfer.aspx")))
        Assert.Equal(New Byte() {1, 2, 3}, GetImage(src, "image/png"))
        ' An expired file is written anew.
        System.IO.File.SetLastWriteTime(file, DateTime.Now.AddMinutes(-1))
        GetPage("FileTransfer.aspx")
        Assert.True(IsPng(System.IO.File.ReadAllBytes(file)))
        ' A file outside the temp folder is not served.
        Assert.Empty(_client.GetAsync("MiviToImage.aspx?FileID=web.config").Result.Content.ReadAsByteArrayAsync().Result)
    End Sub

    <Fact>
    Public Sub FileRenderPointsAtTheFileAndReusesItWhileTheChartIsTheSame()
        Dim stale As String = Path.Combine(_site.SiteDir, "MiviToTemp", "stale.png")
        Directory.CreateDirectory(Path.GetDirectoryName(stale))
        System.IO.File.WriteAllBytes(stale, New Byte() {0})
        ' A file in the temp folder whose time is already past, which the FileRender page request
        ' deletes.
        System.IO.File.SetLastWriteTime(stale, DateTime.Now.AddMinutes(-1))

        Dim src As String = ImageSrc(GetPage("FileRender.aspx"))
        Assert.Matches("^MiviToTemp/_190_12c_[0-9a-f]+\.png$", src)
        Assert.False(System.IO.File.Exists(stale))
        Dim file As String = Path.Combine(_site.SiteDir, src)
        Assert.True(IsPng(System.IO.File.ReadAllBytes(file)))

        ' The rendered file is replaced by one byte with a future time. The page keeps the same
        ' src and leaves the byte untouched.
        System.IO.File.WriteAllBytes(file, New Byte() {7})
        System.IO.File.SetLastWriteTime(file, DateTime.Now.AddMinutes(5))
        Assert.Equal(src, ImageSrc(GetPage("FileRender.aspx")))
        Assert.Equal(New Byte() {7}, System.IO.File.ReadAllBytes(file))
    End Sub

    <Fact>
    Public Sub BinaryWriteAnswersWithTheImageItself()
        ' The response is the image itself: it must start with the JPEG start marker FF D8.
        Dim bytes As Byte() = GetImage("Binary.aspx", "image/jpeg")
        Assert.Equal(&HFF, bytes(0))
        Assert.Equal(&HD8, bytes(1))
        ' The markup after the control is not appended: the JPEG end marker comes last.
        Assert.Equal(New Byte() {&HFF, &HD9}, bytes.Skip(bytes.Length - 2).ToArray())
    End Sub

    <Fact>
    Public Sub ManualRenderStoresUnderPredictableNamesAndWritesNoTag()
        Dim html As String = GetPage("Manual.aspx")
        Assert.DoesNotMatch("(?i)<img", html)
        ' With manual rendering no img tag is written, and the image is stored under the
        ' page-and-control key, which can be requested directly.
        Assert.True(IsPng(GetImage("MiviToImage.aspx?SessionID=__Page_Chart1", "image/png")))
    End Sub

    <Fact>
    Public Sub ACacheEntryUnderOneKeyIsReplacedWhenTheChartChanges()
        ' The cache priority is NotRemovable, which Mono's Cache.Insert cannot replace in place.
        GetPage("ManualCache400.aspx")
        GetPage("ManualCache500.aspx")
        Dim bytes As Byte() = GetImage("MiviToImage.aspx?CacheID=__Page_Chart1", "image/png")
        Assert.True(IsPng(bytes))
        ' Bytes 18 and 19 are the low half of the big-endian width in the PNG header. A width of
        ' 500 shows that the second page's image replaced the first under the same key.
        Assert.Equal(500, (CInt(bytes(18)) << 8) Or bytes(19))
    End Sub

    <Fact>
    Public Sub AspPageRenderPointsAtTheResponsePageAndRefusesFileTransfer()
        Dim src As String = ImageSrc(GetPage("AspPage.aspx"))
        Assert.Matches("^MiviToImage\.aspx\?SessionID=[0-9a-f]{32}&Delete=T$", src)
        Dim response As HttpResponseMessage = _client.GetAsync("AspPageFile.aspx").Result
        ' The file-transfer variant of the page fails with a server error that carries this
        ' message.
        Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode)
        Assert.Contains("AspPage rendering cannot use file transfer.", response.Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub TransferNoneTakesTheImageUriAsItIs()
        Assert.Equal("chart.png", ImageSrc(GetPage("None.aspx")))
    End Sub

    <Fact>
    Public Sub UnregisteredHandlerThrowsWithTheWebConfigLines()
        Dim response As HttpResponseMessage = _client.GetAsync("Unregistered.aspx").Result
        Dim body As String = WebUtility.HtmlDecode(response.Content.ReadAsStringAsync().Result)
        Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode)
        Assert.Contains("Chart HttpHandler is not available.", body)
        ' The error page is HTML-encoded, so it is decoded first. It must show the exact handler
        ' line to add to web.config for the configured path.
        Assert.Contains("<add verb=""*"" path=""elsewhere/MiviToImage.aspx"" type=""C1.Web.MiviTo.ImageHttpHandler,C1.Web.MiviTo""/>", body)
    End Sub

    <Fact>
    Public Sub PostbackKeepsTheImageAndTheMap()
        Dim html As String = GetPage("Session.aspx")
        Dim fields As New List(Of KeyValuePair(Of String, String))
        ' Collects every hidden input, including the view state, with entity-decoded values, so
        ' the post reproduces the form.
        For Each m As Match In Regex.Matches(html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
            fields.Add(New KeyValuePair(Of String, String)(m.Groups(1).Value, WebUtility.HtmlDecode(m.Groups(2).Value)))
        Next
        Assert.Contains(fields, Function(f) f.Key = "__VIEWSTATE")

        ' After the postback, the image must still be served and the header tooltip restored from
        ' the page's state.
        Dim response As HttpResponseMessage = _client.PostAsync("Session.aspx", New FormUrlEncodedContent(fields)).Result
        Dim posted As String = response.Content.ReadAsStringAsync().Result
        Assert.True(response.StatusCode = HttpStatusCode.OK, posted)
        Assert.True(IsPng(GetImage(ImageSrc(posted), "image/png")))
        Assert.Contains("TITLE=""Tested header""", posted)
    End Sub
End Class
