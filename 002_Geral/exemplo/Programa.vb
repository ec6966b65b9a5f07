''' <summary>
''' Runs one job of the Geral library, picked by the first argument, and prints what came back:
''' mailconfig &lt;iniFile&gt;, mail &lt;iniFile&gt; &lt;to&gt; &lt;subject&gt; &lt;body&gt;,
''' mapa &lt;connectionString&gt; &lt;sql with a mykey column&gt;, licenca, info, log &lt;file or ""&gt;.
''' </summary>
Module Programa

    Function Main(ByVal sArgs() As String) As Integer
        ' The messages are Portuguese; under a locale the system lacks Mono would print them as ASCII.
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        Select Case If(sArgs.Length > 0, sArgs(0).ToLower, "")
            Case "mailconfig"
                Dim oMail As New Geral.Mail With {.PercursoFicheiroConfiguracao = sArgs(1)}
                oMail.Configurar()
                Dim oIni As New Geral.ini With {.FicheiroIni = sArgs(1)}
                For Each sChave As String In {"Servidor", "Porta", "ssl", "Autenticacao", "Utilizador", "Password", "De", "Bcc"}
                    Console.WriteLine(sChave & "=" & oIni.Ler("eMail", sChave))
                Next

            Case "mail"
                Dim oMail As New Geral.Mail With {.PercursoFicheiroConfiguracao = sArgs(1)}
                AddHandler oMail.Progresso, Sub(sMensagem) Console.WriteLine(sMensagem)
                Console.WriteLine("Enviar: " & oMail.Enviar(sArgs(2), "", "", sArgs(3), sArgs(4), False))

            Case "mapa"
                Dim oFrm As New Geral.FrmMapaPedidos With {.Conection = sArgs(1)}
                ' The names carry a two-character prefix that the labels drop.
                oFrm.CriarCampos("Codigo", "01Código", Geral.FrmMapaPedidos.TipoCampo.tx_TextBox, "", "", sArgs(2), "")
                oFrm.CriarCampos("Numero", "02Número", Geral.FrmMapaPedidos.TipoCampo.tx_TextBoxRange, "1", "999", "", "")
                oFrm.CriarCampos("Data", "03Data", Geral.FrmMapaPedidos.TipoCampo.Data, Date.Today.ToShortDateString, "", "", "")
                oFrm.CriarLabel("Ordem", "04Ordem", 0)
                oFrm.CriarCombo("Ordem", "04Ordem", New List(Of String) From {"Código", "Nome"})
                oFrm.ShowDialog()
                Console.WriteLine("saida=" & oFrm.saida)
                For Each oCtrl As Control In oFrm.Controls
                    ' Under Mono a hidden DateTimePicker's Text is empty: its Value is read instead.
                    If TypeOf oCtrl Is DateTimePicker Then
                        Console.WriteLine(oCtrl.Name & "=" & CType(oCtrl, DateTimePicker).Value.ToShortDateString)
                    ElseIf TypeOf oCtrl Is TextBox OrElse TypeOf oCtrl Is ComboBox Then
                        Console.WriteLine(oCtrl.Name & "=" & oCtrl.Text)
                    End If
                Next

            Case "licenca", "info"
                ' Without the setting the check would go to the licence server named in Licenca.
                If Environment.GetEnvironmentVariable("ISI_LICENCA_LIGACAO") Is Nothing Then
                    Console.WriteLine("Defina ISI_LICENCA_LIGACAO com a ligação à base de dados isiLic.")
                    Return 1
                End If
                Dim oLicenca As New Geral.Licenca With {.Aplicacao = 1, .VersaoApp = "1.0"}
                If sArgs(0).ToLower = "licenca" Then
                    Console.WriteLine("VerificaLicenca: " & oLicenca.VerificaLicenca())
                Else
                    Console.WriteLine("Info: " & oLicenca.Info())
                End If
                Console.WriteLine("Mensagem: " & oLicenca.Mensagem)

            Case "log"
                Console.WriteLine("Log_escrever: " & New Geral.Log_file().Log_escrever(sArgs(1), "GeralExemplo"))

            Case Else
                Console.WriteLine("Uso: GeralExemplo mailconfig|mail|mapa|licenca|info|log ...")
                Return 1
        End Select
        Return 0
    End Function

End Module
