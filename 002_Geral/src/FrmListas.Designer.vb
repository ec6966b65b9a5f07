<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmListas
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmListas))
        Me.Grelha = New Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl()
        CType(Me.Grelha, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Grelha
        '
        Me.Grelha.AlphaBlendSelectionColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(120, Byte), Integer), CType(CType(215, Byte), Integer))
        Me.Grelha.BackColor = System.Drawing.SystemColors.Control
        Me.Grelha.Location = New System.Drawing.Point(0, 2)
        Me.Grelha.Name = "Grelha"
        Me.Grelha.ShowCurrentCellBorderBehavior = Syncfusion.Windows.Forms.Grid.GridShowCurrentCellBorder.HideInactive
        Me.Grelha.Size = New System.Drawing.Size(336, 333)
        Me.Grelha.TabIndex = 2
        Me.Grelha.Text = "GridGroupingControl1"
        Me.Grelha.TopLevelGroupOptions.ShowAddNewRecordAfterDetails = True
        Me.Grelha.TopLevelGroupOptions.ShowAddNewRecordBeforeDetails = False
        Me.Grelha.UseRightToLeftCompatibleTextBox = True
        Me.Grelha.VersionInfo = "12.4252.0.2"
        '
        'FrmListas
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(338, 335)
        Me.Controls.Add(Me.Grelha)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmListas"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FrmListas"
        CType(Me.Grelha, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Grelha As Syncfusion.Windows.Forms.Grid.Grouping.GridGroupingControl
End Class
