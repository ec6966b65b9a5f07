''' <summary>
''' Sends one e-mail through System.Net.Mail with SMTP settings read from the eMail section of the
''' ini file named in PercursoFicheiroConfiguracao. Enviar reads every setting first, decrypting a
''' stored password through Base, and only then builds and sends the message, raising Progresso
''' before each stage. A failure in either stage is shown in a message box and returns False.
''' Configurar opens a dialog on the same file.
''' </summary>
Public Class Mail
    Event Progresso(ByVal sMensagem As String)
    Event Erro(ByVal nNumero As Long, ByVal sMensagem As String)

    Dim myFicheiroIni As String

    Property PercursoFicheiroConfiguracao() As String
        Get
            Return myFicheiroIni
        End Get
        Set(ByVal value As String)
            myFicheiroIni = value
        End Set
    End Property

    Function Enviar(ByVal sPara As String, _
                    ByVal sCC As String, _
                    ByVal sBcc As String, _
                    ByVal sAssunto As String, _
                    ByVal sMensagem As String, _
                    ByVal bHtml As Boolean) As Boolean
        Dim eSmtp As String = String.Empty ' Servidor SMTP  
        Dim ePassword As String = String.Empty
        Dim bSsl As Boolean ' Necessidade de SSL?
        Dim nPorta As Integer
        Dim bAutentica As Boolean 'Necessessidade de autenticação?
        Dim eUser As String = String.Empty
        Dim ePwd As String = String.Empty

        Dim eDe As String = String.Empty
        Dim eBcc As String = String.Empty
        Try
            Dim ini As ini
            Dim BaseD As Base

            RaiseEvent Progresso("Ler configurações")
            ini = New ini
            ini.FicheiroIni = myFicheiroIni
            BaseD = New Base
            eSmtp = ini.Ler("eMail", "Servidor")
            ' Only the exact text 1 turns SSL on; any other value leaves it off, and Autenticacao
            ' follows the same rule.
            bSsl = (ini.Ler("eMail", "ssl") = "1")
            ' A non-numeric port makes CInt throw, which the Catch below turns into a message box
            ' and False.
            nPorta = CInt(ini.Ler("eMail", "Porta"))
            If ini.Ler("eMail", "Autenticacao") = "1" Then
                bAutentica = True
                eUser = ini.Ler("eMail", "Utilizador")
                ePassword = ini.Ler("eMail", "Password")
                ' An empty stored password is left empty instead of being passed to Desencripta.
                If ePassword.Trim > "" Then
                    ePwd = BaseD.Desencripta(ePassword)
                End If
            Else
                bAutentica = False
                eUser = ""
                ePwd = ""
            End If
            eDe = ini.Ler("eMail", "De")
            eBcc = ini.Ler("eMail", "Bcc")

            ini = Nothing

        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

        ' Declared as Nothing outside the Try so the Finally can dispose only the objects that
        ' were actually created.
        Dim smtpClient As System.Net.Mail.SmtpClient = Nothing
        Dim mailMessage As System.Net.Mail.MailMessage = Nothing
        Try
            smtpClient = New System.Net.Mail.SmtpClient()
            mailMessage = New System.Net.Mail.MailMessage()

            RaiseEvent Progresso("Ligar ao servidor")
            smtpClient.Host = eSmtp
            ' Without authentication, the current Windows user's credentials are sent where the
            ' runtime supports them; Mono throws NotImplementedException and then sends no login.
            If (bAutentica = False) Then
                Try
                    smtpClient.UseDefaultCredentials = True
                Catch ex As NotImplementedException
                End Try
            Else
                smtpClient.UseDefaultCredentials = False
                smtpClient.Credentials = New System.Net.NetworkCredential(eUser, ePwd)
            End If
            smtpClient.Port = nPorta
            smtpClient.EnableSsl = bSsl

            RaiseEvent Progresso("Compor Mensagem")
            ' De must hold a valid address; an empty or malformed one makes MailAddress throw and
            ' the send fails.
            mailMessage.From = New System.Net.Mail.MailAddress(eDe)
            ' Each recipient argument is passed as one string, and MailAddressCollection.Add
            ' accepts several addresses separated by commas.
            If sPara.Trim > "" Then mailMessage.To.Add(sPara)
            If sCC.Trim > "" Then mailMessage.CC.Add(sCC)
            If sBcc.Trim > "" Then mailMessage.Bcc.Add(sBcc)
            ' The Bcc from the configuration is added to every message, on top of any Bcc the
            ' caller gives.
            If eBcc.Trim > "" Then mailMessage.Bcc.Add(eBcc)
            mailMessage.Subject = sAssunto.ToString
            mailMessage.IsBodyHtml = bHtml
            mailMessage.Body = sMensagem.ToString
            RaiseEvent Progresso("Enviar mensagem")
            smtpClient.Send(mailMessage)
            Return True

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return False
        Finally
            If mailMessage IsNot Nothing Then mailMessage.Dispose()
            If smtpClient IsNot Nothing Then smtpClient.Dispose()
        End Try

    End Function

    Sub Configurar()
        Dim oFrm As New frmMailConfig
        oFrm.Percurso = myFicheiroIni
        oFrm.ShowDialog()
        oFrm = Nothing
    End Sub

End Class
