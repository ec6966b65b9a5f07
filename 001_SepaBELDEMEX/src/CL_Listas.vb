''' <summary>
''' Offers pick lists for employees, banks, branches, accounts and prepared dates. Each method loads
''' a DataTable from CL_Funcionarios, Cl_Bancos or CL_Dados and hands it to a Geral.Lista window
''' with a title, window width and column widths. It then shows the list and returns the chosen
''' record's Código or Data value as text. Any exception in that sequence, including a missing
''' column or a failure to read the chosen record, returns an empty string, so that is the only
''' failure signal.
''' </summary>
Public Class Cl_Listas
    Function Funcionarios() As String
        Dim clDados As New CL_Funcionarios
        Dim dtDados As New DataTable
        Dim sR As String = String.Empty
        Dim rRec As Syncfusion.Grouping.Record
        Dim lst As New Geral.Lista
        Try
            dtDados = clDados.Lista
            lst.Titulo = "Lista de Funcionários"
            lst.LarguraDaJanela = 600
            lst.Lista_Prepara(dtDados)
            ' Widths are set by column index after Lista_Prepara, so the table needs at least two
            ' columns. With fewer, an exception is raised and the method returns an empty string.
            lst.Grelha.TableDescriptor.Columns(0).Width = 150
            lst.Grelha.TableDescriptor.Columns(1).Width = 400
            rRec = lst.Lista_Mostra()
            ' Reads the Código alias set in CL_Funcionarios.Lista.
            sR = rRec.GetValue("Código").ToString()
        Catch ex As Exception
            sR = ""
        End Try
        lst = Nothing
        clDados = Nothing
        Return sR
    End Function
    Function Bancos() As String
        Dim clDados As New Cl_Bancos
        Dim dtDados As New DataTable
        Dim sR As String = String.Empty
        Dim rRec As Syncfusion.Grouping.Record
        Dim lst As New Geral.Lista
        Try
            dtDados = clDados.ListaBancos
            lst.Titulo = "Lista de Bancos"
            lst.LarguraDaJanela = 600
            lst.Lista_Prepara(dtDados)
            lst.Grelha.TableDescriptor.Columns(0).Width = 150
            lst.Grelha.TableDescriptor.Columns(1).Width = 400
            rRec = lst.Lista_Mostra()
            ' Relies on ListaBancos exposing a column named Código.
            sR = rRec.GetValue("Código").ToString()
        Catch ex As Exception
            sR = ""
        End Try
        lst = Nothing
        clDados = Nothing
        Return sR
    End Function
    Function Agencias(sBanco As String) As String
        Dim clDados As New Cl_Bancos
        Dim dtDados As New DataTable
        Dim sR As String = String.Empty
        Dim rRec As Syncfusion.Grouping.Record
        Dim lst As New Geral.Lista
        Try
            dtDados = clDados.ListaAgencias(sBanco)
            lst.Titulo = "Lista de Agências"
            lst.LarguraDaJanela = 600
            lst.Lista_Prepara(dtDados)
            lst.Grelha.TableDescriptor.Columns(0).Width = 150
            lst.Grelha.TableDescriptor.Columns(1).Width = 400
            rRec = lst.Lista_Mostra()
            ' Relies on ListaAgencias exposing a column named Código, just like the bank list.
            sR = rRec.GetValue("Código").ToString()
        Catch ex As Exception
            sR = ""
        End Try
        lst = Nothing
        clDados = Nothing
        Return sR
    End Function
    Function Contas(sBanco As String, sAg As String) As String
        Dim clDados As New Cl_Bancos
        Dim dtDados As New DataTable
        Dim sR As String = String.Empty
        Dim rRec As Syncfusion.Grouping.Record
        Dim lst As New Geral.Lista
        Try
            dtDados = clDados.ListaContas(sBanco, sAg)
            lst.Titulo = "Lista de Contas"
            lst.LarguraDaJanela = 600
            lst.Lista_Prepara(dtDados)
            lst.Grelha.TableDescriptor.Columns(0).Width = 150
            lst.Grelha.TableDescriptor.Columns(1).Width = 400
            rRec = lst.Lista_Mostra()
            ' Relies on ListaContas exposing a column named Código.
            sR = rRec.GetValue("Código").ToString()
        Catch ex As Exception
            sR = ""
        End Try
        lst = Nothing
        clDados = Nothing
        Return sR
    End Function
    Function DatasPreparadas() As String
        Dim clDados As New CL_Dados
        Dim dtDados As New DataTable
        Dim sR As String = String.Empty
        Dim rRec As Syncfusion.Grouping.Record
        Dim lst As New Geral.Lista
        Try
            dtDados = clDados.ListaDatas
            lst.Titulo = "Datas"
            lst.LarguraDaJanela = 250
            lst.Lista_Prepara(dtDados)
            ' Only one column is sized, matching the single Data column returned by ListaDatas.
            lst.Grelha.TableDescriptor.Columns(0).Width = 200
            rRec = lst.Lista_Mostra()
            ' Returns the dd-MM-yyyy text produced by CL_Dados.ListaDatas, not a Date value.
            sR = rRec.GetValue("Data").ToString()
        Catch ex As Exception
            sR = ""
        End Try
        lst = Nothing
        clDados = Nothing
        Return sR
    End Function
End Class
