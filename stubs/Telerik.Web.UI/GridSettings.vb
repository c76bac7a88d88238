' Stand-in for Telerik UI for ASP.NET AJAX (no registry here serves it): the grid's settings that the
' page sets. Only paging (PageSize) and sorting change what the stand-in grid renders.
Namespace Telerik.Web.UI

    Public Enum GridPagerMode
        NextPrev
    End Enum

    Public Enum GridKnownFunction
        Contains
    End Enum

    Public Class GridPagerStyle
        Public Property Mode As GridPagerMode
    End Class

    Public Class GridGroupingSettings
        Public Property CaseSensitive As Boolean
    End Class

    Public Class GridClientSelecting
        Public Property AllowRowSelect As Boolean
    End Class

    Public Class GridResizing
        Public Property AllowResizeToFit As Boolean
        Public Property AllowColumnResize As Boolean
        Public Property AllowRowResize As Boolean
        Public Property ResizeGridOnColumnResize As Boolean
        Public Property ClipCellContentOnResize As Boolean
        Public Property EnableRealTimeResize As Boolean
    End Class

    Public Class GridClientSettings
        Public Enum GridColumnsReorderMethod
            Reorder
        End Enum

        Public Property AllowColumnsReorder As Boolean
        Public Property ReorderColumnsOnClient As Boolean
        Public Property ColumnsReorderMethod As GridColumnsReorderMethod
        Public Property EnableRowHoverStyle As Boolean
        Public ReadOnly Property Selecting As New GridClientSelecting
        Public ReadOnly Property Resizing As New GridResizing
    End Class

    Public Class GridFilterMenu
        Public Property Skin As String
        Public Property EnableTheming As Boolean
        Public ReadOnly Property CollapseAnimation As New AnimationSettings
    End Class

End Namespace
