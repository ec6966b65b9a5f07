' Keeps one public field for each kind of list and leaves in it the code chosen from whichever
' list was bound to Grelha. Tag carries the outcome: the Enter and click handlers set it to "CR"
' just before closing, and each Closing handler clears its own field when Tag does not start with
' "CR", so Escape or the close box leaves that field empty. The Carregar methods for banks,
' agencies and accounts bind a table keyed on its codigo column, and Limpar at load starts every
' field empty.
Imports Geral
''' <summary>
''' Picker window over one list: dates, banks, agencies or accounts. Grelha is read-only. Enter takes
''' the current record, a left click the record clicked; its code goes in the matching public field
''' and the window closes.
''' Every handler below listens to the same Grelha and form events, so one selection runs all of
''' them, and each reads its own column.
''' </summary>
Public Class FrmListas

    ''' <summary>
    ''' Empty text means nothing was picked; a value is set only from a non-empty cell.
    ''' </summary>
    Public DataSelecionada As String = String.Empty
    Public BancoSelecionado As String = String.Empty
    Public AgSelecionada As String = String.Empty
    Public ContaSelecionada As String = String.Empty

    ''' <summary>
    ''' Called by Lista once the list is bound: the list is read-only and the grid takes the width
    ''' that Lista gave the window.
    ''' </summary>
    Public Sub Lista_Act()
        Grelha.TableDescriptor.AllowEdit = False
        Grelha.TableDescriptor.AllowNew = False
        Grelha.TableDescriptor.AllowRemove = False
        Grelha.Width = ClientSize.Width
    End Sub

    ''' <summary>
    ''' Clearing at load means that values from an earlier use do not survive into this showing.
    ''' </summary>
    Private Sub FrmListas_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Limpar()
    End Sub

    Public Sub Limpar()

        DataSelecionada = ""
        BancoSelecionado = ""
        AgSelecionada = ""
        ContaSelecionada = ""

    End Sub

    ''' <summary>
    ''' Runs on Enter for every list, but only a list with a Data column sets DataSelecionada.
    ''' </summary>
    Private Sub Grelha_TableControlCurrentCellKeyDown(sender As Object, e As Syncfusion.Windows.Forms.Grid.Grouping.GridTableControlKeyEventArgs) Handles Grelha.TableControlCurrentCellKeyDown

        If e.Inner.KeyCode = Keys.Return Then


            ' TemColuna keeps this handler from reading a Data column that a bank, agency or
            ' account list does not have.
            If Grelha.Table.CurrentRecord IsNot Nothing AndAlso TemColuna("Data") Then

                If Grelha.Table.CurrentRecord.GetValue("Data") > "" Then
                    DataSelecionada = Grelha.Table.CurrentRecord.GetValue("Data")
                End If

            End If

            ' Handled stops the grid from also moving down a row; Tag is set before Close so that
            ' the Closing handlers keep the selection.
            e.Inner.Handled = True
            Me.Tag = "CR"

            Me.Close()

        End If

    End Sub

    ''' <summary>
    ''' Any attempt to edit is cancelled and the cell is put back in place, so typing cannot change
    ''' the list. Each of the four lists has a copy of this handler, and all of them run.
    ''' </summary>
    Private Sub Grelha_TableControlCurrentCellBeginEdit(sender As Object, e As Syncfusion.Windows.Forms.Grid.Grouping.GridTableControlCancelEventArgs) Handles Grelha.TableControlCurrentCellBeginEdit
        e.TableControl.CurrentCell.CancelEdit()
        e.TableControl.CurrentCell.MoveTo(e.RowIndex, e.ColIndex)
    End Sub

    Private Sub Grelha_TableControlMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Grelha.TableControlMouseDown

        ' A left click on a record selects that record; elsewhere it selects nothing.
        If CliqueNumRegisto(e) Then

            ' Same date rule as the Enter handler, applied after CliqueNumRegisto has made the
            ' clicked record current.
            If Grelha.Table.CurrentRecord IsNot Nothing AndAlso TemColuna("Data") Then

                If Grelha.Table.CurrentRecord.GetValue("Data") > "" Then
                    DataSelecionada = Grelha.Table.CurrentRecord.GetValue("Data")
                End If

            End If

            Me.Tag = "CR"
            Me.Close()

        End If

    End Sub

    ''' <summary>
    ''' True when the list has the column; each handler below reads only a list that has its own.
    ''' </summary>
    Private Function TemColuna(ByVal sColuna As String) As Boolean
        Return CType(Grelha.DataSource, DataTable).Columns.Contains(sColuna)
    End Function

    ''' <summary>
    ''' True for a left click on a record, which it makes current so that the handlers read the
    ''' record clicked. A click on a header or outside the rows picks nothing.
    ''' </summary>
    Private Function CliqueNumRegisto(ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean
        Dim iLinha, iColuna As Integer
        If e.Button <> Windows.Forms.MouseButtons.Left OrElse Not Grelha.TableControl.PointToRowCol(e.Location, iLinha, iColuna) Then Return False
        If Not Grelha.TableControl.GetTableViewStyleInfo(iLinha, iColuna).TableCellIdentity.DisplayElement.IsRecord() Then Return False
        Return Grelha.TableControl.CurrentCell.MoveTo(iLinha, iColuna)
    End Function

    ''' <summary>
    ''' Without "CR" the window was closed without a pick, and the date is cleared. If Tag was never
    ''' set, Left of Nothing gives an empty string, which also counts as no pick.
    ''' </summary>
    Private Sub FrmListas_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        If Microsoft.VisualBasic.Left(Me.Tag, 2) = "CR" Then
            'está bem
        Else

            DataSelecionada = ""

        End If

    End Sub

    ''' <summary>
    ''' Escape closes without setting Tag, so each Closing handler clears its field.
    ''' </summary>
    Private Sub FrmListas_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If e.KeyData = Keys.Escape Then
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' ValueMember is set before DataSource; the handlers read the code column by name from the
    ''' current record.
    ''' </summary>
    Public Sub CarregarBancos(ByVal dt As DataTable)

        With Grelha
            .ValueMember = "codigo"
            .DataSource = dt
        End With

    End Sub

    Private Sub GrelhaBco_TableControlCurrentCellKeyDown(sender As Object, e As Syncfusion.Windows.Forms.Grid.Grouping.GridTableControlKeyEventArgs) Handles Grelha.TableControlCurrentCellKeyDown

        If e.Inner.KeyCode = Keys.Return Then

            ' The bank, agency and account handlers all test for the same Codigo column, so on any
            ' of those lists all three fields receive the same picked code.
            If Grelha.Table.CurrentRecord IsNot Nothing AndAlso TemColuna("Codigo") Then

                If Grelha.Table.CurrentRecord.GetValue("CODIGO") > "" Then
                    BancoSelecionado = Grelha.Table.CurrentRecord.GetValue("Codigo")
                End If

            End If

            e.Inner.Handled = True
            Me.Tag = "CR"

            Me.Close()

        End If

    End Sub

    Private Sub GrelhaBco_TableControlCurrentCellBeginEdit(sender As Object, e As Syncfusion.Windows.Forms.Grid.Grouping.GridTableControlCancelEventArgs) Handles Grelha.TableControlCurrentCellBeginEdit
        e.TableControl.CurrentCell.CancelEdit()
        e.TableControl.CurrentCell.MoveTo(e.RowIndex, e.ColIndex)
    End Sub

    Private Sub GrelhaBco_TableControlMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Grelha.TableControlMouseDown

        If CliqueNumRegisto(e) Then

            If Grelha.Table.CurrentRecord IsNot Nothing AndAlso TemColuna("Codigo") Then

                If Grelha.Table.CurrentRecord.GetValue("Codigo") > "" Then
                    BancoSelecionado = Grelha.Table.CurrentRecord.GetValue("Codigo")
                End If

            End If

            Me.Tag = "CR"
            Me.Close()

        End If

    End Sub

    ''' <summary>
    ''' Clears BancoSelecionado on a close without a pick, following the same Tag rule as the other
    ''' Closing handlers.
    ''' </summary>
    Private Sub FrmListasBco_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        If Microsoft.VisualBasic.Left(Me.Tag, 2) = "CR" Then
            'está bem
        Else

            BancoSelecionado = ""

        End If

    End Sub

    Private Sub FrmListasBco_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If e.KeyData = Keys.Escape Then
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Binds the agency list in the same way as CarregarBancos.
    ''' </summary>
    Public Sub CarregarAgBanco(ByVal dt As DataTable)

        With Grelha
            .ValueMember = "codigo"
            .DataSource = dt
        End With

    End Sub

    Private Sub GrelhaAg_TableControlCurrentCellKeyDown(sender As Object, e As Syncfusion.Windows.Forms.Grid.Grouping.GridTableControlKeyEventArgs) Handles Grelha.TableControlCurrentCellKeyDown

        If e.Inner.KeyCode = Keys.Return Then

            If Grelha.Table.CurrentRecord IsNot Nothing AndAlso TemColuna("Codigo") Then

                If Grelha.Table.CurrentRecord.GetValue("CODIGO") > "" Then
                    AgSelecionada = Grelha.Table.CurrentRecord.GetValue("Codigo")
                End If

            End If

            e.Inner.Handled = True
            Me.Tag = "CR"

            Me.Close()

        End If

    End Sub

    Private Sub GrelhaAg_TableControlCurrentCellBeginEdit(sender As Object, e As Syncfusion.Windows.Forms.Grid.Grouping.GridTableControlCancelEventArgs) Handles Grelha.TableControlCurrentCellBeginEdit
        e.TableControl.CurrentCell.CancelEdit()
        e.TableControl.CurrentCell.MoveTo(e.RowIndex, e.ColIndex)
    End Sub

    Private Sub GrelhaAg_TableControlMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Grelha.TableControlMouseDown

        If CliqueNumRegisto(e) Then

            If Grelha.Table.CurrentRecord IsNot Nothing AndAlso TemColuna("Codigo") Then

                If Grelha.Table.CurrentRecord.GetValue("Codigo") > "" Then
                    AgSelecionada = Grelha.Table.CurrentRecord.GetValue("Codigo")
                End If

            End If

            Me.Tag = "CR"
            Me.Close()

        End If

    End Sub

    Private Sub FrmListasAg_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        If Microsoft.VisualBasic.Left(Me.Tag, 2) = "CR" Then
            'está bem
        Else

            AgSelecionada = ""

        End If

    End Sub

    Private Sub FrmListasAg_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If e.KeyData = Keys.Escape Then
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Binds the account list in the same way; ContaSelecionada is then set by the handlers below.
    ''' </summary>
    Public Sub CarregarContas(ByVal dt As DataTable)

        With Grelha
            .ValueMember = "codigo"
            .DataSource = dt
        End With

    End Sub

    Private Sub GrelhaCt_TableControlCurrentCellKeyDown(sender As Object, e As Syncfusion.Windows.Forms.Grid.Grouping.GridTableControlKeyEventArgs) Handles Grelha.TableControlCurrentCellKeyDown

        If e.Inner.KeyCode = Keys.Return Then

            If Grelha.Table.CurrentRecord IsNot Nothing AndAlso TemColuna("Codigo") Then

                If Grelha.Table.CurrentRecord.GetValue("CODIGO") > "" Then
                    ContaSelecionada = Grelha.Table.CurrentRecord.GetValue("Codigo")
                End If

            End If

            e.Inner.Handled = True
            Me.Tag = "CR"

            Me.Close()

        End If

    End Sub

    Private Sub GrelhaCt_TableControlCurrentCellBeginEdit(sender As Object, e As Syncfusion.Windows.Forms.Grid.Grouping.GridTableControlCancelEventArgs) Handles Grelha.TableControlCurrentCellBeginEdit
        e.TableControl.CurrentCell.CancelEdit()
        e.TableControl.CurrentCell.MoveTo(e.RowIndex, e.ColIndex)
    End Sub

    Private Sub GrelhaCt_TableControlMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Grelha.TableControlMouseDown

        If CliqueNumRegisto(e) Then

            If Grelha.Table.CurrentRecord IsNot Nothing AndAlso TemColuna("Codigo") Then

                If Grelha.Table.CurrentRecord.GetValue("Codigo") > "" Then
                    ContaSelecionada = Grelha.Table.CurrentRecord.GetValue("Codigo")
                End If

            End If

            Me.Tag = "CR"
            Me.Close()

        End If

    End Sub

    Private Sub FrmListasCt_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        If Microsoft.VisualBasic.Left(Me.Tag, 2) = "CR" Then
            'está bem
        Else

            ContaSelecionada = ""

        End If

    End Sub

    Private Sub FrmListasCt_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If e.KeyData = Keys.Escape Then
            Me.Close()
        End If

    End Sub

End Class
