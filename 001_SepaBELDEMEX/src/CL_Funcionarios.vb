''' <summary>
''' Reads employees from Func1 for CL_Validacoes and Cl_Listas. Ler fetches every column for one
''' NFunc, escaping the code through CL_Dados.SqlTexto. Lista returns code and name aliased Código
''' and Nome, and Cl_Listas.Funcionarios reads the chosen value back through the Código column. Each
''' call opens its own AcessoDados on the session connection string.
''' </summary>
Public Class CL_Funcionarios
    Function Ler(sCodigo As String) As DataTable
        Dim dtDados As New DataTable
        Dim sSql As String = String.Empty
        sSql = "SELECT * "
        sSql += " From Func1"
        sSql += " WHERE NFunc = N'" & CL_Dados.SqlTexto(sCodigo) & "' "
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dtDados = AcDat.DataTable_Get(sSql)
        AcDat = Nothing
        Return dtDados
    End Function
    Function Lista() As DataTable
        Dim sSql As String = String.Empty
        sSql = "SELECT NFunc AS Código, "
        sSql += " Nome AS Nome "
        sSql += " FROM Func1 "
        Dim dtDados As New DataTable
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dtDados = AcDat.DataTable_Get(sSql)
        AcDat = Nothing
        Return dtDados
    End Function
End Class
