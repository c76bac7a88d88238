''' <summary>
''' Application events: the lists of active users and their last-active times that
''' Common.QuerySessionStatus fills and the Active Users screen reads.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Application("ActiveUsers") = New List(Of String)
        Application("LastActiveSessionTime") = New List(Of String)
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        Dim userID As String = Session("UserID")
        Application.Lock()
        Try
            CType(Application("ActiveUsers"), List(Of String)).Remove(userID)
            CType(Application("LastActiveSessionTime"), List(Of String)).RemoveAll(Function(entry) entry.Split("¿"c)(0) = userID)
        Finally
            Application.UnLock()
        End Try
    End Sub

End Class
