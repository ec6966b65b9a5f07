Imports Geral
''' <summary>
''' The library's jobs as a caller runs them, each answering its own dialogs with
''' ComDialogos. Mail sends to aiosmtpd (Debian's python3-aiosmtpd) on a free loopback port.
''' </summary>
Public Class GeralTests

    <Fact>
    Public Sub Mail_ConfigurarGravaOQueEnviarLeEAMensagemChega()
        Dim sIni As String = IO.Path.GetTempFileName
        Dim oEscuta As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oEscuta.Start()
        Dim iPorta As Integer = CType(oEscuta.LocalEndpoint, Net.IPEndPoint).Port
        oEscuta.Stop()
        ' -d logs the SMTP commands and the Debugging handler prints each message, both on stderr.
        Dim oSmtp As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-u -m aiosmtpd -n -d -l 127.0.0.1:" & iPorta & " -c aiosmtpd.handlers.Debugging stderr") With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Reads aiosmtpd's stderr until it logs that it is listening, so nothing connects before
        ' the server is up; if the process exits first, ReadLine returns Nothing and Contains
        ' throws.
        Do Until oSmtp.StandardError.ReadLine.Contains("listening")
        Loop
        ' Finally kills the server even when an assertion inside fails.
        Try
            Dim oMail As New Mail With {.PercursoFicheiroConfiguracao = sIni}
            Dim lPassos As New List(Of String)
            AddHandler oMail.Progresso, Sub(s) lPassos.Add(s)

            ' The one answer is a delegate that fills the configuration window by control name and
            ' presses bt_Gravar; Assert.Empty means no message box appeared and no dialog was left
            ' unanswered or failed.
            Assert.Empty(ComDialogos(AddressOf oMail.Configurar,
                        Sub(f As Form)
                            f.Controls("tb_Servidor").Text = "127.0.0.1"
                            f.Controls("tb_Porta").Text = CStr(iPorta)
                            ' Ticking authentication is what makes Autenticacao read back as "1"
                            ' below.
                            CType(f.Controls("cb_Autenticacao"), CheckBox).Checked = True
                            f.Controls("tb_Utilizador").Text = "ana"
                            f.Controls("tb_Password").Text = "segredo"
                            f.Controls("tb_De").Text = "ana@exemplo.pt"
                            f.Controls("tb_Bcc").Text = "arquivo@exemplo.pt"
                            CType(f.Controls("bt_Gravar"), Button).PerformClick()
                        End Sub))
            Dim oIni As New ini With {.FicheiroIni = sIni}
            ' Values are listed in the same order as the keys; ssl reads "0" because its box was
            ' never touched, and Password is left out because it is stored encrypted and checked
            ' separately on the next line.
            Assert.Equal({"127.0.0.1", CStr(iPorta), "0", "1", "ana", "ana@exemplo.pt", "arquivo@exemplo.pt"}, {"Servidor", "Porta", "ssl", "Autenticacao", "Utilizador", "De", "Bcc"}.Select(Function(k) oIni.Ler("eMail", k)))
            Assert.Equal("segredo", New Base().Desencripta(oIni.Ler("eMail", "Password")))
            ' Opened again, the window shows what was saved; Autenticação is then unticked, the window's default, for the send.
            Assert.Empty(ComDialogos(AddressOf oMail.Configurar,
                        Sub(f As Form)
                            ' The reopened window must show the password decrypted and the box
                            ' still ticked, so saving and loading round-trip.
                            Assert.Equal("segredo", f.Controls("tb_Password").Text)
                            Assert.True(CType(f.Controls("cb_Autenticacao"), CheckBox).Checked)
                            CType(f.Controls("cb_Autenticacao"), CheckBox).Checked = False
                            CType(f.Controls("bt_Gravar"), Button).PerformClick()
                        End Sub))

            ' Set inside the lambda, because Enviar only runs within ComDialogos.
            Dim bEnviado As Boolean
            ' Assert.Empty here also proves the send raised no message box; the third argument and
            ' the Bcc saved in settings must both appear as envelope recipients later.
            Assert.Empty(ComDialogos(Sub() bEnviado = oMail.Enviar("para@exemplo.pt", "", "copia@exemplo.pt", "Assunto", "Corpo", False)))
            Assert.True(bEnviado)
            ' Exactly these four steps, in this order, with none extra.
            Assert.Equal({"Ler configurações", "Ligar ao servidor", "Compor Mensagem", "Enviar mensagem"}, lPassos)
        Finally
            oSmtp.Kill()
        End Try
        ' Read after Kill, so ReadToEnd returns once the pipe closes, holding everything the
        ' server logged.
        Dim sRecebido As String = oSmtp.StandardError.ReadToEnd
        ' The sender comes from the De setting saved earlier, not from an argument to Enviar.
        Assert.Contains("From: ana@exemplo.pt", sRecebido)
        Assert.Contains("Subject: Assunto", sRecebido)
        Assert.Contains("RCPT TO:<copia@exemplo.pt>", sRecebido)
        ' The Bcc address shows only as an envelope recipient, which is why it is checked in RCPT
        ' TO rather than in a header.
        Assert.Contains("RCPT TO:<arquivo@exemplo.pt>", sRecebido)
        IO.File.Delete(sIni)
    End Sub

    <Fact>
    Public Sub Mail_SemPortaDevolveFalse()
        Dim sIni As String = IO.Path.GetTempFileName
        Dim oIni As New ini With {.FicheiroIni = sIni}
        ' Server and sender are set but no Porta key, so the send has no port to use.
        oIni.Escrever("eMail", "Servidor", "127.0.0.1")
        oIni.Escrever("eMail", "De", "ana@exemplo.pt")
        Dim oMail As New Mail With {.PercursoFicheiroConfiguracao = sIni}
        ' Starts as True so that the assertion below proves Enviar wrote False.
        Dim bEnviado As Boolean = True
        ' Assert.Single: exactly one text is recorded, either the message box the failure raises
        ' or an unanswered dialog.
        Assert.Single(ComDialogos(Sub() bEnviado = oMail.Enviar("para@exemplo.pt", "", "", "A", "B", False)))
        Assert.False(bEnviado)
        IO.File.Delete(sIni)
    End Sub

    <Fact>
    Public Sub Mapa_BotaoPreencheAChaveEscolhidaESaidaPorBotao()
        Using oSql As New ServidorSql
            Dim oFrm As New FrmMapaPedidos With {.Conection = oSql.Ligacao("BELDEMEX")}
            oFrm.CriarCampos("Banco", "01Banco", FrmMapaPedidos.TipoCampo.tx_TextBox, "", "", "SELECT Cod AS mykey, Descr FROM Bancos ORDER BY Cod", "")
            oFrm.CriarCampos("Numero", "02Número", FrmMapaPedidos.TipoCampo.tx_TextBoxRange, "1", "9", "", "")
            oFrm.CriarCampos("Data", "03Data", FrmMapaPedidos.TipoCampo.Data, Date.Today.ToShortDateString, "", "", "")
            oFrm.CriarLabel("Ordem", "04Ordem", 0)
            oFrm.CriarCombo("Ordem", "04Ordem", New List(Of String) From {"Código", "Nome"})
            ' Each caption loses its two leading digits; the range field gets two labels,
            ' lb_Numero and lb_Numero_1.
            Assert.Equal({"Banco", "Número de ", "até ", "Data", "Ordem"}, {"lb_Banco", "lb_Numero", "lb_Numero_1", "lb_Data", "lb_Ordem"}.Select(Function(s) oFrm.Controls(s).Text))
            oFrm.Show()
            ' A real click focuses the button, and ClickBotoes reads ActiveControl.
            ComDialogos(Sub()
                            oFrm.ActiveControl = oFrm.Controls("bt_Banco")
                            CType(oFrm.Controls("bt_Banco"), Button).PerformClick()
                        End Sub, SepaTests.Escolhe(2))
            Assert.Equal("0002", oFrm.Controls("tb_Banco").Text)
            ' Each exit button is paired with the saida value it must set, with bt_sair giving -1;
            ' every click hides the form, so it is shown again on each pass.
            For Each oSaida In {Tuple.Create("bt_Ecran", 1), Tuple.Create("bt_Impressora", 2), Tuple.Create("bt_Pdf", 3), Tuple.Create("bt_Excel", 4), Tuple.Create("bt_Word", 5), Tuple.Create("bt_sair", -1)}
                oFrm.Show()
                CType(oFrm.Controls(oSaida.Item1), Button).PerformClick()
                Assert.Equal(oSaida.Item2, oFrm.saida)
                Assert.False(oFrm.Visible)
            Next
            ' The form is only hidden, never closed, so it is disposed here while the database is
            ' still open.
            oFrm.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Runs acao on a Licenca that ISI_LICENCA_LIGACAO points at the stand-in's isiLic (no licence
    ''' rows), answering the licence password with sSenha; returns the message boxes seen.
    ''' </summary>
    Private Function ComLicenca(ByVal acao As Action(Of Licenca, ServidorSql), ByVal sSenha As String) As List(Of String)
        Using oSql As New ServidorSql
            ' The variable is cleared in Finally so later tests, which run one at a time, never
            ' see it.
            Environment.SetEnvironmentVariable("ISI_LICENCA_LIGACAO", oSql.Ligacao("isiLic"))
            Try
                Dim oLicenca As New Licenca With {.Aplicacao = 7, .VersaoApp = "1.0"}
                ' sSenha is the only answer: a String is typed into the password dialog and OK
                ' pressed; Nothing presses Cancel.
                Return ComDialogos(Sub() acao(oLicenca, oSql), sSenha)
            Finally
                Environment.SetEnvironmentVariable("ISI_LICENCA_LIGACAO", Nothing)
            End Try
        End Using
    End Function

    <Fact>
    Public Sub Licenca_RegistaOAcessoERecusaSenhaDesconhecida()
        Assert.Empty(ComLicenca(Sub(oLicenca, oSql)
                                    Assert.False(oLicenca.VerificaLicenca())
                                    ' With no licence rows in isiLic, an unknown password must
                                    ' give this message.
                                    Assert.Equal("Licença indicada não existe.", oLicenca.Mensagem)
                                    Dim oDados As New AcessoDados With {.ConectionString = oSql.Ligacao("isiLic")}
                                    ' Even a refused check writes exactly one access row for
                                    ' application 7.
                                    Assert.Equal(1, CInt(oDados.DataTable_Get("SELECT COUNT(*) FROM isi_Acesso WHERE Aplicacao_Id = 7").Rows(0)(0)))
                                End Sub, "senha-desconhecida"))
    End Sub

    <Fact>
    Public Sub Licenca_SenhaVaziaRecusa()
        ' An empty string is typed and OK pressed, which must give a message about the missing
        ' password rather than the unknown-licence one.
        ComLicenca(Sub(oLicenca, oSql)
                       Assert.False(oLicenca.VerificaLicenca())
                       Assert.Equal("Nao foi introduzida a senha de licenciamento", oLicenca.Mensagem)
                   End Sub, "")
    End Sub

    <Fact>
    Public Sub Licenca_InfoRecusa()
        ' The Nothing answer presses Cancel if Info opens a dialog.
        ComLicenca(Sub(oLicenca, oSql)
                       Assert.False(oLicenca.Info())
                       Assert.Equal("Não foi possivel encontrar a licença.", oLicenca.Mensagem)
                   End Sub, Nothing)
    End Sub

    <Fact>
    Public Sub Log_AcrescentaDataEMensagemAoFicheiroEAoDiario()
        Dim sFicheiro As String = IO.Path.GetTempFileName
        ' The daily log lives in the PUBLIC folder; CreateDirectory makes sure it exists and does
        ' nothing if it already does.
        Dim sPublico As String = Environment.GetEnvironmentVariable("PUBLIC")
        Dim sDiario As String = IO.Path.Combine(sPublico, "isiLog_" & Date.Today.ToString("dd-MMM-yyyy") & ".txt")
        ' A Guid makes the message unique, so the last line of the shared daily file can be tied
        ' to this run.
        Dim sMensagem As String = "mensagem " & Guid.NewGuid.ToString
        IO.Directory.CreateDirectory(sPublico)
        Dim oLog As New Log_file
        Assert.True(oLog.Log_escrever(sFicheiro, "primeira"))
        Assert.True(oLog.Log_escrever(sFicheiro, sMensagem))
        ' With an empty path the message must still reach the daily file.
        Assert.True(oLog.Log_escrever("", sMensagem))
        For Each sLinhas() As String In {IO.File.ReadAllLines(sFicheiro), IO.File.ReadAllLines(sDiario)}
            Dim sLinha As String = sLinhas.Last
            Assert.EndsWith(":" & sMensagem, sLinha)
            ' Each line is timestamp, colon, message; cutting off the message and that colon
            ' leaves a timestamp that CDate must parse within the last minute.
            Assert.InRange(CDate(sLinha.Substring(0, sLinha.Length - sMensagem.Length - 1)), Now.AddMinutes(-1), Now)
        Next
        ' The first line still holds the first call's message, so writes append instead of
        ' overwriting.
        Assert.EndsWith(":primeira", IO.File.ReadAllLines(sFicheiro)(0))
        IO.File.Delete(sFicheiro)
    End Sub

    <Fact>
    Public Sub Log_PastaInexistenteDevolveFalse()
        ' The Guid folder is never created, so the write fails and must return False instead of
        ' throwing.
        Assert.False(New Log_file().Log_escrever(IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString, "log.txt"), "x"))
    End Sub

End Class
