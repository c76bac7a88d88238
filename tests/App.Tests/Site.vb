Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' Starts the site with ./start on its sample data, waits until it answers, and stops it by its
''' process id at the end.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Every Browser requests this single page on the loopback address.
    ''' </summary>
    Public Const PageUrl As String = "http://127.0.0.1:18080/admin/activeusers.aspx"
    ''' <summary>
    ''' The directory holding the start script; tests build paths to web.config and the log from it.
    ''' </summary>
    Public ReadOnly Root As String
    Private ReadOnly StartProcess As Process
    ''' <summary>
    ''' Collects lines from both output streams so that start-up failures can report them.
    ''' </summary>
    Private ReadOnly Output As New Text.StringBuilder()

    Public Sub New()
        Root = AppContext.BaseDirectory
        ' Walks up from the test binaries until a start script is found; TrimEnd is needed so
        ' GetDirectoryName moves to the parent, e.g. "/r/tests/bin/" becomes "/r/tests/bin", whose
        ' parent is "/r/tests".
        Do Until IO.File.Exists(IO.Path.Combine(Root, "start"))
            Root = IO.Path.GetDirectoryName(Root.TrimEnd("/"c))
        Loop
        Dim info As New ProcessStartInfo("bash", "start") With {.WorkingDirectory = Root, .RedirectStandardOutput = True, .RedirectStandardError = True}
        StartProcess = Process.Start(info)
        ' The handlers are attached before BeginOutputReadLine and BeginErrorReadLine, which are
        ' the calls that start raising these events.
        AddHandler StartProcess.OutputDataReceived, Sub(sender, e) SyncLockAppend(e.Data)
        AddHandler StartProcess.ErrorDataReceived, Sub(sender, e) SyncLockAppend(e.Data)
        StartProcess.BeginOutputReadLine()
        StartProcess.BeginErrorReadLine()

        ' The id with no account is sent to the session-timeout screen once the site and its database answer.
        Dim deadline As DateTime = DateTime.Now.AddMinutes(3)
        Do
            If StartProcess.HasExited Then Throw New Exception("./start ended: " & Output.ToString())
            Try
                ' A 302 for dave shows the site and its database answer; an HttpRequestException
                ' while nothing is listening is swallowed, and the check is retried each second
                ' until the three-minute deadline.
                If New Browser("dave").Open().StatusCode = HttpStatusCode.Found Then Exit Do
            Catch ex As HttpRequestException
            End Try
            If DateTime.Now > deadline Then Throw New TimeoutException("The site did not answer: " & Output.ToString())
            Threading.Thread.Sleep(1000)
        Loop
    End Sub

    ''' <summary>
    ''' The two stream handlers can run on different threads at once, so appends to the shared
    ''' builder are serialized.
    ''' </summary>
    Private Sub SyncLockAppend(line As String)
        SyncLock Output
            Output.AppendLine(line)
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends TERM to the script's process id and waits only for kill itself; if the script has
        ' not exited 30 seconds later, Kill(True) ends its whole process tree.
        Process.Start("kill", "-TERM " & StartProcess.Id).WaitForExit()
        If Not StartProcess.WaitForExit(30000) Then StartProcess.Kill(True)
    End Sub
End Class

''' <summary>
''' One signed-in user's browser: Basic credentials, the session cookie, and the form's hidden fields
''' of the last page for postbacks.
''' </summary>
Public Class Browser
    ''' <summary>
    ''' Each Browser has its own client and cookie container, so each holds a separate session.
    ''' </summary>
    Private ReadOnly Client As HttpClient
    Private HiddenFields As New Dictionary(Of String, String)
    Public Html As String

    Public Sub New(userID As String)
        Client = New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .CookieContainer = New CookieContainer()})
        ' Each password is derived from the user id: "bob" is sent as "bob:bob-password" in
        ' Base64.
        Client.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(userID & ":" & userID & "-password")))
    End Sub

    Public Function Open() As HttpResponseMessage
        Return Receive(Client.GetAsync(SiteFixture.PageUrl).GetAwaiter().GetResult())
    End Function

    Public Function PostBack(eventTarget As String) As HttpResponseMessage
        ' The fields are copied so the stored ones are not altered; __EVENTTARGET names the
        ' control whose event the page should run.
        Dim fields As New Dictionary(Of String, String)(HiddenFields)
        fields("__EVENTTARGET") = eventTarget
        fields("__EVENTARGUMENT") = ""
        Return Receive(Client.PostAsync(SiteFixture.PageUrl, New FormUrlEncodedContent(fields)).GetAwaiter().GetResult())
    End Function

    Private Function Receive(response As HttpResponseMessage) As HttpResponseMessage
        Html = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        ' Only hidden inputs with attributes in the order type, name, id, value are matched;
        ' values are HTML-decoded so they post back as rendered, and a repeated name makes
        ' ToDictionary throw.
        HiddenFields = Regex.Matches(Html, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]+"" value=""([^""]*)""").
            ToDictionary(Function(match) match.Groups(1).Value, Function(match) WebUtility.HtmlDecode(match.Groups(2).Value))
        Return response
    End Function

    ' The text of each cell of each row that the grid renders.
    Public Function GridRows(gridID As String) As List(Of String())
        ' The lazy match takes the first tbody after the grid's div; if none is found, the body is
        ' empty and the list has no rows.
        Dim body As String = Regex.Match(Html, "<div id=""" & gridID & """.*?<tbody>(.*?)</tbody>", RegexOptions.Singleline).Groups(1).Value
        ' Only rows written exactly as "<tr>" are matched; each cell's inner tags are removed,
        ' entities decoded and whitespace trimmed.
        Return Regex.Matches(body, "<tr>(.*?)</tr>", RegexOptions.Singleline).
            Select(Function(row) Regex.Matches(row.Groups(1).Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline).
                Select(Function(cell) WebUtility.HtmlDecode(Regex.Replace(cell.Groups(1).Value, "<[^>]*>", "")).Trim()).ToArray()).ToList()
    End Function
End Class
