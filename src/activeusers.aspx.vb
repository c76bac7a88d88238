' Shows administrators two grids that refresh themselves: the users currently listed as active in
' application state, with their last activity time, and the latest audit records. On the first
' request Page_Load checks the session, injects the page styling and redirects anyone who is not
' an administrator. Each grid loads its data in its own NeedDataSource handler. On each timer tick
' Timer1_Tick calls Rebind on both grids, which makes those handlers run again. The active-user
' data comes from two application-wide lists, and each last-activity entry is a user ID and a time
' joined by a separator character.
Imports System.Diagnostics
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Threading
Imports Passwordstate

Public Class admin_activeusers
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These controls are declared in the page markup, and WithEvents lets the Handles clauses
    ''' below attach to their events.
    ''' </summary>
    Protected WithEvents litHead As System.Web.UI.WebControls.Literal
    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents Timer1 As System.Web.UI.Timer
    Protected WithEvents RadScriptManager1 As Telerik.Web.UI.RadScriptManager
    Protected WithEvents RadFilter1 As Telerik.Web.UI.RadFilter
    Protected WithEvents RadAjaxManager1 As Telerik.Web.UI.RadAjaxManager
    Protected WithEvents Image6 As System.Web.UI.WebControls.Image
    Protected WithEvents Image1 As System.Web.UI.WebControls.Image
    Protected WithEvents timerLabel1 As System.Web.UI.WebControls.Label
    Protected WithEvents RadGrid1 As Telerik.Web.UI.RadGrid
    Protected WithEvents ReturnButton As System.Web.UI.WebControls.LinkButton
    Protected WithEvents ActiveUsers_Div As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Image7 As System.Web.UI.WebControls.Image
    Protected WithEvents Image2 As System.Web.UI.WebControls.Image
    Protected WithEvents timerLabel2 As System.Web.UI.WebControls.Label
    Protected WithEvents RadGrid2 As Telerik.Web.UI.RadGrid
    Protected WithEvents RecentAuditEvents_Div As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents MainPanel As Telerik.Web.UI.RadAjaxPanel
    Protected WithEvents outerPageContainer As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Postbacks from the timer or from AJAX skip these steps, so the session check and the
        ' redirect run only on the first request.
        If Not Page.IsPostBack Then
            Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)

            litHead.Text = Environment.NewLine + Common.ReturnCSSStyling()

            If Session("UserIsAdministrator") = False Then
                ' Passing True ends the response, so no further page processing runs for a
                ' non-administrator.
                Response.Redirect("/error/nonsecurityadmin.aspx", True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds one query that joins, with UNION, a SELECT for each active user who has a recorded
    ''' time. Each SELECT returns the name and email from the database plus the time passed in as a
    ''' parameter. The rows are then copied into a table whose LastActive column is typed as
    ''' DateTime.
    ''' </summary>
    Protected Sub RadGrid1_NeedDataSource(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles RadGrid1.NeedDataSource

        Dim SQLStatement As String = ""
        Dim count As Integer = 0
        Dim LastAccess As String = ""
        Dim sqlParameters As New List(Of Object)

        Dim dtActiveSessions As New DataTable

        dtActiveSessions.Columns.Add("UserID")
        dtActiveSessions.Columns.Add("UsersName")
        dtActiveSessions.Columns.Add("EmailAddress")
        ' The DateTime type lets the DataFormatString set at the end of this handler format the
        ' value as a date.
        dtActiveSessions.Columns.Add("LastActive").DataType = GetType(DateTime)

        Dim activeUsers As List(Of String)
        activeUsers = Application("ActiveUsers")

        Const SplitChar As Char = "¿"c

        For Each item As Object In activeUsers

            Dim lastActiveTimes As List(Of String)
            ' Entries have the form "userID¿time", so Splitter(0) is the user ID and Splitter(1)
            ' is the time.
            lastActiveTimes = Application("LastActiveSessionTime")

            ' Every entry is scanned and the last match wins. For example, with entries "5¿t1" and
            ' "5¿t2", user "5" ends up with t2.
            For Each ItemLastAccess As Object In lastActiveTimes
                Dim Splitter() As String = ItemLastAccess.ToString.Split(SplitChar)

                If Splitter(0) = item Then
                    LastAccess = Splitter(1)
                End If
            Next

            ' Users with no matching entry get no SELECT and so do not appear in the grid.
            If LastAccess <> "" Then
                SQLStatement &= "SELECT UserID, COALESCE(FirstName, '') + ' ' + COALESCE(Surname, '') As UsersName, EmailAddress, ? As LastActive , ? As LastActiveSort "
                SQLStatement &= "FROM [UserAccounts] "
                SQLStatement += "WHERE (UserID = ?) "
                SQLStatement &= "UNION "
                ' OleDb placeholders are positional, so each block adds exactly three values in
                ' placeholder order: the time, the sort value, then the user ID. Two qualifying
                ' users give six values for six "?" marks.
                sqlParameters.Add(LastAccess)
                sqlParameters.Add(String.Format("{0:u}", LastAccess))
                sqlParameters.Add(item)
                count = count + 1
            End If

            ' Resetting here stops one user's time from carrying over to the next user, who may
            ' have no entry.
            LastAccess = ""
        Next

        ' When no user qualifies, the query is skipped and the grid binds to the empty table.
        If count > 0 Then
            ' The SQL Native Client provider is put in front of the configured connection string
            ' so that OleDb can use it.
            Using myACN As New System.Data.OleDb.OleDbConnection("Provider=SQLNCLI11;" & ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                myACN.Open()

                ' Removes the trailing "UNION " (6 characters). For example, "...WHERE (UserID = ?) UNION
                ' " becomes "...WHERE (UserID = ?) ". This needs count >= 1, hence the If above: with an
                ' empty statement, Substring(0, -6) would throw ArgumentOutOfRangeException.
                SQLStatement = SQLStatement.Substring(0, SQLStatement.Length - 6) ' chop off the last Union statement that gets added
                ' In a UNION the ORDER BY applies to the whole combined result, so the newest
                ' activity across all users comes first.
                SQLStatement &= "ORDER BY LastActiveSort DESC"

                Using myCMD As New System.Data.OleDb.OleDbCommand(SQLStatement, myACN)
                    For Each sqlParameter As Object In sqlParameters
                        myCMD.Parameters.AddWithValue("?", sqlParameter)
                    Next
                    Using sdr As OleDb.OleDbDataReader = myCMD.ExecuteReader

                        If sdr.HasRows Then
                            Do While sdr.Read()
                                ' LastActive holds the parameter value that was sent in, and the
                                ' typed column converts it to DateTime when the row is added.
                                dtActiveSessions.Rows.Add(sdr("UserID"), sdr("UsersName"), sdr("EmailAddress"), sdr("LastActive"))
                            Loop
                        End If

                    End Using
                End Using
            End Using
        End If

        RadGrid1.DataSource = dtActiveSessions

        ' Change the LastActive column datetime format
        Dim LastActiveColumn As Telerik.Web.UI.GridBoundColumn = CType(RadGrid1.Columns.FindByUniqueName("LastActive"), Telerik.Web.UI.GridBoundColumn)
        ' The user's own culture is used if it is set, otherwise the session's culture. For en-US
        ' the result is "{0:M/d/yyyy h:mm:ss tt}".
        If Session("UserCultureInfo").ToString <> "" Then
            Dim culture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(Session("UserCultureInfo").ToString, False)
            Dim format As Globalization.DateTimeFormatInfo = culture.DateTimeFormat
            LastActiveColumn.DataFormatString = "{0:" & format.ShortDatePattern & " " & format.LongTimePattern & "}"
        Else
            Dim culture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(Session("CultureInfo").ToString, False)
            Dim format As Globalization.DateTimeFormatInfo = culture.DateTimeFormat
            LastActiveColumn.DataFormatString = "{0:" & format.ShortDatePattern & " " & format.LongTimePattern & "}"
        End If

    End Sub

    Protected Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Rebinding clears the grid's data and raises NeedDataSource again, so both lists are
        ' rebuilt on each tick.
        RadGrid1.Rebind()
        RadGrid2.Rebind()
    End Sub

    ''' <summary>
    ''' Holders of the "PS Auditing" security administrator role get the 100 newest audit rows.
    ''' Everyone else gets a query limited to AuditID 0, which keeps the same columns for the grid.
    ''' Any exception is written to the session and the debug log, and in that case DataSource is
    ''' not assigned here.
    ''' </summary>
    Protected Sub RadGrid2_NeedDataSource(ByVal sender As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles RadGrid2.NeedDataSource

        Try
            Dim SQLStatement As String = ""
            ' A Nothing sort expression leaves the order to the SQL itself.
            Dim sqlArgs As System.Web.UI.DataSourceSelectArguments = New System.Web.UI.DataSourceSelectArguments(Nothing)
            Dim dvAuditing As DataView = Nothing
            Dim objTempTable As DataTable

            ' The SqlDataSource is created in code so the connection details are read from the web.config setting
            Dim objSqlDataSource As System.Web.UI.WebControls.SqlDataSource = New SqlDataSource
            objSqlDataSource.ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString

            Dim objDataRow As DataRowView

            ' Determine if the user is a SecurityAdministrator, and if so, then return the recent audit events
            If SecurityAdmin.QueryIfSecurityAdminRole("PS Auditing") Then

                SQLStatement = "SELECT TOP(100) * "
                SQLStatement &= "FROM [Auditing] "
                SQLStatement &= "ORDER BY AuditDate DESC"

                objSqlDataSource.SelectCommand = SQLStatement

                ' In its default DataSet mode, SqlDataSource.Select returns a DataView, which is
                ' what lets this assignment work.
                dvAuditing = objSqlDataSource.Select(sqlArgs)

                objTempTable = New DataTable
                objTempTable.Columns.Add("AuditID").DataType = GetType(Int32)
                objTempTable.Columns.Add("AuditDate").DataType = GetType(DateTime)
                objTempTable.Columns.Add("UserID")
                objTempTable.Columns.Add("FirstName")
                objTempTable.Columns.Add("Surname")
                objTempTable.Columns.Add("Activity")
                objTempTable.Columns.Add("IPAddress")

                For Each objDataRow In dvAuditing
                    ' The text fields go through ToString, so database nulls become empty strings.
                    ' AuditID and AuditDate go into the typed columns.
                    objTempTable.Rows.Add(objDataRow("AuditID"), objDataRow("AuditDate"), objDataRow("UserID"), objDataRow("FirstName").ToString(), objDataRow("Surname").ToString(), objDataRow("Activity").ToString(), objDataRow("IPAddress").ToString())
                Next

            Else

                SQLStatement = "SELECT * "
                SQLStatement &= "FROM [Auditing] "
                SQLStatement &= "WHERE (AuditID = 0) "

                objSqlDataSource.SelectCommand = SQLStatement

                ' The rows are copied into the same column layout as the branch above, so the grid
                ' sees one schema whichever branch runs.
                dvAuditing = objSqlDataSource.Select(sqlArgs)

                objTempTable = New DataTable
                objTempTable.Columns.Add("AuditID").DataType = GetType(Int32)
                objTempTable.Columns.Add("AuditDate").DataType = GetType(DateTime)
                objTempTable.Columns.Add("UserID")
                objTempTable.Columns.Add("FirstName")
                objTempTable.Columns.Add("Surname")
                objTempTable.Columns.Add("Activity")
                objTempTable.Columns.Add("IPAddress")

                For Each objDataRow In dvAuditing
                    objTempTable.Rows.Add(objDataRow("AuditID"), objDataRow("AuditDate"), objDataRow("UserID"), objDataRow("FirstName").ToString(), objDataRow("Surname").ToString(), objDataRow("Activity").ToString(), objDataRow("IPAddress").ToString())
                Next

            End If

            RadGrid2.DataSource = objTempTable

            ' Both objects are disposed only when no exception occurs.
            objSqlDataSource.Dispose()
            dvAuditing.Dispose()

        Catch ex As Exception
            Session("ErrorCode") = ex.Message
            Session("stacktrace") = ex.StackTrace
            Common.AddDebugInfoData("General Error", "Error Code = " & ex.Message & ", StackTrace = " & ex.StackTrace, "Error")
        End Try

    End Sub

    Protected Sub ReturnButton_Click(sender As Object, e As EventArgs) Handles ReturnButton.Click
        ' Sends the user back to the admin home page.
        Response.Redirect("/admin/default.aspx")

    End Sub

End Class
