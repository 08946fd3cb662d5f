' Serves an HTML page listing the ASP.NET worker process history, built as a server-side Table and
' rendered straight into the response. The constructor loads the viewer settings once.
' ProcessRequest then checks the enabled flag and the client's address, and builds either a
' header, one row per process and summary rows, or a short refusal. AddProcesses fills a
' ProcessInfoCollection as it writes rows, and CreateFooter reads that collection's totals,
' averages and maxima, so the footer must be built after the process rows.
Option Strict On
Option Explicit On 


Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Reflection
Imports System.Text

Public Class ProcessHandler
  Implements IHttpHandler

  Private _context As HttpContext
  Private _trace As TraceContext
  Private _writer As HtmlTextWriter
  Private _list As ProcessInfoCollection
  Private _config As ProcessViewerConfiguration

  ''' <summary>
  ''' Reads the embedded resource named "stylesheet" anew on every access; its text is written
  ''' verbatim inside the head element, so it has to be markup that is valid there.
  ''' </summary>
  Private ReadOnly Property StyleSheet() As String
    Get
      Dim reader As New IO.StreamReader( _
        Assembly.GetExecutingAssembly.GetManifestResourceStream("stylesheet"))

      Return reader.ReadToEnd()
    End Get
  End Property

  Sub New()
    ' The cast expects the section's handler to return a ProcessViewerConfiguration, as
    ' ProcessViewerSectionHandler.Create does.
    _config = _
      CType(ConfigurationSettings.GetConfig("system.web/processView"), _
            ProcessViewerConfiguration)
  End Sub

  Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
    ' This is called to load the page.
    _context = context
    _trace = _context.Trace
    _writer = New HtmlTextWriter(context.Response.Output)

    _trace.Write("Information", "Start of ProcessRequest")
    _trace.Write("Information", String.Format("Configured as: enabled? {0}, localOnly? {1}, process count {2}, host count {3}", _config.Enabled, _config.LocalOnly, _config.RequestLimit, _config.PermittedHosts.Length))

    ' When disabled, nothing at all is written, so the response body stays empty.
    If _config.Enabled Then

      _writer.WriteLine("<html>")
      _writer.WriteLine("<head>")
      _writer.WriteLine(StyleSheet)
      _writer.WriteLine("</head>")
      _writer.WriteLine("<body>")
      _writer.WriteLine("<span class=""content"">")

      Dim table As New Table()
      With table
        .Width = Unit.Percentage(100)
        .CellPadding = 0
        .CellSpacing = 0
      End With

      ' The client address is the only gate; a refused client still gets the page shell, with the
      ' refusal table inside it.
      If PermittedHost(_context.Request.UserHostAddress) Then
        CreateHeader(table)

        AddProcesses(table)

        CreateFooter(table)
      Else
        CreateErrorReport(table)
      End If

      ' Rows are only collected up to here; the whole table is rendered in one pass.
      table.RenderControl(_writer)

      _writer.WriteLine("</span>" & vbCrLf & "</body>" & vbCrLf & "</html>")
      _trace.Write("Information", "End of ProcessRequest")
    End If

  End Sub

  ''' <summary>
  ''' False makes ASP.NET create a fresh handler for each request, so the per-request fields set in
  ''' ProcessRequest are never shared between requests.
  ''' </summary>
  Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
    Get
      Return False
    End Get
  End Property

  Private Sub CreateHeader(ByVal table As Table)
    Dim row As TableRow
    Dim cell As TableCell

    ' add the control title
    row = AddRow(table)
    ' The table has seven columns, matching the seven cells each process row writes: the title
    ' spans six and a blank header cell the seventh.
    With AddHeaderCell(row, "<h1>Process History</h1>")
      .HorizontalAlign = HorizontalAlign.Left
      .ColumnSpan = 6
    End With
    AddHeaderCell(row, "&nbsp")
    row = AddRow(table)
    cell = AddCell(row, "&nbsp")
    cell.ColumnSpan = 7

    ' add labels for the columns
    row = AddRow(table)
    row.CssClass = "subhead"
    AddCell(row, "Process ID")
    AddCell(row, "Status")
    AddCell(row, "Start")
    AddCell(row, "Age")
    AddCell(row, "Peak Memory (MB)")
    AddCell(row, "Requests")
    AddCell(row, "Reason")

    row = AddRow(table)
    row.CssClass = "alt"
    cell = AddCell(row, "&nbsp")
    cell.ColumnSpan = 7
  End Sub

  Private Sub AddProcesses(ByVal table As Table)
    Dim info As ProcessInfo()
    Dim proc As ProcessInfo
    Dim row As TableRow

    ' Asks the ASP.NET process model for at most RequestLimit history entries; a new collection is
    ' made on each call, so the footer figures cover exactly the rows shown.
    info = ProcessModelInfo.GetHistory(_config.RequestLimit)
    _list = New ProcessInfoCollection
    For Each proc In info
      row = AddRow(table)

      _list.Add(proc)

      AddCell(row, proc.ProcessID.ToString)
      AddCell(row, proc.Status.ToString)
      ' The "g" pattern gives the short date and short time in the current culture.
      AddCell(row, proc.StartTime.ToString("g"))
      AddCell(row, FormatAge(proc.Age))
      AddCell(row, proc.PeakMemoryUsed.ToString("N0") + " MB")
      AddCell(row, proc.RequestCount.ToString("N0"))
      AddCell(row, proc.ShutdownReason.ToString)
    Next
  End Sub

  Private Sub CreateFooter(ByVal table As Table)
    Dim row As TableRow
    Dim cell As TableCell

    ' add seperator
    row = AddRow(table)
    row.CssClass = "alt"
    cell = AddCell(row, "&nbsp")
    cell.ColumnSpan = 7

    ' add totals
    row = AddRow(table)
    ' The label spans three columns, so the four cells that follow line up under Age, Peak Memory,
    ' Requests and Reason; the memory and reason slots stay blank in the totals row.
    cell = AddCell(row, "Total")
    cell.ColumnSpan = 3
    AddCell(row, FormatAge(_list.TotalAge))
    AddCell(row, "&nbsp")
    AddCell(row, _list.TotalRequests.ToString("N0"))
    AddCell(row, "&nbsp")

    ' add averages
    row = AddRow(table)
    cell = AddCell(row, "Average")
    cell.ColumnSpan = 3
    AddCell(row, FormatAge(_list.AverageAge))
    AddCell(row, _list.AverageMemory.ToString("N0") + " MB")
    AddCell(row, _list.AverageRequests.ToString("N0"))
    AddCell(row, "&nbsp")

    ' add maximums
    row = AddRow(table)
    cell = AddCell(row, "Maximum")
    cell.ColumnSpan = 3
    AddCell(row, FormatAge(_list.MaximumAge))
    AddCell(row, _list.MaximumMemory.ToString("N0") + " MB")
    AddCell(row, _list.MaximumRequests.ToString("N0"))
    AddCell(row, "&nbsp")
  End Sub

  Public Sub CreateErrorReport(ByVal table As Table)
    Dim row As TableRow

    ' Create a report that retrieval of the reporting
    ' information is disabled for IP addresses not explicitly
    ' allowed.

    ' add the control title
    row = AddRow(table)
    AddHeaderCell(row, "<h1>Process History</h1>")

    ' Empty subhead rows act only as styled bands around the message row.
    row = AddRow(table)
    row.CssClass = "subhead"

    row = AddRow(table)
    AddCell(row, "Process history is not available from your IP address. <br />Please contact the administrator of this site if you believe you should not have received this error.")
    row = AddRow(table)
    row.CssClass = "subhead"
    
  End Sub

  Private Function AddRow(ByVal table As Table) As TableRow
    Dim row As New TableRow

    table.Rows.Add(row)

    Return row
  End Function

  Private Function AddHeaderCell(ByVal row As TableRow, _
                                 ByVal text As String) As TableHeaderCell
    Dim cell As New TableHeaderCell

    cell.Text = text
    row.Cells.Add(cell)

    Return cell
  End Function

  Private Function AddCell(ByVal row As TableRow, _
                           ByVal text As String) As TableCell
    Dim cell As New TableCell

    cell.Text = text
    row.Cells.Add(cell)

    Return cell
  End Function

  ''' <summary>
  ''' Minutes and seconds are zero-padded to two digits, while the hour field grows past two digits
  ''' for ages of 100 hours or more; fractions of a second are dropped.
  ''' </summary>
  Friend Function FormatAge(ByVal age As TimeSpan) As String
    Dim sb As New StringBuilder

    ' Days count as hours: an age of 1 day 2 h 3 min 4 s shows as 26:03:04.
    sb.AppendFormat("{0:00}:{1:00}:{2:00}", age.Days * 24 + age.Hours, age.Minutes, age.Seconds)

    Return sb.ToString
  End Function

  Private Function PermittedHost(ByVal host As String) As Boolean
    Dim permitted As Boolean = False
    Dim item As String

    ' With LocalOnly set, the permitted-host list is ignored; the client passes if it is the IPv4
    ' loopback address or equals the server's own LOCAL_ADDR, that is, the request comes from the
    ' server machine.
    If (_config.LocalOnly) Then
      ' look for server variables pointing to
      '  the loopback address

      If _
        ("127.0.0.1" = host) OrElse _
        (host = _context.Request.ServerVariables("LOCAL_ADDR")) _
        Then
        permitted = True
      End If

    Else
      ' look through the configuration data for a set
      ' of permitted host addresses
      For Each item In _config.PermittedHosts
        ' This is an exact string match with no trimming, so entries must be written exactly as
        ' the client address appears.
        If (host = item) Then
          permitted = True
        End If
      Next

    End If

    Return permitted
  End Function

End Class
