<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmMapaPedidos
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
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

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: O procedimento a seguir é exigido pelo Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmMapaPedidos))
        Me.bt_Ecran = New System.Windows.Forms.Button()
        Me.bt_Impressora = New System.Windows.Forms.Button()
        Me.bt_conf = New System.Windows.Forms.Button()
        Me.bt_Pdf = New System.Windows.Forms.Button()
        Me.bt_Excel = New System.Windows.Forms.Button()
        Me.bt_Word = New System.Windows.Forms.Button()
        Me.bt_sair = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'bt_Ecran
        '
        Me.bt_Ecran.Location = New System.Drawing.Point(12, 247)
        Me.bt_Ecran.Name = "bt_Ecran"
        Me.bt_Ecran.Size = New System.Drawing.Size(80, 25)
        Me.bt_Ecran.TabIndex = 0
        Me.bt_Ecran.Text = "&Ecran"
        Me.bt_Ecran.UseVisualStyleBackColor = True
        '
        'bt_Impressora
        '
        Me.bt_Impressora.Location = New System.Drawing.Point(98, 247)
        Me.bt_Impressora.Name = "bt_Impressora"
        Me.bt_Impressora.Size = New System.Drawing.Size(80, 25)
        Me.bt_Impressora.TabIndex = 1
        Me.bt_Impressora.Text = "&Impressora"
        Me.bt_Impressora.UseVisualStyleBackColor = True
        '
        'bt_conf
        '
        Me.bt_conf.Location = New System.Drawing.Point(184, 247)
        Me.bt_conf.Name = "bt_conf"
        Me.bt_conf.Size = New System.Drawing.Size(80, 25)
        Me.bt_conf.TabIndex = 2
        Me.bt_conf.Text = "&Configuração"
        Me.bt_conf.UseVisualStyleBackColor = True
        '
        'bt_Pdf
        '
        Me.bt_Pdf.Location = New System.Drawing.Point(270, 247)
        Me.bt_Pdf.Name = "bt_Pdf"
        Me.bt_Pdf.Size = New System.Drawing.Size(80, 25)
        Me.bt_Pdf.TabIndex = 3
        Me.bt_Pdf.Text = "&Pdf"
        Me.bt_Pdf.UseVisualStyleBackColor = True
        '
        'bt_Excel
        '
        Me.bt_Excel.Location = New System.Drawing.Point(356, 247)
        Me.bt_Excel.Name = "bt_Excel"
        Me.bt_Excel.Size = New System.Drawing.Size(80, 25)
        Me.bt_Excel.TabIndex = 4
        Me.bt_Excel.Text = "E&xcell"
        Me.bt_Excel.UseVisualStyleBackColor = True
        '
        'bt_Word
        '
        Me.bt_Word.Location = New System.Drawing.Point(442, 247)
        Me.bt_Word.Name = "bt_Word"
        Me.bt_Word.Size = New System.Drawing.Size(80, 25)
        Me.bt_Word.TabIndex = 5
        Me.bt_Word.Text = "&Word"
        Me.bt_Word.UseVisualStyleBackColor = True
        '
        'bt_sair
        '
        Me.bt_sair.Location = New System.Drawing.Point(528, 247)
        Me.bt_sair.Name = "bt_sair"
        Me.bt_sair.Size = New System.Drawing.Size(80, 25)
        Me.bt_sair.TabIndex = 6
        Me.bt_sair.Text = "&Sair"
        Me.bt_sair.UseVisualStyleBackColor = True
        '
        'FrmMapaPedidos
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(619, 284)
        Me.Controls.Add(Me.bt_sair)
        Me.Controls.Add(Me.bt_Word)
        Me.Controls.Add(Me.bt_Excel)
        Me.Controls.Add(Me.bt_Pdf)
        Me.Controls.Add(Me.bt_conf)
        Me.Controls.Add(Me.bt_Impressora)
        Me.Controls.Add(Me.bt_Ecran)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmMapaPedidos"
        Me.Text = "Pedidos de mapas"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents bt_Ecran As System.Windows.Forms.Button
    Friend WithEvents bt_Impressora As System.Windows.Forms.Button
    Friend WithEvents bt_conf As System.Windows.Forms.Button
    Friend WithEvents bt_Pdf As System.Windows.Forms.Button
    Friend WithEvents bt_Excel As System.Windows.Forms.Button
    Friend WithEvents bt_Word As System.Windows.Forms.Button
    Friend WithEvents bt_sair As System.Windows.Forms.Button
End Class
