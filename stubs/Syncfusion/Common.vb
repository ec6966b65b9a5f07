' Stands in for the Syncfusion grid (GridGroupingControl); it is not that product. Written for this
' project's callers: enums, options and small helper types that they name. Settings that only change
' the look are kept and otherwise ignored.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Syncfusion.Windows.Forms
    Public Enum GridVisualStyles
        SystemTheme = 0
    End Enum
End Namespace

Namespace Syncfusion.Drawing
    ''' <summary>A fill colour for a cell style.</summary>
    Public Class BrushInfo
        Public Sub New(color As Color)
            BackColor = color
        End Sub
        Public Property BackColor As Color
    End Class
End Namespace

Namespace Syncfusion.Grouping
    Public Enum SummaryType
        DoubleAggregate = 0
    End Enum

    <Flags>
    Public Enum EngineOptimizations
        None = 0
        DisableCounters = 1
    End Enum
End Namespace

Namespace Syncfusion.Windows.Forms.Grid
    Public Enum GridHorizontalAlignment
        Left = 0
        Center = 1
        Right = 2
    End Enum

    Public Enum GridVerticalAlignment
        Top = 0
        Middle = 1
        Bottom = 2
    End Enum

    Public Enum GridDropDownStyle
        None = 0
        Exclusive = 1
        Editable = 2
        AutoComplete = 3
    End Enum

    <Flags>
    Public Enum GridSelectionFlags
        None = 0
        Row = 1
        AlphaBlend = 2
    End Enum

    Public Enum GridShowCurrentCellBorder
        AlwaysVisible = 0
        HideInactive = 1
        GrayWhenLostFocus = 2
    End Enum

    ''' <summary>Names of cell types. Only GridListControl changes behaviour: the cell offers the
    ''' ValueMember values of its DataSource while typing.</summary>
    Public NotInheritable Class GridCellTypeName
        Public Const TextBox As String = "TextBox"
        Public Const GridListControl As String = "GridListControl"
    End Class

    Public NotInheritable Class GridUtil
        Public Shared Function CenterPoint(rect As Rectangle) As PointF
            Return New PointF(rect.Left + rect.Width / 2.0F, rect.Top + rect.Height / 2.0F)
        End Function
    End Class
End Namespace

Namespace Syncfusion.Windows.Forms.Grid.Grouping
    Public Enum GridListBoxSelectionColorOptions
        None = 0
        ApplySelectionColor = 1
    End Enum

    Public Class GridTableOptions
        Public Property AllowSortColumns As Boolean = True
        Public Property ListBoxSelectionMode As SelectionMode = SelectionMode.None
        Public Property ListBoxSelectionColorOptions As GridListBoxSelectionColorOptions
        Public Property AllowSelection As Global.Syncfusion.Windows.Forms.Grid.GridSelectionFlags
    End Class

    Public Class GridGroupOptions
        Public Property ShowAddNewRecordAfterDetails As Boolean = True
        Public Property ShowAddNewRecordBeforeDetails As Boolean
        Public Property ShowCaption As Boolean = True
        Public Property ShowCaptionPlusMinus As Boolean = True
        Public Property CaptionText As String = ""
    End Class

    Public Class GridGroupDropArea
        Public Property Visible As Boolean = True
    End Class

    Public Class GridModelOptions
        Public Property AlphaBlendSelectionColor As Color
    End Class

    Public Class GridModelProperties
        ''' <summary>Printing is always black on white here.</summary>
        Public Property BlackWhite As Boolean
    End Class

    Public Class GridTableModel
        Public ReadOnly Property Options As New GridModelOptions
        Public ReadOnly Property Properties As New GridModelProperties
    End Class
End Namespace
