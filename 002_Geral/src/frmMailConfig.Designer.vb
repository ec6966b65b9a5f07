<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMailConfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lb_Servidor = New System.Windows.Forms.Label()
        Me.tb_Servidor = New System.Windows.Forms.TextBox()
        Me.lb_Porta = New System.Windows.Forms.Label()
        Me.tb_Porta = New System.Windows.Forms.TextBox()
        Me.cb_Ssl = New System.Windows.Forms.CheckBox()
        Me.cb_Autenticacao = New System.Windows.Forms.CheckBox()
        Me.lb_Utilizador = New System.Windows.Forms.Label()
        Me.tb_Utilizador = New System.Windows.Forms.TextBox()
        Me.lb_Password = New System.Windows.Forms.Label()
        Me.tb_Password = New System.Windows.Forms.TextBox()
        Me.lb_De = New System.Windows.Forms.Label()
        Me.tb_De = New System.Windows.Forms.TextBox()
        Me.lb_Bcc = New System.Windows.Forms.Label()
        Me.tb_Bcc = New System.Windows.Forms.TextBox()
        Me.bt_Gravar = New System.Windows.Forms.Button()
        Me.bt_Cancelar = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lb_Servidor
        '
        Me.lb_Servidor.AutoSize = True
        Me.lb_Servidor.Location = New System.Drawing.Point(12, 15)
        Me.lb_Servidor.Name = "lb_Servidor"
        Me.lb_Servidor.Text = "Servidor"
        '
        'tb_Servidor
        '
        Me.tb_Servidor.Location = New System.Drawing.Point(100, 12)
        Me.tb_Servidor.Name = "tb_Servidor"
        Me.tb_Servidor.Size = New System.Drawing.Size(220, 20)
        Me.tb_Servidor.TabIndex = 0
        '
        'lb_Porta
        '
        Me.lb_Porta.AutoSize = True
        Me.lb_Porta.Location = New System.Drawing.Point(12, 41)
        Me.lb_Porta.Name = "lb_Porta"
        Me.lb_Porta.Text = "Porta"
        '
        'tb_Porta
        '
        Me.tb_Porta.Location = New System.Drawing.Point(100, 38)
        Me.tb_Porta.Name = "tb_Porta"
        Me.tb_Porta.Size = New System.Drawing.Size(220, 20)
        Me.tb_Porta.TabIndex = 1
        '
        'cb_Ssl
        '
        Me.cb_Ssl.AutoSize = True
        Me.cb_Ssl.Location = New System.Drawing.Point(100, 64)
        Me.cb_Ssl.Name = "cb_Ssl"
        Me.cb_Ssl.TabIndex = 2
        Me.cb_Ssl.Text = "SSL"
        '
        'cb_Autenticacao
        '
        Me.cb_Autenticacao.AutoSize = True
        Me.cb_Autenticacao.Location = New System.Drawing.Point(100, 90)
        Me.cb_Autenticacao.Name = "cb_Autenticacao"
        Me.cb_Autenticacao.TabIndex = 3
        Me.cb_Autenticacao.Text = "Autenticação"
        '
        'lb_Utilizador
        '
        Me.lb_Utilizador.AutoSize = True
        Me.lb_Utilizador.Location = New System.Drawing.Point(12, 119)
        Me.lb_Utilizador.Name = "lb_Utilizador"
        Me.lb_Utilizador.Text = "Utilizador"
        '
        'tb_Utilizador
        '
        Me.tb_Utilizador.Location = New System.Drawing.Point(100, 116)
        Me.tb_Utilizador.Name = "tb_Utilizador"
        Me.tb_Utilizador.Size = New System.Drawing.Size(220, 20)
        Me.tb_Utilizador.TabIndex = 4
        '
        'lb_Password
        '
        Me.lb_Password.AutoSize = True
        Me.lb_Password.Location = New System.Drawing.Point(12, 145)
        Me.lb_Password.Name = "lb_Password"
        Me.lb_Password.Text = "Password"
        '
        'tb_Password
        '
        Me.tb_Password.Location = New System.Drawing.Point(100, 142)
        Me.tb_Password.Name = "tb_Password"
        Me.tb_Password.Size = New System.Drawing.Size(220, 20)
        Me.tb_Password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tb_Password.TabIndex = 5
        '
        'lb_De
        '
        Me.lb_De.AutoSize = True
        Me.lb_De.Location = New System.Drawing.Point(12, 171)
        Me.lb_De.Name = "lb_De"
        Me.lb_De.Text = "De"
        '
        'tb_De
        '
        Me.tb_De.Location = New System.Drawing.Point(100, 168)
        Me.tb_De.Name = "tb_De"
        Me.tb_De.Size = New System.Drawing.Size(220, 20)
        Me.tb_De.TabIndex = 6
        '
        'lb_Bcc
        '
        Me.lb_Bcc.AutoSize = True
        Me.lb_Bcc.Location = New System.Drawing.Point(12, 197)
        Me.lb_Bcc.Name = "lb_Bcc"
        Me.lb_Bcc.Text = "Bcc"
        '
        'tb_Bcc
        '
        Me.tb_Bcc.Location = New System.Drawing.Point(100, 194)
        Me.tb_Bcc.Name = "tb_Bcc"
        Me.tb_Bcc.Size = New System.Drawing.Size(220, 20)
        Me.tb_Bcc.TabIndex = 7
        '
        'bt_Gravar
        '
        Me.bt_Gravar.Location = New System.Drawing.Point(164, 224)
        Me.bt_Gravar.Name = "bt_Gravar"
        Me.bt_Gravar.Size = New System.Drawing.Size(75, 25)
        Me.bt_Gravar.TabIndex = 8
        Me.bt_Gravar.Text = "&Gravar"
        Me.bt_Gravar.UseVisualStyleBackColor = True
        '
        'bt_Cancelar
        '
        Me.bt_Cancelar.Location = New System.Drawing.Point(245, 224)
        Me.bt_Cancelar.Name = "bt_Cancelar"
        Me.bt_Cancelar.Size = New System.Drawing.Size(75, 25)
        Me.bt_Cancelar.TabIndex = 9
        Me.bt_Cancelar.Text = "&Cancelar"
        Me.bt_Cancelar.UseVisualStyleBackColor = True
        '
        'frmMailConfig
        '
        Me.AcceptButton = Me.bt_Gravar
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bt_Cancelar
        Me.ClientSize = New System.Drawing.Size(332, 261)
        Me.Controls.Add(Me.lb_Servidor)
        Me.Controls.Add(Me.tb_Servidor)
        Me.Controls.Add(Me.lb_Porta)
        Me.Controls.Add(Me.tb_Porta)
        Me.Controls.Add(Me.cb_Ssl)
        Me.Controls.Add(Me.cb_Autenticacao)
        Me.Controls.Add(Me.lb_Utilizador)
        Me.Controls.Add(Me.tb_Utilizador)
        Me.Controls.Add(Me.lb_Password)
        Me.Controls.Add(Me.tb_Password)
        Me.Controls.Add(Me.lb_De)
        Me.Controls.Add(Me.tb_De)
        Me.Controls.Add(Me.lb_Bcc)
        Me.Controls.Add(Me.tb_Bcc)
        Me.Controls.Add(Me.bt_Gravar)
        Me.Controls.Add(Me.bt_Cancelar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMailConfig"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuração de eMail"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lb_Servidor As System.Windows.Forms.Label
    Friend WithEvents tb_Servidor As System.Windows.Forms.TextBox
    Friend WithEvents lb_Porta As System.Windows.Forms.Label
    Friend WithEvents tb_Porta As System.Windows.Forms.TextBox
    Friend WithEvents cb_Ssl As System.Windows.Forms.CheckBox
    Friend WithEvents cb_Autenticacao As System.Windows.Forms.CheckBox
    Friend WithEvents lb_Utilizador As System.Windows.Forms.Label
    Friend WithEvents tb_Utilizador As System.Windows.Forms.TextBox
    Friend WithEvents lb_Password As System.Windows.Forms.Label
    Friend WithEvents tb_Password As System.Windows.Forms.TextBox
    Friend WithEvents lb_De As System.Windows.Forms.Label
    Friend WithEvents tb_De As System.Windows.Forms.TextBox
    Friend WithEvents lb_Bcc As System.Windows.Forms.Label
    Friend WithEvents tb_Bcc As System.Windows.Forms.TextBox
    Friend WithEvents bt_Gravar As System.Windows.Forms.Button
    Friend WithEvents bt_Cancelar As System.Windows.Forms.Button
End Class
