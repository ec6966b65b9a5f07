Imports SepaBELDEMEX
Imports Syncfusion.Windows.Forms.Grid.Grouping

''' <summary>
''' The main window's jobs, as the program joins them: the window is shown with a
''' settings file pointing at a fresh SQL Server stand-in holding the sample rows, its buttons are
''' pressed and its grid is driven as a user would, and the dialogs are answered by Dialogos.
''' </summary>
Public Class SepaTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own server process and
    ''' data folder, which Dispose ends.
    ''' </summary>
    Private ReadOnly oServidor As New ServidorSql
    ''' <summary>
    ''' The window reads its settings from this fixed path, as the first-start test shows. The
    ''' constructor deletes the file so each test starts without one; File.Delete does nothing when
    ''' it is absent.
    ''' </summary>
    Private ReadOnly sIni As String = IO.Path.Combine(Environment.GetEnvironmentVariable("PUBLIC"), "LORVENO", "isiSepaBeldemex.isi")
    Private oJanela As FrmSepaBeldemex
    ''' <summary>
    ''' The SQL literals in the confirm and copy tests spell this date and the date seven days
    ''' later, so changing it means changing them.
    ''' </summary>
    Private Shared ReadOnly dData As New Date(2026, 12, 10)

    Public Sub New()
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sIni))
        IO.File.Delete(sIni)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If oJanela IsNot Nothing Then oJanela.Dispose()
        oServidor.Dispose()
    End Sub

    ''' <summary>Shows the main window; with bLigacao the settings file is written first.</summary>
    Private Sub Abre(Optional ByVal bLigacao As Boolean = True)
        If bLigacao Then
            Dim oIni As New Geral.ini With {.FicheiroIni = sIni}
            ' Host and port are joined by a comma. The mixed 'SQL'/'Sql' section names still meet
            ' because the settings file ignores case. The password goes in encrypted, the form the
            ' first-start test decrypts.
            oIni.Escrever("SQL", "Servidor", "127.0.0.1," & oServidor.Porta)
            oIni.Escrever("Sql", "Username", "sa")
            oIni.Escrever("Sql", "Password", New Geral.Base().Encripta("sa"))
            oIni.Escrever("Sql", "Empresa", "BELDEMEX")
        End If
        oJanela = New FrmSepaBeldemex
        oJanela.Show()
        Application.DoEvents()
    End Sub

    Private Function Consulta(ByVal sSql As String) As DataTable
        Return New Geral.AcessoDados With {.ConectionString = oServidor.Ligacao("BELDEMEX")}.DataTable_Get(sSql)
    End Function

    ''' <summary>Stores a preparation row of a sample employee, with the company account of his record.</summary>
    Private Sub Guarda(ByVal dDia As Date, ByVal sFunc As String, ByVal dValor As Decimal)
        Dim oAcesso As New Geral.AcessoDados With {.ConectionString = oServidor.Ligacao("BELDEMEX")}
        ' Copies from Func1 the employee's account, the company NIB into both NIBEmpresa and
        ' CntEmpresa, and bank and branch. An unknown code inserts no row. SepaFx starts empty;
        ' generation later stores the file path there.
        oAcesso.ExecutaSql("INSERT INTO isi_SEPA_Preparar (DataPrep, CodFunc, NIBFunc, NIBEmpresa, Montante, BncEmpresa, BalEmpresa, CntEmpresa, SepaFx) " &
                           "SELECT @Dia, NFunc, NIBFun, NIB, @Valor, CDBANCO, CDBALCAO, NIB, '' FROM Func1 WHERE NFunc = @Func",
                           New SqlClient.SqlParameter("@Dia", dDia), New SqlClient.SqlParameter("@Valor", dValor), New SqlClient.SqlParameter("@Func", sFunc))
    End Sub

    ''' <summary>Loads the preparation of a date with Atualizar.</summary>
    Private Sub Carrega(ByVal dDia As Date)
        oJanela.dtp_DataPr.Value = dDia
        oJanela.Bt_Atual.PerformClick()
    End Sub

    ''' <summary>Types sTexto into a cell of the grid (row 1 and up; past the last, a new record) and presses Enter.</summary>
    Private Function Escreve(ByVal iLinha As Integer, ByVal iColuna As Integer, ByVal sTexto As String) As List(Of String)
        Dim oCelula = oJanela.Grelha.TableControl.CurrentCell
        ' Returns the texts of the messages shown while the cell is edited, which is where the
        ' window's checks on code and value appear.
        Return ComDialogos(Sub()
                               oCelula.MoveTo(iLinha, iColuna)
                               oCelula.BeginEdit()
                               oCelula.Renderer.ControlText = sTexto
                               oJanela.Grelha.TableControl.PerformKeyDown(Keys.Enter)
                           End Sub)
    End Function

    ''' <summary>An answer for the picker window: takes row iLinha with Enter.</summary>
    Public Shared Function Escolhe(ByVal iLinha As Integer) As Action(Of Form)
        Return Sub(f As Form)
                   Dim oGrelha As GridGroupingControl = CType(f.Controls("Grelha"), GridGroupingControl)
                   oGrelha.TableControl.CurrentCell.MoveTo(iLinha, 1)
                   oGrelha.TableControl.PerformKeyDown(Keys.Enter)
               End Sub
    End Function

    ''' <summary>Runs acao inside Application.Run, as the program does, and ends that loop half a second later.</summary>
    Private Sub NoCicloDoPrograma(ByVal acao As Action)
        Using oTimer As New Timer With {.Interval = 100}
            ' The interval doubles as a flag. The first tick, after 100 ms, runs acao, whose
            ' dialogs open nested in this loop, then rearms at 500. The next tick sees 500 and
            ' ends Application.Run with ExitThread. Stopping first keeps a tick from arriving
            ' while acao is still running.
            AddHandler oTimer.Tick, Sub()
                                        oTimer.Stop()
                                        If oTimer.Interval = 500 Then Application.ExitThread() : Exit Sub
                                        acao()
                                        oTimer.Interval = 500
                                        oTimer.Start()
                                    End Sub
            oTimer.Start()
            Application.Run()
        End Using
    End Sub

    Private Function Valor(ByVal iRegisto As Integer, ByVal sCampo As String) As String
        ' Records count from 0, so record 0 is grid row 1 in Escreve and Escolhe.
        Return oJanela.Grelha.Table.Records(iRegisto).GetValue(sCampo).ToString
    End Function

    <Fact>
    Public Sub PrimeiroArranquePedeALigacaoEDepoisLeOFicheiro()
        ' With no settings file, the window asks in turn for server, user, password and database,
        ' answered here in that order. The answers are then found in the file, the password
        ' encrypted, and isi_SEPA_Preparar exists.
        Assert.Empty(ComDialogos(Sub() Abre(False), "127.0.0.1," & oServidor.Porta, "sa", "segredo", "BELDEMEX"))
        Dim oIni As New Geral.ini With {.FicheiroIni = sIni}
        Assert.Equal("BELDEMEX", oIni.Ler("SQL", "Empresa"))
        Assert.Equal("segredo", New Geral.Base().Desencripta(oIni.Ler("SQL", "Password")))
        Assert.Equal(1, CInt(Consulta("SELECT COUNT(TABLE_NAME) AS n FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'isi_SEPA_Preparar'").Rows(0)(0)))
        Assert.Equal("Versão: 1.0.0.0", oJanela.Label5.Text)
        oJanela.Dispose()
        ' Reopening with the file in place must ask nothing, and the session then holds the user
        ' read from it.
        Assert.Empty(ComDialogos(Sub() Abre(False)))
        Assert.Equal("sa", mySession.SqlUser)
    End Sub

    <Fact>
    Public Sub AtualizarMostraAPreparacaoEReticenciasEscolheUmaData()
        Abre()
        Guarda(dData, "001", 100.5D)
        Guarda(dData, "002", 50D)
        ' The third row lies two days later, so loading dData shows two records: 100.5 + 50, shown
        ' as 'Total: 150,50' with a decimal comma.
        Guarda(dData.AddDays(2), "003", 30D)
        Carrega(dData)
        Assert.True(oJanela.Grelha.Visible)
        Assert.Equal(2, oJanela.Grelha.Table.Records.Count)
        Assert.Equal("Ana Conceição", Valor(0, "Nome"))
        Assert.Equal("Total: 150,50", oJanela.Grelha.Controls("SummaryRow").Text)
        ' Picked inside the program's message loop, as a user picks: the Tab that Bt_Data_Click
        ' sends has to reach the window, whose date picker then loads the picked date.
        NoCicloDoPrograma(Sub() ComDialogos(Sub() oJanela.Bt_Data.PerformClick(), Escolhe(1)))
        ' Escolhe(1) takes the first row of the date list, which these checks expect to be the
        ' later date.
        Assert.Equal(dData.AddDays(2), oJanela.dtp_DataPr.Value.Date)
        Assert.Equal(1, oJanela.Grelha.Table.Records.Count)
        Assert.Equal("Maria Ávila", Valor(0, "Nome"))
    End Sub

    <Fact>
    Public Sub CodigoDoFuncionarioPreencheALinhaEEnterSegueParaOValor()
        Abre()
        Carrega(dData)
        ' Enter after a code moves the current cell to column 3, the value column, skipping column
        ' 2.
        Assert.Empty(Escreve(1, 1, "001"))
        Assert.Equal(3, oJanela.Grelha.TableControl.CurrentCell.ColIndex)
        Assert.Empty(Escreve(1, 3, "250"))
        Assert.Equal("Ana Conceição", Valor(0, "Nome"))
        Assert.Equal("000300030000000001001", Valor(0, "NIBFunc"))
        Assert.Equal("000100010000000000101", Valor(0, "NIBEmpresa"))
        Assert.Equal("Total: 250,00", oJanela.Grelha.Controls("SummaryRow").Text)
    End Sub

    <Fact>
    Public Sub RecusaFuncionariosSemTransferenciaOuSemContasEValorZero()
        Dim oAcesso As New Geral.AcessoDados With {.ConectionString = oServidor.Ligacao("BELDEMEX")}
        Abre()
        ' Two transfer employees each lack one account. With '999' unknown and '004' refused for
        ' its payment mode, each code must give its own message and leave the grid empty.
        oAcesso.ExecutaSql("INSERT INTO Func1 (NFunc, Nome, CdPagam, NIBFun, NIB) VALUES ('005', 'Sem NIB', 3, '', '0001'), ('006', 'Sem conta', 3, '0003', '')")
        Dim lCasos As New Dictionary(Of String, String) From {
            {"999", "O Funcionário indicado não existe!"}, {"004", "O Modo Pagamento do Funcionário não é Transferência!"},
            {"005", "NIB Funcionário vazio!"}, {"006", "NIB Empresa vazio!"}}
        For Each oCaso In lCasos
            Carrega(dData)
            Assert.Contains(oCaso.Value, Escreve(1, 1, oCaso.Key))
            Assert.Empty(oJanela.Grelha.Table.Records)
        Next
        Carrega(dData)
        Escreve(1, 1, "001")
        ' With a valid code in place, a value of 0 is refused.
        Assert.Contains("Valor Inválido!", Escreve(1, 3, "0"))
    End Sub

    <Fact>
    Public Sub BancoPagamentoComBancoAgenciaEContaEscolhidosEVerificados()
        Abre()
        Carrega(dData)
        ' OnClick is protected, so it is invoked by reflection; this ticks the box as a user click
        ' would and enables the bank, branch and account fields.
        GetType(CheckBox).GetMethod("OnClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(oJanela.Cb_Disponibilidade, {EventArgs.Empty})
        Assert.True(oJanela.Tb_Banco.Enabled And oJanela.Bt_Lista_Contas.Enabled)
        ' With the box ticked and the fields empty, even an employee who has a company account on
        ' record is refused.
        Assert.Contains("NIB Empresa vazio!", Escreve(1, 1, "002"))
        ComDialogos(Sub() oJanela.Bt_Lista_Banco.PerformClick(), Escolhe(2))
        ComDialogos(Sub() oJanela.Bt_Lista_Ag.PerformClick(), Escolhe(1))
        ComDialogos(Sub() oJanela.Bt_Lista_Contas.PerformClick(), Escolhe(1))
        Assert.Equal({"0002", "0010", "000200100000000000202"}, {oJanela.Tb_Banco.Text, oJanela.Tb_Ag.Text, oJanela.Tb_Conta.Text})
        Assert.Empty(ComDialogos(Sub() oJanela.ValidateChildren()))
        Escreve(1, 1, "001")
        ' The accepted row takes its company account and branch from these fields rather than from
        ' the employee's record.
        Assert.Equal("000200100000000000202", Valor(0, "NIBEmpresa"))
        Assert.Equal("0010", Valor(0, "BalEmpresa"))
        For Each oCaso In {Tuple.Create(oJanela.Tb_Conta, "A Conta indicada não existe!"), Tuple.Create(oJanela.Tb_Ag, "A Agência indicada não existe!"), Tuple.Create(oJanela.Tb_Banco, "O Banco indicado não existe!")}
            ' Each field set to an unknown value brings its own message. Each is cleared before
            ' the next, so only one is wrong at a time.
            oCaso.Item1.Text = "9"
            Assert.Contains(oCaso.Item2, ComDialogos(Sub() oJanela.ValidateChildren()))
            oCaso.Item1.Text = ""
        Next
    End Sub

    <Fact>
    Public Sub ConfirmarInsereAlteraEApaga()
        Abre()
        Guarda(dData, "001", 100D)
        Guarda(dData, "002", 50D)
        Carrega(dData)
        oJanela.Grelha.TableControl.CurrentCell.MoveTo(1, 1)
        ' Delete on row 1 removes 001, so the 002 row moves up to row 1. Row 2 then lies past the
        ' last record and becomes a new record for 003.
        oJanela.Grelha.TableControl.PerformKeyDown(Keys.Delete)
        Escreve(1, 3, "75")
        Escreve(2, 1, "003")
        Escreve(2, 3, "30")
        oJanela.Bt_Conf.PerformClick()
        Assert.False(oJanela.Grelha.Visible)
        Dim dt As DataTable = Consulta("SELECT CodFunc, Montante, NIBEmpresa FROM isi_SEPA_Preparar WHERE DataPrep = CONVERT(DateTime, '2026-12-10', 102) ORDER BY CodFunc")
        Assert.Equal({"002:75", "003:30"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & CDec(r(1)).ToString("0.##")))
        Assert.Equal("000200100000000000202", dt.Rows(1)(2))
    End Sub

    <Fact>
    Public Sub CopiaParaOutraData()
        Abre()
        Assert.Contains("Não é possível proceder à cópia!" & vbNewLine & "Deve carregar uma Preparação já existente.", ComDialogos(Sub() oJanela.Bt_Copia.PerformClick()))
        Guarda(dData, "001", 100D)
        Guarda(dData, "003", 30D)
        Carrega(dData)
        oJanela.Bt_Copia.PerformClick()
        Assert.True(oJanela.dtp_Copia.Visible)
        oJanela.dtp_Copia.Value = dData.AddDays(7)
        ' Copying to dData plus seven days moves the window to that date and loads the copies. The
        ' originals stay, so the table ends with four rows and the new date sums 100 + 30 = 130.
        oJanela.Bt_Copiar.PerformClick()
        Assert.Equal(dData.AddDays(7), oJanela.dtp_DataPr.Value.Date)
        Assert.Equal(2, oJanela.Grelha.Table.Records.Count)
        Assert.Equal(130D, CDec(Consulta("SELECT SUM(Montante) FROM isi_SEPA_Preparar WHERE DataPrep = CONVERT(DateTime, '2026-12-17', 102)").Rows(0)(0)))
        Assert.Equal(4, Consulta("SELECT Id FROM isi_SEPA_Preparar").Rows.Count)
    End Sub

    <Fact>
    Public Sub GerarEscreveUmFicheiroPorContaCarimbaAsLinhasEMostraORelatorio()
        ' The output folder sits inside the server's data folder, so it is removed with it.
        Dim sPasta As String = IO.Path.Combine(oServidor.Pasta, "sepa")
        IO.Directory.CreateDirectory(sPasta)
        Abre()
        Guarda(dData, "001", 100.5D)
        Guarda(dData, "002", 50D)
        ' 001 and 002 share one company account and 003 has another, hence two files: one with 2
        ' transfers summing 150.5, one with 30.
        Guarda(dData, "003", 30D)
        ' A row whose employee is no longer on file is left out of the file, its count and its sum.
        Assert.True(New Geral.AcessoDados With {.ConectionString = oServidor.Ligacao("BELDEMEX")}.ExecutaSql(
            "INSERT INTO isi_SEPA_Preparar (DataPrep, CodFunc, NIBFunc, NIBEmpresa, Montante, BncEmpresa, BalEmpresa, CntEmpresa, SepaFx) " &
            "SELECT DataPrep, '999', NIBFunc, NIBEmpresa, 20, BncEmpresa, BalEmpresa, CntEmpresa, '' FROM isi_SEPA_Preparar WHERE CodFunc = '001'"))
        Carrega(dData)
        ' Without a folder, generation stops at a message and writes nothing.
        Assert.Equal({"Deve preencher a Pasta!"}, ComDialogos(Sub() oJanela.BtGerar.PerformClick()))
        Assert.Empty(IO.Directory.GetFiles(sPasta))
        oJanela.Tb_Folder.Text = sPasta & "\"
        Dim iPaginas As Integer
        Dim lVistos As List(Of String) = ComDialogos(Sub() oJanela.BtGerar.PerformClick(),
            Sub(f As Form)
                ' The preview is printed through a PreviewPrintController to count the report's
                ' pages without showing them. It is then closed so the action can finish.
                Dim oDoc = CType(f, PrintPreviewDialog).Document
                Dim oControlador As New Drawing.Printing.PreviewPrintController
                oDoc.PrintController = oControlador
                oDoc.Print()
                iPaginas = oControlador.GetPreviewPageInfo().Length
                f.Close()
            End Sub)
        Assert.Equal({"Geração Sepa concluída!"}, lVistos)
        Assert.Equal(1, iPaginas)
        Assert.False(oJanela.Grelha.Visible)
        Dim sFicheiros() As String = IO.Directory.GetFiles(sPasta).OrderBy(Function(f) f).ToArray
        Assert.Equal(2, sFicheiros.Length)
        Dim ns As XNamespace = "urn:iso:std:iso:20022:tech:xsd:pain.001.001.03"
        Dim oXml As XDocument = XDocument.Load(sFicheiros(0))
        Assert.Equal("2", oXml.Descendants(ns + "NbOfTxs").First.Value)
        Assert.Equal("150.5", oXml.Descendants(ns + "CtrlSum").First.Value)
        ' DbtrAcct's text joins the IBAN and the currency code, so removing 'EUR' leaves the
        ' debtor IBAN.
        Assert.Equal("PT50000100010000000000101", oXml.Descendants(ns + "DbtrAcct").First.Value.Replace("EUR", ""))
        Assert.Equal({"Ana Conceicao", "Joao Simoes"}, oXml.Descendants(ns + "Cdtr").Select(Function(c) c.Element(ns + "Nm").Value))
        Assert.Equal("Empresa Exemplo, Lda", oXml.Descendants(ns + "Dbtr").First.Element(ns + "Nm").Value)
        Assert.Equal("30", XDocument.Load(sFicheiros(1)).Descendants(ns + "CtrlSum").First.Value)
        Dim dt As DataTable = Consulta("SELECT CodFunc, SepaFx FROM isi_SEPA_Preparar ORDER BY CodFunc")
        ' Rows sort as 001, 002, 003, 999, so row 1 (002) belongs to the first file and row 2
        ' (003) to the second. Backslashes become '/' so GetFileName can split the stored path
        ' where the separator is '/'.
        Assert.Equal(IO.Path.GetFileName(sFicheiros(0)), IO.Path.GetFileName(dt.Rows(1)(1).ToString.Replace("\", "/")))
        Assert.Equal(IO.Path.GetFileName(sFicheiros(1)), IO.Path.GetFileName(dt.Rows(2)(1).ToString.Replace("\", "/")))
    End Sub

    <Fact>
    Public Sub CancelarLimpaESairFecha()
        Abre()
        Carrega(dData)
        oJanela.Tb_Folder.Text = "/tmp\"
        oJanela.Bt_cancelar.PerformClick()
        Assert.False(oJanela.Grelha.Visible Or oJanela.Bt_Conf.Enabled Or oJanela.BtGerar.Enabled)
        Assert.Equal(Today, oJanela.dtp_DataPr.Value.Date)
        Assert.Equal("", oJanela.Tb_Folder.Text)
        oJanela.Bt_sair.PerformClick()
        Assert.False(oJanela.Visible)
    End Sub

    <Fact>
    Public Sub ListaDeFuncionariosDevolveOEscolhido()
        Abre()
        Dim sCodigo As String = ""
        ' Row 3 of the employee list is employee 003, the code Funcionarios returns.
        ComDialogos(Sub() sCodigo = New Cl_Listas().Funcionarios(), Escolhe(3))
        Assert.Equal("003", sCodigo)
    End Sub
End Class
