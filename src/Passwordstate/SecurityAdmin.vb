Imports System.Data.SqlClient
Imports System.Web

Namespace Passwordstate

    ''' <summary>
    ''' Security administrators' roles, one row a user and role in [SecurityAdministrators].
    ''' </summary>
    Public Class SecurityAdmin

        ''' <summary>
        ''' True when the session's user holds the security-administrator role roleName.
        ''' </summary>
        Public Shared Function QueryIfSecurityAdminRole(ByVal roleName As String) As Boolean
            Return HoldsRole(HttpContext.Current.Session("UserID"), roleName)
        End Function

        ' With roleName Nothing, True when the user holds any security-administrator role.
        Friend Shared Function HoldsRole(ByVal userID As String, ByVal roleName As String) As Boolean
            Using connection As New SqlConnection(ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                Using command As New SqlCommand("SELECT COUNT(*) FROM [SecurityAdministrators] WHERE (UserID = @UserID) AND (@Role IS NULL OR Role = @Role)", connection)
                    command.Parameters.AddWithValue("@UserID", userID)
                    command.Parameters.AddWithValue("@Role", If(CObj(roleName), DBNull.Value))
                    connection.Open()
                    Return command.ExecuteScalar() > 0
                End Using
            End Using
        End Function

    End Class

End Namespace
