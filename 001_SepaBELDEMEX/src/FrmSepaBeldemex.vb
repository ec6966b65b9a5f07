Imports System.ComponentModel
Imports System.Threading
Imports System.Xml

Imports Syncfusion.Drawing
Imports Syncfusion.Grouping
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms.Grid.Grouping
Imports Syncfusion.GridHelperClasses

Public Class FrmSepaBeldemex

    ''' <summary>
    ''' Makes Dtp_DataPr_Validating skip its reload when True. Leaving a grid cell, the exit button
    ''' and closing the form set it; Limpar clears it.
    ''' </summary>
    Dim myQueroSair As Boolean = False
    ''' <summary>
    ''' Accent and symbol table used by ConverteLetras. Indexes run from 1 to 61 in the first
    ''' dimension, with column 1 holding the character to match and column 2 its replacement. Row 0
    ''' and column 0 stay unused.
    ''' </summary>
    Dim Letras(61, 2) As String
    ''' <summary>
    ''' Shared data-access object for the preparation table, the movements and the country, postal
    ''' and company lookups.
    ''' </summary>
    Dim oDados As New CL_Dados
    ''' <summary>
    ''' The my- table is what LerData returned; dtDetalhe is the copy or empty clone that Grelha is
    ''' bound to and edits.
    ''' </summary>
    Dim myDtDetalhe, dtDetalhe As DataTable
    ''' <summary>
    ''' Same pair as above for the print grid, filled by CarregaDetalheImp from LerData_Imp.
    ''' </summary>
    Dim myDtDetalheImp, dtDetalheImp As DataTable
    ''' <summary>
    ''' Employee list that feeds the CodFunc drop-down in Grelha; Load fills it before any grid is
    ''' built.
    ''' </summary>
    Dim dtFuncGrelha As DataTable
    Dim myDtFunc As DataTable
    ''' <summary>
    ''' Ids of saved rows deleted in Grelha, kept from index 1 upward. Bt_Atual_Click resets it to a
    ''' single unused slot 0. RecordDeleting and GravarPreparar need that allocation, and the save
    ''' and generate buttons only become enabled after Bt_Atual_Click has run.
    ''' </summary>
    Dim RegistosAApagar() As Long
    ''' <summary>
    ''' True only while the loaded date has saved rows; Bt_Copia_Click refuses to open the copy
    ''' controls otherwise.
    ''' </summary>
    Dim bPodeCopiar As Boolean = False
    ''' <summary>
    ''' Company data read once by LerEmpresa at load, already passed through ConverteLetras and cut
    ''' to length, and written into the header, debtor and ultimate-debtor parts of each XML file.
    ''' </summary>
    Dim NomeEmpresa As String
    Dim MoradaEmpresa As String
    Dim CodPostalEmpresa As String
    Dim PaisEmpresa As String
    Dim NIFEmpresa As String
    Dim LocalEmpresa As String
    Dim PaisExtEmpresa As String
    ''' <summary>
    ''' One-shot flag: a rejected cell sets it, and the grid's KeyDown handler then ignores the next
    ''' key and clears the flag.
    ''' </summary>
    Dim IgnoraKeyDown As Boolean = False
    ''' <summary>
    ''' Full path of the XML file most recently written by EscreveXML. ProcessaSepa reads it right
    ''' after each ProcessaBanco call to store it against that account's rows.
    ''' </summary>
    Public Fx As String
    Public Mensagem As String
    ''' <summary>
    ''' Database name taken from the connection settings in LigaBD. It becomes the suffix of each
    ''' file's MsgId.
    ''' </summary>
    Dim sEmpresaNome As String

    ''' <summary>
    ''' LigaBD runs before any data call here because it is what fills mySession's connection
    ''' details. CarregaLetras must run before LerEmpresa, which converts the company texts with
    ''' Letras.
    ''' </summary>
    Private Sub FrmSepaBeldemex_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        LigaBD()
        CriaTabelaSepa()
        ' Centres the form in the working area, using integer division. Example: height 1040 and
        ' form 600 give Top 520 - 300 = 220.
        Me.Top = (My.Computer.Screen.WorkingArea.Height \ 2) - (Me.Height \ 2)
        Me.Left = (My.Computer.Screen.WorkingArea.Width \ 2) - (Me.Width \ 2)

        Limpar()
        CarregaLetras()
        Dim oDadosFunc = New CL_Funcionarios()
        ' Loaded once per form session, so employees added later do not show in the CodFunc
        ' drop-down until the form is reopened.
        dtFuncGrelha = oDadosFunc.Lista()

        ' Reads the company only once, so changes made to it while the form is open do not reach
        ' the XML.
        LerEmpresa()

        Label5.Text = "Versão: " + My.Application.Info.Version.ToString

    End Sub

    ''' <summary>
    ''' Builds the path of the settings file under the PUBLIC folder, makes sure the file has
    ''' server, user, password and database entries, and copies the resulting connection details
    ''' into mySession.
    ''' </summary>
    Private Sub LigaBD()

        Dim XmlIni As String = String.Empty

        ' Lets FrmSepaBeldemex_KeyDown see Enter and Escape before the focused control does.
        KeyPreview = True

        '------------------------------------------------------
        ''Ficheiro de configurações >> isiSepaBeldemex.isi
        '------------------------------------------------------
        Dim dir As New Geral.Base
        ' The LORVENO folder is created first so that the settings file can be written into it on
        ' the first run.
        dir.Directoria_Criar(Environment.GetEnvironmentVariable("PUBLIC") + "\LORVENO")
        dir = Nothing
        XmlIni = Environment.GetEnvironmentVariable("PUBLIC") + "\LORVENO\isiSepaBeldemex.isi"
        '-------------------------------------------------

        '---------------------------------------
        ''Iniciar sessão
        '---------------------------------------
        mySession = New cl_sessao With {.FicheiroIni = XmlIni}

        '---------------------------------------------
        ''Defenir ligações à BD
        '---------------------------------------------
        Dim ConnKey As String = String.Empty
        Dim ServidorKey As String = String.Empty
        Dim SqlUserKey As String = String.Empty
        Dim SqlPasswordKey As String = String.Empty
        Dim sEmpresa As String = String.Empty

        ' Reader over the same settings file, used only to check that its four connection keys are
        ' present.
        Dim ini As New Geral.ini With {.FicheiroIni = XmlIni}

        'Se não ficheiro .Isi ou se as chaves estão vazias, cria a ligação aos dados
        If IO.File.Exists(mySession.FicheiroIni) = False Then
            Dim dad As New Geral.Base
            ' When creating the connection settings fails, End stops the whole application at
            ' once; the form never finishes loading.
            If dad.Ligacaodados_Criar(mySession.FicheiroIni) = False Then
                dad = Nothing
                End
            End If
        Else
            ' The file exists, but if any one of the four keys is empty the settings are asked for
            ' again, the same as when there is no file.
            If ini.Ler("SQL", "Servidor") = "" Or ini.Ler("Sql", "Username") = "" Or ini.Ler("Sql", "Password") = "" Or ini.Ler("Sql", "Empresa") = "" Then
                Dim dad As New Geral.Base
                If dad.Ligacaodados_Criar(mySession.FicheiroIni) = False Then
                    dad = Nothing
                    End
                End If
            End If
        End If

        Dim oDados As New Geral.Base

        ' Only when LigacaoBaseDados returns True are the keys copied into mySession. Otherwise
        ' the session keeps just its settings path, and sEmpresaNome stays unset, leaving the
        ' MsgId suffix empty.
        If oDados.LigacaoBaseDados(ConnKey, ServidorKey, SqlUserKey, SqlPasswordKey, sEmpresa, mySession.FicheiroIni) Then
            With mySession
                .ConnectionString = ConnKey
                .Servidor = ServidorKey
                .SqlUser = SqlUserKey
                .SqlPassword = SqlPasswordKey
                .NomeBaseDados = sEmpresa
                .FicheiroIni = Environment.GetEnvironmentVariable("PUBLIC") + "\LORVENO\isiSepaBeldemex.isi"
            End With
            ' Kept on the form for EscreveXML, which appends it to each file's MsgId.
            sEmpresaNome = sEmpresa
        End If

        oDados = Nothing

        Dim myM As New Geral.Sistema
        myM = Nothing

    End Sub

    ''' <summary>
    ''' Returns the form to its starting state: today's dates, no folder, manual company account off
    ''' with its fields disabled, grid hidden, copy controls hidden, and the save and generate
    ''' buttons off until CarregaGrelha enables them.
    ''' </summary>
    Public Sub Limpar()

        dtp_DataPr.Value = Now
        dtp_DataTr.Value = Now
        Tb_Folder.Text = ""
        Tb_Banco.Text = ""
        Tb_Ag.Text = ""
        Tb_Conta.Text = ""
        ' Unchecking here without raising Click keeps the bank, agency and account fields
        ' disabled, in step with the lines below.
        Cb_Disponibilidade.Checked = False
        Tb_Banco.Enabled = False
        Tb_Ag.Enabled = False
        Tb_Conta.Enabled = False
        Bt_Lista_Banco.Enabled = False
        Bt_Lista_Ag.Enabled = False
        Bt_Lista_Contas.Enabled = False
        Grelha.Visible = False
        ' Clearing the flag lets the next exit from the date picker reload the grid.
        myQueroSair = False
        Label4.Visible = False
        dtp_Copia.Visible = False
        Bt_Copiar.Visible = False
        bPodeCopiar = False
        Bt_Conf.Enabled = False
        BtGerar.Enabled = False

    End Sub

    ''' <summary>
    ''' Limpar resets myQueroSair to False straight after it is set here, so the reset form reloads
    ''' normally on the next date exit.
    ''' </summary>
    Private Sub Bt_cancelar_Click(sender As Object, e As EventArgs) Handles Bt_cancelar.Click

        myQueroSair = True
        Limpar()

    End Sub

    Private Sub Bt_sair_Click(sender As Object, e As EventArgs) Handles Bt_sair.Click

        myQueroSair = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' Closing is never refused; the flag is raised so that the date picker's validation does not
    ''' reload the grid during shutdown.
    ''' </summary>
    Private Sub FrmSepaBeldemex_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        myQueroSair = True
        e.Cancel = False

    End Sub

    ''' <summary>
    ''' Depends on KeyPreview, which LigaBD turns on. Enter moves focus to the next control and
    ''' Escape to the previous one.
    ''' </summary>
    Private Sub FrmSepaBeldemex_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown

        If e.KeyData = Keys.Enter Then
            e.SuppressKeyPress = True
            ' The key press is suppressed so that the focused control does not also act on the
            ' Enter.
            SendKeys.Send("{TAB}")
        End If

        If e.KeyData = Keys.Escape Then
            e.SuppressKeyPress = True
            ' "+{TAB}" is Shift+Tab, which moves focus backwards.
            SendKeys.Send("+{TAB}")
        End If

    End Sub

    ''' <summary>
    ''' Opens the bank picker. A picked code fills Tb_Banco, and the Tab sent afterwards moves focus
    ''' on, which runs Tb_Banco_Validating on the new value.
    ''' </summary>
    Private Sub Bt_Lista_Banco_Click(sender As Object, e As EventArgs) Handles Bt_Lista_Banco.Click

        Dim myDadosL As New Cl_Listas
        Dim Valor As String
        Valor = myDadosL.Bancos
        ' A string compared with "" in this way is greater for any non-empty text, so an empty
        ' result from a cancelled picker leaves the field unchanged.
        If Valor > "" Then
            Tb_Banco.Text = Valor
            Tb_Banco.Select()
            SendKeys.Send("{TAB}")
        Else
            Tb_Banco.Select()
        End If
        myDadosL = Nothing

    End Sub

    ''' <summary>
    ''' Rejects a bank code the database does not know. An empty field is allowed, so the user can
    ''' leave it blank and move on.
    ''' </summary>
    Private Sub Tb_Banco_Validating(sender As Object, e As CancelEventArgs) Handles Tb_Banco.Validating

        If Trim(Tb_Banco.Text) = "" Then Exit Sub

        Dim myDados As New CL_Validacoes
        Dim myLista As List(Of String) = myDados.Banco(Tb_Banco.Text)
        ' The first item of the returned list is "0" when the code is not found.
        If myLista.Item(0) = "0" Then
            ' Cancelling the Validating event keeps focus in the field until the code is valid or
            ' cleared.
            e.Cancel = True
            MsgBox("O Banco indicado não existe!", vbCritical)
        Else
            e.Cancel = False
        End If

    End Sub

    ''' <summary>
    ''' The agency list is narrowed to the bank in Tb_Banco, so the bank must be filled first for
    ''' the list to match.
    ''' </summary>
    Private Sub Bt_Lista_Ag_Click(sender As Object, e As EventArgs) Handles Bt_Lista_Ag.Click

        Dim myDadosL As New Cl_Listas
        Dim Valor As String
        Valor = myDadosL.Agencias(Tb_Banco.Text)
        If Valor > "" Then
            Tb_Ag.Text = Valor
            Tb_Ag.Select()
            SendKeys.Send("{TAB}")
        Else
            Tb_Ag.Select()
        End If
        myDadosL = Nothing

    End Sub

    Private Sub Tb_Ag_Validating(sender As Object, e As CancelEventArgs) Handles Tb_Ag.Validating

        If Trim(Tb_Ag.Text) = "" Then Exit Sub

        Dim myDados As New CL_Validacoes
        ' The agency is checked together with the bank, so a valid agency code under a different
        ' bank is still rejected.
        Dim myLista As List(Of String) = myDados.Agencia(Tb_Ag.Text, Tb_Banco.Text)
        If myLista.Item(0) = "0" Then
            e.Cancel = True
            MsgBox("A Agência indicada não existe!", vbCritical)
        Else
            e.Cancel = False
        End If

    End Sub
    ''' <summary>
    ''' The account list is narrowed by both bank and agency.
    ''' </summary>
    Private Sub Bt_Lista_Contas_Click(sender As Object, e As EventArgs) Handles Bt_Lista_Contas.Click

        Dim myDadosL As New Cl_Listas
        Dim Valor As String
        Valor = myDadosL.Contas(Tb_Banco.Text, Tb_Ag.Text)
        If Valor > "" Then
            Tb_Conta.Text = Valor
            Tb_Conta.Select()
            SendKeys.Send("{TAB}")
        Else
            Tb_Conta.Select()
        End If
        myDadosL = Nothing

    End Sub

    Private Sub Tb_Conta_Validating(sender As Object, e As CancelEventArgs) Handles Tb_Conta.Validating

        If Trim(Tb_Conta.Text) = "" Then Exit Sub

        Dim myDados As New CL_Validacoes
        ' The account is checked against the bank and agency currently entered.
        Dim myLista As List(Of String) = myDados.Conta(Tb_Conta.Text, Tb_Banco.Text, Tb_Ag.Text)
        If myLista.Item(0) = "0" Then
            e.Cancel = True
            MsgBox("A Conta indicada não existe!", vbCritical)
        Else
            e.Cancel = False
        End If

    End Sub

    Private Sub Bt_Folder_Click(sender As Object, e As EventArgs) Handles Bt_Folder.Click
        EscolheFolder()
    End Sub

    ''' <summary>
    ''' Lets the user pick the output folder for the XML files. Tb_Folder is enabled only while the
    ''' dialog is open, so the path cannot be typed in by hand.
    ''' </summary>
    Public Sub EscolheFolder()

        Tb_Folder.Enabled = True

        If FolderBrowserDialog1.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Tb_Folder.Text = FolderBrowserDialog1.SelectedPath

            ' EscreveXML appends the file name directly to this text, so a trailing backslash is
            ' added when missing. Example: "C:\Out" becomes "C:\Out\", while "D:\" is kept as it
            ' is.
            If Mid(Tb_Folder.Text, Len(Tb_Folder.Text), 1) = "\" Then
            Else
                Tb_Folder.Text = Tb_Folder.Text + "\"
            End If

        Else
            ' Cancelling the dialog clears the folder, and BtGerar_Click then refuses to generate.
            Tb_Folder.Text = ""
        End If

        Tb_Folder.Enabled = False

    End Sub

    ''' <summary>
    ''' Generates the files for the loaded date. The order matters: GravarPreparar first writes the
    ''' grid to the database, because ProcessaSepa reads the movements from the database and not
    ''' from the grid.
    ''' </summary>
    Private Sub BtGerar_Click(sender As Object, e As EventArgs) Handles BtGerar.Click


        If Tb_Folder.Text = "" Then
            MsgBox("Deve preencher a Pasta!", vbCritical)
            Bt_Folder.Focus()
            Exit Sub
        End If

        GravarPreparar()

        ProcessaSepa()

        ' The report is built by reading the database again for the same date, which happens
        ' before Limpar resets dtp_DataPr to today.
        Bt_Imprimir_Click(sender, e)

        myQueroSair = True
        ' Limpar runs last because it changes the dates that ProcessaSepa and the report read.
        Limpar()

        dtp_DataPr.Select()
        MsgBox("Geração Sepa concluída!", vbCritical)

    End Sub

    ''' <summary>
    ''' Sets the grid's behaviour and look. The three flags decide whether rows may be added,
    ''' deleted or edited.
    ''' </summary>
    Public Sub ActGrelha(ByVal bPodeAdicionar As Boolean, ByVal bPodeApagar As Boolean, ByVal bPodeEditar As Boolean)

        With Grelha
            .GridVisualStyles = CType(9, Syncfusion.Windows.Forms.GridVisualStyles)
            .EnableAutoSize = True
            .Table.DefaultRecordRowHeight = 20
            .Table.DefaultColumnHeaderRowHeight = 20
            ' DisableCounters turns off the engine's record counters, a grouping feature this grid
            ' does not rely on.
            .AllowedOptimizations = EngineOptimizations.DisableCounters
            .TableOptions.AllowSortColumns = True
            .TableOptions.ListBoxSelectionMode = SelectionMode.One
            .TableOptions.ListBoxSelectionColorOptions = GridListBoxSelectionColorOptions.ApplySelectionColor
            .TableDescriptor.AllowEdit = bPodeEditar
            .TableDescriptor.AllowNew = bPodeAdicionar
            .TableDescriptor.AllowRemove = bPodeApagar
            .TopLevelGroupOptions.ShowCaption = False
            .BorderStyle = BorderStyle.None
        End With

    End Sub

    ''' <summary>
    ''' Binds dtDetalhe to Grelha and sets up each column. The columns are looked up by name, so the
    ''' table must have all of them even when it has no rows, which is why CarregaDetalhe binds an
    ''' empty clone in that case.
    ''' </summary>
    Public Sub ActGrelhaCampos()

        With Grelha

            .DataSource = dtDetalhe
            .TableOptions.AllowSelection = GridSelectionFlags.Row Or GridSelectionFlags.AlphaBlend
            .TableModel.Options.AlphaBlendSelectionColor = Color.Blue
            .TopLevelGroupOptions.ShowCaption = False

            'ID
            .TableDescriptor.Columns("Id").Width = 90
            .TableDescriptor.Columns("Id").HeaderText = "Id"
            .TableDescriptor.Columns("Id").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("Id").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            ' Id stays in the data but is hidden; GravarPreparar reads it to decide between
            ' updating a row and inserting one.
            .TableDescriptor.VisibleColumns.Remove("Id")

            'DataPrep
            .TableDescriptor.Columns("DataPrep").Width = 90
            .TableDescriptor.Columns("DataPrep").Appearance.AnyRecordFieldCell.Format = "dd-MM-yyyy"
            .TableDescriptor.Columns("DataPrep").HeaderText = "DataPrep"
            .TableDescriptor.Columns("DataPrep").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("DataPrep").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            ' DataPrep is hidden as well; GravarPreparar writes it back unchanged for rows that
            ' already exist.
            .TableDescriptor.VisibleColumns.Remove("DataPrep")

            'CodFunc
            .TableDescriptor.Columns("CodFunc").Width = 80
            .TableDescriptor.Columns("CodFunc").HeaderText = "Cód.Func"
            .TableDescriptor.Columns("CodFunc").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("CodFunc").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            ' CodFunc is edited as a list drop-down over dtFuncGrelha; the value typed or chosen
            ' goes to Grelha_TableControlCurrentCellValidating, which fills the rest of the row.
            .TableDescriptor.Columns("CodFunc").Appearance.AnyRecordFieldCell.CellType = GridCellTypeName.GridListControl
            .TableDescriptor.Columns("CodFunc").Appearance.AnyRecordFieldCell.DataSource = dtFuncGrelha
            .TableDescriptor.Columns("CodFunc").Appearance.AnyRecordFieldCell.ValueMember = "Código"
            .TableDescriptor.Columns("CodFunc").Appearance.AnyRecordFieldCell.DropDownStyle = CType(3, GridDropDownStyle)

            'Nome
            .TableDescriptor.Columns("Nome").Width = 385
            .TableDescriptor.Columns("Nome").HeaderText = "Nome Funcionário"
            .TableDescriptor.Columns("Nome").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("Nome").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("Nome").Appearance.AnyRecordFieldCell.MaxLength = 50
            ' Nome, NIBFunc and NIBEmpresa are read-only because cell validation fills them from
            ' the employee row or from the manual account fields; the Enter handler skips
            ' read-only cells.
            .TableDescriptor.Columns("Nome").ReadOnly = True

            'Valor
            .TableDescriptor.Columns("Montante").Width = 108
            .TableDescriptor.Columns("Montante").HeaderText = "Valor"
            .TableDescriptor.Columns("Montante").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Right
            .TableDescriptor.Columns("Montante").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            ' Shows the amount with groups of three digits and always two decimals; a value of
            ' 1234.5 is shown as 1 234.50.
            .TableDescriptor.Columns("Montante").Appearance.AnyRecordFieldCell.Format = "### ### ##0.00"

            'NIBFunc
            .TableDescriptor.Columns("NIBFunc").Width = 155
            .TableDescriptor.Columns("NIBFunc").HeaderText = "NIB Funcionário"
            .TableDescriptor.Columns("NIBFunc").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("NIBFunc").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("NIBFunc").Appearance.AnyRecordFieldCell.MaxLength = 50
            .TableDescriptor.Columns("NIBFunc").ReadOnly = True

            'NIBEmpresa
            .TableDescriptor.Columns("NIBEmpresa").Width = 155
            .TableDescriptor.Columns("NIBEmpresa").HeaderText = "NIB Empresa"
            .TableDescriptor.Columns("NIBEmpresa").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("NIBEmpresa").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("NIBEmpresa").Appearance.AnyRecordFieldCell.MaxLength = 50
            .TableDescriptor.Columns("NIBEmpresa").ReadOnly = True

            'BncEmpresa
            .TableDescriptor.Columns("BncEmpresa").Width = 155
            .TableDescriptor.Columns("BncEmpresa").HeaderText = "BNC Empresa"
            .TableDescriptor.Columns("BncEmpresa").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("BncEmpresa").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("BncEmpresa").Appearance.AnyRecordFieldCell.MaxLength = 50
            ' The three company account parts are hidden but kept on each record, because
            ' ProcessaSepa uses them to find the account's IBAN and BIC.
            .TableDescriptor.VisibleColumns.Remove("BncEmpresa")

            'BalEmpresa
            .TableDescriptor.Columns("BalEmpresa").Width = 155
            .TableDescriptor.Columns("BalEmpresa").HeaderText = "BAL Empresa"
            .TableDescriptor.Columns("BalEmpresa").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("BalEmpresa").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("BalEmpresa").Appearance.AnyRecordFieldCell.MaxLength = 50
            .TableDescriptor.VisibleColumns.Remove("BalEmpresa")

            'CntEmpresa
            .TableDescriptor.Columns("CntEmpresa").Width = 155
            .TableDescriptor.Columns("CntEmpresa").HeaderText = "CNT Empresa"
            .TableDescriptor.Columns("CntEmpresa").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("CntEmpresa").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("CntEmpresa").Appearance.AnyRecordFieldCell.MaxLength = 50
            .TableDescriptor.VisibleColumns.Remove("CntEmpresa")

            ' The summary rows are reset before the total row is added, because this method runs
            ' again on every reload of the grid.
            .TableDescriptor.SummaryRows = Nothing

            Dim CSum As New GridSummaryColumnDescriptor()
            CSum.DataMember = "Montante"
            ' Adds up Montante across all records and shows the result with two decimals in a
            ' yellow total row.
            CSum.Format = "{Sum:## ### ###.00}"
            CSum.Name = "Total"
            CSum.SummaryType = Syncfusion.Grouping.SummaryType.DoubleAggregate
            CSum.Appearance.AnySummaryCell.HorizontalAlignment = GridHorizontalAlignment.Right
            Dim RSum As New GridSummaryRowDescriptor("sum", "Total", CSum)
            RSum.Appearance.AnySummaryCell.Interior = New BrushInfo(Color.FromArgb(255, 231, 162))
            .TableDescriptor.SummaryRows.Add(RSum)

        End With

    End Sub

    ''' <summary>
    ''' Creates the preparation table only when NaoExisteTabela reports it missing, so repeated
    ''' loads leave the existing data alone.
    ''' </summary>
    Public Sub CriaTabelaSepa()

        If oDados.NaoExisteTabela = True Then
            oDados.CriaTabela()
        End If

    End Sub

    ''' <summary>
    ''' Fills Letras. Accented Portuguese letters map to their plain letter, and the listed
    ''' punctuation and symbols map to a space. Any change must keep the entries within 1 to 61,
    ''' because ConverteLetras scans exactly that range and the array is sized to 61.
    ''' </summary>
    Public Sub CarregaLetras()

        Letras(1, 1) = "à"
        Letras(1, 2) = "a"
        Letras(2, 1) = "á"
        Letras(2, 2) = "a"
        Letras(3, 1) = "ã"
        Letras(3, 2) = "a"
        Letras(4, 1) = "â"
        Letras(4, 2) = "a"
        Letras(5, 1) = "é"
        Letras(5, 2) = "e"
        Letras(6, 1) = "è"
        Letras(6, 2) = "e"
        Letras(7, 1) = "ê"
        Letras(7, 2) = "e"
        Letras(8, 1) = "í"
        Letras(8, 2) = "i"
        Letras(9, 1) = "ó"
        Letras(9, 2) = "o"
        Letras(10, 1) = "ò"
        Letras(10, 2) = "o"
        Letras(11, 1) = "ô"
        Letras(11, 2) = "o"
        Letras(12, 1) = "ú"
        Letras(12, 2) = "u"
        Letras(13, 1) = "û"
        Letras(13, 2) = "u"
        Letras(14, 1) = "ç"
        Letras(14, 2) = "c"
        Letras(15, 1) = "À"
        Letras(15, 2) = "A"
        Letras(16, 1) = "Á"
        Letras(16, 2) = "A"
        Letras(17, 1) = "Ã"
        Letras(17, 2) = "A"
        Letras(18, 1) = "Â"
        Letras(18, 2) = "A"
        Letras(19, 1) = "È"
        Letras(19, 2) = "E"
        Letras(20, 1) = "É"
        Letras(20, 2) = "E"
        Letras(21, 1) = "Ê"
        Letras(21, 2) = "E"
        Letras(22, 1) = "Í"
        Letras(22, 2) = "I"
        Letras(23, 1) = "Ò"
        Letras(23, 2) = "O"
        Letras(24, 1) = "Ó"
        Letras(24, 2) = "O"
        Letras(25, 1) = "Õ"
        Letras(25, 2) = "O"
        Letras(26, 1) = "Õ"
        Letras(26, 2) = "O"
        Letras(27, 1) = "Ú"
        Letras(27, 2) = "U"
        Letras(28, 1) = "Ù"
        Letras(28, 2) = "U"
        Letras(29, 1) = "Ç"
        Letras(29, 2) = "C"

        ' From here on, every symbol is replaced by a single space, so the text keeps its length
        ' instead of being shortened.
        Letras(30, 1) = "|"
        Letras(30, 2) = " "

        Letras(31, 1) = "\"
        Letras(31, 2) = " "
        Letras(32, 1) = "!"
        Letras(32, 2) = " "
        Letras(33, 1) = ControlChars.Quote
        Letras(33, 2) = " "
        Letras(34, 1) = "@"
        Letras(34, 2) = " "
        Letras(35, 1) = "#"
        Letras(35, 2) = " "
        Letras(36, 1) = "$"
        Letras(36, 2) = " "
        Letras(37, 1) = "%"
        Letras(37, 2) = " "
        Letras(38, 1) = "&"
        Letras(38, 2) = " "
        Letras(39, 1) = "/"
        Letras(39, 2) = " "
        Letras(40, 1) = "="
        Letras(40, 2) = " "
        Letras(41, 1) = "«"
        Letras(41, 2) = " "
        Letras(42, 1) = "»"
        Letras(42, 2) = " "
        Letras(43, 1) = "'"
        Letras(43, 2) = " "
        Letras(44, 1) = "}"
        Letras(44, 2) = " "
        Letras(45, 1) = "{"
        Letras(45, 2) = " "
        Letras(46, 1) = "]"
        Letras(46, 2) = " "
        Letras(47, 1) = "["
        Letras(47, 2) = " "
        Letras(48, 1) = "§"
        Letras(48, 2) = " "
        Letras(49, 1) = "£"
        Letras(49, 2) = " "
        Letras(50, 1) = "´"
        Letras(50, 2) = " "
        Letras(51, 1) = "`"
        Letras(51, 2) = " "
        Letras(52, 1) = "*"
        Letras(52, 2) = " "
        Letras(53, 1) = "~"
        Letras(53, 2) = " "
        Letras(54, 1) = "^"
        Letras(54, 2) = " "
        Letras(55, 1) = "º"
        Letras(55, 2) = " "
        Letras(56, 1) = "ª"
        Letras(56, 2) = " "
        Letras(57, 1) = ">"
        Letras(57, 2) = " "
        Letras(58, 1) = "<"
        Letras(58, 2) = " "
        Letras(59, 1) = ";"
        Letras(59, 2) = " "
        Letras(60, 1) = "_"
        Letras(60, 2) = " "
        ' Added after the symbols so the lower-case o with tilde is also covered; its position in
        ' the table does not matter, since any match counts.
        Letras(61, 1) = "õ"
        Letras(61, 2) = "o"

    End Sub

    ''' <summary>
    ''' Reloads the grid for dtp_DataPr's date and starts a new list of deletions, so deletions from
    ''' an earlier load are not carried over to this one.
    ''' </summary>
    Private Sub Bt_Atual_Click(sender As Object, e As EventArgs) Handles Bt_Atual.Click

        ' Slot 0 is never used to delete anything; RecordDeleting appends from index 1 onward.
        ReDim RegistosAApagar(0)
        CarregaDetalhe()
        CarregaGrelha()

    End Sub

    ''' <summary>
    ''' Layout has to come before the columns are set up. The save and generate buttons only come
    ''' alive once a grid has been loaded.
    ''' </summary>
    Public Sub CarregaGrelha()

        ActGrelha(True, True, True)

        ActGrelhaCampos()

        Grelha.Visible = True
        Bt_Conf.Enabled = True
        BtGerar.Enabled = True

    End Sub

    ''' <summary>
    ''' Reads the saved rows for dtp_DataPr's date into the table that Grelha will bind to.
    ''' </summary>
    Public Sub CarregaDetalhe()

        Dim DataC As String
        ' The date is passed to the data layer as yyyy-MM-dd text.
        DataC = Format(dtp_DataPr.Value, "yyyy-MM-dd")

        myDtDetalhe = oDados.LerData(DataC)
        If myDtDetalhe.Rows.Count > 0 Then
            bPodeCopiar = True
            ' Copy gives the grid its own table, so edits stay off myDtDetalhe until
            ' GravarPreparar writes them.
            dtDetalhe = myDtDetalhe.Copy
        Else
            bPodeCopiar = False
            ' Clone copies only the columns, which ActGrelhaCampos needs to find by name, and lets
            ' the user start a new preparation on an empty grid.
            dtDetalhe = myDtDetalhe.Clone
        End If

    End Sub

    ''' <summary>
    ''' Picks one of the dates already prepared and loads it through the same Tab-driven validation
    ''' as a typed date.
    ''' </summary>
    Private Sub Bt_Data_Click(sender As Object, e As EventArgs) Handles Bt_Data.Click

        Dim myDadosL As New Cl_Listas
        Dim Valor As String
        Valor = myDadosL.DatasPreparadas
        If Valor > "" Then
            ' The picker returns the date as text; CDate reads it in the current culture's date
            ' format.
            dtp_DataPr.Value = CDate(Valor)
            dtp_DataPr.Select()
            SendKeys.Send("{TAB}")
        Else
            dtp_DataPr.Select()
        End If
        myDadosL = Nothing

    End Sub

    ''' <summary>
    ''' Leaving the date picker reloads the grid for the new date, unless myQueroSair is True.
    ''' </summary>
    Private Sub Dtp_DataPr_Validating(sender As Object, e As CancelEventArgs) Handles dtp_DataPr.Validating

        If myQueroSair = True Then
            e.Cancel = False
        Else
            ' The CancelEventArgs is passed along as the EventArgs that Bt_Atual_Click expects; it
            ' is never cancelled here, so focus moves on.
            Bt_Atual_Click(sender, e)
        End If

    End Sub

    ''' <summary>
    ''' Checking the box enables the manual bank, agency and account fields; while it is checked,
    ''' cell validation takes the company account from them instead of from the employee's record.
    ''' </summary>
    Private Sub Cb_Disponibilidade_Click(sender As Object, e As EventArgs) Handles Cb_Disponibilidade.Click

        If Cb_Disponibilidade.Checked = True Then
            Tb_Banco.Enabled = True
            Tb_Ag.Enabled = True
            Tb_Conta.Enabled = True
            Bt_Lista_Banco.Enabled = True
            Bt_Lista_Ag.Enabled = True
            Bt_Lista_Contas.Enabled = True
        Else
            Tb_Banco.Enabled = False
            Tb_Ag.Enabled = False
            Tb_Conta.Enabled = False
            Bt_Lista_Banco.Enabled = False
            Bt_Lista_Ag.Enabled = False
            Bt_Lista_Contas.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Checks each CodFunc or Montante cell as it is left. A valid employee code fills the whole
    ''' row from that employee; any failure cancels the move, shows a message and clears the text
    ''' being edited.
    ''' </summary>
    Private Sub Grelha_TableControlCurrentCellValidating(ByVal sender As Object, ByVal e As GridTableControlCancelEventArgs) Handles Grelha.TableControlCurrentCellValidating

        Dim NomeCampo As String

        Dim currentCell As GridCurrentCell = Grelha.TableControl.CurrentCell
        Dim cellStyle As GridTableCellStyleInfo = e.TableControl.GetTableViewStyleInfo(currentCell.RowIndex, currentCell.ColIndex)

        ' Cells outside the record columns, such as headers and the summary row, have no column
        ' and are not checked.
        If Not IsNothing(cellStyle.TableCellIdentity.Column) Then
            NomeCampo = cellStyle.TableCellIdentity.Column.Name

            If NomeCampo = "CodFunc" Then

                If currentCell.Renderer.ControlText > "" Then

                    Dim oDadosFunc = New CL_Funcionarios()
                    ' Looks up the employee by the text typed in the cell, before the cell's value
                    ' is saved.
                    myDtFunc = oDadosFunc.Ler(currentCell.Renderer.ControlText)

                    If myDtFunc.Rows.Count > 0 Then

                        Dim Rec As Record = Grelha.Table.CurrentRecord
                        ' The row's derived fields are cleared before the checks, so a rejected
                        ' code does not leave the previous employee's name or account behind.
                        Rec.SetValue("Nome", "")
                        Rec.SetValue("NIBFunc", "")
                        Rec.SetValue("BncEmpresa", "")
                        Rec.SetValue("BalEmpresa", "")
                        Rec.SetValue("CntEmpresa", "")
                        Rec.SetValue("NIBEmpresa", "")

                        ' Only CdPagam 3 passes; any other payment mode gets the message that the
                        ' employee is not paid by transfer.
                        If myDtFunc.Rows(0)("CdPagam") = 3 Then
                            ' An employee without NIBFun is refused, because that account is the
                            ' one the transfer is paid into.
                            If myDtFunc.Rows(0)("NIBFun") <> "" Then

                                ' The company account is taken from the employee's own record when
                                ' the manual option is off, and from the three text fields when it
                                ' is on.
                                If Cb_Disponibilidade.Checked = False Then
                                    If myDtFunc.Rows(0)("NIB").ToString <> "" Then

                                        Rec.SetValue("CodFunc", currentCell.Renderer.ControlText)
                                        Rec.SetValue("Nome", myDtFunc.Rows(0)("Nome").ToString)
                                        Rec.SetValue("NIBFunc", myDtFunc.Rows(0)("NIBFun").ToString)
                                        Rec.SetValue("NIBEmpresa", myDtFunc.Rows(0)("NIB").ToString)
                                        Rec.SetValue("BncEmpresa", myDtFunc.Rows(0)("CDBANCO").ToString)
                                        Rec.SetValue("BalEmpresa", myDtFunc.Rows(0)("CDBALCAO").ToString)
                                        ' CntEmpresa receives the same NIB as NIBEmpresa. Together
                                        ' with CDBANCO and CDBALCAO it is what ProcessaSepa later
                                        ' looks up in Cl_Bancos.
                                        Rec.SetValue("CntEmpresa", myDtFunc.Rows(0)("NIB").ToString)

                                    Else
                                        ' IgnoraKeyDown is raised so that the grid's Enter handler
                                        ' lets the next key through without moving, leaving the
                                        ' user on the rejected cell.
                                        IgnoraKeyDown = True
                                        e.Inner.Cancel = True
                                        MsgBox("NIB Empresa vazio!", vbCritical)
                                        currentCell.Renderer.ControlText = ""
                                        Exit Sub
                                    End If
                                Else
                                    ' All three manual fields must be filled, since each one
                                    ' becomes a part of the stored company account.
                                    If Tb_Conta.Text <> "" And Tb_Banco.Text <> "" And Tb_Ag.Text <> "" Then

                                        Rec.SetValue("CodFunc", currentCell.Renderer.ControlText)
                                        Rec.SetValue("Nome", myDtFunc.Rows(0)("Nome").ToString)
                                        Rec.SetValue("NIBFunc", myDtFunc.Rows(0)("NIBFun").ToString)
                                        ' Here NIBEmpresa and CntEmpresa both take the account
                                        ' number typed in Tb_Conta.
                                        Rec.SetValue("NIBEmpresa", Tb_Conta.Text)
                                        Rec.SetValue("BncEmpresa", Tb_Banco.Text)
                                        Rec.SetValue("BalEmpresa", Tb_Ag.Text)
                                        Rec.SetValue("CntEmpresa", Tb_Conta.Text)

                                    Else
                                        IgnoraKeyDown = True
                                        e.Inner.Cancel = True
                                        MsgBox("NIB Empresa vazio!", vbCritical)
                                        currentCell.Renderer.ControlText = ""
                                        Exit Sub
                                    End If
                                End If

                            Else
                                IgnoraKeyDown = True
                                e.Inner.Cancel = True
                                MsgBox("NIB Funcionário vazio!", vbCritical)
                                currentCell.Renderer.ControlText = ""
                            End If
                        Else
                            IgnoraKeyDown = True
                            e.Inner.Cancel = True
                            MsgBox("O Modo Pagamento do Funcionário não é Transferência!", vbCritical)
                            currentCell.Renderer.ControlText = ""
                        End If

                    Else
                        IgnoraKeyDown = True
                        e.Inner.Cancel = True
                        MsgBox("O Funcionário indicado não existe!", vbCritical)
                        currentCell.Renderer.ControlText = ""
                    End If

                Else
                    ' An empty code cancels the edit and puts the cell back in place without a
                    ' message.
                    e.Inner.Cancel = True
                    currentCell.CancelEdit()
                    currentCell.MoveTo(currentCell.RowIndex, currentCell.ColIndex)
                End If

            ElseIf NomeCampo = "Montante" Then

                ' An amount must be present and must convert to something other than 0; text that
                ' TransformaEmDouble turns into 0 is treated as invalid as well.
                If currentCell.Renderer.ControlText > "" Then
                    If TransformaEmDouble(currentCell.Renderer.ControlText) = 0 Then
                        IgnoraKeyDown = True
                        e.Inner.Cancel = True
                        MsgBox("Valor Inválido!", vbCritical)
                        currentCell.Renderer.ControlText = ""
                    End If
                Else
                    IgnoraKeyDown = True
                    e.Inner.Cancel = True
                    MsgBox("Valor Inválido!", vbCritical)
                    currentCell.Renderer.ControlText = ""
                End If

            End If

        End If

        ' Raised after every cell check, so that leaving the date picker afterwards does not
        ' reload the grid and throw away unsaved edits.
        myQueroSair = True

    End Sub

    ''' <summary>
    ''' Makes Enter move to the next editable cell and open it for editing, wrapping to the first
    ''' column of the next row.
    ''' </summary>
    Private Sub Grelha_TableControlCurrentCellKeyDown(sender As Object, e As GridTableControlKeyEventArgs) Handles Grelha.TableControlCurrentCellKeyDown

        Dim currentCell As GridCurrentCell = Grelha.TableControl.CurrentCell

        ' Swallows exactly one key after a rejected cell, then resets the flag.
        If IgnoraKeyDown = True Then
            IgnoraKeyDown = False
            Exit Sub
        End If

        If e.Inner.KeyCode = Keys.Enter Then

            ' Wraps when the next index reaches the visible column count. Example: with 5 visible
            ' columns, ColIndex 4 goes to column 1 of the next row and ColIndex 2 goes to 3.
            If currentCell.ColIndex + 1 >= Grelha.TableDescriptor.VisibleColumns.Count Then
                currentCell.MoveTo(currentCell.RowIndex + 1, 1)
            Else
                currentCell.MoveTo(currentCell.RowIndex, currentCell.ColIndex + 1)
            End If

            ' Keeps stepping past read-only cells with the same wrap rule, so Enter never stops on
            ' Nome or one of the NIB columns.
            While Grelha.TableControl.GetViewStyleInfo(currentCell.RowIndex, currentCell.ColIndex).ReadOnly = True

                If currentCell.ColIndex + 1 >= Grelha.TableDescriptor.VisibleColumns.Count Then
                    currentCell.MoveTo(currentCell.RowIndex + 1, 1)
                Else
                    currentCell.MoveTo(currentCell.RowIndex, currentCell.ColIndex + 1)
                End If
            End While

            currentCell.BeginEdit()

        End If

    End Sub

    ''' <summary>
    ''' Stores the Id of each saved row deleted from the grid, so that GravarPreparar can delete it
    ''' from the database.
    ''' </summary>
    Private Sub Grelha_RecordDeleting(ByVal sender As Object, ByVal e As RecordEventArgs) Handles Grelha.RecordDeleting

        Dim Rec As Record = Grelha.Table.CurrentRecord
        ' Every deletion adds one slot. Example: after a reset the length is 1, so the first
        ' deletion fills slot 1 and the second fills slot 2.
        Dim rCount As Int16 = CShort(RegistosAApagar.Length)
        ReDim Preserve RegistosAApagar(rCount)

        ' A row that was never saved has Id 0 and leaves its new slot at 0.
        If TransformaEmInteiro(Rec.GetValue("Id")) <> 0 Then
            RegistosAApagar(rCount) = TransformaEmInteiro(Rec.GetValue("Id"))
        End If

    End Sub

    ''' <summary>
    ''' Saves without generating, then clears the form and puts focus back on the date.
    ''' </summary>
    Private Sub Bt_Conf_Click(sender As Object, e As EventArgs) Handles Bt_Conf.Click

        GravarPreparar()
        myQueroSair = True
        Limpar()
        dtp_DataPr.Select()


    End Sub

    ''' <summary>
    ''' Shows the copy date controls, defaulting to today, but only when a saved preparation has
    ''' been loaded.
    ''' </summary>
    Private Sub Bt_Copia_Click(sender As Object, e As EventArgs) Handles Bt_Copia.Click

        If bPodeCopiar = True Then
            Label4.Visible = True
            dtp_Copia.Visible = True
            Bt_Copiar.Visible = True
            dtp_Copia.Value = Now
        Else
            Dim sMensagem As String = "Não é possível proceder à cópia!" & vbNewLine & "Deve carregar uma Preparação já existente."
            MsgBox(sMensagem, vbCritical)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Copies every record now in the grid into new rows dated dtp_Copia, then opens the copy.
    ''' Unlike GravarPreparar, records are copied without the CodFunc and Montante checks.
    ''' </summary>
    Private Sub Bt_Copiar_Click(sender As Object, e As EventArgs) Handles Bt_Copiar.Click

        ' With an empty grid NumReg is -1 and the loop does not run.
        Dim NumReg As Int16 = Grelha.Table.Records.Count - 1

        Dim Rec As Record
        Dim Contador As Int16
        Dim oDadosTb As DataTable

        For Contador = 0 To NumReg

            Rec = Grelha.Table.Records(Contador)

            ' Each record gets a fresh table from LerUmaPreparacao(0) and one new row, following
            ' the same path GravarPreparar takes for a record that has no stored row.
            oDadosTb = oDados.LerUmaPreparacao(0)

            Dim NewRow As DataRow = oDadosTb.NewRow

            ' The copy date replaces the original one; every other field is copied as text from
            ' the record.
            NewRow.Item("DataPrep") = dtp_Copia.Value
            NewRow.Item("CodFunc") = Rec.GetValue("CodFunc").ToString
            NewRow.Item("NIBFunc") = Rec.GetValue("NIBFunc").ToString
            NewRow.Item("NIBEmpresa") = Rec.GetValue("NIBEmpresa").ToString
            NewRow.Item("Montante") = Rec.GetValue("Montante").ToString
            NewRow.Item("BncEmpresa") = Rec.GetValue("BncEmpresa").ToString
            NewRow.Item("BalEmpresa") = Rec.GetValue("BalEmpresa").ToString
            NewRow.Item("CntEmpresa") = Rec.GetValue("CntEmpresa").ToString
            oDadosTb.Rows.Add(NewRow)

            oDados.EscreverUmaPreparacao(oDadosTb, 0)

        Next

        ' Limpar resets dtp_DataPr to today, so the copy date is put back after it and the grid
        ' then reloads for that date.
        myQueroSair = True
        Limpar()
        dtp_DataPr.Value = dtp_Copia.Value
        dtp_DataPr.Select()
        Bt_Atual_Click(sender, e)

    End Sub

    ''' <summary>
    ''' Writes the grid back to the database and then deletes the rows stored in RegistosAApagar. A
    ''' record is saved only when it has an employee code and an amount above 0; others are skipped
    ''' without any message.
    ''' </summary>
    Public Sub GravarPreparar()

        Dim NumReg As Int16 = Grelha.Table.Records.Count - 1

        Dim Rec As Record
        Dim Contador As Int16
        Dim oDadosTb As DataTable
        Dim Tot As Int16

        For Contador = 0 To NumReg

            Rec = Grelha.Table.Records(Contador)

            ' An empty code is skipped; ToString on the value keeps this comparison on text.
            If Rec.GetValue("CodFunc").ToString > "" Then
                If TransformaEmDouble(Rec.GetValue("Montante").ToString) > 0 Then
                    ' Asks for the stored row by the record's Id. A new record has Id 0 and is
                    ' expected to get an empty table, which leads to the insert branch.
                    oDadosTb = oDados.LerUmaPreparacao(TransformaEmInteiro(Rec.GetValue("Id")))

                    If oDadosTb.Rows.Count > 0 Then
                        ' An existing row keeps its own DataPrep from the record, so an update
                        ' never moves it to another date.
                        oDadosTb.Rows(0)("DataPrep") = Rec.GetValue("DataPrep").ToString
                        oDadosTb.Rows(0)("CodFunc") = Rec.GetValue("CodFunc").ToString
                        oDadosTb.Rows(0)("NIBFunc") = Rec.GetValue("NIBFunc").ToString
                        oDadosTb.Rows(0)("NIBEmpresa") = Rec.GetValue("NIBEmpresa").ToString
                        oDadosTb.Rows(0)("Montante") = Rec.GetValue("Montante").ToString
                        oDadosTb.Rows(0)("BncEmpresa") = Rec.GetValue("BncEmpresa").ToString
                        oDadosTb.Rows(0)("BalEmpresa") = Rec.GetValue("BalEmpresa").ToString
                        oDadosTb.Rows(0)("CntEmpresa") = Rec.GetValue("CntEmpresa").ToString
                    Else

                        Dim NewRow As DataRow = oDadosTb.NewRow

                        ' A new row takes the date currently in dtp_DataPr.
                        NewRow.Item("DataPrep") = dtp_DataPr.Value
                        NewRow.Item("CodFunc") = Rec.GetValue("CodFunc").ToString
                        NewRow.Item("NIBFunc") = Rec.GetValue("NIBFunc").ToString
                        NewRow.Item("NIBEmpresa") = Rec.GetValue("NIBEmpresa").ToString
                        NewRow.Item("Montante") = Rec.GetValue("Montante").ToString
                        NewRow.Item("BncEmpresa") = Rec.GetValue("BncEmpresa").ToString
                        NewRow.Item("BalEmpresa") = Rec.GetValue("BalEmpresa").ToString
                        NewRow.Item("CntEmpresa") = Rec.GetValue("CntEmpresa").ToString
                        oDadosTb.Rows.Add(NewRow)

                    End If

                    ' The record's Id goes along with the table, matching the Id used to read it.
                    oDados.EscreverUmaPreparacao(oDadosTb, TransformaEmInteiro(Rec.GetValue("Id")))

                End If
            End If

        Next

        ' Deletion starts at slot 1, skipping the unused slot 0. Example: after two deletions
        ' UBound is 2, so slots 1 and 2 are passed to ApagaUmaPreparacao.
        Dim rsTot As Int16 = UBound(RegistosAApagar)

        If rsTot > 0 Then
            For Tot = 1 To rsTot
                oDados.ApagaUmaPreparacao(RegistosAApagar(Tot))
            Next
        End If

    End Sub
    ''' <summary>
    ''' Builds one file per company account for dtp_DataPr's date. LerMovimentos_NIB gives one row
    ''' per NIBEmpresa with its total in TotalNIB and its count in NrTrNIB. ProcessaBanco takes out
    ''' the rows it leaves out of the file, and EscreveXML writes both into NbOfTxs and CtrlSum.
    ''' </summary>
    Public Sub ProcessaSepa()

        'procura os totais dos movimento
        Dim myDadosB As New Cl_Bancos
        ' These locals hide the form fields of the same name, so generating files leaves Grelha's
        ' tables untouched.
        Dim myDtDetalhe, dtDetalheOrig As DataTable
        Dim myDtMovInd As DataTable
        Dim myDtConta As DataTable
        Dim sData As String = Format(dtp_DataPr.Value, "yyyy-MM-dd")

        ' One row per company account for the date, carrying NIBEmpresa, the total and count, and
        ' the three account parts used below.
        myDtDetalhe = oDados.LerMovimentos_NIB(sData)
        If myDtDetalhe.Rows.Count > 0 Then
            For Each Itm As DataRow In myDtDetalhe.Rows
                myDtMovInd = oDados.LerMovimentosIndividuais(Itm("NIBEmpresa"), sData)

                ' An account whose movements come back empty gets no file.
                If myDtMovInd.Rows.Count > 0 Then
                    Dim dTotNIB As Decimal = Itm("TotalNIB")
                    Dim dNoTrref As Decimal = Itm("NrTrNIB")
                    'vou procurar os dados da Conta
                    myDtConta = myDadosB.LerConta(Itm("CntEmpresa"), Itm("BncEmpresa"), Itm("BalEmpresa"))
                    ' An account not found in Cl_Bancos also gets no file, and its movements are
                    ' not marked with a file path.
                    If myDtConta.Rows.Count > 0 Then
                        ' The IBAN and BIC of the account found become the debtor account and
                        ' debtor agent in the file.
                        ProcessaBanco(myDtMovInd, dTotNIB, dNoTrref, Itm("NIBEmpresa"), myDtConta.Rows(0)("IBAN"), myDtConta.Rows(0)("BIC_IDENTIFIER"))

                        ' EscreveXML names each file and builds its MsgId from the current time to
                        ' the second, so this ten-second pause gives the next account a later
                        ' timestamp and a different file name.
                        Thread.Sleep(10000)

                        'LerMovimentos para Gravar
                        dtDetalheOrig = oDados.LerMovimentosParaGravar(Itm("NIBEmpresa"), sData)
                        ' Every movement of this account and date is marked with the file just
                        ' written, using Fx as left by EscreveXML.
                        If dtDetalheOrig.Rows.Count > 0 Then
                            For Each row In dtDetalheOrig.Rows
                                ' Only the first 200 characters of the path are stored.
                                oDados.EscreverFxSepa(dtDetalheOrig, CLng(row("Id")), Mid(Fx, 1, 200))
                            Next
                        End If

                    End If
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Gathers each transfer row into parallel arrays and passes them to EscreveXML. The arrays are
    ''' 1-based: index 0 stays empty and EscreveXML reads from 1. A row whose employee is not found
    ''' gets no slot and is left out of the file, and of dTotal and dNoTr.
    ''' </summary>
    Public Sub ProcessaBanco(ByVal dt As DataTable, ByVal dTotal As Decimal, ByVal dNoTr As Decimal, ByVal sNIBEmpresa As String, ByVal IBANEmpresa As String, ByVal BICEmpresa As String)

        ' Each row of dt is one transfer for this account, with CodFunc, NIBFunc and Montante.
        Dim myDadosF As New CL_Funcionarios
        Dim myDtFuncionario As DataTable
        Dim myDtPais As DataTable
        Dim myDtCdPostal As DataTable
        ' Counts the employees found and is the upper index of every array; it only grows when an
        ' employee exists.
        Dim Contador As Int16 = 0
        Dim NomeDec As String = String.Empty
        ' DataTr goes into ReqdExctnDt; DataPr goes into the identifiers and references of each
        ' transfer.
        Dim DataTr As String = Format(dtp_DataTr.Value, "yyyy-MM-dd")
        Dim DataPr As String = Format(dtp_DataPr.Value, "yyyy-MM-dd")

        ' Twelve parallel arrays, all resized together, so index n in each one describes the same
        ' transfer. Example: with rows of 1000, 500 and 250 where the 500 employee is missing, the
        ' arrays end with length 3, dTotal is 1250 and dNoTr is 2.
        Dim sBicFun(0) As String
        Dim sPaisFun(0) As String
        Dim sMoradaFun(0) As String
        Dim sCdPostalFun(0) As String
        Dim sNIBFun(0) As String
        Dim dValorFun(0) As Decimal

        Dim sNomeFun(0) As String

        Dim sFunc(0) As String
        Dim sIBAN(0) As String
        Dim sNIF(0) As String
        Dim sPaisExtFunc(0) As String
        Dim sDescrPostalFunc(0) As String

        For Each Itm In dt.Rows
            myDtFuncionario = myDadosF.Ler(Itm("CodFunc"))
            If myDtFuncionario.Rows.Count > 0 Then
                ' Every array is grown by ReDim Preserve before its slot is written, keeping the
                ' arrays the same length.
                Contador = Contador + 1
                ReDim Preserve sBicFun(Contador)
                ReDim Preserve sPaisFun(Contador)
                ReDim Preserve sMoradaFun(Contador)
                ReDim Preserve sCdPostalFun(Contador)
                ReDim Preserve sNIBFun(Contador)
                ReDim Preserve dValorFun(Contador)
                ReDim Preserve sNomeFun(Contador)
                ReDim Preserve sFunc(Contador)
                ReDim Preserve sIBAN(Contador)
                ReDim Preserve sNIF(Contador)
                ReDim Preserve sPaisExtFunc(Contador)
                ReDim Preserve sDescrPostalFunc(Contador)

                ' The employee's SWIFT code becomes the creditor agent's BIC.
                sBicFun(Contador) = myDtFuncionario.Rows(0)("NRSWIFT")

                ' Only the first two characters of the residence country are kept; they are also
                ' the code used to look up the country name below.
                sPaisFun(Contador) = Mid(myDtFuncionario.Rows(0)("Pais_Residencia"), 1, 2)

                Dim tNome As String = myDtFuncionario.Rows(0)("Morada").ToString
                ' ConverteLetras overwrites NomeDec each time, so the same two variables can be
                ' reused for every text.
                ConverteLetras(tNome, NomeDec)

                ' Address lines are cut to 70 characters after conversion and names to 140.
                sMoradaFun(Contador) = Mid(NomeDec, 1, 70)

                sCdPostalFun(Contador) = myDtFuncionario.Rows(0)("CdPostal")
                sNIBFun(Contador) = Itm("NIBFunc")
                dValorFun(Contador) = Itm("Montante")

                tNome = myDtFuncionario.Rows(0)("Nome").ToString
                ConverteLetras(tNome, NomeDec)

                ' The name is cut to 140 here; EscreveXML uses the first 30 of these characters
                ' again for Issr.
                sNomeFun(Contador) = Mid(NomeDec, 1, 140)

                ' NFunc goes into the remittance reference, NFiscal into InstrId and EndToEndId,
                ' and NRIBAN into the creditor account.
                sFunc(Contador) = myDtFuncionario.Rows(0)("NFunc")
                sNIF(Contador) = myDtFuncionario.Rows(0)("NFiscal")
                sIBAN(Contador) = myDtFuncionario.Rows(0)("NRIBAN")

                'Les descr pais
                myDtPais = oDados.LerPais(sPaisFun(Contador))
                ' A country that is not found leaves an empty name, and the second address line
                ' then ends with a bare comma.
                If myDtPais.Rows.Count > 0 Then
                    tNome = myDtPais.Rows(0)("Descr").ToString
                    ConverteLetras(tNome, NomeDec)
                    sPaisExtFunc(Contador) = NomeDec
                Else
                    sPaisExtFunc(Contador) = ""
                End If

                'Les descr cdpostal
                myDtCdPostal = oDados.LerCdPostal(sCdPostalFun(Contador))
                ' The postal code description follows the same rule: empty when not found.
                If myDtCdPostal.Rows.Count > 0 Then
                    tNome = myDtCdPostal.Rows(0)("Descr").ToString
                    ConverteLetras(tNome, NomeDec)
                    sDescrPostalFunc(Contador) = NomeDec
                Else
                    sDescrPostalFunc(Contador) = ""
                End If

            Else
                ' A row left out of the file is taken out of its count and control sum as well.
                dTotal = dTotal - Itm("Montante")
                dNoTr = dNoTr - 1
            End If
        Next

        ' Receives the totals already reduced for employees left out, so NbOfTxs and CtrlSum match
        ' the transfers actually written.
        EscreveXML(IBANEmpresa, BICEmpresa, dTotal, dNoTr, DataTr, sBicFun, sPaisFun, sMoradaFun, sCdPostalFun, sNIBFun, sNomeFun, dValorFun, Tb_Folder.Text, sFunc, sIBAN, DataPr, sNIF, sPaisExtFunc, sDescrPostalFunc)

    End Sub

    ''' <summary>
    ''' Reads the company record into the form's company fields, each passed through ConverteLetras
    ''' and cut to its length. With no company row, every field is set to empty text.
    ''' </summary>
    Public Sub LerEmpresa()

        Dim NomeDec As String = String.Empty
        ' Only the first row returned is used.
        Dim myDtEmpresa As DataTable = oDados.LerEmpresa

        If myDtEmpresa.Rows.Count > 0 Then

            Dim tNome As String

            tNome = myDtEmpresa.Rows(0)("Nome").ToString
            ConverteLetras(tNome, NomeDec)
            NomeEmpresa = Mid(NomeDec, 1, 140)

            tNome = myDtEmpresa.Rows(0)("Morada").ToString
            ConverteLetras(tNome, NomeDec)
            MoradaEmpresa = Mid(NomeDec, 1, 70)

            tNome = myDtEmpresa.Rows(0)("CdPostal").ToString
            ConverteLetras(tNome, NomeDec)
            CodPostalEmpresa = Mid(NomeDec, 1, 70)

            tNome = myDtEmpresa.Rows(0)("PAISISO_3166").ToString
            ConverteLetras(tNome, NomeDec)
            ' The country is cut to two characters; the same value is both the Ctry element and
            ' the key for the country-name lookup below.
            PaisEmpresa = Mid(NomeDec, 1, 2)

            tNome = myDtEmpresa.Rows(0)("NumContr").ToString
            ConverteLetras(tNome, NomeDec)
            ' The tax number is cut to 12 characters and becomes the initiating party's Id.
            NIFEmpresa = Mid(NomeDec, 1, 12)

            tNome = myDtEmpresa.Rows(0)("Localid").ToString
            ConverteLetras(tNome, NomeDec)
            LocalEmpresa = Mid(NomeDec, 1, 30)

            ' The table variable is reused for the country lookup; the company row is no longer
            ' needed by this point.
            myDtEmpresa = oDados.LerPais(PaisEmpresa)

            If myDtEmpresa.Rows.Count > 0 Then
                tNome = myDtEmpresa.Rows(0)("Descr").ToString
                ConverteLetras(tNome, NomeDec)
                PaisExtEmpresa = NomeDec
            Else
                PaisExtEmpresa = ""
            End If

        Else
            ' Empty strings rather than Nothing, so EscreveXML and the string joins on the address
            ' line still work.
            NomeEmpresa = ""
            MoradaEmpresa = ""
            CodPostalEmpresa = ""
            PaisEmpresa = ""
            NIFEmpresa = ""
            LocalEmpresa = ""
            PaisExtEmpresa = ""
        End If

    End Sub
    ''' <summary>
    ''' Rebuilds Texto into TextoFinal one character at a time, replacing each character found in
    ''' Letras and keeping the others. Example: "São João, nº 5" becomes "Sao Joao, n  5", where the
    ''' comma is kept and the º becomes a space. Texto is not changed.
    ''' </summary>
    Public Sub ConverteLetras(ByRef Texto As String, ByRef TextoFinal As String)

        Dim Contador, Contador2 As Int16
        Dim Found As Boolean

        ' Resetting the output first lets callers reuse the same variable; an empty Texto gives an
        ' empty result.
        TextoFinal = ""

        ' Mid counts from 1, matching the loop.
        For Contador = 1 To Len(Texto)

            Found = False
            Contador2 = 1

            Do
                ' Scans Letras from entry 1, and the first match wins.
                If Mid(Texto, Contador, 1) = Letras(Contador2, 1) Then
                    TextoFinal = TextoFinal + Letras(Contador2, 2)
                    Found = True
                    Exit Do
                End If
                ' Stops after entry 61, the last one CarregaLetras fills.
                Contador2 = Contador2 + 1
            Loop Until Contador2 > 61

            ' Digits, plain letters and any character missing from the table pass through
            ' unchanged.
            If Not Found Then
                TextoFinal = TextoFinal + Mid(Texto, Contador, 1)
            End If

        Next

    End Sub
    ''' <summary>
    ''' Writes one pain.001.001.03 file with one group header and one payment block for the company
    ''' account, and one CdtTrfTxInf for each filled array slot from 1 upward. The element nesting
    ''' is built by matching every WriteStartElement with a WriteEndElement, so any added element
    ''' needs its own end call in the same place.
    ''' </summary>
    Public Sub EscreveXML(ByVal IBANBanco As String, ByVal BICBanco As String, ByVal dTotalBanco As Decimal, ByVal dNoTrBanco As Decimal, ByVal sDataTr As String, ByVal sBicFun() As String, ByVal sPaisFun() As String, ByVal sMoradaFun() As String, ByVal CdPostalFun() As String, ByVal sNIBFun() As String, ByVal sNomeFun() As String, ByVal dValorFun() As Decimal, ByVal sLocalFx As String, ByVal sFunc() As String, ByVal sIBAN() As String, ByVal sDataPr As String, ByVal sNIF() As String, ByVal sPaisExtFunc() As String, ByVal sDescrPostalFunc() As String)

        Dim XMLSettings As XmlWriterSettings = New XmlWriterSettings
        Dim AuxValor As String
        ' The creation time is written in ISO form with a T between date and time.
        Dim sData As String = Format(Now, "yyyy-MM-ddTHH:mm:ss")
        Dim sIdent As String

        ' Tab indentation only changes the layout of the file, not its content.
        XMLSettings.Indent = True
        XMLSettings.IndentChars = vbTab

        ' The file name depends only on sLocalFx and the time to the second; this relies on
        ' EscolheFolder's trailing backslash, and Fx stays set for ProcessaSepa after the method
        ' returns.
        Fx = sLocalFx + "1GEP_SEPA_" + Format(Now, "yyyy_MM_dd_HH_mm_ss") + ".xml"

        ' Using makes sure the file is closed even if writing fails part way through.
        Using xmlwriter As XmlWriter = XmlWriter.Create(Fx, XMLSettings)

            xmlwriter.WriteStartDocument()

            'StartElement devia escrever no inicio do ciclo mas os dados da empresa são apenas uma vez
            '----------------------------------------------------------------------------------------------------------------------
            xmlwriter.WriteStartElement("Document", "urn:iso:std:iso:20022:tech:xsd:pain.001.001.03")
            ' Declares the xsi prefix on Document; the elements below, written without a
            ' namespace, fall into Document's default namespace.
            xmlwriter.WriteAttributeString("xmlns", "xsi", "", "http://www.w3.org/2001/XMLSchema-instance")

            ' Every element from here on is written without a namespace argument and so belongs to
            ' the namespace declared on Document.
            xmlwriter.WriteStartElement("CstmrCdtTrfInitn")                 ' <CstmrCdtTrfInitn>

            '''<GrpHdr>
            xmlwriter.WriteStartElement("GrpHdr")                           ' <GrpHdr>

            xmlwriter.WriteStartElement("MsgId")                            ' <MsgId>
            ' The identifier is the current time to the second followed by the database name; the
            ' same text is reused for PmtInfId.
            sIdent = Format(Now, "yyyy-MM-dd-HH-mm-ss") + sEmpresaNome
            xmlwriter.WriteString(sIdent)
            xmlwriter.WriteEndElement()                                     ' </MsgId>

            xmlwriter.WriteStartElement("CreDtTm")                          ' <CreDtTm>
            xmlwriter.WriteString(sData)
            xmlwriter.WriteEndElement()                                     ' </CreDtTm>

            xmlwriter.WriteStartElement("NbOfTxs")                          ' <NbOfTxs>
            ' A count is rounded to no decimals. CStr uses the current culture, so a comma decimal
            ' separator would be replaced by a dot below.
            AuxValor = CStr(Math.Round(dNoTrBanco, 0))
            AuxValor = Replace(AuxValor, ",", ".")
            xmlwriter.WriteString(AuxValor)
            xmlwriter.WriteEndElement()                                     ' </NbOfTxs>

            xmlwriter.WriteStartElement("CtrlSum")                          ' <CtrlSum>
            ' Math.Round on a Decimal rounds halves to the even digit, so 10.125 becomes 10.12.
            ' CStr then gives "10,12" under a comma culture, and Replace turns it into "10.12".
            AuxValor = CStr(Math.Round(dTotalBanco, 2))
            AuxValor = Replace(AuxValor, ",", ".")
            xmlwriter.WriteString(AuxValor)
            xmlwriter.WriteEndElement()                                     ' </CtrlSum>

            xmlwriter.WriteStartElement("InitgPty")                         ' <InitgPty>

            xmlwriter.WriteStartElement("Nm")                               ' <Nm>
            ' The company name from LerEmpresa is used both for the initiating party and for the
            ' debtor.
            xmlwriter.WriteString(NomeEmpresa)
            xmlwriter.WriteEndElement()                                     ' </Nm>

            xmlwriter.WriteStartElement("Id")                               ' <Id>
            xmlwriter.WriteStartElement("PrvtId")                           ' <PrvtId>
            xmlwriter.WriteStartElement("Othr")                             ' <Othr>
            xmlwriter.WriteStartElement("Id")                               ' <Id>

            ' The company's tax number, cut to 12 characters by LerEmpresa, is the initiating
            ' party's only identifier.
            xmlwriter.WriteString(NIFEmpresa)
            xmlwriter.WriteEndElement()                                     ' </Id>
            xmlwriter.WriteEndElement()                                     ' </Othr>
            xmlwriter.WriteEndElement()                                     ' </PrvtId>
            xmlwriter.WriteEndElement()                                     ' </Id>

            xmlwriter.WriteEndElement()                                     ' </InitgPty>

            xmlwriter.WriteEndElement()                                     ' </GrpHdr>
            '''</GrpHdr>

            xmlwriter.WriteStartElement("PmtInf")                           ' <PmtInf>

            '''<PmtInfId>
            xmlwriter.WriteStartElement("PmtInfId")                         ' <PmtInfId>

            ' sIdent still holds the MsgId here; it is only reused for each transfer's identifiers
            ' later.
            xmlwriter.WriteString(sIdent)
            xmlwriter.WriteEndElement()                                     ' </PmtInfId>
            '''</PmtInfId>

            '''<PmtMtd>
            xmlwriter.WriteStartElement("PmtMtd")                           ' <PmtMtd>
            ' Fixed codes from the pain.001 schema: transfer method, normal priority, SEPA service
            ' level and category SALA, all the same for every file.
            xmlwriter.WriteString("TRF")
            xmlwriter.WriteEndElement()                                     ' </PmtMtd>
            '''</PmtMtd>

            '''<NbOfTxs>
            xmlwriter.WriteStartElement("NbOfTxs")                          ' <NbOfTxs>
            ' With a single payment block, these repeat the header's count and control sum
            ' exactly.
            AuxValor = CStr(Math.Round(dNoTrBanco, 0))
            AuxValor = Replace(AuxValor, ",", ".")
            xmlwriter.WriteString(AuxValor)
            xmlwriter.WriteEndElement()                                     ' </NbOfTxs>
            '''</NbOfTxs>

            '''<CtrlSum>
            xmlwriter.WriteStartElement("CtrlSum")                          ' <CtrlSum>
            AuxValor = CStr(Math.Round(dTotalBanco, 2))
            AuxValor = Replace(AuxValor, ",", ".")
            xmlwriter.WriteString(AuxValor)
            xmlwriter.WriteEndElement()                                     ' </CtrlSum>
            '''</CtrlSum>

            '''<PmtTpInf>
            xmlwriter.WriteStartElement("PmtTpInf")                         ' <PmtTpInf>
            xmlwriter.WriteStartElement("InstrPrty")                        ' <InstrPrty>
            xmlwriter.WriteString("NORM")
            xmlwriter.WriteEndElement()                                     ' </InstrPrty>
            xmlwriter.WriteStartElement("SvcLvl")                           ' <SvcLvl>
            xmlwriter.WriteStartElement("Cd")                               ' <Cd>
            xmlwriter.WriteString("SEPA")
            xmlwriter.WriteEndElement()                                     ' </Cd>
            xmlwriter.WriteEndElement()                                     ' </SvcLvl>
            xmlwriter.WriteStartElement("CtgyPurp")                         ' <CtgyPurp>
            xmlwriter.WriteStartElement("Cd")                               ' <Cd>
            xmlwriter.WriteString("SALA")
            xmlwriter.WriteEndElement()                                     ' </Cd>
            xmlwriter.WriteEndElement()                                     ' </CtgyPurp>
            xmlwriter.WriteEndElement()                                     ' </PmtTpInf>
            '''</PmtTpInf>

            '***************************************************************************************************************

            '''<ReqdExctnDt>
            xmlwriter.WriteStartElement("ReqdExctnDt")                      ' <ReqdExctnDt>
            ' Execution date comes from dtp_DataTr, formatted yyyy-MM-dd by ProcessaBanco.
            xmlwriter.WriteString(sDataTr)
            xmlwriter.WriteEndElement()                                     ' </ReqdExctnDt>

            '''<Dbtr>
            xmlwriter.WriteStartElement("Dbtr")                             ' <Dbtr>

            xmlwriter.WriteStartElement("Nm")                               ' <Nm>
            xmlwriter.WriteString(NomeEmpresa)
            xmlwriter.WriteEndElement()                                     ' </Nm>

            xmlwriter.WriteStartElement("PstlAdr")                          ' <PstlAdr>

            xmlwriter.WriteStartElement("Ctry")                             ' <Ctry>
            ' Two-letter country code from LerEmpresa.
            xmlwriter.WriteString(PaisEmpresa)
            xmlwriter.WriteEndElement()                                     ' </Ctry>

            xmlwriter.WriteStartElement("AdrLine")                          ' <AdrLine>
            xmlwriter.WriteString(MoradaEmpresa)
            xmlwriter.WriteEndElement()                                     ' </AdrLine>

            xmlwriter.WriteStartElement("AdrLine")                          ' <AdrLine>
            ' Second address line: postal code, space, locality, comma and country name, cut to 70
            ' characters.
            xmlwriter.WriteString(Mid(CodPostalEmpresa + " " + LocalEmpresa + "," + PaisExtEmpresa, 1, 70))
            xmlwriter.WriteEndElement()                                     ' </AdrLine>

            xmlwriter.WriteEndElement()                                     ' </PstlAdr>

            xmlwriter.WriteEndElement()                                     ' </Dbtr>
            '''</Dbtr>

            '''<DbtrAcct>
            xmlwriter.WriteStartElement("DbtrAcct")                         ' <DbtrAcct>

            xmlwriter.WriteStartElement("Id")                               ' <Id>

            xmlwriter.WriteStartElement("IBAN")                             ' <IBAN>
            ' Debtor account is the IBAN that ProcessaSepa looked up in Cl_Bancos for this company
            ' account.
            xmlwriter.WriteString(IBANBanco)
            xmlwriter.WriteEndElement()                                     ' </IBAN>

            xmlwriter.WriteEndElement()                                     ' </Id>

            xmlwriter.WriteStartElement("Ccy")                              ' <Ccy>
            ' The currency is fixed to euros for both accounts and amounts.
            xmlwriter.WriteString("EUR")
            xmlwriter.WriteEndElement()                                     ' </Ccy>

            xmlwriter.WriteEndElement()                                     ' </DbtrAcct>
            '''</DbtrAcct>

            '''<DbtrAgt>

            xmlwriter.WriteStartElement("DbtrAgt")                          ' <DbtrAgt>

            xmlwriter.WriteStartElement("FinInstnId")                       ' <FinInstnId>
            xmlwriter.WriteStartElement("BIC")                              ' <BIC>
            xmlwriter.WriteString(BICBanco)
            xmlwriter.WriteEndElement()                                     ' </BIC>
            xmlwriter.WriteEndElement()                                     ' </FinInstnId>

            xmlwriter.WriteEndElement()                                     ' </DbtrAgt>

            '''</DbtrAgt>
            xmlwriter.WriteStartElement("ChrgBr")                           ' <ChrgBr>
            ' SLEV, the charge-bearer code written for every file.
            xmlwriter.WriteString("SLEV")
            xmlwriter.WriteEndElement()                                     ' </ChrgBr>

            '''<CdtTrfTxInf>
            For Contador As Integer = 1 To dValorFun.Length - 1

                ' Slot 0 of every array is empty, so the loop runs from 1 to the last index; with
                ' no employees found the file has a payment block and no transactions.
                xmlwriter.WriteStartElement("CdtTrfTxInf")                  ' <CdtTrfTxInf>

                xmlwriter.WriteStartElement("PmtId")                        ' <PmtId>

                xmlwriter.WriteStartElement("InstrId")                      ' <InstrId>
                ' InstrId and EndToEndId are both the preparation date, a hyphen and the
                ' employee's tax number, so the same employee appearing twice on one date gets the
                ' same identifiers.
                sIdent = sDataPr + "-" + sNIF(Contador)
                xmlwriter.WriteString(sIdent)
                xmlwriter.WriteEndElement()                                 ' </InstrId>

                xmlwriter.WriteStartElement("EndToEndId")                   ' <EndToEndId>
                sIdent = sDataPr + "-" + sNIF(Contador)
                xmlwriter.WriteString(sIdent)
                xmlwriter.WriteEndElement()                                 ' </EndToEndId>

                xmlwriter.WriteEndElement()                                 ' </PmtId>

                xmlwriter.WriteStartElement("Amt")                          ' <Amt>

                xmlwriter.WriteStartElement("InstdAmt")                     ' <InstdAmt>
                xmlwriter.WriteAttributeString("Ccy", "EUR")
                ' Each amount gets the same rounding and dot separator as CtrlSum.
                AuxValor = CStr(Math.Round(dValorFun(Contador), 2))
                AuxValor = Replace(AuxValor, ",", ".")
                xmlwriter.WriteString(AuxValor)
                xmlwriter.WriteEndElement()                                 ' </InstdAmt>

                xmlwriter.WriteEndElement()                                 ' </Amt>

                xmlwriter.WriteStartElement("UltmtDbtr")                    ' <UltmtDbtr>

                xmlwriter.WriteStartElement("Nm")                           ' <Nm>
                ' The company is named again as ultimate debtor in every transaction.
                xmlwriter.WriteString(NomeEmpresa)
                xmlwriter.WriteEndElement()                                 ' </Nm>

                xmlwriter.WriteEndElement()                                 ' </UltmtDbtr>

                'CdtrAgt
                xmlwriter.WriteStartElement("CdtrAgt")                      ' <CdtrAgt>
                xmlwriter.WriteStartElement("FinInstnId")                   ' <FinInstnId>
                xmlwriter.WriteStartElement("BIC")                          ' <BIC>
                ' Creditor agent is the employee's SWIFT code from NRSWIFT.
                xmlwriter.WriteString(sBicFun(Contador))
                xmlwriter.WriteEndElement()                                 ' </BIC>
                xmlwriter.WriteEndElement()                                 ' </FinInstnId>
                xmlwriter.WriteEndElement()                                 ' </CdtrAgt>

                'Cdtr
                xmlwriter.WriteStartElement("Cdtr")                         ' <Cdtr>

                xmlwriter.WriteStartElement("Nm")                           ' <Nm>
                ' The converted employee name, at most 140 characters.
                xmlwriter.WriteString(sNomeFun(Contador))
                xmlwriter.WriteEndElement()                                 ' </Nm>

                xmlwriter.WriteStartElement("PstlAdr")                      ' <PstlAdr>

                xmlwriter.WriteStartElement("AdrLine")                      ' <AdrLine>
                xmlwriter.WriteString(sMoradaFun(Contador))
                xmlwriter.WriteEndElement()                                 ' </AdrLine>

                xmlwriter.WriteStartElement("AdrLine")                      ' <AdrLine>
                ' Second creditor address line, built like the debtor's from postal code, postal
                ' description and country name, and cut to 70.
                xmlwriter.WriteString(Mid(CdPostalFun(Contador) + " " + sDescrPostalFunc(Contador) + "," + sPaisExtFunc(Contador), 1, 70))
                xmlwriter.WriteEndElement()                                 ' </AdrLine>

                xmlwriter.WriteEndElement()                                 ' </PstlAdr>

                xmlwriter.WriteEndElement()                                 ' </Cdtr>
                'Cdtr

                'CdtrAcct
                xmlwriter.WriteStartElement("CdtrAcct")                     ' <CdtrAcct>

                xmlwriter.WriteStartElement("Id")                           ' <Id>

                xmlwriter.WriteStartElement("IBAN")                         ' <IBAN>
                ' Creditor account is the employee's NRIBAN from the employee table, not the
                ' NIBFunc stored on the movement.
                xmlwriter.WriteString(sIBAN(Contador))
                xmlwriter.WriteEndElement()                                 ' </IBAN>

                xmlwriter.WriteEndElement()                                 ' </Id>

                xmlwriter.WriteStartElement("Ccy")                          ' <Ccy>
                xmlwriter.WriteString("EUR")
                xmlwriter.WriteEndElement()                                 ' </Ccy>

                xmlwriter.WriteEndElement()                                 ' </CdtrAcct>
                'CdtrAcct

                'Purp
                xmlwriter.WriteStartElement("Purp")                         ' <Purp>

                xmlwriter.WriteStartElement("Cd")                           ' <Cd>
                ' The transaction purpose is SALA, the same as the payment block's category.
                xmlwriter.WriteString("SALA")
                xmlwriter.WriteEndElement()                                 ' </Cd>

                xmlwriter.WriteEndElement()                                 ' </Purp>
                'Purp

                'RmtInf
                xmlwriter.WriteStartElement("RmtInf")                       ' <RmtInf>

                'Strd
                xmlwriter.WriteStartElement("Strd")                         ' <Strd>

                'CdtrRefInf
                xmlwriter.WriteStartElement("CdtrRefInf")                   ' <CdtrRefInf>

                'Tp
                xmlwriter.WriteStartElement("Tp")                           ' <Tp>

                'CdOrPrtry
                xmlwriter.WriteStartElement("CdOrPrtry")                    ' <CdOrPrtry>

                xmlwriter.WriteStartElement("Cd")                           ' <Cd>
                ' Structured remittance with type code SCOR; the issuer is the first 30 characters
                ' of the employee's name.
                xmlwriter.WriteString("SCOR")
                xmlwriter.WriteEndElement()                                 ' </Cd>

                xmlwriter.WriteEndElement()                                 ' </CdOrPrtry>
                'CdOrPrtry

                xmlwriter.WriteStartElement("Issr")                         ' <Issr>
                xmlwriter.WriteString(Mid(sNomeFun(Contador), 1, 30))
                xmlwriter.WriteEndElement()                                 ' </Issr>

                xmlwriter.WriteEndElement()                                 ' </Tp>
                'Tp

                xmlwriter.WriteStartElement("Ref")                          ' <Ref>
                ' Reference is the employee number, a space and the preparation date.
                AuxValor = sFunc(Contador) + " " + sDataPr
                xmlwriter.WriteString(AuxValor)
                xmlwriter.WriteEndElement()                                 ' </Ref>

                xmlwriter.WriteEndElement()                                 ' </CdtrRefInf>
                'CdtrRefInf

                xmlwriter.WriteEndElement()                                 ' </Strd>
                'Strd

                xmlwriter.WriteEndElement()                                 ' </RmtInf>
                'RmtInf

                xmlwriter.WriteEndElement()                                 ' </CdtTrfTxInf>

            Next

            ' Closes PmtInf, CstmrCdtTrfInitn and Document in that order, the reverse of how they
            ' were opened.
            xmlwriter.WriteEndElement()                                     ' </PmtInf>
            '''</PmtInf>
            xmlwriter.WriteEndElement()                                     ' </CstmrCdtTrfInitn>
            xmlwriter.WriteEndElement()                                     ' </Document>

            ' WriteEndDocument would also close any element still open; Flush pushes everything to
            ' the file before the Using block disposes the writer.
            xmlwriter.WriteEndDocument()

            xmlwriter.Flush()

            xmlwriter.Close()

        End Using

    End Sub

    ''' <summary>
    ''' Builds the report from what is saved for dtp_DataPr's date, so unsaved grid edits do not
    ''' appear in it, and opens it as a print preview.
    ''' </summary>
    Private Sub Bt_Imprimir_Click(sender As Object, e As EventArgs) Handles Bt_Imprimir.Click

        CarregaDetalheImp()

        CarregaGrelhaImp()

        ' Mode 1 always opens the preview here; other modes go through the print dialog.
        Print_MBA(1)

    End Sub

    ''' <summary>
    ''' Prints GrelhaImp with a title header and a page footer. iModo 1 opens a maximised preview;
    ''' any other value shows the print dialog and prints only on OK.
    ''' </summary>
    Public Sub Print_MBA(ByVal iModo As Int32)

        ' A new print document is made on every call, so the handlers added below are attached to
        ' this document only.
        Dim printDoc As GridPrintDocumentAdv = New GridPrintDocumentAdv(Me.GrelhaImp.TableControl)
        ' Print margins are in hundredths of an inch, so 25 is a quarter inch on each side.
        printDoc.DefaultPageSettings.Margins = New System.Drawing.Printing.Margins(25, 25, 25, 25)
        ' Header and footer are drawn by the two handlers below for each page.
        AddHandler printDoc.DrawGridPrintHeader, AddressOf Pd_DrawGridPrintHeader
        AddHandler printDoc.DrawGridPrintFooter, AddressOf Pd_DrawGridPrintFooter
        ' 100 units of header height leave room for the four-line title; the footer gets 40.
        printDoc.HeaderHeight = 100
        printDoc.FooterHeight = 40

        If iModo = 1 Then
            Dim OPreview As New PrintPreviewDialog With {.Document = printDoc, .WindowState = FormWindowState.Maximized}
            OPreview.ShowDialog()
        Else
            Dim pDialog As New PrintDialog With {.Document = printDoc}
            If pDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                printDoc.Print()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Draws the title with the preparation and transfer dates, centred across the page in 14-point
    ''' bold.
    ''' </summary>
    Private Sub Pd_DrawGridPrintHeader(ByVal sender As Object, ByVal e As GridPrintHeaderFooterTemplateArgs)

        Dim rect As Rectangle = e.DrawRectangle
        Dim size As SizeF = New SizeF(rect.Width \ 3, rect.Height * 0.8!)
        Dim brsColor As Color = Color.Black
        Dim brush As SolidBrush = New SolidBrush(brsColor)
        Dim font = New Font("Arial", 14, FontStyle.Bold)
        Dim sf As StringFormat = New StringFormat
        Dim prtText As String = ""

        ' Centred across the width and anchored at the top of the header area.
        sf.Alignment = StringAlignment.Center
        sf.LineAlignment = StringAlignment.Near

        ' Four lines: title, a blank line, then the preparation and transfer dates as dd-MM-yyyy.
        prtText = "Relatório de Transferências" + vbNewLine + vbNewLine + "Data Preparação  " + Format(dtp_DataPr.Value, "dd-MM-yyyy") + vbNewLine + "Data Transferência  " + Format(dtp_DataTr.Value, "dd-MM-yyyy")

        ' The text rectangle is moved 10 units right and down from the header area but keeps its
        ' full size.
        e.Graphics.DrawString(prtText, font, brush, New RectangleF(rect.Location.X + 10, rect.Location.Y + 10, e.DrawRectangle.Width, e.DrawRectangle.Height), sf)

        ' Font, format and brush are created and released on every page.
        font.Dispose()
        sf.Dispose()
        brush.Dispose()

    End Sub

    ''' <summary>
    ''' Draws "Pág. n de m" in the centre of the footer and the current date and time near its
    ''' bottom-right corner.
    ''' </summary>
    Private Sub Pd_DrawGridPrintFooter(ByVal sender As Object, ByVal e As GridPrintHeaderFooterTemplateArgs)

        Dim rect As Rectangle = e.DrawRectangle
        Dim fmt As StringFormat = New StringFormat

        fmt.LineAlignment = StringAlignment.Center
        fmt.Alignment = StringAlignment.Center
        Dim font As Font = New Font("Arial", 8)
        Dim brush As SolidBrush = New SolidBrush(Color.Black)
        ' Centred both ways on the middle point of the footer rectangle.
        e.Graphics.DrawString(String.Format("Pág. {0} de {1}", e.PageNumber, e.PageCount), font, brush, GridUtil.CenterPoint(rect), fmt)
        ' Far alignment anchors the text's right and bottom edges at the point given.
        fmt.LineAlignment = StringAlignment.Far
        fmt.Alignment = StringAlignment.Far
        ' The anchor is 100 units in from the right and 20 up from the bottom of the footer.
        e.Graphics.DrawString(String.Format("Data: {0}", DateTime.Now), font, brush, New Point(rect.Right - 100, rect.Bottom - 20), fmt)

        fmt.Dispose()
        font.Dispose()
        brush.Dispose()

    End Sub

    ''' <summary>
    ''' Same settings as ActGrelha for the print grid, with the group drop area hidden so it does
    ''' not show above the grouped rows.
    ''' </summary>
    Public Sub ActGrelhaImp(ByVal bPodeAdicionar As Boolean, ByVal bPodeApagar As Boolean, ByVal bPodeEditar As Boolean)

        With GrelhaImp
            .GridVisualStyles = CType(9, Syncfusion.Windows.Forms.GridVisualStyles)
            .EnableAutoSize = True
            .Table.DefaultRecordRowHeight = 20
            .AllowedOptimizations = EngineOptimizations.DisableCounters
            .TableOptions.AllowSortColumns = True
            .TableOptions.ListBoxSelectionMode = SelectionMode.One
            .TableOptions.ListBoxSelectionColorOptions = GridListBoxSelectionColorOptions.ApplySelectionColor
            .TableDescriptor.AllowEdit = bPodeEditar
            .TableDescriptor.AllowNew = bPodeAdicionar
            .TableDescriptor.AllowRemove = bPodeApagar
            .TopLevelGroupOptions.ShowCaption = False
            .GridGroupDropArea.Visible = False
            .BorderStyle = BorderStyle.None
        End With

    End Sub

    ''' <summary>
    ''' Binds dtDetalheImp and groups it by Banco, so each bank's transfers appear under their own
    ''' group with a Montante total.
    ''' </summary>
    Public Sub ActGrelhaImpCampos()

        With GrelhaImp

            ' Expects LerData_Imp to return Banco, CodFunc, Nome, NIBFunc and Montante, since each
            ' one is configured below by name.
            .DataSource = dtDetalheImp
            .TableOptions.AllowSelection = GridSelectionFlags.Row Or GridSelectionFlags.AlphaBlend
            .TableModel.Options.AlphaBlendSelectionColor = Color.Blue

            .TopLevelGroupOptions.ShowCaption = False
            ' Grouping is reset before Banco is added, so reprinting does not group by the same
            ' column twice.
            .TableDescriptor.GroupedColumns = Nothing
            .TableDescriptor.GroupedColumns.Add("Banco")
            .TableDescriptor.Columns("Banco").Width = 100
            .TableDescriptor.Columns("Banco").HeaderText = "Banco"
            .TableDescriptor.Columns("Banco").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("Banco").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            ' Banco is hidden as a column because it already shows in each group's caption.
            .TableDescriptor.VisibleColumns.Remove("Banco")

            'CodFunc
            .TableDescriptor.Columns("CodFunc").Width = 80
            .TableDescriptor.Columns("CodFunc").HeaderText = "Cód.Func"
            .TableDescriptor.Columns("CodFunc").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("CodFunc").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle

            'Nome
            .TableDescriptor.Columns("Nome").Width = 385
            .TableDescriptor.Columns("Nome").HeaderText = "Nome Funcionário"
            .TableDescriptor.Columns("Nome").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("Nome").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("Nome").Appearance.AnyRecordFieldCell.MaxLength = 50
            .TableDescriptor.Columns("Nome").ReadOnly = True

            'NIBFunc
            .TableDescriptor.Columns("NIBFunc").Width = 155
            .TableDescriptor.Columns("NIBFunc").HeaderText = "NIB Funcionário"
            .TableDescriptor.Columns("NIBFunc").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Left
            .TableDescriptor.Columns("NIBFunc").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("NIBFunc").Appearance.AnyRecordFieldCell.MaxLength = 50

            'Valor
            .TableDescriptor.Columns("Montante").Width = 108
            .TableDescriptor.Columns("Montante").HeaderText = "Valor"
            .TableDescriptor.Columns("Montante").Appearance.AnyRecordFieldCell.HorizontalAlignment = GridHorizontalAlignment.Right
            .TableDescriptor.Columns("Montante").Appearance.AnyRecordFieldCell.VerticalAlignment = GridVerticalAlignment.Middle
            .TableDescriptor.Columns("Montante").Appearance.AnyRecordFieldCell.Format = "### ### ##0.00"

            ' Groups are expanded so every record is printed, not just the group captions.
            .Table.ExpandAllGroups()

            ' Black and white drawing for the printed page.
            .TableModel.Properties.BlackWhite = True

            ' Same Montante total row as in Grelha, reset first for the same reason.
            .TableDescriptor.SummaryRows = Nothing

            Dim CSum As New GridSummaryColumnDescriptor()
            CSum.DataMember = "Montante"
            CSum.Format = "{Sum:## ### ###.00}"
            CSum.Name = "Total"
            CSum.SummaryType = Syncfusion.Grouping.SummaryType.DoubleAggregate
            CSum.Appearance.AnySummaryCell.HorizontalAlignment = GridHorizontalAlignment.Right
            Dim RSum As New GridSummaryRowDescriptor("sum", "Total", CSum)
            RSum.Appearance.AnySummaryCell.Interior = New BrushInfo(Color.FromArgb(255, 231, 162))
            .TableDescriptor.SummaryRows.Add(RSum)

        End With

    End Sub

    ''' <summary>
    ''' Layout first, then binding and columns, the same order as CarregaGrelha.
    ''' </summary>
    Public Sub CarregaGrelhaImp()

        ActGrelhaImp(True, True, True)

        ActGrelhaImpCampos()

    End Sub

    ''' <summary>
    ''' Reads the report rows for dtp_DataPr's date; an empty result is cloned so the print grid
    ''' still gets its columns.
    ''' </summary>
    Public Sub CarregaDetalheImp()

        Dim DataC As String

        DataC = Format(dtp_DataPr.Value, "yyyy-MM-dd")
        ' The report rows come from LerData_Imp, a separate query from the editing grid's LerData.
        myDtDetalheImp = oDados.LerData_Imp(DataC)
        If myDtDetalheImp.Rows.Count > 0 Then
            ' Copy keeps the print grid's table separate from the one returned by the data layer.
            dtDetalheImp = myDtDetalheImp.Copy
        Else
            dtDetalheImp = myDtDetalheImp.Clone
        End If

    End Sub

End Class
