' Stands in for the Syncfusion grid (GridGroupingControl); it is not that product. Written for this
' project's callers: the table descriptor (columns, visible columns, grouping, summaries), cell
' styles, records and the event argument types.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data
Imports System.Windows.Forms
Imports Syncfusion.Drawing
Imports Syncfusion.Grouping
Imports Syncfusion.Windows.Forms.Grid

Namespace Syncfusion.Windows.Forms.Grid.Grouping

    ''' <summary>Style of a cell or of every cell of a column. Alignment, MaxLength, Format and the list
    ''' settings are applied by the grid; the other values are only kept.</summary>
    Public Class GridTableCellStyleInfo
        Public Property HorizontalAlignment As GridHorizontalAlignment = GridHorizontalAlignment.Left
        Public Property VerticalAlignment As GridVerticalAlignment = GridVerticalAlignment.Middle
        Public Property MaxLength As Integer
        Public Property Format As String = ""
        Public Property CellType As String = GridCellTypeName.TextBox
        Public Property DataSource As Object
        Public Property ValueMember As String = ""
        Public Property DropDownStyle As GridDropDownStyle
        Public Property Interior As BrushInfo
        Public Property [ReadOnly] As Boolean
        Public Property TableCellIdentity As New GridTableCellIdentity(Nothing)
    End Class

    Public Class GridTableCellIdentity
        Public Sub New(column As GridColumnDescriptor, Optional displayElement As Global.Syncfusion.Grouping.Element = Nothing)
            Me.Column = column
            Me.DisplayElement = displayElement
        End Sub
        ''' <summary>Nothing for the row header and outside the visible columns.</summary>
        Public ReadOnly Property Column As GridColumnDescriptor
        ''' <summary>The row of the cell (filled in by GetTableViewStyleInfo).</summary>
        Public ReadOnly Property DisplayElement As Global.Syncfusion.Grouping.Element
    End Class

    Public Class GridAppearance
        Public ReadOnly Property AnyRecordFieldCell As New GridTableCellStyleInfo
        Public ReadOnly Property AnySummaryCell As New GridTableCellStyleInfo
    End Class

    ''' <summary>A list that tells its grid when it changes.</summary>
    Public Class GridDescriptorCollection(Of T)
        Inherits Collection(Of T)
        Friend Changed As Action
        Protected Overrides Sub InsertItem(index As Integer, item As T)
            MyBase.InsertItem(index, item)
            Changed?.Invoke()
        End Sub
        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            Changed?.Invoke()
        End Sub
        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            Changed?.Invoke()
        End Sub
    End Class

    ''' <summary>Names of the shown columns, in display order. Remove hides a column; its values stay
    ''' in the record.</summary>
    Public Class GridVisibleColumnDescriptorCollection
        Inherits GridDescriptorCollection(Of String)
        Public Overloads Function Remove(name As String) As Boolean
            For i = 0 To Count - 1
                If String.Equals(Item(i), name, StringComparison.OrdinalIgnoreCase) Then
                    RemoveAt(i)
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

    ''' <summary>One column of the bound table. Width, HeaderText and ReadOnly act on the shown column
    ''' at once; Appearance.AnyRecordFieldCell is read whenever a cell is drawn or edited.</summary>
    Public Class GridColumnDescriptor
        Friend ReadOnly Col As DataGridViewColumn
        Friend Sub New(column As DataGridViewColumn)
            Col = column
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return Col.Name
            End Get
        End Property
        Public Property Width As Integer
            Get
                Return Col.Width
            End Get
            Set(value As Integer)
                Col.Width = Math.Max(value, Col.MinimumWidth)
            End Set
        End Property
        Public Property HeaderText As String
            Get
                Return Col.HeaderText
            End Get
            Set(value As String)
                Col.HeaderText = value
            End Set
        End Property
        ''' <summary>Cells of a read-only column are never edited, and GetViewStyleInfo reports them.</summary>
        Public Property [ReadOnly] As Boolean
        Public ReadOnly Property Appearance As New GridAppearance
    End Class

    ''' <summary>The columns of the bound table, by index (table order) or by name (any case).</summary>
    Public Class GridColumnDescriptorCollection
        Inherits Collection(Of GridColumnDescriptor)
        Default Public Overloads ReadOnly Property Item(name As String) As GridColumnDescriptor
            Get
                For Each c In Me
                    If String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase) Then Return c
                Next
                Return Nothing
            End Get
        End Property
    End Class

    Public Class GridSummaryColumnDescriptor
        Public Property Name As String = ""
        ''' <summary>The column whose values are added up as Double.</summary>
        Public Property DataMember As String = ""
        ''' <summary>"{Sum:number format}" or a plain number format.</summary>
        Public Property Format As String = ""
        Public Property SummaryType As SummaryType
        Public ReadOnly Property Appearance As New GridAppearance
    End Class

    Public Class GridSummaryRowDescriptor
        Public Sub New(name As String, title As String, column As GridSummaryColumnDescriptor)
            Me.Name = name
            Me.Title = title
            SummaryColumns.Add(column)
        End Sub
        Public Property Name As String
        Public Property Title As String
        Public ReadOnly Property SummaryColumns As New List(Of GridSummaryColumnDescriptor)
        Public ReadOnly Property Appearance As New GridAppearance
    End Class

    Public Class GridTableDescriptor
        Private ReadOnly m_owner As GridGroupingControl
        Private m_summaryRows As GridDescriptorCollection(Of GridSummaryRowDescriptor)
        Private m_grouped As GridDescriptorCollection(Of String)

        Friend Sub New(owner As GridGroupingControl)
            m_owner = owner
            SummaryRows = Nothing
            GroupedColumns = Nothing
            VisibleColumns.Changed = AddressOf owner.ApplyVisibleColumns
        End Sub

        Public ReadOnly Property Columns As New GridColumnDescriptorCollection
        Public ReadOnly Property VisibleColumns As New GridVisibleColumnDescriptorCollection

        ''' <summary>Setting Nothing clears the list.</summary>
        Public Property SummaryRows As GridDescriptorCollection(Of GridSummaryRowDescriptor)
            Get
                Return m_summaryRows
            End Get
            Set(value As GridDescriptorCollection(Of GridSummaryRowDescriptor))
                m_summaryRows = If(value, New GridDescriptorCollection(Of GridSummaryRowDescriptor))
                m_summaryRows.Changed = AddressOf m_owner.UpdateSummary
                m_owner.UpdateSummary()
            End Set
        End Property

        ''' <summary>Names of the columns the rows are grouped (sorted) by. Setting Nothing clears it.</summary>
        Public Property GroupedColumns As GridDescriptorCollection(Of String)
            Get
                Return m_grouped
            End Get
            Set(value As GridDescriptorCollection(Of String))
                m_grouped = If(value, New GridDescriptorCollection(Of String))
                m_grouped.Changed = AddressOf m_owner.ApplyGrouping
                m_owner.ApplyGrouping()
            End Set
        End Property

        Public Property AllowEdit As Boolean = True
        ''' <summary>Moving past the last record (MoveTo, Down on the last row, a click below the rows)
        ''' adds a record, kept if anything was entered in it.</summary>
        Public Property AllowNew As Boolean = True
        ''' <summary>The Delete key removes the current row.</summary>
        Public Property AllowRemove As Boolean = True
    End Class

    Public Class GridTableControlKeyEventArgs
        Inherits EventArgs
        Public Sub New(tableControl As GridTableControl, inner As KeyEventArgs)
            Me.TableControl = tableControl
            Me.Inner = inner
        End Sub
        Public ReadOnly Property TableControl As GridTableControl
        Public ReadOnly Property Inner As KeyEventArgs
    End Class

    Public Class GridTableControlCancelEventArgs
        Inherits EventArgs
        Public Sub New(tableControl As GridTableControl, rowIndex As Integer, colIndex As Integer, inner As CancelEventArgs)
            Me.TableControl = tableControl
            Me.RowIndex = rowIndex
            Me.ColIndex = colIndex
            Me.Inner = inner
        End Sub
        Public ReadOnly Property TableControl As GridTableControl
        Public ReadOnly Property RowIndex As Integer
        Public ReadOnly Property ColIndex As Integer
        Public ReadOnly Property Inner As CancelEventArgs
    End Class
End Namespace

Namespace Syncfusion.Grouping
    ''' <summary>A row of the grid; only whether it shows a record is known.</summary>
    Public Class Element
        Private ReadOnly m_isRecord As Boolean
        Friend Sub New(isRecord As Boolean)
            m_isRecord = isRecord
        End Sub
        Public Function IsRecord() As Boolean
            Return m_isRecord
        End Function
    End Class

    ''' <summary>One row of the bound table (also the new row being added). Column names ignore case;
    ''' a column the table lacks throws ArgumentException.</summary>
    Public Class Record
        Friend ReadOnly RowView As DataRowView
        Private ReadOnly m_owner As Global.Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl

        Friend Sub New(rowView As DataRowView, owner As Global.Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl)
            Me.RowView = rowView
            m_owner = owner
        End Sub

        Private Function Ordinal(name As String) As Integer
            Try
                Dim c = RowView.DataView.Table.Columns(name)
                Return If(c Is Nothing, -1, c.Ordinal)
            Catch ex As ArgumentException
                Return -1
            End Try
        End Function

        Public Function GetValue(name As String) As Object
            Dim i = Ordinal(name)
            If i < 0 Then Throw New ArgumentException("No column " & name, NameOf(name))
            Return RowView(i)
        End Function

        Public Sub SetValue(name As String, value As Object)
            Dim i = Ordinal(name)
            If i < 0 Then Throw New ArgumentException("No column " & name, NameOf(name))
            RowView(i) = If(value, DBNull.Value)
            m_owner?.RecordChanged()
        End Sub
    End Class

    Public Class RecordEventArgs
        Inherits EventArgs
        Public Sub New(record As Record)
            Me.Record = record
        End Sub
        Public ReadOnly Property Record As Record
    End Class
End Namespace
