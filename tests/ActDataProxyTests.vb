'Asks ActDataProxy.aspx for the documents of stubs/sample-data.sql over HTTP, on the site that start.sh starts.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports Xunit

''' <summary>
''' Starts the site once through start.sh and polls until the proxy page answers 200. xUnit builds
''' one instance for all tests of ActDataProxyTests through IClassFixture.
''' </summary>
Public Class SiteFixture
    Implements IDisposable
    Private ReadOnly site As Process
    ''' <summary>
    ''' Redirects are not followed, so the tests can read the 302 status and its Location header
    ''' rather than the target page.
    ''' </summary>
    Public ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}

    Public Sub New()
        site = Process.Start("bash", Path.Combine(AppContext.BaseDirectory, "../../../../start.sh"))
        ' The loop makes up to 300 tries 500 ms apart, about 150 seconds, then throws. Connection
        ' failures while the site is starting come out of Result as AggregateException and are
        ' ignored.
        For attempt = 1 To 300
            Try
                If Client.GetAsync("ActDataProxy.aspx").Result.StatusCode = HttpStatusCode.OK Then Return
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(500)
        Next
        Throw New TimeoutException("The site did not start.")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Killing the whole tree also ends the processes that bash started, not only bash itself.
        site.Kill(True)
    End Sub
End Class

Public Class ActDataProxyTests
    Implements IClassFixture(Of SiteFixture)
    Private ReadOnly client As HttpClient

    Public Sub New(site As SiteFixture)
        client = site.Client
    End Sub

    ''' <summary>
    ''' Blocks on Result, and the query is appended as it is, so it must begin with "?" or be empty.
    ''' </summary>
    Private Function GetPage(query As String) As HttpResponseMessage
        Return client.GetAsync("ActDataProxy.aspx" & query).Result
    End Function

    <Fact>
    Public Sub DocumentRedirectsToItsUnitWithItsParameters()
        Dim response = GetPage("?acmWordNum=A1150001")
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        ' The whole Location is compared: parameters absent from the query come through as 0, and
        ' acmTopWordNum as empty.
        Assert.Equal("/Act/ActEdit.aspx?menuid=42&acmYear=0&acmWordNum=A1150001&acmNo=0&acmNo1=0&acpPayYear=0&acpPayNo=0&acpPayNo1=0&acmTopWordNum=",
                     response.Headers.Location.OriginalString)
    End Sub

    'Temporary payment, payment, re-sign (kind from actMain when actMain1 has none), top and source word numbers, other expenses
    <Theory>
    <InlineData("?acmWordNum=A1150003&acppayno1=2", "/Act/ActTempPay.aspx?menuid=11&acmYear=0&acmWordNum=A1150003&acmNo=0&acmNo1=0&acpPayYear=0&acpPayNo=0&acpPayNo1=2&")>
    <InlineData("?acmWordNum=A1150007&acppayno=3", "/Act/TravelPay.aspx?menuid=24&acmYear=0&acmWordNum=A1150007&acmNo=0&acmNo1=0&acpPayYear=0&acpPayNo=3&")>
    <InlineData("?acmWordNum=A1150010&acmno1=1", "/Act/ActReSign.aspx?menuid=31&acmYear=0&acmWordNum=A1150010&acmNo=0&acmNo1=1&")>
    <InlineData("?acmTopWordNum=T1150001", "/Act/OtherEdit.aspx?menuid=41&acmYear=0&acmWordNum=&")>
    <InlineData("?acmWordNum=S1150001", "/Act/ActEdit.aspx?menuid=42&acmYear=0&acmWordNum=S1150001&")>
    <InlineData("?acmWordNum=A1150005", "/Act/OtherEdit.aspx?menuid=41&")>
    Public Sub EachKindRedirectsToTheUnitThatHandlesIt(query As String, expectedStart As String)
        Dim response = GetPage(query)
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        ' Only the start of the Location is compared, covering the page, its menuid and the
        ' parameters up to the one that picks the kind.
        Assert.StartsWith(expectedStart, response.Headers.Location.OriginalString)
    End Sub

    'A word number that is not there; a document whose unit (taken from actMain1) has no menu row; a kind that its branch lists no unit for; no parameters at all
    <Theory>
    <InlineData("?acmWordNum=A1159999", "<script>alert(""無法找到該筆資料，已被過濾掉。"");</script>")>
    <InlineData("?acmWordNum=A1150002&acmno1=1", "<script>alert(""找不到單元可顯示該筆資料。"");</script>")>
    <InlineData("?acmWordNum=A1150007&acppayno1=2", "<script>alert(""找不到單元可顯示該筆資料。"");</script>")>
    <InlineData("", "")>
    Public Sub WithoutAUnitThePageAnswersWithAMessageOrNothing(query As String, expectedBody As String)
        Dim response = GetPage(query)
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        ' Without a unit the page still answers 200, and its body is only the alert script, or
        ' empty when no parameters are given.
        Assert.Equal(expectedBody, response.Content.ReadAsStringAsync().Result)
    End Sub
End Class
