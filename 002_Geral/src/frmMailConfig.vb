''' <summary>
''' Edits the [eMail] settings of the file in Percurso, the ones Mail.Enviar reads: Servidor, Porta,
''' ssl and Autenticacao ("1" or "0"), Utilizador, Password (stored with Base.Encripta), De and Bcc.
''' </summary>
Public Class frmMailConfig

    ''' <summary>
    ''' Set this before the form is shown: Load reads every field from this file once, and Gravar
    ''' writes them all back to it.
    ''' </summary>
    Public Property Percurso As String = String.Empty

    Private Sub frmMailConfig_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim oIni As New ini With {.FicheiroIni = Percurso}
        Dim oBase As New Base
        tb_Servidor.Text = oIni.Ler("eMail", "Servidor")
        tb_Porta.Text = oIni.Ler("eMail", "Porta")
        ' Only the exact text "1" ticks the box; any other stored value, or a missing key, shows
        ' unticked and is saved back as "0".
        cb_Ssl.Checked = (oIni.Ler("eMail", "ssl") = "1")
        cb_Autenticacao.Checked = (oIni.Ler("eMail", "Autenticacao") = "1")
        tb_Utilizador.Text = oIni.Ler("eMail", "Utilizador")
        ' Desencripta gives "" for text that is not Base64, so such a stored password shows as an
        ' empty box, and saving then stores an empty password.
        tb_Password.Text = oBase.Desencripta(oIni.Ler("eMail", "Password"))
        tb_De.Text = oIni.Ler("eMail", "De")
        tb_Bcc.Text = oIni.Ler("eMail", "Bcc")
    End Sub

    Private Sub bt_Gravar_Click(sender As Object, e As EventArgs) Handles bt_Gravar.Click
        Dim oIni As New ini With {.FicheiroIni = Percurso}
        Dim oBase As New Base
        oIni.Escrever("eMail", "Servidor", tb_Servidor.Text.Trim)
        oIni.Escrever("eMail", "Porta", tb_Porta.Text.Trim)
        oIni.Escrever("eMail", "ssl", If(cb_Ssl.Checked, "1", "0"))
        oIni.Escrever("eMail", "Autenticacao", If(cb_Autenticacao.Checked, "1", "0"))
        oIni.Escrever("eMail", "Utilizador", tb_Utilizador.Text.Trim)
        ' Unlike the other fields, the password is not trimmed, so leading and trailing spaces are
        ' kept as part of it.
        oIni.Escrever("eMail", "Password", oBase.Encripta(tb_Password.Text))
        oIni.Escrever("eMail", "De", tb_De.Text.Trim)
        oIni.Escrever("eMail", "Bcc", tb_Bcc.Text.Trim)
        Me.Close()
    End Sub

    Private Sub bt_Cancelar_Click(sender As Object, e As EventArgs) Handles bt_Cancelar.Click
        ' Closes without writing anything, so the file keeps its previous values.
        Me.Close()
    End Sub

End Class
