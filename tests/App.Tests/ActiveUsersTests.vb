Imports System.Globalization
Imports System.Net
Imports System.Data.SqlClient
Imports Xunit

''' <summary>
''' The Active Users screen's jobs, through the running site as its users reach it. Sample users: alice
''' (administrator with "PS Auditing", en-GB), bob (administrator without it, no culture), carol (no
''' role) and dave (no account).
''' </summary>
Public Class ActiveUsersTests
    Implements IClassFixture(Of SiteFixture)

    Private ReadOnly Site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.Site = site
    End Sub

    Private Function WebConfig() As XDocument
        Return XDocument.Load(IO.Path.Combine(Site.Root, "src", "web.config"))
    End Function

    ''' <summary>
    ''' Asserts a 302 and resolves the Location header against the page URL, so relative and
    ''' absolute redirect targets can both be compared by AbsolutePath; this only works because
    ''' Browser turns off automatic redirects.
    ''' </summary>
    Private Shared Function RedirectTarget(response As Http.HttpResponseMessage) As Uri
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Return New Uri(New Uri(SiteFixture.PageUrl), response.Headers.Location)
    End Function

    <Fact>
    Public Sub OpeningTheScreenChecksTheSessionAndTheRole()
        Dim alice As New Browser("alice")
        Assert.Equal(HttpStatusCode.OK, alice.Open().StatusCode)
        ' The CSSStyling value from web.config must appear inline in a style element inside head;
        ' Regex.Escape makes its characters match literally.
        Dim styling As String = WebConfig().Descendants("add").
            First(Function(setting) setting.@key = "CSSStyling").@value
        Assert.Matches("<head[^>]*>(?s:.)*<style type=""text/css"">" & Text.RegularExpressions.Regex.Escape(styling) & "</style>(?s:.)*</head>", alice.Html)

        ' carol has an account but no role, and dave has no account, so each is redirected to a
        ' different error screen.
        Assert.Equal("/error/nonsecurityadmin.aspx", RedirectTarget(New Browser("carol").Open()).AbsolutePath)
        Dim timedOut As Uri = RedirectTarget(New Browser("dave").Open())
        Assert.Equal("/error/sessiontimeout.aspx", timedOut.AbsolutePath)
        ' The timeout redirect carries this screen's path, percent-encoded, in its query; case is
        ' ignored because the hex digits of the encoding may be upper or lower case.
        Assert.Contains("page=%2fadmin%2factiveusers.aspx", timedOut.Query, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub ActiveUsersAreListedNewestFirstInTheViewersCulture()
        Dim alice As New Browser("alice")
        alice.Open()
        Dim aliceRow As String() = alice.GridRows("RadGrid1").First(Function(row) row(0) = "alice")
        Assert.Equal({"alice", "Alice Archer", "alice@example.com"}, aliceRow.Take(3))
        ' ParseExact throws unless alice's time is in day-first, 24-hour en-GB form, so the call
        ' itself is the check.
        DateTime.ParseExact(aliceRow(3), "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture)

        ' The grid shows times to the second, so waiting over a second makes bob's session
        ' strictly newer than alice's; otherwise the order and the comparison below could tie.
        Threading.Thread.Sleep(1100)
        Dim bob As New Browser("bob")
        bob.Open()
        Dim rows As List(Of String()) = bob.GridRows("RadGrid1")
        Assert.Equal({"bob", "Bob Baker", "bob@example.com"}, rows(0).Take(3))
        Assert.Equal("alice", rows(1)(0))
        ' bob has no culture of his own: the server's (web.config's en-US) is used.
        Dim bobTime As DateTime = DateTime.ParseExact(rows(0)(3), "M/d/yyyy h:mm:ss tt", New CultureInfo("en-US"))
        Assert.True(bobTime > DateTime.ParseExact(rows(1)(3), "M/d/yyyy h:mm:ss tt", New CultureInfo("en-US")))
    End Sub

    <Fact>
    Public Sub RecentAuditEventsNeedTheAuditingRole()
        Dim alice As New Browser("alice")
        alice.Open()
        Dim events As List(Of String()) = alice.GridRows("RadGrid2")
        ' Range(3, 10) yields 3 to 12, so the reversed sequence is "Audit event 12" down to "Audit
        ' event 03": ten events, newest first.
        Assert.Equal(Enumerable.Range(3, 10).Reverse().Select(Function(number) "Audit event " & number.ToString("00")), events.Select(Function(row) row(4)))
        ' Columns 1 to 3 of the newest event hold the first name, last name and address.
        Assert.Equal({"Alice", "Archer", "10.0.0.1"}, events(0).Skip(1).Take(3))
        Assert.DoesNotContain("You do not have the required permissions", alice.Html)

        Dim bob As New Browser("bob")
        bob.Open()
        ' Without the role, the grid renders one row whose only cell is the message.
        Assert.Equal({"You do not have the required permissions to view Auditing data."}, bob.GridRows("RadGrid2").Single())
    End Sub

    <Fact>
    Public Sub TimerPostBackRebindsBothGrids()
        Dim alice As New Browser("alice")
        alice.Open()
        Dim before As DateTime = alice.GridRows("RadGrid1").Max(Function(row) DateTime.ParseExact(row(3), "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture))

        Threading.Thread.Sleep(1100)
        ' A newer session now exists, but alice's page does not show it until the grids are bound
        ' again.
        Call New Browser("bob").Open()
        ' Posting back with Timer1 as the event target, using the hidden fields from alice's last
        ' page, acts as a timer tick; bob can appear at the top only if the grid is rebound.
        Assert.Equal(HttpStatusCode.OK, alice.PostBack("Timer1").StatusCode)
        Dim newest As String() = alice.GridRows("RadGrid1")(0)
        Assert.Equal("bob", newest(0))
        Assert.True(DateTime.ParseExact(newest(3), "dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) > before)
        Assert.Equal("Audit event 12", alice.GridRows("RadGrid2")(0)(4))
    End Sub

    <Fact>
    Public Sub ReturnPreviousScreenGoesToTheAdminHome()
        Dim alice As New Browser("alice")
        alice.Open()
        Assert.Equal("/admin/default.aspx", RedirectTarget(alice.PostBack("ReturnButton")).AbsolutePath)
    End Sub

    <Fact>
    Public Sub FailingAuditQueryIsLoggedAndLeavesTheGridEmpty()
        ' The log's current length is recorded, or 0 if there is no log yet, so only text written
        ' during this test is checked.
        Dim log As String = IO.Path.Combine(Site.Root, "src", "App_Data", "debug.log")
        Dim logLength As Long = If(IO.File.Exists(log), New IO.FileInfo(log).Length, 0)
        Dim connectionString As String = WebConfig().Descendants("connectionStrings").Elements("add").First().@connectionString
        Using connection As New SqlConnection(connectionString)
            connection.Open()
            ' Renaming the Auditing table makes the audit query fail while the site keeps
            ' answering.
            Dim rename As New SqlCommand("ALTER TABLE [Auditing] RENAME TO [AuditingRenamed]", connection)
            rename.ExecuteNonQuery()
            Try
                Dim alice As New Browser("alice")
                Assert.Equal(HttpStatusCode.OK, alice.Open().StatusCode)
                Assert.Equal({"You do not have the required permissions to view Auditing data."}, alice.GridRows("RadGrid2").Single())
            Finally
                ' The table is renamed back in Finally so that a failed assertion does not leave
                ' the shared database broken for the other tests.
                rename.CommandText = "ALTER TABLE [AuditingRenamed] RENAME TO [Auditing]"
                rename.ExecuteNonQuery()
            End Try
        End Using
        Dim written As String = IO.File.ReadAllText(log).Substring(logLength)
        Assert.Matches("Error General Error: Error Code = .*no such table: Auditing", written)
    End Sub
End Class
