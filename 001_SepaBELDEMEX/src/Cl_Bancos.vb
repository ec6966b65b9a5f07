Imports System.Data.SqlClient
''' <summary>
''' Banks (Bancos), their agencies (Agencias) and the company's accounts (Contas) in the payroll
''' database. An account is keyed by its NIB, the value the preparation stores as CntEmpresa.
''' </summary>
Public Class Cl_Bancos
    Function Lerbanco(sCodigo As String) As DataTable
        Return Ler("SELECT * FROM Bancos WHERE Cod = @Banco", New SqlParameter("@Banco", sCodigo))
    End Function
    Function LerAgencia(sCodigo As String, sBanco As String) As DataTable
        Return Ler("SELECT * FROM Agencias WHERE Banco = @Banco AND Cod = @Agencia", New SqlParameter("@Banco", sBanco), New SqlParameter("@Agencia", sCodigo))
    End Function
    Function LerConta(sCodigo As String, sBanco As String, sAg As String) As DataTable
        Return Ler("SELECT * FROM Contas WHERE Banco = @Banco AND Agencia = @Agencia AND NIB = @Conta", New SqlParameter("@Banco", sBanco), New SqlParameter("@Agencia", sAg), New SqlParameter("@Conta", sCodigo))
    End Function
    ''' <summary>
    ''' The lists alias their key as Código, the column Cl_Listas reads from the chosen record.
    ''' </summary>
    Function ListaBancos() As DataTable
        Return Ler("SELECT Cod AS Código, Descr FROM Bancos ORDER BY Cod")
    End Function
    Function ListaAgencias(sBanco As String) As DataTable
        Return Ler("SELECT Cod AS Código, Agencia FROM Agencias WHERE Banco = @Banco ORDER BY Cod", New SqlParameter("@Banco", sBanco))
    End Function
    Function ListaContas(sBanco As String, sAg As String) As DataTable
        Return Ler("SELECT NIB AS Código, Descricao FROM Contas WHERE Banco = @Banco AND Agencia = @Agencia ORDER BY NIB", New SqlParameter("@Banco", sBanco), New SqlParameter("@Agencia", sAg))
    End Function
    Private Function Ler(sSql As String, ParamArray oParametros() As SqlParameter) As DataTable
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        Return AcDat.DataTable_Get(sSql, oParametros)
    End Function
End Class
