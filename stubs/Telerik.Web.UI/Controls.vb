' Stand-in for Telerik UI for ASP.NET AJAX (no registry here serves it): the page's script manager,
' panels, filter and AJAX manager. What only the real controls' browser side does is held and changes
' nothing; the timer's full postback refreshes the page.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web

    Public NotInheritable Class SkinRegistrar
        Public Shared Function GetWebResourceUrl(page As Page, type As Type, name As String) As String
            Return page.ClientScript.GetWebResourceUrl(type, name)
        End Function
    End Class

End Namespace

Namespace Telerik.Web.UI

    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    Public Class RadAjaxPanel
        Inherits Panel
    End Class

    Public Class RadCodeBlock
        Inherits Control
    End Class

    Public Class RadFilter
        Inherits Control
        Public Property FilterContainerID As String
    End Class

    Public Class RadAjaxManager
        Inherits WebControl
        Public ReadOnly Property AjaxSettings As New List(Of AjaxSetting)

        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

    Public Class AjaxSetting
        Public Property AjaxControlID As String
        Public ReadOnly Property UpdatedControls As New List(Of AjaxUpdatedControl)
    End Class

    Public Class AjaxUpdatedControl
        Public Property ControlID As String
    End Class

    Public Enum AnimationType
        OutQuint
    End Enum

    Public Class AnimationSettings
        Public Property Type As AnimationType
        Public Property Duration As Integer
    End Class

End Namespace
