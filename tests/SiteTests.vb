Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

' Jobs 1 and 2 through the site that the test command serves with src/web.config.
Public Class SiteTests

  Private ReadOnly _url As String = Environment.GetEnvironmentVariable("SITE_URL")

  Private Function GetPage(ByVal bindTo As IPAddress) As String
    Dim request As HttpWebRequest = CType(WebRequest.Create(_url), HttpWebRequest)
    ' A new connection per request makes the bind delegate run each time rather than reuse a
    ' socket bound earlier.
    request.KeepAlive = False
    ' Binds the client socket to the given address, port 0 letting the system choose, so the site
    ' sees that address as the caller.
    request.ServicePoint.BindIPEndPointDelegate = _
      Function(point, remote, retries) New IPEndPoint(bindTo, 0)
    Try
      Using response As WebResponse = request.GetResponse(), _
            reader As New IO.StreamReader(response.GetResponseStream())
        Return reader.ReadToEnd()
      End Using
    Finally
      ' The service point is shared by all requests to this URL, so the delegate is cleared
      ' afterwards.
      request.ServicePoint.BindIPEndPointDelegate = Nothing
    End Try
  End Function

  <Fact>
  Sub LoopbackCallerGetsHistory()
    Dim page As String = GetPage(IPAddress.Loopback)

    Assert.Contains("<style", page)
    Assert.Contains("<h1>Process History</h1>", page)
    Assert.Contains("<td>Process ID</td><td>Status</td><td>Start</td><td>Age</td><td>Peak Memory (MB)</td><td>Requests</td><td>Reason</td>", page)
    Dim row As Match = Regex.Match(page, "<td>\d+</td><td>Alive</td><td>[^<]+</td><td>[\d:]+</td><td>\d+ MB</td><td>([\d,]+)</td><td>None</td>")
    Assert.True(row.Success, page)
    ' Thousands separators are stripped before parsing the request count, which must be at least
    ' one.
    Assert.True(Integer.Parse(row.Groups(1).Value.Replace(",", "")) >= 1, page)
    For Each label As String In New String() {"Total", "Average", "Maximum"}
      Assert.Contains("<td colspan=""3"">" & label & "</td>", page)
    Next
  End Sub

  <Fact>
  Sub ConcurrentCallersEachGetOneWholePage()
    ' Raises the per-host connection limit so all ten parallel requests can be open at once.
    ServicePointManager.FindServicePoint(New Uri(_url)).ConnectionLimit = 10
    Dim pages As String() = Enumerable.Range(0, 10).AsParallel().WithDegreeOfParallelism(10) _
      .Select(Function(i) GetPage(IPAddress.Loopback)).ToArray()

    For Each page As String In pages
      Assert.Single(Regex.Matches(page, "<html>"))
      Assert.EndsWith("</html>", page.TrimEnd())
    Next
  End Sub

  <Fact>
  Sub OtherCallerIsRefused()
    Dim page As String = GetPage(IPAddress.Parse("127.0.0.2"))

    Assert.Contains("Process history is not available from your IP address.", page)
    Assert.DoesNotContain("Process ID", page)
  End Sub

End Class
