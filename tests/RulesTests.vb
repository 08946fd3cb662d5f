Imports System.Web
Imports System.Xml
Imports Xunit

' Job 3's configuration rules and job 1's footer, in the test process.
Public Class RulesTests

  ''' <summary>
  ''' Wraps the attribute text in a processView element and runs it through the section handler with
  ''' no parent or context, so only those attributes count.
  ''' </summary>
  Private Function Read(ByVal attributes As String) As ProcessViewerConfiguration
    Dim doc As New XmlDocument()
    doc.LoadXml("<processView " & attributes & " />")
    Return CType(New ProcessViewerSectionHandler().Create(Nothing, Nothing, doc.DocumentElement), _
                 ProcessViewerConfiguration)
  End Function

  <Fact>
  Sub FlagsAreOnForTrueOrYesOnly()
    Dim config As ProcessViewerConfiguration = Read("enabled=""true"" localOnly=""Yes"" requestLimit=""40""")
    Assert.True(config.Enabled)
    Assert.True(config.LocalOnly)

    ' A value of 1 leaves localOnly off, and enabled, left out, is off too.
    config = Read("localOnly=""1"" requestLimit=""40""")
    Assert.False(config.Enabled)
    Assert.False(config.LocalOnly)
  End Sub

  <Fact>
  Sub RequestLimitIsRequiredAndCapped()
    Assert.Equal(40, Read("requestLimit=""40""").RequestLimit)
    ' 250 comes back as 100, the cap; leaving requestLimit out throws FormatException.
    Assert.Equal(100, Read("requestLimit=""250""").RequestLimit)
    Assert.Throws(Of FormatException)(Function() Read("enabled=""true"""))
  End Sub

  <Fact>
  Sub PermittedHostsAreSplitOnCommaAndSpace()
    Dim config As ProcessViewerConfiguration = Read("requestLimit=""1"" permittedHosts=""127.0.0.3, 127.0.0.4""")
    ' Splitting on comma and on space separately leaves an empty entry between the two hosts.
    Assert.Equal(New String() {"127.0.0.3", "", "127.0.0.4"}, config.PermittedHosts)
  End Sub

  <Fact>
  Sub CollectionTotalsAveragesAndMaximums()
    Dim list As New ProcessInfoCollection()
    list.Add(New ProcessInfo(DateTime.Now, TimeSpan.FromSeconds(10), 1, 5, ProcessStatus.Alive, ProcessShutdownReason.None, 30))
    list.Add(New ProcessInfo(DateTime.Now, TimeSpan.FromSeconds(5), 2, 2, ProcessStatus.Alive, ProcessShutdownReason.None, 41))

    Assert.Equal(TimeSpan.FromSeconds(15), list.TotalAge)
    Assert.Equal(TimeSpan.FromSeconds(7.5), list.AverageAge)
    Assert.Equal(TimeSpan.FromSeconds(10), list.MaximumAge)
    Assert.Equal(71, list.TotalMemory)
    ' Memory 30 plus 41 over two processes is 35.5, expected as 35, so averages drop the fraction;
    ' requests 7 over 2 likewise give 3.
    Assert.Equal(35, list.AverageMemory)
    Assert.Equal(41, list.MaximumMemory)
    Assert.Equal(7, list.TotalRequests)
    Assert.Equal(3, list.AverageRequests)
    Assert.Equal(5, list.MaximumRequests)
  End Sub

  <Fact>
  Sub AgesKeepWholeDays()
    ' One day and two hours come out as 26 hours, so days fold into the hour field.
    Assert.Equal("26:03:04", New ProcessHandler().FormatAge(New TimeSpan(1, 2, 3, 4)))
  End Sub

End Class
