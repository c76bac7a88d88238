' Stand-in for Telerik UI for ASP.NET AJAX's RadGrid (no registry here serves it): it raises
' NeedDataSource, binds the DataTable or DataView that the handler sets, and renders a plain HTML table
' with its columns' headers, one GridItem a row of the current page, sort links and Prev/Next links.
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web.UI

    Public Class GridNeedDataSourceEventArgs
        Inherits EventArgs
    End Class

    Public Class RadGrid
        Inherits WebControl
        Implements INamingContainer, IPostBackEventHandler

        Private _bound As Boolean
        Private _rowCount As Integer

        Public Event NeedDataSource(sender As Object, e As GridNeedDataSourceEventArgs)

        Public Property DataSource As Object
        Public Property AllowPaging As Boolean
        Public Property AllowSorting As Boolean
        Public Property AllowFilteringByColumn As Boolean
        Public Property PageSize As Integer = 10
        Public Property Skin As String
        Public Property AutoGenerateColumns As Boolean
        Public Property EnableLinqExpressions As Boolean
        Public Property ShowStatusBar As Boolean
        Public ReadOnly Property PagerStyle As New GridPagerStyle
        Public ReadOnly Property MasterTableView As New GridTableView
        Public ReadOnly Property GroupingSettings As New GridGroupingSettings
        Public ReadOnly Property ClientSettings As New GridClientSettings
        Public ReadOnly Property FilterMenu As New GridFilterMenu

        Public ReadOnly Property Columns As GridColumnCollection
            Get
                Return MasterTableView.Columns
            End Get
        End Property

        Private Property CurrentPageIndex As Integer
            Get
                Return If(ViewState("CurrentPageIndex"), 0)
            End Get
            Set(value As Integer)
                ViewState("CurrentPageIndex") = value
            End Set
        End Property

        ' The column's SortExpression followed by " ASC" or " DESC"; empty keeps the data source's order.
        Private Property SortExpression As String
            Get
                Return If(ViewState("SortExpression"), "")
            End Get
            Set(value As String)
                ViewState("SortExpression") = value
            End Set
        End Property

        Public Sub Rebind()
            _bound = True
            DataSource = Nothing
            RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs())

            Dim view As DataView = TryCast(DataSource, DataView)
            If TypeOf DataSource Is DataTable Then view = New DataView(CType(DataSource, DataTable))

            Controls.Clear()
            _rowCount = 0
            If view IsNot Nothing Then
                If SortExpression <> "" Then view.Sort = SortExpression
                _rowCount = view.Count
                Dim first As Integer = 0
                Dim last As Integer = view.Count
                If AllowPaging Then
                    CurrentPageIndex = Math.Max(0, Math.Min(CurrentPageIndex, (view.Count - 1) \ PageSize))
                    first = CurrentPageIndex * PageSize
                    last = Math.Min(view.Count, first + PageSize)
                End If
                For index As Integer = first To last - 1
                    Dim item As New GridItem(view(index), index)
                    Controls.Add(item)
                    For Each column As GridColumn In Columns
                        Dim cell As New TableCell()
                        cell.ApplyStyle(column.ItemStyle)
                        item.Cells.Add(cell)
                        column.InitializeCell(cell, item)
                    Next
                    item.DataBind()
                Next
            End If

            If _rowCount = 0 AndAlso MasterTableView.NoRecordsTemplate IsNot Nothing Then
                Dim item As New GridItem(Nothing, -1)
                Dim cell As New TableCell With {.ColumnSpan = Columns.Count}
                item.Cells.Add(cell)
                Controls.Add(item)
                MasterTableView.NoRecordsTemplate.InstantiateIn(cell)
            End If
        End Sub

        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim parts() As String = eventArgument.Split("$"c)
            If parts(0) = "Page" Then
                CurrentPageIndex += If(parts(1) = "Next", 1, -1)
            Else
                SortExpression = If(SortExpression = parts(1) & " ASC", parts(1) & " DESC", parts(1) & " ASC")
            End If
            Rebind()
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            If Not _bound Then Rebind()
            MyBase.OnPreRender(e)
        End Sub

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Div
            End Get
        End Property

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            writer.Write("<table class=""rgMasterTable"" style=""width:100%""><thead><tr>")
            For Each column As GridColumn In Columns
                Dim header As New TableHeaderCell With {.Text = column.HeaderText}
                header.ApplyStyle(column.HeaderStyle)
                If AllowSorting AndAlso column.SortExpression <> "" Then header.Text = PostBackLink("Sort$" & column.SortExpression, column.HeaderText)
                header.RenderControl(writer)
            Next
            writer.Write("</tr></thead><tbody>")
            RenderChildren(writer)
            writer.Write("</tbody>")
            If AllowPaging AndAlso _rowCount > 0 Then
                Dim pageCount As Integer = (_rowCount + PageSize - 1) \ PageSize
                writer.Write("<tfoot><tr><td colspan=""" & Columns.Count & """>")
                If CurrentPageIndex > 0 Then writer.Write(PostBackLink("Page$Prev", "Prev") & " ")
                writer.Write("Page " & (CurrentPageIndex + 1) & " of " & pageCount)
                If CurrentPageIndex < pageCount - 1 Then writer.Write(" " & PostBackLink("Page$Next", "Next"))
                writer.Write("</td></tr></tfoot>")
            End If
            writer.Write("</table>")
        End Sub

        Private Function PostBackLink(argument As String, text As String) As String
            Return "<a href=""" & Page.ClientScript.GetPostBackClientHyperlink(Me, argument, True) & """>" & text & "</a>"
        End Function
    End Class

    Public Class GridTableView
        Public Property NoRecordsTemplate As ITemplate
        Public Property DataKeyNames As String()
        Public Property ClientDataKeyNames As String()
        Public ReadOnly Property PagerStyle As New GridPagerStyle
        Public ReadOnly Property Columns As New GridColumnCollection
    End Class

    Public Class GridItem
        Inherits TableRow
        Implements INamingContainer, IDataItemContainer

        Public Sub New(dataItem As Object, dataItemIndex As Integer)
            Me.DataItem = dataItem
            Me.DataItemIndex = dataItemIndex
            Me.DisplayIndex = dataItemIndex
        End Sub

        Public ReadOnly Property DataItem As Object Implements IDataItemContainer.DataItem
        Public ReadOnly Property DataItemIndex As Integer Implements IDataItemContainer.DataItemIndex
        Public ReadOnly Property DisplayIndex As Integer Implements IDataItemContainer.DisplayIndex
    End Class

    Public Class GridColumnCollection
        Inherits List(Of GridColumn)

        Public Function FindByUniqueName(uniqueName As String) As GridColumn
            Return Find(Function(column) column.UniqueName = uniqueName)
        End Function
    End Class

    Public MustInherit Class GridColumn
        Public Property UniqueName As String
        Public Property DataField As String
        Public Property SortExpression As String
        Public Property HeaderText As String
        Public Property DataType As Type
        Public Property AutoPostBackOnFilter As Boolean
        Public Property CurrentFilterFunction As GridKnownFunction
        Public Property FilterControlWidth As Unit
        Public Property AllowFiltering As Boolean
        Public ReadOnly Property HeaderStyle As New TableItemStyle
        Public ReadOnly Property ItemStyle As New TableItemStyle

        Public MustOverride Sub InitializeCell(cell As TableCell, item As GridItem)
    End Class

    Public Class GridTemplateColumn
        Inherits GridColumn
        Public Property ItemTemplate As ITemplate

        Public Overrides Sub InitializeCell(cell As TableCell, item As GridItem)
            If ItemTemplate IsNot Nothing Then ItemTemplate.InstantiateIn(cell)
        End Sub
    End Class

    Public Class GridBoundColumn
        Inherits GridColumn
        Public Property DataFormatString As String = "{0}"

        Public Overrides Sub InitializeCell(cell As TableCell, item As GridItem)
            cell.Text = String.Format(DataFormatString, DataBinder.Eval(item.DataItem, DataField))
        End Sub
    End Class

    Public Class GridDateTimeColumn
        Inherits GridBoundColumn
    End Class

End Namespace
