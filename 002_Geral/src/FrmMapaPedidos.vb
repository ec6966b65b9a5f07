''' <summary>
''' Builds a report-parameter form at run time. The caller calls CriarCampos once per field; each
''' call adds a label, an input control and, if SQL is given, a "..." lookup button on the current
''' row, then moves to the next row. Clicking a lookup button runs the SQL in its Tag, shows the
''' rows in a picker, and writes the chosen "mykey" value into the TextBox whose name matches the
''' button's with "bt_" replaced by "tb_". Each output button sets saida to a code and hides the
''' form, so the caller can read the choice.
''' </summary>
Public Class FrmMapaPedidos

    ''' <summary>
    ''' CriarCampos only adds controls for tx_TextBox, tx_TextBoxRange and Data; every other value
    ''' just advances the row.
    ''' </summary>
    Public Enum TipoCampo
        tx_TextBox = 1
        tx_TextBoxRange = 2
        nu_TextBox = 3
        nu_TextBoxRange = 4
        Data = 5
        DataReange = 6
        Lista = 7
        Logico = 8
        Combo = 9
    End Enum

    '
    '      _1.10.0
    '       correcção do data grid em termos de performance
    '    _1.10.1
    '       correcçao do botão da impressão
    '*****************************************************************************************************
    '    _          *** Mapa de pedidos *****
    '      1.11.0 - Adaptação dos botões
    '************************************************************************************ 
    Public saida As Integer
    ''' <summary>
    ''' Connection string for the lookup queries in ClickBotoes; it must be set before any "..."
    ''' button is clicked.
    ''' </summary>
    Public Conection As String

    ''' <summary>
    ''' Layout columns by x: labels at 10, text at 120, button at 220; the second range column has
    ''' its label at 250, text at 290 and button at 390.
    ''' </summary>
    Private Const bt_Height As Integer = 22
    Private Const bt_left  As Integer = 220
    Private Const bt_width As Integer = 24

    Private Const lb_left As Integer = 10
    Private Const lb_width As Integer = 100

    Private Const lb1_left As Integer = 250
    Private Const lb1_width As Integer = 30
    Private Const txt_left As Integer = 120
    Private Const txt_width As Integer = 100

    Private Const txt1_left As Integer = 290
    Private Const bt1_left As Integer = 390

    Private Const AlturaEntreCampos As Integer = 30

    ''' <summary>
    ''' Current row. It starts at 1, so the first field sits at y = 30 and row 3 sits at y = 90.
    ''' </summary>
    Private Property LinhaNumero As Integer = 1

    ''' <summary>
    ''' Click handler for every "..." button. ActiveControl is the pressed button, so bt_Cliente
    ''' fills tb_Cliente.
    ''' </summary>
    Public Sub ClickBotoes()

        'Criar a forma de passar o Sql

        Dim ds As DataTable
        Dim sSql As String = String.Empty

        Dim record As Syncfusion.Grouping.Record
        Dim x As New Geral.Lista
        Dim vLookup As String = String.Empty


        Dim dados As New Geral.AcessoDados With {.ConectionString = Conection}
        Dim s As String

        s = Replace(ActiveControl.Name, "bt_", "tb_")

        ' The Tag holds the SQL that CriarBotao stored for this button.
        ds = dados.DataTable_Get(ActiveControl.Tag)
        x.Titulo = ""
        x.LarguraDaJanela = 650
        x.Lista_Prepara(ds)
        ' The key column is hidden from the user, but its value can still be read from the chosen
        ' record.
        x.Grelha.TableDescriptor.VisibleColumns.Remove("mykey")

        record = x.Lista_Mostra

        ' Any failure reading the key, such as no record being returned, leaves vLookup empty, and
        ' the target text box is then cleared.
        Try
            vLookup = record.GetValue("mykey").ToString
        Catch ex As Exception
            vLookup = ""
        End Try

        x = Nothing

        ' Only direct children of the form are searched, and only those whose type is TextBox.
        For Each ctrl In Me.Controls
            If TypeName(ctrl) = "TextBox" Then
                If (ctrl.Name = s) Then
                    ctrl.Text = vLookup
                    Exit For
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' sTitulo builds the control names, and sNome is the label text. For a range, the second
    ''' control gets sTitulo &amp; "_1", so "Data" yields tb_Data and tb_Data_1, and bt_Data and
    ''' bt_Data_1. The function returns True in every case.
    ''' </summary>
    Public Function CriarCampos(sTitulo As String, sNome As String, iTipo As TipoCampo, sTexto As String, sTexto1 As String, sLista As String, sLista1 As String)

        Select Case iTipo

            Case TipoCampo.tx_TextBox
                CriarLabel(sTitulo, sNome, 0)
                CriarTXT(sTitulo, sNome, 0, sTexto)
                If sLista <> "" Then CriarBotao(sTitulo, 0, sLista)


            Case TipoCampo.tx_TextBoxRange
                ' The label text loses its first two characters in CriarLabel, so sNome
                ' "1-Cliente" shows as "Cliente de ".
                CriarLabel(sTitulo, sNome & " de ", 0)
                CriarTXT(sTitulo, sNome, 0, sTexto)
                If sLista <> "" Then CriarBotao(sTitulo, 0, sLista)

                ' "  até " is shown as "até" once CriarLabel drops its two leading spaces.
                CriarLabel(sTitulo & "_1", "  até ", 1)
                CriarTXT(sTitulo & "_1", "", 1, sTexto1)
                If sLista1 <> "" Then CriarBotao(sTitulo & "_1", 1, sLista1)

            Case TipoCampo.nu_TextBox

            Case TipoCampo.Data
                CriarLabel(sTitulo, sNome, 0)
                CriarData(sTitulo, sNome, 0, sTexto)

            Case TipoCampo.Combo

        End Select

        ' Every field takes one row, whatever its type.
        LinhaNumero = LinhaNumero + 1
        Return True

    End Function


    Private Sub add_subject()
    End Sub

    Private Function CriarBotao(sTitulo As String, iPosicao As Integer, sSql As String) As Boolean

        Dim ctrl As Button

        Try
            Dim bt As New Button
            bt.Name = "bt_" & sTitulo
            ' The button is raised by one pixel relative to the text box on the same row, e.g. y =
            ' 59 against 60 on row 2.
            bt.Top = (LinhaNumero * AlturaEntreCampos) - 1
            bt.Left = bt_left
            bt.Height = bt_Height
            bt.Width = bt_width
            bt.Text = "..."
            ' ClickBotoes later reads this SQL back from the Tag.
            bt.Tag = sSql

            ctrl = bt
            AddHandler ctrl.Click, AddressOf ClickBotoes

            Controls.Add(ctrl)

            ' Position 1 moves the button to the right-hand column, beside the second range box.
            Select Case iPosicao
                Case 0
                    ctrl.Left = bt_left
                Case 1
                    ctrl.Left = bt1_left
            End Select

            Return True

        Catch ex As Exception

            MsgBox(ex.Message, vbCritical, "Emissor de Mapas")
            Return False
        End Try
    End Function

    Public Function CriarLabel(sTitulo As String, sNome As String, iPosicao As Integer) As Boolean

        Dim ctrl As Label
        Try
            Dim lb As New Label
            lb.Name = "lb_" & sTitulo
            lb.Top = (LinhaNumero * AlturaEntreCampos)
            ' Mid from position 3 drops the first two characters of sNome.
            lb.Text = Mid(sNome, 3)
            lb.Width = lb_width
            lb.BorderStyle = BorderStyle.None
            ' The label's Tag keeps the field identifier.
            lb.Tag = sTitulo

            ctrl = lb

            Controls.Add(ctrl)

            Select Case iPosicao
                Case 0
                    ctrl.Left = lb_left
                Case 1
                    ctrl.Left = lb1_left
                    ctrl.Width = lb1_width
            End Select

            Return True

        Catch ex As Exception

            MsgBox(ex.Message, vbCritical, "Emissor de Mapas")
            Return False
        End Try
    End Function

    Private Function CriarTXT(sTitulo As String, sNome As String, iposicao As Integer, sTexto As String) As Boolean

        ' The "tb_" prefix is what lets ClickBotoes find this box from a "bt_" button name.
        Dim ctrl As TextBox
        Try
            Dim tx As New TextBox
            tx.Name = "tb_" & sTitulo
            tx.Top = LinhaNumero * AlturaEntreCampos
            tx.Width = txt_width

            tx.Text = sTexto
            tx.BorderStyle = BorderStyle.Fixed3D

            ctrl = tx

            Controls.Add(ctrl)

            Select Case iposicao
                Case 0
                    ctrl.Left = txt_left
                Case 1
                    ctrl.Left = txt1_left
            End Select
            Return True

        Catch ex As Exception

            MsgBox(ex.Message, vbCritical, "Emissor de Mapas")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' CriarCombo is public and advances LinhaNumero itself, so the caller must not advance it
    ''' again. Its "tb_" name is skipped by ClickBotoes, because the type check there accepts only
    ''' TextBox.
    ''' </summary>
    Public Function CriarCombo(sTitulo As String, sNome As String, lLista As List(Of String)) As Boolean

        Dim ctrl As ComboBox
        Try
            Dim tx As New ComboBox
            tx.Name = "tb_" & sTitulo
            tx.Top = LinhaNumero * AlturaEntreCampos
            tx.Width = txt_width

            tx.DataSource = lLista
            tx.Left = txt_left

            ctrl = tx

            Controls.Add(ctrl)


            LinhaNumero = LinhaNumero + 1

            Return True

        Catch ex As Exception

            MsgBox(ex.Message, vbCritical, "Emissor de Mapas")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The "dt_" prefix means no lookup button ever writes into this control. If setting Text from
    ''' sTexto throws, the error is shown in a message box and False is returned.
    ''' </summary>
    Private Function CriarData(sTitulo As String, sNome As String, iposicao As Integer, sTexto As String) As Boolean

        Dim ctrl As DateTimePicker
        Try
            Dim tx As New DateTimePicker
            tx.Name = "dt_" & sTitulo
            tx.Top = LinhaNumero * AlturaEntreCampos
            tx.Format = DateTimePickerFormat.Short
            tx.Text = sTexto
            tx.Width = txt_width

            ctrl = tx

            Controls.Add(ctrl)

            Select Case iposicao
                Case 0
                    ctrl.Left = txt_left
                Case 1
                    ctrl.Left = txt1_left
            End Select

            Return True

        Catch ex As Exception

            MsgBox(ex.Message, vbCritical, "Emissor de Mapas")
            Return False
        End Try
    End Function

    Private Sub FrmMapaPedidos_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Centres the form in the primary screen's working area.
        Me.Left = (Screen.PrimaryScreen.WorkingArea.Width - Me.Width) / 2
        Me.Top = (Screen.PrimaryScreen.WorkingArea.Height - Me.Height) / 2
    End Sub

    ''' <summary>
    ''' Output codes in saida are 1 for screen, 2 for printer, 3 for PDF, 4 for Excel, 5 for Word
    ''' and -1 for exit. Hide, rather than Close, keeps the form alive so the caller can read saida.
    ''' </summary>
    Private Sub bt_Ecran_Click(sender As Object, e As EventArgs) Handles bt_Ecran.Click
        saida = 1
        Me.Hide()
    End Sub

    Private Sub bt_Impressora_Click(sender As Object, e As EventArgs) Handles bt_Impressora.Click
        saida = 2
        Me.Hide()
    End Sub

    Private Sub bt_conf_Click(sender As Object, e As EventArgs) Handles bt_conf.Click

    End Sub

    Private Sub bt_Pdf_Click(sender As Object, e As EventArgs) Handles bt_Pdf.Click
        saida = 3
        Me.Hide()
    End Sub

    Private Sub bt_Excel_Click(sender As Object, e As EventArgs) Handles bt_Excel.Click
        saida = 4
        Me.Hide()
    End Sub

    Private Sub bt_Word_Click(sender As Object, e As EventArgs) Handles bt_Word.Click
        saida = 5
        Me.Hide()
    End Sub

    Private Sub bt_sair_Click(sender As Object, e As EventArgs) Handles bt_sair.Click
        saida = -1
        Me.Hide()
    End Sub

End Class
