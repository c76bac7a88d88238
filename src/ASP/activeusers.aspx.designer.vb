Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

Namespace ASP
    Public Class admin_activeusers_aspx
        Inherits Global.admin_activeusers
        Implements System.Web.SessionState.IRequiresSessionState

        Public Sub New()
            Me.AppRelativeVirtualPath = "~/admin/activeusers.aspx"
            Server.ScriptTimeout = 30000000
        End Sub

        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            BuildControlTree(Me)
            Request.ValidateInput()
        End Sub

        Public Overrides Function GetTypeHashCode() As Integer
            Return 2124359133
        End Function

        Private Sub BuildControlTree(ByVal pageControl As admin_activeusers_aspx)
            pageControl.ViewStateEncryptionMode = ViewStateEncryptionMode.Always
            InitializeCulture()
            Dim parser As IParserAccessor = pageControl
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
            parser.AddParsedSubObject(BuildHead1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
            parser.AddParsedSubObject(BuildForm1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "</body>" & vbCrLf & "</html>" & vbCrLf))
        End Sub

        Private Function BuildHead1() As HtmlHead
            Dim pageHead As New HtmlHead("head")
            Head1 = pageHead
            pageHead.ID = "Head1"
            Dim parser As IParserAccessor = pageHead
            parser.AddParsedSubObject(BuildStyleSheetLink("~/App_Themes/stylesheet-8000.css"))
            parser.AddParsedSubObject(BuildStyleSheetLink("~/App_Themes/Menu.Metro.css"))
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "    <script type=""text/javascript"" src=""/App_JScript/jquery-1.9.1.min.js""></script>" & vbCrLf &
                "    <script type=""text/javascript"" src=""/App_JScript/cs_library-8397.min.js""></script>" & vbCrLf &
                "    "))
            parser.AddParsedSubObject(New HtmlTitle())
            parser.AddParsedSubObject(BuildLitHead())
            parser.AddParsedSubObject(BuildCodeBlock())
            parser.AddParsedSubObject(New LiteralControl("   " & vbCrLf &
                "    <script type=""text/javascript"">" & vbCrLf &
                vbCrLf &
                "        function pageLoad() {" & vbCrLf &
                "            document.getElementById(""timerLabel1"").innerHTML = '10';" & vbCrLf &
                "            document.getElementById(""timerLabel2"").innerHTML = '10';" & vbCrLf &
                "        }" & vbCrLf &
                vbCrLf &
                "    function countdown() " & vbCrLf &
                "    {" & vbCrLf &
                "        seconds = document.getElementById(""timerLabel1"").innerHTML;" & vbCrLf &
                "        if (seconds > 0) " & vbCrLf &
                "        {" & vbCrLf &
                "            if (seconds > 1) {" & vbCrLf &
                "                document.getElementById(""timerLabel1"").innerHTML = pad(seconds - 1, 2, 0);" & vbCrLf &
                "                document.getElementById(""timerLabel2"").innerHTML = pad(seconds - 1, 2, 0);" & vbCrLf &
                "            }" & vbCrLf &
                "               " & vbCrLf &
                "            setTimeout(""countdown()"", 1000);" & vbCrLf &
                "        }" & vbCrLf &
                "    }" & vbCrLf &
                vbCrLf &
                "    function pad(n, width, z) {" & vbCrLf &
                "        z = z || '0';" & vbCrLf &
                "        n = n + '';" & vbCrLf &
                "        return n.length >= width ? n : new Array(width - n.length + 1).join(z) + n;" & vbCrLf &
                "    }" & vbCrLf &
                vbCrLf &
                "    setTimeout(""countdown()"", 1000);" & vbCrLf &
                "    </script>" & vbCrLf))
            Return pageHead
        End Function

        Private Function BuildStyleSheetLink(ByVal href As String) As HtmlLink
            Dim link As New HtmlLink()
            link.Href = href
            CType(link, IAttributeAccessor).SetAttribute("rel", "stylesheet")
            CType(link, IAttributeAccessor).SetAttribute("type", "text/css")
            Return link
        End Function

        Private Function BuildLitHead() As Literal
            Dim headLiteral As New Literal()
            litHead = headLiteral
            headLiteral.ID = "litHead"
            Return headLiteral
        End Function

        Private Function BuildCodeBlock() As RadCodeBlock
            Dim codeBlock As New RadCodeBlock()
            codeBlock.SetRenderMethodDelegate(New RenderMethod(AddressOf RenderCodeBlock))
            Return codeBlock
        End Function

        Private Sub RenderCodeBlock(ByVal writer As HtmlTextWriter, ByVal parameterContainer As Control)
            writer.Write(vbCrLf & "        ")
            writer.Write(Telerik.Web.SkinRegistrar.GetWebResourceUrl(Me.Page, GetType(RadGrid), "Telerik.Web.UI.Skins.Metro.Common.radActionsSprite.png"))
            writer.Write(vbCrLf & "    ")
        End Sub

        Private Function BuildForm1() As HtmlForm
            Dim pageForm As New HtmlForm()
            form1 = pageForm
            pageForm.ID = "form1"
            Dim parser As IParserAccessor = pageForm
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "   "))
            parser.AddParsedSubObject(BuildTimer1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            parser.AddParsedSubObject(BuildRadScriptManager1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            parser.AddParsedSubObject(BuildRadFilter1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            parser.AddParsedSubObject(BuildRadAjaxManager1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            parser.AddParsedSubObject(BuildOuterPageContainer())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "    "))
            Return pageForm
        End Function

        Private Function BuildTimer1() As System.Web.UI.Timer
            Dim refreshTimer As New System.Web.UI.Timer()
            Timer1 = refreshTimer
            refreshTimer.ID = "Timer1"
            refreshTimer.Interval = 11000
            refreshTimer.Enabled = True
            Return refreshTimer
        End Function

        Private Function BuildRadScriptManager1() As RadScriptManager
            Dim scriptManager As New RadScriptManager()
            RadScriptManager1 = scriptManager
            scriptManager.ID = "RadScriptManager1"
            scriptManager.AsyncPostBackTimeout = 3600
            Return scriptManager
        End Function

        Private Function BuildRadFilter1() As RadFilter
            Dim gridFilter As New RadFilter()
            RadFilter1 = gridFilter
            gridFilter.ApplyStyleSheetSkin(Me)
            gridFilter.ID = "RadFilter1"
            gridFilter.FilterContainerID = "RadGrid1"
            gridFilter.Visible = False
            Return gridFilter
        End Function

        Private Function BuildRadAjaxManager1() As RadAjaxManager
            Dim ajaxManager As New RadAjaxManager()
            RadAjaxManager1 = ajaxManager
            ajaxManager.ApplyStyleSheetSkin(Me)
            ajaxManager.ID = "RadAjaxManager1"
            CType(ajaxManager, IAttributeAccessor).SetAttribute("AsyncPostBackTimeout", "3600")

            Dim timerSetting As New AjaxSetting()
            timerSetting.AjaxControlID = "Timer1"
            Dim activeUsersUpdate As New AjaxUpdatedControl()
            activeUsersUpdate.ControlID = "RadGrid1"
            timerSetting.UpdatedControls.Add(activeUsersUpdate)
            Dim auditEventsUpdate As New AjaxUpdatedControl()
            auditEventsUpdate.ControlID = "RadGrid2"
            timerSetting.UpdatedControls.Add(auditEventsUpdate)
            ajaxManager.AjaxSettings.Add(timerSetting)
            Return ajaxManager
        End Function

        Private Function BuildOuterPageContainer() As HtmlGenericControl
            Dim container As New HtmlGenericControl("div")
            outerPageContainer = container
            container.ID = "outerPageContainer"
            CType(container, IAttributeAccessor).SetAttribute("class", "outerPageContainer")
            CType(container, IAttributeAccessor).SetAttribute("style", "width: 100%; height: 100%;")
            Dim parser As IParserAccessor = container
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "        "))
            parser.AddParsedSubObject(BuildMainPanel())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & "     "))
            Return container
        End Function

        Private Function BuildMainPanel() As RadAjaxPanel
            Dim panel As New RadAjaxPanel()
            MainPanel = panel
            panel.ApplyStyleSheetSkin(Me)
            panel.ID = "MainPanel"
            panel.Width = New Unit(100, UnitType.Percentage)
            panel.Height = New Unit(100, UnitType.Percentage)
            panel.CssClass = "mainPanel"
            Dim parser As IParserAccessor = panel
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "        <div id=""innerPageContainer"" class=""innerPageContainer"" style=""overflow: hidden auto;"">" & vbCrLf &
                "            <div id=""paddingContainer"" class=""paddingContainer"">" & vbCrLf &
                "            "))
            parser.AddParsedSubObject(BuildActiveUsersDiv())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf & vbCrLf & "            "))
            parser.AddParsedSubObject(BuildRecentAuditEventsDiv())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "            </div>" & vbCrLf &
                "            </div>" & vbCrLf &
                "        "))
            Return panel
        End Function

        Private Function BuildActiveUsersDiv() As HtmlGenericControl
            Dim section As New HtmlGenericControl("div")
            ActiveUsers_Div = section
            section.ID = "ActiveUsers_Div"
            CType(section, IAttributeAccessor).SetAttribute("style", "float: left; width: 49%;")
            Dim parser As IParserAccessor = section
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                " & vbCrLf &
                "                <table border=""0"" cellpadding=""0"" cellspacing=""0"" style=""width: 100%;"">" & vbCrLf &
                "                <tr>" & vbCrLf &
                "                    <td>" & vbCrLf &
                "                        <div class=""homePageTitle"" style=""float: left;"">"))
            parser.AddParsedSubObject(BuildImage6())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                            &nbsp;&nbsp;Active Users&nbsp;" & vbCrLf &
                "                            </div>" & vbCrLf &
                "                    </td>" & vbCrLf &
                "                    <td style=""width: 120px; text-align: right; padding-right: 10px;"">" & vbCrLf &
                "                        "))
            parser.AddParsedSubObject(BuildImage1())
            parser.AddParsedSubObject(New LiteralControl("&nbsp;Refreshing in "))
            parser.AddParsedSubObject(BuildTimerLabel1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                    </td>" & vbCrLf &
                "                </tr>" & vbCrLf &
                "                </table>" & vbCrLf &
                vbCrLf &
                "                "))
            parser.AddParsedSubObject(BuildRadGrid1())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                <div style=""margin-top: 8px;"">" & vbCrLf &
                "                    "))
            parser.AddParsedSubObject(BuildReturnButton())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                </div>" & vbCrLf &
                "            "))
            Return section
        End Function

        Private Function BuildImage6() As System.Web.UI.WebControls.Image
            Dim titleImage As New System.Web.UI.WebControls.Image()
            Image6 = titleImage
            titleImage.ApplyStyleSheetSkin(Me)
            titleImage.ID = "Image6"
            titleImage.ImageUrl = "~/images/black-preferences-16.png"
            titleImage.ImageAlign = ImageAlign.Baseline
            Return titleImage
        End Function

        Private Function BuildImage1() As System.Web.UI.WebControls.Image
            Dim clockImage As New System.Web.UI.WebControls.Image()
            Image1 = clockImage
            clockImage.ApplyStyleSheetSkin(Me)
            clockImage.ID = "Image1"
            clockImage.ImageUrl = "~/images/black-clock-16.png"
            clockImage.ImageAlign = ImageAlign.Baseline
            clockImage.Width = New Unit(13, UnitType.Pixel)
            clockImage.Height = New Unit(13, UnitType.Pixel)
            Return clockImage
        End Function

        Private Function BuildTimerLabel1() As Label
            Dim countdownLabel As New Label()
            timerLabel1 = countdownLabel
            countdownLabel.ApplyStyleSheetSkin(Me)
            countdownLabel.ID = "timerLabel1"
            CType(countdownLabel, IParserAccessor).AddParsedSubObject(New LiteralControl("10"))
            Return countdownLabel
        End Function

        Private Function BuildRadGrid1() As RadGrid
            Dim grid As New RadGrid()
            RadGrid1 = grid
            grid.ApplyStyleSheetSkin(Me)
            grid.ID = "RadGrid1"
            grid.AllowPaging = True
            grid.AllowSorting = True
            grid.Skin = "Metro"
            grid.AutoGenerateColumns = False
            CType(grid, IAttributeAccessor).SetAttribute("AllowColumnResize", "True")
            grid.EnableLinqExpressions = False
            grid.PageSize = 10
            grid.ShowStatusBar = True
            grid.PagerStyle.Mode = GridPagerMode.NextPrev
            grid.Width = New Unit(99, UnitType.Percentage)
            BuildActiveUsersTableView(grid.MasterTableView)

            grid.GroupingSettings.CaseSensitive = False

            grid.ClientSettings.AllowColumnsReorder = False
            grid.ClientSettings.EnableRowHoverStyle = True
            grid.ClientSettings.Selecting.AllowRowSelect = False
            ApplyResizing(grid.ClientSettings.Resizing)

            grid.FilterMenu.Skin = "Metro"
            grid.FilterMenu.EnableTheming = True
            grid.FilterMenu.CollapseAnimation.Type = AnimationType.OutQuint
            grid.FilterMenu.CollapseAnimation.Duration = 300
            Return grid
        End Function

        Private Sub ApplyResizing(ByVal resizing As GridResizing)
            resizing.AllowResizeToFit = True
            resizing.AllowColumnResize = True
            resizing.AllowRowResize = False
            resizing.ResizeGridOnColumnResize = False
            resizing.ClipCellContentOnResize = False
            resizing.EnableRealTimeResize = False
        End Sub

        Private Sub BuildActiveUsersTableView(ByVal tableView As GridTableView)
            tableView.NoRecordsTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildActiveUsersNoRecordsTemplate))
            tableView.DataKeyNames = New String() {"UserID"}
            tableView.ClientDataKeyNames = New String() {"UserID"}
            tableView.Columns.Add(BuildUserIdColumn())
            tableView.Columns.Add(BuildUsersNameColumn())
            tableView.Columns.Add(BuildEmailAddressColumn())
            tableView.Columns.Add(BuildLastActiveColumn())
        End Sub

        Private Sub BuildActiveUsersNoRecordsTemplate(ByVal container As Control)
            Dim noRecordsText As New LiteralControl(vbCrLf & "                        <div>No Active Users Found.</div>" & vbCrLf & "                    ")
            noRecordsText.TemplateControl = Me
            CType(container, IParserAccessor).AddParsedSubObject(noRecordsText)
        End Sub

        Private Function BuildUserIdColumn() As GridTemplateColumn
            Dim column As New GridTemplateColumn()
            column.ItemTemplate = New CompiledBindableTemplateBuilder(New BuildTemplateMethod(AddressOf BuildUserIdTemplate), Nothing)
            column.UniqueName = "UserID"
            column.DataField = "UserID"
            column.SortExpression = "UserID"
            column.HeaderText = "UserID"
            column.HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            column.ItemStyle.HorizontalAlign = HorizontalAlign.Left
            column.AutoPostBackOnFilter = True
            column.CurrentFilterFunction = GridKnownFunction.Contains
            Return column
        End Function

        Private Sub BuildUserIdTemplate(ByVal container As Control)
            Dim boundLiteral As New DataBoundLiteralControl(2, 1)
            boundLiteral.TemplateControl = Me
            boundLiteral.SetStaticString(0, vbCrLf & "                             ")
            boundLiteral.SetStaticString(1, vbCrLf & "                            ")
            AddHandler boundLiteral.DataBinding, AddressOf BindUserId
            CType(container, IParserAccessor).AddParsedSubObject(boundLiteral)
        End Sub

        Public Sub BindUserId(ByVal sender As Object, ByVal e As EventArgs)
            Dim boundLiteral As DataBoundLiteralControl = CType(sender, DataBoundLiteralControl)
            boundLiteral.SetDataBoundString(0, Convert.ToString(HttpUtility.HtmlEncode(Me.Eval("UserID").ToString()), CultureInfo.CurrentCulture))
        End Sub

        Private Function BuildUsersNameColumn() As GridTemplateColumn
            Dim column As New GridTemplateColumn()
            column.ItemTemplate = New CompiledBindableTemplateBuilder(New BuildTemplateMethod(AddressOf BuildUsersNameTemplate), Nothing)
            column.UniqueName = "UsersName"
            column.DataField = "UsersName"
            column.SortExpression = "UsersName"
            column.HeaderText = "User Name"
            column.HeaderStyle.HorizontalAlign = HorizontalAlign.Left
            column.ItemStyle.HorizontalAlign = HorizontalAlign.Left
            column.AutoPostBackOnFilter = True
            column.CurrentFilterFunction = GridKnownFunction.Contains
            Return column
        End Function

        Private Sub BuildUsersNameTemplate(ByVal container As Control)
            Dim parser As IParserAccessor = container

            Dim leadingText As New LiteralControl(vbCrLf & "                                 ")
            leadingText.TemplateControl = Me
            parser.AddParsedSubObject(leadingText)

            Dim userImage As New System.Web.UI.WebControls.Image()
            userImage.TemplateControl = Me
            userImage.ApplyStyleSheetSkin(Me)
            userImage.ID = "UserImage"
            userImage.BorderWidth = New Unit(0, UnitType.Pixel)
            userImage.ImageUrl = "~/images/useraccount.png"
            CType(userImage, IAttributeAccessor).SetAttribute("Style", "vertical-align: middle; width: 12px; height: 12px;")
            parser.AddParsedSubObject(userImage)

            Dim boundLiteral As New DataBoundLiteralControl(2, 1)
            boundLiteral.TemplateControl = Me
            boundLiteral.SetStaticString(0, vbCrLf & "                                 ")
            boundLiteral.SetStaticString(1, vbCrLf & "                            ")
            AddHandler boundLiteral.DataBinding, AddressOf BindUsersName
            parser.AddParsedSubObject(boundLiteral)
        End Sub

        Public Sub BindUsersName(ByVal sender As Object, ByVal e As EventArgs)
            Dim boundLiteral As DataBoundLiteralControl = CType(sender, DataBoundLiteralControl)
            Dim gridContainer As GridItem = CType(boundLiteral.BindingContainer, GridItem)
            boundLiteral.SetDataBoundString(0, Convert.ToString(IIf(HttpUtility.HtmlEncode(DataBinder.Eval(gridContainer.DataItem, "UsersName").ToString()) = "", "&nbsp;", HttpUtility.HtmlEncode(Me.Eval("UsersName").ToString())), CultureInfo.CurrentCulture))
        End Sub

        Private Function BuildEmailAddressColumn() As GridTemplateColumn
            Dim column As New GridTemplateColumn()
            column.ItemTemplate = New CompiledBindableTemplateBuilder(New BuildTemplateMethod(AddressOf BuildEmailAddressTemplate), Nothing)
            column.UniqueName = "EmailAddress"
            column.DataField = "EmailAddress"
            column.SortExpression = "EmailAddress"
            column.HeaderText = "Email Addess"
            column.DataType = GetType(String)
            column.AutoPostBackOnFilter = True
            column.CurrentFilterFunction = GridKnownFunction.Contains
            Return column
        End Function

        Private Sub BuildEmailAddressTemplate(ByVal container As Control)
            Dim boundLiteral As New DataBoundLiteralControl(3, 2)
            boundLiteral.TemplateControl = Me
            boundLiteral.SetStaticString(0, vbCrLf & "                             <a href=""mailto:")
            boundLiteral.SetStaticString(1, ";"" onmouseover=""status=''; return true;"" class=""GridHyperlink"" >")
            boundLiteral.SetStaticString(2, "</a>" & vbCrLf & "                            ")
            AddHandler boundLiteral.DataBinding, AddressOf BindEmailAddress
            CType(container, IParserAccessor).AddParsedSubObject(boundLiteral)
        End Sub

        Public Sub BindEmailAddress(ByVal sender As Object, ByVal e As EventArgs)
            Dim boundLiteral As DataBoundLiteralControl = CType(sender, DataBoundLiteralControl)
            boundLiteral.SetDataBoundString(0, Convert.ToString(HttpUtility.HtmlEncode(Me.Eval("EmailAddress").ToString()), CultureInfo.CurrentCulture))
            boundLiteral.SetDataBoundString(1, Convert.ToString(HttpUtility.HtmlEncode(Me.Eval("EmailAddress").ToString()), CultureInfo.CurrentCulture))
        End Sub

        Private Function BuildLastActiveColumn() As GridDateTimeColumn
            Dim column As New GridDateTimeColumn()
            column.DataField = "LastActive"
            column.HeaderText = "Last Active"
            column.SortExpression = "LastActive"
            column.UniqueName = "LastActive"
            column.DataType = GetType(DateTime)
            column.FilterControlWidth = New Unit(100, UnitType.Pixel)
            column.AllowFiltering = True
            Return column
        End Function

        Private Function BuildReturnButton() As LinkButton
            Dim returnLink As New LinkButton()
            ReturnButton = returnLink
            returnLink.ApplyStyleSheetSkin(Me)
            returnLink.ID = "ReturnButton"
            returnLink.CssClass = "stLink"
            returnLink.CausesValidation = False
            CType(returnLink, IParserAccessor).AddParsedSubObject(New LiteralControl("Return Previous Screen"))
            Return returnLink
        End Function

        Private Function BuildRecentAuditEventsDiv() As HtmlGenericControl
            Dim section As New HtmlGenericControl("div")
            RecentAuditEvents_Div = section
            section.ID = "RecentAuditEvents_Div"
            CType(section, IAttributeAccessor).SetAttribute("style", "width: 50%; float: right;")
            Dim parser As IParserAccessor = section
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "            " & vbCrLf &
                "                <table border=""0"" cellpadding=""0"" cellspacing=""0"" style=""width: 100%;"">" & vbCrLf &
                "                <tr>" & vbCrLf &
                "                    <td>" & vbCrLf &
                "                         <div class=""homePageTitle"" style=""float: left;"">"))
            parser.AddParsedSubObject(BuildImage7())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                &nbsp;&nbsp;Recent Audit Events" & vbCrLf &
                "                </div>" & vbCrLf &
                "                    </td>" & vbCrLf &
                "                    <td style=""width: 120px; text-align: right; padding-right: 5px;"">" & vbCrLf &
                "                         "))
            parser.AddParsedSubObject(BuildImage2())
            parser.AddParsedSubObject(New LiteralControl("&nbsp;Refreshing in "))
            parser.AddParsedSubObject(BuildTimerLabel2())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                    </td>" & vbCrLf &
                "                </tr>" & vbCrLf &
                "                </table>" & vbCrLf &
                vbCrLf &
                "                <!-- Beginning of Recent Activity Grid -->" & vbCrLf &
                "                "))
            parser.AddParsedSubObject(BuildRadGrid2())
            parser.AddParsedSubObject(New LiteralControl(vbCrLf &
                "                        <!-- End of Recent Activity Grid -->" & vbCrLf &
                "            "))
            Return section
        End Function

        Private Function BuildImage7() As System.Web.UI.WebControls.Image
            Dim titleImage As New System.Web.UI.WebControls.Image()
            Image7 = titleImage
            titleImage.ApplyStyleSheetSkin(Me)
            titleImage.ID = "Image7"
            titleImage.ImageUrl = "~/images/black-auditing-16.png"
            titleImage.ImageAlign = ImageAlign.Baseline
            Return titleImage
        End Function

        Private Function BuildImage2() As System.Web.UI.WebControls.Image
            Dim clockImage As New System.Web.UI.WebControls.Image()
            Image2 = clockImage
            clockImage.ApplyStyleSheetSkin(Me)
            clockImage.ID = "Image2"
            clockImage.ImageUrl = "~/images/black-clock-16.png"
            clockImage.ImageAlign = ImageAlign.Baseline
            clockImage.Width = New Unit(13, UnitType.Pixel)
            clockImage.Height = New Unit(13, UnitType.Pixel)
            Return clockImage
        End Function

        Private Function BuildTimerLabel2() As Label
            Dim countdownLabel As New Label()
            timerLabel2 = countdownLabel
            countdownLabel.ApplyStyleSheetSkin(Me)
            countdownLabel.ID = "timerLabel2"
            CType(countdownLabel, IParserAccessor).AddParsedSubObject(New LiteralControl("10"))
            Return countdownLabel
        End Function

        Private Function BuildRadGrid2() As RadGrid
            Dim grid As New RadGrid()
            RadGrid2 = grid
            grid.ApplyStyleSheetSkin(Me)
            grid.ID = "RadGrid2"
            grid.AllowPaging = True
            grid.AllowSorting = True
            grid.ShowStatusBar = True
            grid.Skin = "Metro"
            grid.AutoGenerateColumns = False
            CType(grid, IAttributeAccessor).SetAttribute("AllowColumnResize", "True")
            grid.PageSize = 10
            grid.EnableLinqExpressions = False
            grid.AllowFilteringByColumn = False
            BuildAuditEventsTableView(grid.MasterTableView)

            grid.GroupingSettings.CaseSensitive = False

            grid.ClientSettings.AllowColumnsReorder = True
            grid.ClientSettings.ReorderColumnsOnClient = False
            grid.ClientSettings.ColumnsReorderMethod = GridClientSettings.GridColumnsReorderMethod.Reorder
            grid.ClientSettings.EnableRowHoverStyle = True
            grid.ClientSettings.Selecting.AllowRowSelect = False
            ApplyResizing(grid.ClientSettings.Resizing)

            grid.FilterMenu.Skin = "Metro"
            grid.FilterMenu.EnableTheming = True
            grid.FilterMenu.CollapseAnimation.Type = AnimationType.OutQuint
            grid.FilterMenu.CollapseAnimation.Duration = 200
            Return grid
        End Function

        Private Sub BuildAuditEventsTableView(ByVal tableView As GridTableView)
            tableView.NoRecordsTemplate = New CompiledTemplateBuilder(New BuildTemplateMethod(AddressOf BuildAuditEventsNoRecordsTemplate))
            tableView.DataKeyNames = New String() {"AuditDate"}
            tableView.ClientDataKeyNames = New String() {"AuditDate"}
            tableView.PagerStyle.Mode = GridPagerMode.NextPrev
            tableView.Columns.Add(BuildAuditDateColumn())
            tableView.Columns.Add(BuildAuditTextColumn("FirstName", "First Name", New BuildTemplateMethod(AddressOf BuildFirstNameTemplate)))
            tableView.Columns.Add(BuildAuditTextColumn("Surname", "Surname", New BuildTemplateMethod(AddressOf BuildSurnameTemplate)))
            tableView.Columns.Add(BuildAuditTextColumn("IPAddress", "IP Address", New BuildTemplateMethod(AddressOf BuildIPAddressTemplate)))
            tableView.Columns.Add(BuildAuditTextColumn("Activity", "Activity", New BuildTemplateMethod(AddressOf BuildActivityTemplate)))
        End Sub

        Private Sub BuildAuditEventsNoRecordsTemplate(ByVal container As Control)
            Dim noRecordsText As New LiteralControl(vbCrLf & "                                <div>You do not have the required permissions to view Auditing data.</div>" & vbCrLf & "                            ")
            noRecordsText.TemplateControl = Me
            CType(container, IParserAccessor).AddParsedSubObject(noRecordsText)
        End Sub

        Private Function BuildAuditDateColumn() As GridDateTimeColumn
            Dim column As New GridDateTimeColumn()
            column.DataField = "AuditDate"
            column.HeaderText = "Date"
            column.SortExpression = "AuditDate"
            column.UniqueName = "AuditDate"
            column.DataType = GetType(DateTime)
            column.ItemStyle.Width = New Unit(175, UnitType.Pixel)
            column.HeaderStyle.Width = New Unit(175, UnitType.Pixel)
            column.FilterControlWidth = New Unit(140, UnitType.Pixel)
            column.AutoPostBackOnFilter = True
            column.CurrentFilterFunction = GridKnownFunction.Contains
            Return column
        End Function

        Private Function BuildAuditTextColumn(ByVal dataField As String, ByVal headerText As String, ByVal buildTemplate As BuildTemplateMethod) As GridTemplateColumn
            Dim column As New GridTemplateColumn()
            column.ItemTemplate = New CompiledBindableTemplateBuilder(buildTemplate, Nothing)
            column.DataField = dataField
            column.UniqueName = dataField
            column.SortExpression = dataField
            column.HeaderText = headerText
            column.DataType = GetType(String)
            column.AutoPostBackOnFilter = True
            column.CurrentFilterFunction = GridKnownFunction.Contains
            Return column
        End Function

        Private Sub AddAuditBoundText(ByVal container As Control, ByVal bindHandler As EventHandler)
            Dim boundLiteral As New DataBoundLiteralControl(1, 1)
            boundLiteral.TemplateControl = Me
            AddHandler boundLiteral.DataBinding, bindHandler
            CType(container, IParserAccessor).AddParsedSubObject(boundLiteral)
        End Sub

        Private Sub BuildFirstNameTemplate(ByVal container As Control)
            AddAuditBoundText(container, AddressOf BindFirstName)
        End Sub

        Public Sub BindFirstName(ByVal sender As Object, ByVal e As EventArgs)
            Dim boundLiteral As DataBoundLiteralControl = CType(sender, DataBoundLiteralControl)
            boundLiteral.SetDataBoundString(0, Convert.ToString(HttpUtility.HtmlEncode(Me.Eval("FirstName").ToString()), CultureInfo.CurrentCulture))
        End Sub

        Private Sub BuildSurnameTemplate(ByVal container As Control)
            AddAuditBoundText(container, AddressOf BindSurname)
        End Sub

        Public Sub BindSurname(ByVal sender As Object, ByVal e As EventArgs)
            Dim boundLiteral As DataBoundLiteralControl = CType(sender, DataBoundLiteralControl)
            boundLiteral.SetDataBoundString(0, Convert.ToString(HttpUtility.HtmlEncode(Me.Eval("Surname").ToString()), CultureInfo.CurrentCulture))
        End Sub

        Private Sub BuildIPAddressTemplate(ByVal container As Control)
            AddAuditBoundText(container, AddressOf BindIPAddress)
        End Sub

        Public Sub BindIPAddress(ByVal sender As Object, ByVal e As EventArgs)
            Dim boundLiteral As DataBoundLiteralControl = CType(sender, DataBoundLiteralControl)
            boundLiteral.SetDataBoundString(0, Convert.ToString(HttpUtility.HtmlEncode(Me.Eval("IPAddress").ToString()), CultureInfo.CurrentCulture))
        End Sub

        Private Sub BuildActivityTemplate(ByVal container As Control)
            AddAuditBoundText(container, AddressOf BindActivity)
        End Sub

        Public Sub BindActivity(ByVal sender As Object, ByVal e As EventArgs)
            Dim boundLiteral As DataBoundLiteralControl = CType(sender, DataBoundLiteralControl)
            boundLiteral.SetDataBoundString(0, Convert.ToString(HttpUtility.HtmlEncode(Me.Eval("Activity").ToString()), CultureInfo.CurrentCulture))
        End Sub
    End Class
End Namespace
