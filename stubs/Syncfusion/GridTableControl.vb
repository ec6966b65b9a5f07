' Stands in for the Syncfusion grid (GridGroupingControl); it is not that product. The table control
' is a real DataGridView; this file maps the callers' current cell, key, mouse, edit and validation
' events onto it. Indexes seen by callers: RowIndex = record index + 1 (0 is the column header),
' ColIndex = 1..n over the visible columns in display order (0 is the row header).
Imports System.Data
Imports System.Windows.Forms
Imports Syncfusion.Grouping
Imports Syncfusion.Windows.Forms.Grid

Namespace Syncfusion.Windows.Forms.Grid.Grouping

    Public Class GridTableControl
        Inherits DataGridView

        Friend ReadOnly Owner As GridGroupingControl
        Private ReadOnly m_currentCell As GridCurrentCell
        Private m_inEvent As Boolean
        Private m_cancelRequested As Boolean
        Private m_editOriginal As String
        Private m_validations As Integer

        Friend Sub New(owner As GridGroupingControl)
            Me.Owner = owner
            m_currentCell = New GridCurrentCell(Me)
            AutoGenerateColumns = False
            AllowUserToDeleteRows = False
            AllowUserToAddRows = False ' new records are added by this class (see NewRecordRow)
            AllowUserToResizeRows = False
            MultiSelect = False
            SelectionMode = DataGridViewSelectionMode.FullRowSelect
            EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
            RowHeadersWidth = 24
        End Sub

        ''' <summary>The grid's current cell in the caller's indexes. MyBase.CurrentCell (or this control
        ''' seen as a DataGridView) is the DataGridView's own.</summary>
        Public Shadows ReadOnly Property CurrentCell As GridCurrentCell
            Get
                Return m_currentCell
            End Get
        End Property

        ''' <summary>Only TableCellIdentity.Column (Nothing outside the visible columns), its
        ''' DisplayElement and ReadOnly (the column's) are filled in.</summary>
        Public Function GetTableViewStyleInfo(rowIndex As Integer, colIndex As Integer) As GridTableCellStyleInfo
            Dim list = VisibleColumnList()
            Dim d = If(colIndex >= 1 AndAlso colIndex <= list.Count, Owner.TableDescriptor.Columns(list(colIndex - 1).Index), Nothing)
            Dim element As New Element(rowIndex >= 1 AndAlso rowIndex <= Rows.Count)
            Return New GridTableCellStyleInfo With {.TableCellIdentity = New GridTableCellIdentity(d, element), .ReadOnly = d IsNot Nothing AndAlso d.ReadOnly}
        End Function

        ''' <summary>The cell (header cells included) at a point of this control; False elsewhere.</summary>
        Public Function PointToRowCol(pt As System.Drawing.Point, ByRef rowIndex As Integer, ByRef colIndex As Integer) As Boolean
            Dim hit = HitTest(pt.X, pt.Y)
            rowIndex = hit.RowIndex + 1
            colIndex = ColIndexOf(hit.ColumnIndex)
            Return hit.Type = DataGridViewHitTestType.Cell OrElse hit.Type = DataGridViewHitTestType.RowHeader OrElse hit.Type = DataGridViewHitTestType.ColumnHeader
        End Function

        Public Function GetViewStyleInfo(rowIndex As Integer, colIndex As Integer) As GridTableCellStyleInfo
            Return GetTableViewStyleInfo(rowIndex, colIndex)
        End Function

        ''' <summary>Visible columns in display order.</summary>
        Friend Function VisibleColumnList() As List(Of DataGridViewColumn)
            Return Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList()
        End Function

        Friend Function ColIndexOf(columnIndex As Integer) As Integer
            If columnIndex < 0 Then Return 0
            Return VisibleColumnList().IndexOf(Columns(columnIndex)) + 1
        End Function

        ''' <summary>The row added for a new record, until the user leaves it. It is a plain table row
        ''' (Mono's DataGridView shows a DataView.AddNew row twice once committed).</summary>
        Friend NewRow As DataRow

        Friend Function IsNewRecordRow(rowIndex As Integer) As Boolean
            Return NewRow IsNot Nothing AndAlso rowIndex >= 0 AndAlso rowIndex < Rows.Count AndAlso
                TryCast(Rows(rowIndex).DataBoundItem, DataRowView)?.Row Is NewRow
        End Function

        Friend Shared Function IsBlank(row As DataRow) As Boolean
            For Each c As DataColumn In row.Table.Columns
                Dim v = row(c)
                If Not (v Is DBNull.Value OrElse v.Equals(c.DefaultValue) OrElse "".Equals(v)) Then Return False
            Next
            Return True
        End Function

        ''' <summary>Row index of the new-record row, adding it if needed (after the edited cell is
        ''' validated and committed); -1 if new records are not allowed or the edit was refused.</summary>
        Friend Function NewRecordRow() As Integer
            If Owner.View Is Nothing OrElse Not Owner.TableDescriptor.AllowNew OrElse Owner.BrowseOnly Then Return -1
            If NewRow Is Nothing OrElse Not IsBlank(NewRow) Then
                If IsCurrentCellInEditMode Then EndEdit()
                If IsCurrentCellInEditMode Then Return -1
                Dim row = Owner.View.Table.NewRow()
                Try
                    Owner.View.Table.Rows.Add(row)
                Catch ex As Exception
                    Return -1
                End Try
                NewRow = row
            End If
            For i = Rows.Count - 1 To 0 Step -1
                If IsNewRecordRow(i) Then Return i
            Next
            Return -1
        End Function

        ' Leaving the new record keeps it if anything was entered, and drops it otherwise.
        Protected Overrides Sub OnCurrentCellChanged(e As EventArgs)
            MyBase.OnCurrentCellChanged(e)
            Dim row = NewRow
            If row Is Nothing OrElse IsNewRecordRow(CurrentCellAddress.Y) Then Return
            NewRow = Nothing
            If row.RowState <> DataRowState.Detached AndAlso IsBlank(row) Then row.Delete()
        End Sub

        ' Enter, Tab and (while editing) Escape are caught before the DataGridView or a form's KeyPreview
        ' act on them: ProcessCmdKey is the path under .NET, ProcessKeyPreview (keys of the editing box)
        ' and ProcessKeyMessage (keys of the grid itself) the paths under Mono.
        Private Function HandleDialogKey(keyData As Keys) As Boolean
            Dim code = keyData And Keys.KeyCode
            If code <> Keys.Enter AndAlso code <> Keys.Tab AndAlso Not (code = Keys.Escape AndAlso IsCurrentCellInEditMode) Then Return False
            Dim before = CurrentCellAddress
            Dim validations = m_validations
            If Not Owner.OnKeyDownEvent(New KeyEventArgs(keyData)) Then
                If code = Keys.Tab Then
                    ProcessTabKey(keyData)
                ElseIf code = Keys.Escape Then
                    CancelEditCore()
                ElseIf IsCurrentCellInEditMode AndAlso CurrentCellAddress = before AndAlso validations = m_validations Then
                    EndEditKeepFocus(False) ' Enter that nobody acted on: commit the edit and stay on the cell.
                End If
            End If
            Return True
        End Function

        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
            Return HandleDialogKey(keyData) OrElse MyBase.ProcessCmdKey(msg, keyData)
        End Function

        Protected Overrides Function ProcessKeyPreview(ByRef m As Message) As Boolean
            If m.Msg = WM_KEYDOWN AndAlso HandleDialogKey(CType(m.WParam.ToInt32(), Keys) Or ModifierKeys) Then Return True
            Return MyBase.ProcessKeyPreview(m)
        End Function

        Protected Overrides Function ProcessKeyMessage(ByRef m As Message) As Boolean
            If m.Msg = WM_KEYDOWN AndAlso HandleDialogKey(CType(m.WParam.ToInt32(), Keys) Or ModifierKeys) Then Return True
            Return MyBase.ProcessKeyMessage(m)
        End Function

        Private Const WM_KEYDOWN As Integer = &H100

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            If Owner.OnKeyDownEvent(e) Then Return
            If e.KeyCode = Keys.Delete AndAlso Not IsCurrentCellInEditMode Then
                DeleteCurrentRecord()
                e.Handled = True
            ElseIf e.KeyData = Keys.Down AndAlso CurrentCellAddress.Y = Rows.Count - 1 AndAlso Owner.TableDescriptor.AllowNew Then
                CurrentCell.MoveTo(Rows.Count + 1, CurrentCell.ColIndex)
                e.Handled = True
            Else
                MyBase.OnKeyDown(e)
            End If
        End Sub

        Private Sub EditingControl_KeyDown(sender As Object, e As KeyEventArgs)
            If e.KeyCode <> Keys.Enter AndAlso e.KeyCode <> Keys.Tab AndAlso e.KeyCode <> Keys.Escape Then Owner.OnKeyDownEvent(e)
        End Sub

        ''' <summary>What the Delete key does: RecordDeleting while the row is current, then the row goes.</summary>
        Friend Sub DeleteCurrentRecord()
            If Not Owner.TableDescriptor.AllowRemove OrElse Owner.BrowseOnly Then Return
            Dim rec = Owner.Table.CurrentRecord
            If rec Is Nothing Then Return
            Owner.OnRecordDeletingEvent(New RecordEventArgs(rec))
            If rec.RowView.Row Is NewRow Then NewRow = Nothing
            rec.RowView.Delete()
        End Sub

        ' A left click makes the clicked cell current before TableControlMouseDown is raised.
        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            If e.Button = MouseButtons.Left Then
                Dim hit = HitTest(e.X, e.Y)
                If hit.Type = DataGridViewHitTestType.None AndAlso e.Y > ColumnHeadersHeight Then
                    CurrentCell.MoveTo(Rows.Count + 1, 1) ' a click below the rows goes to the new record
                ElseIf hit.RowIndex >= 0 Then
                    Dim col = If(hit.ColumnIndex >= 0, hit.ColumnIndex, MyBase.CurrentCellAddress.X)
                    If col < 0 OrElse Not Columns(col).Visible Then col = If(VisibleColumnList().FirstOrDefault()?.Index, -1)
                    If col >= 0 Then SetCurrent(hit.RowIndex, col)
                End If
            End If
            Owner.OnMouseDownEvent(e)
            If Not IsDisposed AndAlso Visible Then MyBase.OnMouseDown(e)
        End Sub

        ''' <summary>Sends a key press through the same handling as a real one (test hook). While a cell
        ''' is edited only Enter, Tab and Escape act (type with Renderer.ControlText).</summary>
        Public Sub PerformKeyDown(keyData As Keys)
            If HandleDialogKey(keyData) OrElse IsCurrentCellInEditMode Then Return
            OnKeyDown(New KeyEventArgs(keyData))
        End Sub

        Friend Function SetCurrent(rowIndex As Integer, columnIndex As Integer) As Boolean
            Dim cur = MyBase.CurrentCell
            If cur IsNot Nothing AndAlso cur.RowIndex = rowIndex AndAlso cur.ColumnIndex = columnIndex Then Return True
            Try
                MyBase.CurrentCell = Rows(rowIndex).Cells(columnIndex)
            Catch ex As InvalidOperationException
            End Try
            cur = MyBase.CurrentCell
            Return cur IsNot Nothing AndAlso cur.RowIndex = rowIndex AndAlso cur.ColumnIndex = columnIndex
        End Function

        Protected Overrides Sub OnCellBeginEdit(e As DataGridViewCellCancelEventArgs)
            MyBase.OnCellBeginEdit(e)
            If e.Cancel Then Return
            If Not Owner.CanEdit(e.RowIndex, e.ColumnIndex) Then
                e.Cancel = True
                Return
            End If
            If RaiseCancelable(AddressOf Owner.OnBeginEditEvent, e.RowIndex, e.ColumnIndex, e) Then e.Cancel = True
        End Sub

        ' Raised only when the cell was edited and its text changed.
        Protected Overrides Sub OnCellValidating(e As DataGridViewCellValidatingEventArgs)
            MyBase.OnCellValidating(e)
            If e.Cancel OrElse m_inEvent OrElse Not IsCurrentCellInEditMode OrElse EditingControl Is Nothing Then Return
            If EditingControl.Text = m_editOriginal Then Return
            m_validations += 1
            If RaiseCancelable(AddressOf Owner.OnValidatingEvent, e.RowIndex, e.ColumnIndex, e) Then
                ' CancelEdit asked for while validating: put the old text back and stay on the cell.
                If EditingControl IsNot Nothing Then EditingControl.Text = m_editOriginal
                e.Cancel = True
            End If
        End Sub

        ''' <summary>Raises an event whose handler may call CurrentCell.CancelEdit; returns True if it did.</summary>
        Private Function RaiseCancelable(raise As Action(Of GridTableControlCancelEventArgs), rowIndex As Integer,
                                         columnIndex As Integer, inner As System.ComponentModel.CancelEventArgs) As Boolean
            m_inEvent = True
            m_cancelRequested = False
            Try
                raise(New GridTableControlCancelEventArgs(Me, rowIndex + 1, ColIndexOf(columnIndex), inner))
            Finally
                m_inEvent = False
            End Try
            Return m_cancelRequested
        End Function

        Friend Sub CancelEditCore()
            If m_inEvent Then
                m_cancelRequested = True
            ElseIf IsCurrentCellInEditMode Then
                EndEditKeepFocus(True)
            End If
        End Sub

        ' Mono leaves the focus nowhere when the editing box it had goes away.
        Private Sub EndEditKeepFocus(cancel As Boolean)
            Dim hadFocus = ContainsFocus
            If cancel Then MyBase.CancelEdit()
            EndEdit()
            If hadFocus AndAlso Not ContainsFocus Then Focus()
        End Sub

        Protected Overrides Sub OnEditingControlShowing(e As DataGridViewEditingControlShowingEventArgs)
            MyBase.OnEditingControlShowing(e)
            RemoveHandler e.Control.KeyDown, AddressOf EditingControl_KeyDown ' the editing box is reused
            AddHandler e.Control.KeyDown, AddressOf EditingControl_KeyDown
            Dim cell = MyBase.CurrentCell
            Dim style = Owner.TableDescriptor.Columns(cell.ColumnIndex).Appearance.AnyRecordFieldCell
            ' Numbers are edited without the display format, so the typed text parses back.
            If style.Format <> "" AndAlso IsNumber(cell.Value) Then e.Control.Text = Convert.ToString(cell.Value)
            Dim tb = TryCast(e.Control, TextBox)
            If tb IsNot Nothing Then
                tb.MaxLength = If(style.MaxLength > 0, style.MaxLength, 32767)
                Dim list = TryCast(style.DataSource, DataTable)
                If style.CellType = GridCellTypeName.GridListControl AndAlso list IsNot Nothing AndAlso list.Columns.Contains(style.ValueMember) Then
                    Dim values As New AutoCompleteStringCollection
                    For Each r As DataRow In list.Rows
                        values.Add(Convert.ToString(r(style.ValueMember)))
                    Next
                    tb.AutoCompleteCustomSource = values
                    tb.AutoCompleteSource = AutoCompleteSource.CustomSource
                    tb.AutoCompleteMode = AutoCompleteMode.Suggest
                Else
                    tb.AutoCompleteMode = AutoCompleteMode.None
                End If
            End If
            m_editOriginal = e.Control.Text
        End Sub

        Private Shared Function IsNumber(v As Object) As Boolean
            If v Is Nothing Then Return False
            Dim t = Type.GetTypeCode(v.GetType())
            Return t >= TypeCode.SByte AndAlso t <= TypeCode.Decimal
        End Function

        Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
            MyBase.OnCellFormatting(e)
            If e.ColumnIndex < 0 OrElse e.ColumnIndex >= Owner.TableDescriptor.Columns.Count Then Return
            Dim style = Owner.TableDescriptor.Columns(e.ColumnIndex).Appearance.AnyRecordFieldCell
            e.CellStyle.Alignment = CType(CInt(Math.Pow(16, style.VerticalAlignment) * Math.Pow(2, style.HorizontalAlignment)), DataGridViewContentAlignment)
            Dim f = TryCast(e.Value, IFormattable)
            If style.Format <> "" AndAlso f IsNot Nothing Then
                e.Value = f.ToString(style.Format, Nothing).Trim()
                e.FormattingApplied = True
            End If
        End Sub

        ' Typed numbers may carry spaces (as the display format writes them); empty text means no value.
        Protected Overrides Sub OnCellParsing(e As DataGridViewCellParsingEventArgs)
            MyBase.OnCellParsing(e)
            Dim s = TryCast(e.Value, String)
            If s Is Nothing OrElse e.ParsingApplied OrElse e.DesiredType Is GetType(String) Then Return
            s = s.Replace(" ", "").Replace(ChrW(160), "")
            Try
                e.Value = If(s = "", CObj(DBNull.Value), Convert.ChangeType(s, e.DesiredType))
                e.ParsingApplied = True
            Catch ex As Exception
            End Try
        End Sub

        ' A value that does not fit the column keeps the cell in edit mode, without a message box.
        Protected Overrides Sub OnDataError(displayErrorDialogIfNoHandler As Boolean, e As DataGridViewDataErrorEventArgs)
            e.ThrowException = False
            e.Cancel = True
        End Sub

        Protected Overrides Sub OnCellEndEdit(e As DataGridViewCellEventArgs)
            MyBase.OnCellEndEdit(e)
            Owner.UpdateSummary()
        End Sub
    End Class
End Namespace

Namespace Syncfusion.Windows.Forms.Grid
    ''' <summary>The current cell, in the caller's indexes (see GridTableControl).</summary>
    Public Class GridCurrentCell
        Private ReadOnly m_grid As Global.Syncfusion.Windows.Forms.Grid.Grouping.GridTableControl

        Friend Sub New(grid As Global.Syncfusion.Windows.Forms.Grid.Grouping.GridTableControl)
            m_grid = grid
            Renderer = New GridCellRendererBase(grid)
        End Sub

        Public ReadOnly Property Renderer As GridCellRendererBase

        Public ReadOnly Property RowIndex As Integer
            Get
                Return If(m_grid.CurrentCellAddress.Y < 0, 0, m_grid.CurrentCellAddress.Y + 1)
            End Get
        End Property

        Public ReadOnly Property ColIndex As Integer
            Get
                Return m_grid.ColIndexOf(m_grid.CurrentCellAddress.X)
            End Get
        End Property

        ''' <summary>Moves to a cell, validating the edited cell first. A row past the last record is the
        ''' new-record row when new records are allowed; other indexes are clamped. False if the move
        ''' was refused.</summary>
        Public Function MoveTo(rowIndex As Integer, colIndex As Integer) As Boolean
            Dim g = m_grid
            Dim r = Math.Max(rowIndex - 1, 0)
            If r >= g.Rows.Count Then r = If(g.Owner.TableDescriptor.AllowNew, g.NewRecordRow(), g.Rows.Count - 1)
            If r < 0 Then Return False
            Dim cols = g.VisibleColumnList()
            If cols.Count = 0 Then Return False
            Dim c = cols(Math.Min(Math.Max(colIndex, 1), cols.Count) - 1).Index
            Return g.SetCurrent(r, c)
        End Function

        Public Function BeginEdit() As Boolean
            If m_grid.IsCurrentCellInEditMode Then Return True
            If m_grid.CurrentCellAddress.X < 0 Then Return False
            Return m_grid.BeginEdit(True)
        End Function

        ''' <summary>Leaves edit mode and restores the cell's value. Called from a BeginEdit or
        ''' Validating handler, it refuses the edit once the handler returns.</summary>
        Public Sub CancelEdit()
            m_grid.CancelEditCore()
        End Sub
    End Class

    Public Class GridCellRendererBase
        Private ReadOnly m_grid As Global.Syncfusion.Windows.Forms.Grid.Grouping.GridTableControl

        Friend Sub New(grid As Global.Syncfusion.Windows.Forms.Grid.Grouping.GridTableControl)
            m_grid = grid
        End Sub

        ''' <summary>The text being edited (the shown text when not editing). Setting it starts editing
        ''' if needed and replaces the text.</summary>
        Public Property ControlText As String
            Get
                If m_grid.EditingControl IsNot Nothing Then Return m_grid.EditingControl.Text
                Dim cell = DirectCast(m_grid, DataGridView).CurrentCell
                Return If(cell Is Nothing, "", Convert.ToString(cell.FormattedValue))
            End Get
            Set(value As String)
                If m_grid.EditingControl Is Nothing Then m_grid.BeginEdit(True)
                If m_grid.EditingControl IsNot Nothing Then m_grid.EditingControl.Text = value
            End Set
        End Property
    End Class
End Namespace
