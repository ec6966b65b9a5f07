' Stands in for the Syncfusion grid (GridGroupingControl); it is not that product. A plain
' DataGridView-based grid written for this project's callers: it shows a bound DataTable, edits,
' adds and deletes rows as the table descriptor allows, hides columns, sorts rows by the grouped
' columns, and shows the summary rows as a line of text under the grid.
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
Imports Syncfusion.Grouping
Imports Syncfusion.Windows.Forms.Grid

Namespace Syncfusion.Windows.Forms.Grid.Grouping

    Public Class GridGroupingControl
        Inherits UserControl
        Implements ISupportInitialize

        Private ReadOnly m_grid As GridTableControl
        Private ReadOnly m_summary As New Label With {.Name = "SummaryRow", .Dock = DockStyle.Bottom, .Height = 20,
            .TextAlign = ContentAlignment.MiddleRight, .Visible = False}
        Private m_view As DataView
        Private m_dataSource As Object

        Public Event TableControlCurrentCellKeyDown As EventHandler(Of GridTableControlKeyEventArgs)
        Public Event TableControlCurrentCellBeginEdit As EventHandler(Of GridTableControlCancelEventArgs)
        Public Event TableControlCurrentCellValidating As EventHandler(Of GridTableControlCancelEventArgs)
        Public Event TableControlMouseDown As MouseEventHandler
        Public Event RecordDeleting As EventHandler(Of RecordEventArgs)

        Public Sub New()
            m_grid = New GridTableControl(Me) With {.Dock = DockStyle.Fill}
            Controls.Add(m_grid)
            Controls.Add(m_summary)
            TableDescriptor = New GridTableDescriptor(Me)
            Table = New GridTable(Me)
        End Sub

        Public ReadOnly Property TableDescriptor As GridTableDescriptor
        Public ReadOnly Property Table As GridTable
        ''' <summary>The DataGridView that shows the rows. Tests can act on it directly.</summary>
        Public ReadOnly Property TableControl As GridTableControl
            Get
                Return m_grid
            End Get
        End Property
        ''' <summary>
        ''' TableOptions, the group options, GridGroupDropArea and TableModel, like the plain values
        ''' just below them, are only kept in this stub and nothing here reads them, while the real
        ''' control applies such settings to how it looks and behaves.
        ''' </summary>
        Public ReadOnly Property TableOptions As New GridTableOptions
        Public ReadOnly Property TopLevelGroupOptions As New GridGroupOptions
        Public ReadOnly Property ChildGroupOptions As New GridGroupOptions
        Public ReadOnly Property GridGroupDropArea As New Global.Syncfusion.Windows.Forms.Grid.Grouping.GridGroupDropArea
        Public ReadOnly Property TableModel As New GridTableModel
        Public Property ValueMember As String = ""
        Public Property AlphaBlendSelectionColor As Color
        Public Property ShowCurrentCellBorderBehavior As GridShowCurrentCellBorder
        Public Property UseRightToLeftCompatibleTextBox As Boolean
        Public Property VersionInfo As String = ""
        Public Property GridVisualStyles As Global.Syncfusion.Windows.Forms.GridVisualStyles
        Public Property EnableAutoSize As Boolean
        Public Property AllowedOptimizations As EngineOptimizations

        ''' <summary>True makes the grid read-only whatever the descriptor allows.</summary>
        Public Property BrowseOnly As Boolean

        ''' <summary>A DataTable (or DataView). Setting it rebuilds the columns; the descriptor's
        ''' permissions, grouped columns and summary rows are kept.</summary>
        Public Property DataSource As Object
            Get
                Return m_dataSource
            End Get
            Set(value As Object)
                m_dataSource = value
                Bind()
            End Set
        End Property

        Friend ReadOnly Property View As DataView
            Get
                Return m_view
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Private Sub Bind()
            If m_view IsNot Nothing Then RemoveHandler m_view.ListChanged, AddressOf View_ListChanged
            ' Only a DataTable or a DataView is bound here, and a DataView's own sort and filter
            ' are dropped because a new view over its table is made; the real control also binds
            ' other lists, and shows a bound view as it is.
            Dim table As DataTable = If(TryCast(m_dataSource, DataTable), TryCast(m_dataSource, DataView)?.Table)
            m_view = If(table Is Nothing, Nothing, New DataView(table))
            m_grid.DataSource = Nothing
            m_grid.NewRow = Nothing
            m_grid.Columns.Clear()
            TableDescriptor.Columns.Clear()
            TableDescriptor.VisibleColumns.Changed = Nothing
            TableDescriptor.VisibleColumns.Clear()
            If m_view IsNot Nothing Then
                For Each dc As DataColumn In table.Columns
                    Dim col As New DataGridViewTextBoxColumn With {.Name = dc.ColumnName, .HeaderText = dc.ColumnName,
                        .DataPropertyName = dc.ColumnName, .ValueType = dc.DataType}
                    m_grid.Columns.Add(col)
                    TableDescriptor.Columns.Add(New GridColumnDescriptor(col))
                    TableDescriptor.VisibleColumns.Add(dc.ColumnName)
                Next
                AddHandler m_view.ListChanged, AddressOf View_ListChanged
                ApplyGrouping()
                m_grid.DataSource = m_view
            End If
            TableDescriptor.VisibleColumns.Changed = AddressOf ApplyVisibleColumns
            UpdateSummary()
        End Sub

        Private Sub View_ListChanged(sender As Object, e As ListChangedEventArgs)
            UpdateSummary()
        End Sub

        Friend Sub ApplyVisibleColumns()
            For Each c In TableDescriptor.Columns
                c.Col.Visible = TableDescriptor.VisibleColumns.Any(Function(n) String.Equals(n, c.Name, StringComparison.OrdinalIgnoreCase))
            Next
        End Sub

        Friend Sub ApplyGrouping()
            If m_view Is Nothing OrElse TableDescriptor Is Nothing Then Return
            Dim names = TableDescriptor.GroupedColumns.Where(Function(n) m_view.Table.Columns.Contains(n)).Select(Function(n) "[" & n & "]")
            m_view.Sort = String.Join(", ", names)
        End Sub

        ''' <summary>True when the cell at these DataGridView indexes may be edited.</summary>
        Friend Function CanEdit(rowIndex As Integer, columnIndex As Integer) As Boolean
            If BrowseOnly OrElse columnIndex < 0 OrElse rowIndex < 0 Then Return False
            If TableDescriptor.Columns(columnIndex).ReadOnly Then Return False
            Return TableDescriptor.AllowEdit OrElse m_grid.IsNewRecordRow(rowIndex)
        End Function

        Friend Sub RecordChanged()
            m_grid.Invalidate()
            UpdateSummary()
        End Sub

        ''' <summary>Shows "Title: total" for each summary column, the total being the Double sum of the
        ''' DataMember column over the rows, formatted with the descriptor's Format.</summary>
        Friend Sub UpdateSummary()
            If TableDescriptor Is Nothing Then Return
            Dim parts As New List(Of String)
            For Each row In TableDescriptor.SummaryRows
                For Each col In row.SummaryColumns
                    parts.Add(row.Title & ": " & SummaryText(col))
                Next
            Next
            m_summary.Text = String.Join("   ", parts)
            m_summary.Visible = parts.Count > 0
        End Sub

        Friend Function SummaryText(col As GridSummaryColumnDescriptor) As String
            ' SummaryType is ignored in this stub: every summary column gives a sum, while the
            ' real grid computes the chosen summary type, such as a count or an average.
            Dim sum As Double = 0
            If m_view IsNot Nothing AndAlso m_view.Table.Columns.Contains(col.DataMember) Then
                For i = 0 To m_view.Count - 1
                    Dim v = m_view(i)(col.DataMember)
                    If v IsNot DBNull.Value AndAlso IsNumeric(v) Then sum += Convert.ToDouble(v)
                Next
            End If
            Dim fmt = If(col.Format, "")
            Dim colon = fmt.IndexOf(":"c)
            If fmt.StartsWith("{") AndAlso colon > 0 Then fmt = fmt.Substring(colon + 1).TrimEnd("}"c)
            Return sum.ToString(fmt).Trim()
        End Function

        Friend Function OnKeyDownEvent(e As KeyEventArgs) As Boolean
            RaiseEvent TableControlCurrentCellKeyDown(Me, New GridTableControlKeyEventArgs(m_grid, e))
            Return e.Handled
        End Function

        Friend Sub OnBeginEditEvent(e As GridTableControlCancelEventArgs)
            RaiseEvent TableControlCurrentCellBeginEdit(Me, e)
        End Sub

        Friend Sub OnValidatingEvent(e As GridTableControlCancelEventArgs)
            RaiseEvent TableControlCurrentCellValidating(Me, e)
        End Sub

        Friend Sub OnMouseDownEvent(e As MouseEventArgs)
            RaiseEvent TableControlMouseDown(Me, e)
        End Sub

        Friend Sub OnRecordDeletingEvent(e As RecordEventArgs)
            RaiseEvent RecordDeleting(Me, e)
        End Sub
    End Class

    ''' <summary>Records (in display order) and the current record of the grid.</summary>
    Public Class GridTable
        Private ReadOnly m_owner As GridGroupingControl
        Friend Sub New(owner As GridGroupingControl)
            m_owner = owner
        End Sub

        Public ReadOnly Property Records As IList(Of Record)
            Get
                Dim list As New List(Of Record)
                Dim v = m_owner.View
                If v IsNot Nothing Then
                    For i = 0 To v.Count - 1
                        ' The new record counts once something has been entered in it.
                        If v(i).Row IsNot m_owner.TableControl.NewRow OrElse Not GridTableControl.IsBlank(v(i).Row) Then list.Add(New Record(v(i), m_owner))
                    Next
                End If
                Return list.AsReadOnly()
            End Get
        End Property

        ''' <summary>The record of the current row (also the new row being added), or Nothing.</summary>
        Public ReadOnly Property CurrentRecord As Record
            Get
                Dim drv = TryCast(m_owner.TableControl.CurrentRow?.DataBoundItem, DataRowView)
                Return If(drv Is Nothing, Nothing, New Record(drv, m_owner))
            End Get
        End Property

        Public Property DefaultRecordRowHeight As Integer
            Get
                Return m_owner.TableControl.RowTemplate.Height
            End Get
            Set(value As Integer)
                m_owner.TableControl.RowTemplate.Height = value
                For Each r As DataGridViewRow In m_owner.TableControl.Rows
                    r.Height = value
                Next
            End Set
        End Property

        Public Property DefaultColumnHeaderRowHeight As Integer
            Get
                Return m_owner.TableControl.ColumnHeadersHeight
            End Get
            Set(value As Integer)
                m_owner.TableControl.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.EnableResizing
                m_owner.TableControl.ColumnHeadersHeight = value
            End Set
        End Property

        ''' <summary>Groups are never collapsed here.</summary>
        Public Sub ExpandAllGroups()
        End Sub
    End Class
End Namespace
