''' <summary>
''' Checks whether an employee, bank, branch or account code exists and fetches its description.
''' Each method reads through CL_Funcionarios or Cl_Bancos and returns a list of strings. When a row
''' comes back, the list is "1" followed by the first row's Nome, Descr, Agencia or Descricao. When
''' none does, it is just "0", so callers must check element 0 before reading element 1. The branch
''' lookup also takes the bank, and the account lookup takes both bank and branch.
''' </summary>
Public Class CL_Validacoes
    Function Funcionario(sCodigo As String) As List(Of String)
        Dim sPar As New List(Of String)
        Dim dtDadosIn As New DataTable
        Dim clDados As New CL_Funcionarios
        dtDadosIn = clDados.Ler(sCodigo)
        If dtDadosIn.Rows.Count > 0 Then
            sPar.Add("1")
            sPar.Add(dtDadosIn.Rows(0)("Nome"))
        Else
            sPar.Add("0")
        End If
        clDados = Nothing
        Return sPar
    End Function
    Function Banco(sCodigo As String) As List(Of String)
        Dim sPar As New List(Of String)
        Dim dtDadosIn As New DataTable
        Dim clDados As New Cl_Bancos
        dtDadosIn = clDados.Lerbanco(sCodigo)
        If dtDadosIn.Rows.Count > 0 Then
            sPar.Add("1")
            sPar.Add(dtDadosIn.Rows(0)("Descr"))
        Else
            sPar.Add("0")
        End If
        clDados = Nothing
        Return sPar
    End Function
    Function Agencia(sCodigo As String, sBanco As String) As List(Of String)
        Dim sPar As New List(Of String)
        Dim dtDadosIn As New DataTable
        Dim clDados As New Cl_Bancos
        dtDadosIn = clDados.LerAgencia(sCodigo, sBanco)
        If dtDadosIn.Rows.Count > 0 Then
            sPar.Add("1")
            sPar.Add(dtDadosIn.Rows(0)("Agencia"))
        Else
            sPar.Add("0")
        End If
        clDados = Nothing
        Return sPar
    End Function
    Function Conta(sCodigo As String, sBanco As String, sAg As String) As List(Of String)
        Dim sPar As New List(Of String)
        Dim dtDadosIn As New DataTable
        Dim clDados As New Cl_Bancos
        dtDadosIn = clDados.LerConta(sCodigo, sBanco, sAg)
        If dtDadosIn.Rows.Count > 0 Then
            sPar.Add("1")
            sPar.Add(dtDadosIn.Rows(0)("Descricao"))
        Else
            sPar.Add("0")
        End If
        clDados = Nothing
        Return sPar
    End Function
End Class
