' Shows a DataTable in a modal grid window and returns the record that was current when the window
' closed. Lista_Prepara must run first, because it creates the FrmListas form that Grelha and
' Lista_Mostra use. Lista_Mostra disposes that form afterwards, so every display needs a fresh
' Lista_Prepara call.
Imports Syncfusion.Windows.Forms.Grid.Grouping
Imports Syncfusion.Grouping
Public Class Lista

    Private myLarguraDaJanela As Integer
    Private myRecord As Record
    Private myTitulo As String
    Private oFrm As FrmListas

    ''' <summary>
    ''' Using Grelha before Lista_Prepara or after Lista_Mostra fails, because the form reference is
    ''' Nothing then.
    ''' </summary>
    Property Grelha() As GridGroupingControl
        Get
            Return oFrm.Grelha
        End Get
        Set(ByVal Value As GridGroupingControl)
            oFrm.Grelha = Value
        End Set
    End Property
    WriteOnly Property LarguraDaJanela() As Integer
        Set(ByVal Value As Integer)
            myLarguraDaJanela = Value
        End Set
    End Property

    ReadOnly Property Retorno() As Record
        Get
            Return myRecord
        End Get
    End Property

    WriteOnly Property Titulo() As String
        Set(ByVal Value As String)
            myTitulo = Value
        End Set
    End Property

    Function Lista_Mostra() As Record
        oFrm.ShowDialog()
        ' Lets the caller's window become active again, so that a Tab the caller sends reaches it.
        Application.DoEvents()
        myRecord = oFrm.Grelha.Table.CurrentRecord
        oFrm.Dispose()
        oFrm = Nothing
        Return myRecord
    End Function


    Function Lista_Prepara(ByVal oDataTable As DataTable) As Boolean
        oFrm = New FrmListas
        oFrm.Text = myTitulo
        ' Zero or a negative width keeps the form's own width.
        If myLarguraDaJanela > 0 Then
            oFrm.Width = myLarguraDaJanela
        End If
        oFrm.Grelha.DataSource = oDataTable
        oFrm.Lista_Act()
        Return True
    End Function

End Class
