<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSepaBeldemex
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSepaBeldemex))
        Me.Bt_cancelar = New System.Windows.Forms.Button()
        Me.Bt_sair = New System.Windows.Forms.Button()
        Me.Bt_Conf = New System.Windows.Forms.Button()
        Me.BtGerar = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Bt_Lista_Contas = New System.Windows.Forms.Button()
        Me.Bt_Lista_Ag = New System.Windows.Forms.Button()
        Me.Bt_Lista_Banco = New System.Windows.Forms.Button()
        Me.Tb_Ag = New System.Windows.Forms.TextBox()
        Me.Tb_Banco = New System.Windows.Forms.TextBox()
        Me.Tb_Conta = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lb_Banco = New System.Windows.Forms.Label()
        Me.dtp_DataTr = New System.Windows.Forms.DateTimePicker()
        Me.Cb_Disponibilidade = New System.Windows.Forms.CheckBox()
        Me.lb_DataTr = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.dtp_DataPr = New System.Windows.Forms.DateTimePicker()
        Me.Grelha = New Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl()
        Me.Bt_Data = New System.Windows.Forms.Button()
        Me.Tb_Folder = New System.Windows.Forms.TextBox()
        Me.Bt_Folder = New System.Windows.Forms.Button()
        Me.lb_Pasta = New System.Windows.Forms.Label()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.Bt_Atual = New System.Windows.Forms.Button()
        Me.Bt_Copia = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.dtp_Copia = New System.Windows.Forms.DateTimePicker()
        Me.Bt_Copiar = New System.Windows.Forms.Button()
        Me.Bt_Imprimir = New System.Windows.Forms.Button()
        Me.GrelhaImp = New Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        CType(Me.Grelha, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GrelhaImp, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Bt_cancelar
        '
        Me.Bt_cancelar.CausesValidation = False
        Me.Bt_cancelar.Location = New System.Drawing.Point(93, 534)
        Me.Bt_cancelar.Name = "Bt_cancelar"
        Me.Bt_cancelar.Size = New System.Drawing.Size(75, 23)
        Me.Bt_cancelar.TabIndex = 794
        Me.Bt_cancelar.Text = "Ca&ncelar"
        Me.Bt_cancelar.UseVisualStyleBackColor = True
        '
        'Bt_sair
        '
        Me.Bt_sair.CausesValidation = False
        Me.Bt_sair.Location = New System.Drawing.Point(853, 534)
        Me.Bt_sair.Name = "Bt_sair"
        Me.Bt_sair.Size = New System.Drawing.Size(75, 23)
        Me.Bt_sair.TabIndex = 795
        Me.Bt_sair.Text = "&Sair"
        Me.Bt_sair.UseVisualStyleBackColor = True
        '
        'Bt_Conf
        '
        Me.Bt_Conf.Location = New System.Drawing.Point(8, 534)
        Me.Bt_Conf.Name = "Bt_Conf"
        Me.Bt_Conf.Size = New System.Drawing.Size(75, 23)
        Me.Bt_Conf.TabIndex = 793
        Me.Bt_Conf.Text = "&Confirmar"
        Me.Bt_Conf.UseVisualStyleBackColor = True
        '
        'BtGerar
        '
        Me.BtGerar.Location = New System.Drawing.Point(420, 534)
        Me.BtGerar.Name = "BtGerar"
        Me.BtGerar.Size = New System.Drawing.Size(75, 23)
        Me.BtGerar.TabIndex = 796
        Me.BtGerar.Text = "&Gerar"
        Me.BtGerar.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Bt_Lista_Contas)
        Me.GroupBox1.Controls.Add(Me.Bt_Lista_Ag)
        Me.GroupBox1.Controls.Add(Me.Bt_Lista_Banco)
        Me.GroupBox1.Controls.Add(Me.Tb_Ag)
        Me.GroupBox1.Controls.Add(Me.Tb_Banco)
        Me.GroupBox1.Controls.Add(Me.Tb_Conta)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.lb_Banco)
        Me.GroupBox1.Controls.Add(Me.dtp_DataTr)
        Me.GroupBox1.Controls.Add(Me.Cb_Disponibilidade)
        Me.GroupBox1.Controls.Add(Me.lb_DataTr)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(562, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(366, 159)
        Me.GroupBox1.TabIndex = 797
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Informação para Transferência"
        '
        'Bt_Lista_Contas
        '
        Me.Bt_Lista_Contas.CausesValidation = False
        Me.Bt_Lista_Contas.Location = New System.Drawing.Point(268, 127)
        Me.Bt_Lista_Contas.Name = "Bt_Lista_Contas"
        Me.Bt_Lista_Contas.Size = New System.Drawing.Size(21, 20)
        Me.Bt_Lista_Contas.TabIndex = 775
        Me.Bt_Lista_Contas.TabStop = False
        Me.Bt_Lista_Contas.Text = "..."
        Me.Bt_Lista_Contas.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Bt_Lista_Contas.UseVisualStyleBackColor = True
        '
        'Bt_Lista_Ag
        '
        Me.Bt_Lista_Ag.CausesValidation = False
        Me.Bt_Lista_Ag.Location = New System.Drawing.Point(166, 102)
        Me.Bt_Lista_Ag.Name = "Bt_Lista_Ag"
        Me.Bt_Lista_Ag.Size = New System.Drawing.Size(21, 20)
        Me.Bt_Lista_Ag.TabIndex = 774
        Me.Bt_Lista_Ag.TabStop = False
        Me.Bt_Lista_Ag.Text = "..."
        Me.Bt_Lista_Ag.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Bt_Lista_Ag.UseVisualStyleBackColor = True
        '
        'Bt_Lista_Banco
        '
        Me.Bt_Lista_Banco.CausesValidation = False
        Me.Bt_Lista_Banco.Location = New System.Drawing.Point(166, 78)
        Me.Bt_Lista_Banco.Name = "Bt_Lista_Banco"
        Me.Bt_Lista_Banco.Size = New System.Drawing.Size(21, 20)
        Me.Bt_Lista_Banco.TabIndex = 773
        Me.Bt_Lista_Banco.TabStop = False
        Me.Bt_Lista_Banco.Text = "..."
        Me.Bt_Lista_Banco.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Bt_Lista_Banco.UseVisualStyleBackColor = True
        '
        'Tb_Ag
        '
        Me.Tb_Ag.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Tb_Ag.Location = New System.Drawing.Point(118, 102)
        Me.Tb_Ag.MaxLength = 4
        Me.Tb_Ag.Name = "Tb_Ag"
        Me.Tb_Ag.Size = New System.Drawing.Size(46, 20)
        Me.Tb_Ag.TabIndex = 772
        '
        'Tb_Banco
        '
        Me.Tb_Banco.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Tb_Banco.Location = New System.Drawing.Point(118, 78)
        Me.Tb_Banco.MaxLength = 4
        Me.Tb_Banco.Name = "Tb_Banco"
        Me.Tb_Banco.Size = New System.Drawing.Size(46, 20)
        Me.Tb_Banco.TabIndex = 771
        '
        'Tb_Conta
        '
        Me.Tb_Conta.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Tb_Conta.Location = New System.Drawing.Point(118, 127)
        Me.Tb_Conta.MaxLength = 21
        Me.Tb_Conta.Name = "Tb_Conta"
        Me.Tb_Conta.Size = New System.Drawing.Size(150, 20)
        Me.Tb_Conta.TabIndex = 770
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(25, 128)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(87, 20)
        Me.Label2.TabIndex = 769
        Me.Label2.Text = "Conta Bancária"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(25, 105)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 20)
        Me.Label1.TabIndex = 768
        Me.Label1.Text = "Agência"
        '
        'lb_Banco
        '
        Me.lb_Banco.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lb_Banco.Location = New System.Drawing.Point(25, 81)
        Me.lb_Banco.Name = "lb_Banco"
        Me.lb_Banco.Size = New System.Drawing.Size(100, 20)
        Me.lb_Banco.TabIndex = 767
        Me.lb_Banco.Text = "Banco"
        '
        'dtp_DataTr
        '
        Me.dtp_DataTr.CustomFormat = "dd-MM-yyyy"
        Me.dtp_DataTr.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtp_DataTr.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_DataTr.Location = New System.Drawing.Point(112, 25)
        Me.dtp_DataTr.MinDate = New Date(1900, 1, 1, 0, 0, 0, 0)
        Me.dtp_DataTr.Name = "dtp_DataTr"
        Me.dtp_DataTr.Size = New System.Drawing.Size(100, 20)
        Me.dtp_DataTr.TabIndex = 766
        '
        'Cb_Disponibilidade
        '
        Me.Cb_Disponibilidade.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cb_Disponibilidade.Location = New System.Drawing.Point(9, 57)
        Me.Cb_Disponibilidade.MaximumSize = New System.Drawing.Size(200, 21)
        Me.Cb_Disponibilidade.Name = "Cb_Disponibilidade"
        Me.Cb_Disponibilidade.Size = New System.Drawing.Size(187, 21)
        Me.Cb_Disponibilidade.TabIndex = 128
        Me.Cb_Disponibilidade.Text = "Banco Pagamento (utiliza este)"
        Me.Cb_Disponibilidade.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Cb_Disponibilidade.UseVisualStyleBackColor = True
        '
        'lb_DataTr
        '
        Me.lb_DataTr.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lb_DataTr.Location = New System.Drawing.Point(6, 27)
        Me.lb_DataTr.Name = "lb_DataTr"
        Me.lb_DataTr.Size = New System.Drawing.Size(100, 20)
        Me.lb_DataTr.TabIndex = 120
        Me.lb_DataTr.Text = "Data Transferência"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(12, 33)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 20)
        Me.Label3.TabIndex = 798
        Me.Label3.Text = "Data Preparação"
        '
        'dtp_DataPr
        '
        Me.dtp_DataPr.CustomFormat = "dd-MM-yyyy"
        Me.dtp_DataPr.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_DataPr.Location = New System.Drawing.Point(106, 33)
        Me.dtp_DataPr.MinDate = New Date(1900, 1, 1, 0, 0, 0, 0)
        Me.dtp_DataPr.Name = "dtp_DataPr"
        Me.dtp_DataPr.Size = New System.Drawing.Size(100, 20)
        Me.dtp_DataPr.TabIndex = 799
        '
        'Grelha
        '
        Me.Grelha.AlphaBlendSelectionColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(215, Byte), Integer))
        Me.Grelha.BackColor = System.Drawing.SystemColors.Control
        Me.Grelha.Location = New System.Drawing.Point(8, 177)
        Me.Grelha.Name = "Grelha"
        Me.Grelha.ShowCurrentCellBorderBehavior = Syncfusion.Windows.Forms.Grid.GridShowCurrentCellBorder.GrayWhenLostFocus
        Me.Grelha.Size = New System.Drawing.Size(920, 347)
        Me.Grelha.TabIndex = 800
        Me.Grelha.Text = "GridGroupingControl1"
        Me.Grelha.TopLevelGroupOptions.ShowAddNewRecordAfterDetails = True
        Me.Grelha.TopLevelGroupOptions.ShowAddNewRecordBeforeDetails = False
        Me.Grelha.UseRightToLeftCompatibleTextBox = True
        Me.Grelha.VersionInfo = "16.4460.0.42"
        '
        'Bt_Data
        '
        Me.Bt_Data.CausesValidation = False
        Me.Bt_Data.Location = New System.Drawing.Point(210, 33)
        Me.Bt_Data.Name = "Bt_Data"
        Me.Bt_Data.Size = New System.Drawing.Size(21, 20)
        Me.Bt_Data.TabIndex = 801
        Me.Bt_Data.TabStop = False
        Me.Bt_Data.Text = "..."
        Me.Bt_Data.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Bt_Data.UseVisualStyleBackColor = True
        '
        'Tb_Folder
        '
        Me.Tb_Folder.Enabled = False
        Me.Tb_Folder.Location = New System.Drawing.Point(103, 93)
        Me.Tb_Folder.MaxLength = 0
        Me.Tb_Folder.Name = "Tb_Folder"
        Me.Tb_Folder.Size = New System.Drawing.Size(406, 20)
        Me.Tb_Folder.TabIndex = 802
        '
        'Bt_Folder
        '
        Me.Bt_Folder.CausesValidation = False
        Me.Bt_Folder.Location = New System.Drawing.Point(515, 93)
        Me.Bt_Folder.Name = "Bt_Folder"
        Me.Bt_Folder.Size = New System.Drawing.Size(21, 21)
        Me.Bt_Folder.TabIndex = 803
        Me.Bt_Folder.TabStop = False
        Me.Bt_Folder.Text = "..."
        Me.Bt_Folder.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Bt_Folder.UseVisualStyleBackColor = True
        '
        'lb_Pasta
        '
        Me.lb_Pasta.Location = New System.Drawing.Point(12, 93)
        Me.lb_Pasta.Name = "lb_Pasta"
        Me.lb_Pasta.Size = New System.Drawing.Size(69, 20)
        Me.lb_Pasta.TabIndex = 804
        Me.lb_Pasta.Text = "Pasta"
        '
        'Bt_Atual
        '
        Me.Bt_Atual.Location = New System.Drawing.Point(347, 33)
        Me.Bt_Atual.Name = "Bt_Atual"
        Me.Bt_Atual.Size = New System.Drawing.Size(75, 23)
        Me.Bt_Atual.TabIndex = 805
        Me.Bt_Atual.Text = "&Atualizar"
        Me.Bt_Atual.UseVisualStyleBackColor = True
        '
        'Bt_Copia
        '
        Me.Bt_Copia.Location = New System.Drawing.Point(12, 143)
        Me.Bt_Copia.Name = "Bt_Copia"
        Me.Bt_Copia.Size = New System.Drawing.Size(75, 23)
        Me.Bt_Copia.TabIndex = 806
        Me.Bt_Copia.Text = "Có&pia"
        Me.Bt_Copia.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(117, 146)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(100, 20)
        Me.Label4.TabIndex = 807
        Me.Label4.Text = "Data Cópia"
        '
        'dtp_Copia
        '
        Me.dtp_Copia.CustomFormat = "dd-MM-yyyy"
        Me.dtp_Copia.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_Copia.Location = New System.Drawing.Point(191, 143)
        Me.dtp_Copia.MinDate = New Date(1900, 1, 1, 0, 0, 0, 0)
        Me.dtp_Copia.Name = "dtp_Copia"
        Me.dtp_Copia.Size = New System.Drawing.Size(100, 20)
        Me.dtp_Copia.TabIndex = 808
        '
        'Bt_Copiar
        '
        Me.Bt_Copiar.Location = New System.Drawing.Point(347, 143)
        Me.Bt_Copiar.Name = "Bt_Copiar"
        Me.Bt_Copiar.Size = New System.Drawing.Size(75, 23)
        Me.Bt_Copiar.TabIndex = 809
        Me.Bt_Copiar.Text = "C&opiar"
        Me.Bt_Copiar.TextImageRelation = System.Windows.Forms.TextImageRelation.TextAboveImage
        Me.Bt_Copiar.UseVisualStyleBackColor = True
        '
        'Bt_Imprimir
        '
        Me.Bt_Imprimir.Location = New System.Drawing.Point(515, 534)
        Me.Bt_Imprimir.Name = "Bt_Imprimir"
        Me.Bt_Imprimir.Size = New System.Drawing.Size(75, 23)
        Me.Bt_Imprimir.TabIndex = 810
        Me.Bt_Imprimir.Text = "&Imprimir"
        Me.Bt_Imprimir.UseVisualStyleBackColor = True
        Me.Bt_Imprimir.Visible = False
        '
        'GrelhaImp
        '
        Me.GrelhaImp.AlphaBlendSelectionColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(215, Byte), Integer))
        Me.GrelhaImp.BackColor = System.Drawing.SystemColors.Control
        Me.GrelhaImp.BrowseOnly = True
        Me.GrelhaImp.ChildGroupOptions.ShowAddNewRecordBeforeDetails = False
        Me.GrelhaImp.ChildGroupOptions.ShowCaptionPlusMinus = True
        Me.GrelhaImp.Location = New System.Drawing.Point(934, 177)
        Me.GrelhaImp.Name = "GrelhaImp"
        Me.GrelhaImp.ShowCurrentCellBorderBehavior = Syncfusion.Windows.Forms.Grid.GridShowCurrentCellBorder.GrayWhenLostFocus
        Me.GrelhaImp.Size = New System.Drawing.Size(271, 347)
        Me.GrelhaImp.TabIndex = 811
        Me.GrelhaImp.TableDescriptor.AllowEdit = False
        Me.GrelhaImp.Text = "GridGroupingControl1"
        Me.GrelhaImp.TopLevelGroupOptions.CaptionText = "{TableName}: {RecordCount} Items"
        Me.GrelhaImp.TopLevelGroupOptions.ShowAddNewRecordAfterDetails = False
        Me.GrelhaImp.TopLevelGroupOptions.ShowAddNewRecordBeforeDetails = False
        Me.GrelhaImp.UseRightToLeftCompatibleTextBox = True
        Me.GrelhaImp.VersionInfo = "16.4460.0.42"
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(825, 5)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(103, 15)
        Me.Label5.TabIndex = 812
        Me.Label5.Text = "Pasta"
        '
        'FrmSepaBeldemex
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(932, 565)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.GrelhaImp)
        Me.Controls.Add(Me.Bt_Imprimir)
        Me.Controls.Add(Me.Bt_Copiar)
        Me.Controls.Add(Me.dtp_Copia)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Bt_Copia)
        Me.Controls.Add(Me.Bt_Atual)
        Me.Controls.Add(Me.lb_Pasta)
        Me.Controls.Add(Me.Bt_Folder)
        Me.Controls.Add(Me.Tb_Folder)
        Me.Controls.Add(Me.Bt_Data)
        Me.Controls.Add(Me.Grelha)
        Me.Controls.Add(Me.dtp_DataPr)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.BtGerar)
        Me.Controls.Add(Me.Bt_cancelar)
        Me.Controls.Add(Me.Bt_sair)
        Me.Controls.Add(Me.Bt_Conf)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmSepaBeldemex"
        Me.Text = "Geração Sepa - Funcionários"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.Grelha, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GrelhaImp, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Bt_cancelar As Windows.Forms.Button
    Friend WithEvents Bt_sair As Windows.Forms.Button
    Friend WithEvents Bt_Conf As Windows.Forms.Button
    Friend WithEvents BtGerar As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lb_Banco As System.Windows.Forms.Label
    Friend WithEvents dtp_DataTr As System.Windows.Forms.DateTimePicker
    Friend WithEvents Cb_Disponibilidade As System.Windows.Forms.CheckBox
    Friend WithEvents lb_DataTr As System.Windows.Forms.Label
    Friend WithEvents Tb_Ag As System.Windows.Forms.TextBox
    Friend WithEvents Tb_Banco As System.Windows.Forms.TextBox
    Friend WithEvents Tb_Conta As System.Windows.Forms.TextBox
    Friend WithEvents Bt_Lista_Contas As System.Windows.Forms.Button
    Friend WithEvents Bt_Lista_Ag As System.Windows.Forms.Button
    Friend WithEvents Bt_Lista_Banco As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents dtp_DataPr As System.Windows.Forms.DateTimePicker
    Friend WithEvents Grelha As Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl
    Friend WithEvents Bt_Data As System.Windows.Forms.Button
    Friend WithEvents Tb_Folder As System.Windows.Forms.TextBox
    Friend WithEvents Bt_Folder As System.Windows.Forms.Button
    Friend WithEvents lb_Pasta As System.Windows.Forms.Label
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Bt_Atual As System.Windows.Forms.Button
    Friend WithEvents Bt_Copia As Windows.Forms.Button
    Friend WithEvents Label4 As Windows.Forms.Label
    Friend WithEvents dtp_Copia As Windows.Forms.DateTimePicker
    Friend WithEvents Bt_Copiar As Windows.Forms.Button
    Friend WithEvents Bt_Imprimir As Windows.Forms.Button
    Friend WithEvents GrelhaImp As Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl
    Friend WithEvents Label5 As Windows.Forms.Label
End Class
