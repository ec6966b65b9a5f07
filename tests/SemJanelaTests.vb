Imports SepaBELDEMEX

''' <summary>
''' The parts the jobs rest on, outside the main window's database paths: the pain.001 file,
''' the letter conversion, the picker, data access, and the settings file.
''' </summary>
Public Class SemJanelaTests

    ''' <summary>
    ''' Index 0 of every parallel array holds blanks and zero and no transfer. Indices 1 and 2 give
    ''' two transfers of 100.5 and 50, so NbOfTxs 2 and CtrlSum 150.5 are each expected twice, once
    ''' per level of the file.
    ''' </summary>
    <Fact>
    Public Sub EscreveXML_EscreveOPain001DosArraysDados()
        Dim oJanela As New FrmSepaBeldemex
        Dim sPasta As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(sPasta)
        oJanela.EscreveXML("PT50000100010000000000101", "BALFPTPL", 150.5D, 2D, "2026-12-20", {"", "B1", "B2"}, {"", "PT", "PT"}, {"", "Rua 1", "Rua 2"}, {"", "1000-001", "4000-001"}, {"", "N1", "N2"},
                           {"", "Ana", "Rui"}, {0D, 100.5D, 50D}, sPasta & "/", {"", "001", "002"}, {"", "PT501", "PT502"}, "2026-12-10", {"", "111", "222"}, {"", "Portugal", "Portugal"}, {"", "Lisboa", "Porto"})
        Dim ns As XNamespace = "urn:iso:std:iso:20022:tech:xsd:pain.001.001.03"
        Dim oXml As XDocument = XDocument.Load(oJanela.Fx)
        Assert.Equal({"2", "2"}, oXml.Descendants(ns + "NbOfTxs").Select(Function(x) x.Value))
        Assert.Equal({"150.5", "150.5"}, oXml.Descendants(ns + "CtrlSum").Select(Function(x) x.Value))
        Assert.Equal("2026-12-20", oXml.Descendants(ns + "ReqdExctnDt").Single.Value)
        Dim lTransf = oXml.Descendants(ns + "CdtTrfTxInf").ToList
        Assert.Equal({"100.5", "50"}, lTransf.Select(Function(t) t.Descendants(ns + "InstdAmt").Single.Value))
        ' EndToEndId joins the execution-date argument and the second transfer's entry from the
        ' array after it with '-'. Ref below is its code, a space and the same date.
        Assert.Equal("2026-12-10-222", lTransf(1).Descendants(ns + "EndToEndId").Single.Value)
        Assert.Equal("PT502", lTransf(1).Element(ns + "CdtrAcct").Descendants(ns + "IBAN").Single.Value)
        ' The address splits into two lines: the street, then postal code, city, a comma and the
        ' country.
        Assert.Equal({"Rua 2", "4000-001 Porto,Portugal"}, lTransf(1).Descendants(ns + "AdrLine").Select(Function(x) x.Value))
        Assert.Equal("002 2026-12-10", lTransf(1).Descendants(ns + "Ref").Single.Value)
        IO.Directory.Delete(sPasta, True)
    End Sub

    <Fact>
    Public Sub ConverteLetras_TiraAcentosETrocaSimbolosPorEspacos()
        Dim oJanela As New FrmSepaBeldemex
        Dim sFinal As String = "resto"
        ' ConverteLetras writes into its second argument, replacing 'resto'. Accented letters
        ' become plain, and each symbol such as '&' or 'º' becomes one space, so ' & ' turns into
        ' three spaces. Commas, full stops and parentheses stay.
        oJanela.CarregaLetras()
        oJanela.ConverteLetras("Conceição & Filhos, Lda. (nº 5) ÁÇÕ", sFinal)
        Assert.Equal("Conceicao   Filhos, Lda. (n  5) ACO", sFinal)
    End Sub

    <Fact>
    Public Sub Lista_DevolveARegistoEscolhidoComEnter()
        Dim dt As New DataTable
        dt.Columns.Add("Código")
        dt.Columns.Add("Nome")
        dt.Rows.Add("A", "Alfa")
        dt.Rows.Add("B", "Beta")
        Dim oLista As New Geral.Lista With {.Titulo = "Teste", .LarguraDaJanela = 500}
        oLista.Lista_Prepara(dt)
        Assert.Equal(oLista.Grelha.FindForm.ClientSize.Width, oLista.Grelha.Width)
        Dim oRegisto As Syncfusion.Grouping.Record = Nothing
        ' ComDialogos returns the texts of the messages shown during its action, so an empty list
        ' means none. Escolhe counts rows from 1 for the first record, so row 2 is 'B'.
        Assert.Empty(ComDialogos(Sub() oRegisto = oLista.Lista_Mostra(), SepaTests.Escolhe(2)))
        Assert.Equal("B", oRegisto.GetValue("Código"))
        ' A click on the column header picks nothing; a click on a row picks that row.
        oLista.Lista_Prepara(dt)
        ' oTag starts non-null, so the Null check proves the Tag was read, and found empty, after
        ' the header click.
        Dim oTag As Object = "?"
        Assert.Empty(ComDialogos(Sub() oRegisto = oLista.Lista_Mostra(),
            Sub(f As Form)
                Dim oTabela As DataGridView = oLista.Grelha.TableControl
                ' OnMouseDown is protected, so reflection fires a left click 5 pixels inside a
                ' cell. Here rows count from 0 and -1 is the header, so row 1 is 'B'.
                Dim Clica = Sub(r As Drawing.Rectangle) GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(oTabela, {New MouseEventArgs(MouseButtons.Left, 1, r.X + 5, r.Y + 5, 0)})
                Clica(oTabela.GetCellDisplayRectangle(0, -1, False))
                oTag = f.Tag
                Clica(oTabela.GetCellDisplayRectangle(0, 1, False))
            End Sub))
        Assert.Null(oTag)
        Assert.Equal("B", oRegisto.GetValue("Código"))
    End Sub

    <Fact>
    Public Sub AcessoDados_ConsultaComandoETransacaoTudoOuNada()
        Using oServidor As New ServidorSql
            Dim oAcesso As New Geral.AcessoDados With {.ConectionString = oServidor.Ligacao("TESTE")}
            ' ExecutaSql returns False on failure instead of throwing, while DataTable_Get below
            ' throws.
            Assert.True(oAcesso.ExecutaSql("CREATE TABLE T (Cod nvarchar(4) NOT NULL, Valor money)"))
            Assert.False(oAcesso.ExecutaSql("INSERT INTO Nada VALUES (1)"))
            Assert.True(oAcesso.ExecutaSqlEmTransacao(New List(Of String) From {"INSERT INTO T VALUES ('A', 1.5)", "INSERT INTO T VALUES ('B', 2)"}))
            ' The NULL breaks the NOT NULL on Cod. Finding only 'A' and 'B' afterwards shows the
            ' 'C' insert of that batch was undone too.
            Assert.False(oAcesso.ExecutaSqlEmTransacao(New List(Of String) From {"INSERT INTO T VALUES ('C', 3)", "INSERT INTO T VALUES (NULL, 4)"}))
            Dim dt As DataTable = oAcesso.DataTable_Get("SELECT Cod, Valor FROM T WHERE Valor < @Limite ORDER BY Cod", New SqlClient.SqlParameter("@Limite", 10))
            Assert.Equal({"A", "B"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("Cod").ToString))
            Assert.Equal(1.5D, CDec(dt.Rows(0)("Valor")))
            Assert.ThrowsAny(Of Exception)(Function() oAcesso.DataTable_Get("SELECT * FROM Nada"))
        End Using
    End Sub

    <Fact>
    Public Sub Base_GuardaELeALigacaoNoFicheiroIni()
        Dim sIni As String = IO.Path.GetTempFileName
        Dim oIni As New Geral.ini With {.FicheiroIni = sIni}
        Dim oBase As New Geral.Base
        Dim sLigacao As String = "", sServidor As String = "", sUser As String = "", sPwd As String = "", sBase As String = ""
        ' Sections and keys match regardless of case: this write replaces 'velho', and 'Outra'
        ' stays apart, read back as 'OUTRA'/'servidor'.
        oIni.Escrever("SQL", "Servidor", "velho")
        oIni.Escrever("Outra", "Servidor", "outro")
        oIni.Escrever("sql", "SERVIDOR", "127.0.0.1,1")
        oIni.Escrever("SQL", "Username", "sa")
        oIni.Escrever("SQL", "Empresa", "BD")
        Assert.False(oBase.LigacaoBaseDados(sLigacao, sServidor, sUser, sPwd, sBase, sIni))
        ' Until Password exists, LigacaoBaseDados returns False. The value is stored encrypted and
        ' comes back decrypted in sPwd, and reparsing the connection string recovers the ';' and
        ' 'ç' intact.
        oIni.Escrever("SQL", "Password", oBase.Encripta("p;ç"))
        Assert.True(oBase.LigacaoBaseDados(sLigacao, sServidor, sUser, sPwd, sBase, sIni))
        Assert.Equal({"127.0.0.1,1", "p;ç", "outro"}, {sServidor, sPwd, oIni.Ler("OUTRA", "servidor")})
        Assert.NotEqual("p;ç", oIni.Ler("SQL", "Password"))
        Dim oLigacao As New SqlClient.SqlConnectionStringBuilder(sLigacao)
        Assert.Equal({"127.0.0.1,1", "BD", "sa", "p;ç"}, {oLigacao.DataSource, oLigacao.InitialCatalog, oLigacao.UserID, oLigacao.Password})
        ' A key never written reads as an empty string.
        Assert.Equal("", oIni.Ler("SQL", "Nada"))
        IO.File.Delete(sIni)
    End Sub

End Class
