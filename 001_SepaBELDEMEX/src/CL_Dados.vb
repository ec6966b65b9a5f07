''' <summary>
''' Reads and writes the isi_SEPA_Preparar table, whose rows pair an employee code and account with
''' a company account, an amount and a preparation date. It also looks up rows in Func1, Empresa,
''' Paises and CodPost. Every method builds a SQL string and opens its own Geral.AcessoDados on the
''' session's connection string. Each then returns either a DataTable or the Boolean result of
''' executing the statements. Rows are written by EscreverUmaPreparacao and read back per date by
''' LerData, LerData_Imp and the LerMovimentos methods, and EscreverFxSepa later stores the sFic
''' text into SepaFx.
''' </summary>
Public Class CL_Dados
    ''' <summary>
    ''' Nothing and DBNull both become an empty string. Any other value goes through ToString with
    ''' each single quote doubled, so O'Neil becomes O''Neil and stays inside the quoted literal it
    ''' is placed in.
    ''' </summary>
    Friend Shared Function SqlTexto(oValor As Object) As String
        If oValor Is Nothing OrElse IsDBNull(oValor) Then Return ""
        Return Replace(oValor.ToString, "'", "''")
    End Function
    'SEPA preparação
    Function NaoExisteTabela() As Boolean
        Dim sSelect As String = String.Empty
        Dim bRet As Boolean
        Dim dt As DataTable
        Try
            ' COUNT always yields one row holding 0 or 1 for this table name, so Contador decides
            ' the result and the empty-result branch is only a fallback.
            sSelect = "SELECT COUNT(TABLE_CATALOG) AS Contador "
            sSelect += " FROM            INFORMATION_SCHEMA.TABLES "
            sSelect += " WHERE        (TABLE_TYPE = 'BASE TABLE') AND (TABLE_NAME = 'isi_SEPA_Preparar')"
            Dim AcDat As New Geral.AcessoDados
            AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
            dt = AcDat.DataTable_Get(sSelect)
            If dt.Rows.Count = 0 Then
                bRet = True
            Else
                If dt.Rows(0)("Contador") = 0 Then
                    bRet = True
                Else
                    bRet = False
                End If
            End If
        Catch ex As Exception
            ' Any exception, such as a failed connection, yields False, which reads the same as
            ' the table already existing.
            dt = Nothing
            bRet = False
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' CREATE TABLE errors if the table already exists, so call this only when NaoExisteTabela
    ''' returns True. Returns the result of ExecutaSqlEmTransacao.
    ''' </summary>
    Function CriaTabela() As Boolean
        Dim sSQL As String = String.Empty
        Dim bRet As Boolean = False
        Dim dDados As New List(Of String)
        ' Id is an identity starting at 1 and stepping by 1, and the clustered primary key is the
        ' pair Id plus DataPrep. Id therefore has no unique constraint of its own, yet the other
        ' methods address rows by Id alone.
        sSQL = " CREATE TABLE [dbo].[isi_SEPA_Preparar]( "
        sSQL += " [Id] [Int] IDENTITY(1, 1) Not NULL, "
        sSQL += " [DataPrep] [DateTime] Not NULL, "
        sSQL += " [CodFunc] [nvarchar](10) Not NULL, "
        sSQL += " [NIBFunc] [nvarchar](21) NULL, "
        sSQL += " [NIBEmpresa] [nvarchar](21) NULL, "
        sSQL += " [Montante] [money] NULL, "
        sSQL += " [BncEmpresa] [nvarchar](4) NULL, "
        sSQL += " [BalEmpresa] [nvarchar](4) NULL, "
        sSQL += " [CntEmpresa] [nvarchar](21) NULL, "
        ' SepaFx stays nullable because a new row gets an empty string on INSERT and is only
        ' filled later by EscreverFxSepa.
        sSQL += " [SepaFx] [nvarchar](200) NULL, "
        sSQL += " Constraint [PK_isi_SEPA_Preparar] PRIMARY KEY CLUSTERED "
        sSQL += " ( "
        sSQL += " [Id] Asc, "
        sSQL += " [DataPrep] ASC "
        sSQL += " )WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON) ON [PRIMARY] "
        sSQL += " ) ON [PRIMARY] "
        ' The single CREATE statement is put in a list because ExecutaSqlEmTransacao takes a list
        ' of statements.
        dDados.Add(sSQL)
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        bRet = AcDat.ExecutaSqlEmTransacao(dDados)
        AcDat = Nothing
        Return bRet
    End Function
    ''' <summary>
    ''' Returns the rows for one preparation date joined to Func1 for the employee Nome, in NFunc
    ''' order. Rows whose CodFunc has no Func1 match are dropped by the inner join.
    ''' </summary>
    Function LerData(sDt As String) As DataTable
        Dim sSql As String = String.Empty
        Dim dtRec As DataTable
        sSql = " Select p.Id,p.DataPrep,p.CodFunc,f.Nome,p.Montante,p.NIBFunc,p.NIBEmpresa,p.BncEmpresa,p.BalEmpresa,p.CntEmpresa "
        sSql += " From isi_SEPA_Preparar As p"
        sSql += " inner Join Func1 as f ON f.NFunc=p.CodFunc"
        ' sDt goes through CONVERT style 102 and is compared by equality, so only DataPrep values
        ' at exactly that day's midnight match. EscreverUmaPreparacao stores dates with no time
        ' part, so rows it wrote for a day match that day.
        sSql += " where p.DataPrep=Convert(DateTime, '" & SqlTexto(sDt) & "', 102)"
        sSql += " order by f.NFunc "
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dtRec = AcDat.DataTable_Get(sSql)
        AcDat = Nothing
        Return dtRec
    End Function
    ''' <summary>
    ''' Grouping on DataPrep gives one row per distinct stored value, newest first. Each is rendered
    ''' as dd-MM-yyyy text in the Data column, which Cl_Listas.DatasPreparadas reads.
    ''' </summary>
    Function ListaDatas() As DataTable
        Dim sSql As String = String.Empty
        Dim dtRec As DataTable
        sSql = " Select  format(p.DataPrep,'dd-MM-yyyy') As Data "
        sSql += " From isi_SEPA_Preparar As p "
        sSql += " Group By p.DataPrep order by p.DataPrep Desc"
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dtRec = AcDat.DataTable_Get(sSql)
        AcDat = Nothing
        Return dtRec
    End Function
    ''' <summary>
    ''' Id is the identity column, so the result normally has zero or one row with every column.
    ''' </summary>
    Function LerUmaPreparacao(iIndice As Long) As DataTable
        Dim sSql As String = String.Empty
        Dim dtDados As New DataTable
        sSql = "SELECT * "
        sSql += " FROM isi_SEPA_Preparar "
        sSql += " WHERE        (Id = " & iIndice & ")"
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dtDados = AcDat.DataTable_Get(sSql)
        AcDat = Nothing
        Return dtDados
    End Function
    ''' <summary>
    ''' A positive iIndice turns every row of dtIn into an UPDATE of that one Id, so with several
    ''' rows each overwrites the same record in turn. Zero or negative turns every row into an
    ''' INSERT whose Id comes from the identity. All statements go to ExecutaSqlEmTransacao in one
    ''' call and its result is returned.
    ''' </summary>
    Function EscreverUmaPreparacao(dtIn As DataTable, iIndice As Integer) As Boolean
        Dim sSql As String = String.Empty
        Dim bRet As Boolean = False
        Dim dDados As New List(Of String)
        For Each row As DataRow In dtIn.Rows
            If iIndice > 0 Then
                sSql = " UPDATE isi_SEPA_Preparar "
                ' The yyyy-MM-dd format drops any time of day, keeping DataPrep at midnight so the
                ' equality filters in the read methods match.
                sSql += " SET DataPrep = '" & Format(row("DataPrep"), "yyyy-MM-dd") & "' ,"
                sSql += " CodFunc = '" & SqlTexto(row("CodFunc")) & "' ,"
                sSql += " NIBFunc = '" & SqlTexto(row("NIBFunc")) & "' ,"
                sSql += " NIBEmpresa = '" & SqlTexto(row("NIBEmpresa")) & "' ,"
                ' Montante is embedded unquoted, and replacing the comma turns comma-decimal text
                ' such as 12,50 into the SQL number 12.50. This UPDATE leaves SepaFx as it was.
                sSql += " Montante = " & Replace(row("Montante"), ",", ".") & " , "
                sSql += " BncEmpresa = '" & SqlTexto(row("BncEmpresa")) & "' ,"
                sSql += " BalEmpresa = '" & SqlTexto(row("BalEmpresa")) & "' ,"
                sSql += " CntEmpresa = '" & SqlTexto(row("CntEmpresa")) & "' "
                sSql += " WHERE Id=" & iIndice & " "
            Else
                sSql = " INSERT INTO isi_SEPA_Preparar "
                sSql += " (DataPrep,CodFunc ,NIBFunc,NIBEmpresa, Montante,BncEmpresa,BalEmpresa,CntEmpresa,SepaFx)"
                sSql += " VALUES "
                sSql += "('" & Format(row("DataPrep"), "yyyy-MM-dd") & "' ,"
                sSql += "'" & SqlTexto(row("CodFunc")) & "' ,"
                sSql += "'" & SqlTexto(row("NIBFunc")) & "' ,"
                sSql += "'" & SqlTexto(row("NIBEmpresa")) & "' ,"
                sSql += Replace(row("Montante"), ",", ".") & ","
                sSql += "'" & SqlTexto(row("BncEmpresa")) & "' ,"
                sSql += "'" & SqlTexto(row("BalEmpresa")) & "' ,"
                ' New rows start with SepaFx as an empty string rather than NULL.
                sSql += "'" & SqlTexto(row("CntEmpresa")) & "','' )"
            End If
            dDados.Add(sSql)
        Next
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        bRet = AcDat.ExecutaSqlEmTransacao(dDados)
        AcDat = Nothing
        Return bRet
    End Function
    ''' <summary>
    ''' Deletes by Id through the single-statement ExecutaSql rather than the list-based call the
    ''' writes use, and returns that call's result.
    ''' </summary>
    Function ApagaUmaPreparacao(iIndice As Long) As Boolean
        Dim sSql As String = String.Empty
        Dim bSaida As Boolean = False

        sSql = "Delete From isi_SEPA_Preparar WHERE (Id = " & iIndice & ")"
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        bSaida = AcDat.ExecutaSql(sSql)
        AcDat = Nothing
        Return bSaida
    End Function
    Function LerMovimentos_NIB(sDt As String) As DataTable
        Dim sSql As String = String.Empty
        ' Gives one row per company account combination, where TotalNIB sums Montante and NrTrNIB
        ' counts distinct employees. Rows A 100, A 50 and B 200 under one NIBEmpresa give TotalNIB
        ' 350 and NrTrNIB 2. A NIBEmpresa stored with differing BncEmpresa, BalEmpresa or
        ' CntEmpresa appears once per combination.
        sSql = " Select NIBEmpresa,sum(Montante) As TotalNIB,count(distinct(CodFunc)) As NrTrNIB,BncEmpresa,BalEmpresa,CntEmpresa "
        sSql += " From isi_SEPA_Preparar"
        sSql += " Where DataPrep = Convert(DateTime, '" & SqlTexto(sDt) & "', 102)"
        sSql += " group by NIBEmpresa,BncEmpresa,BalEmpresa,CntEmpresa "
        sSql += " Order By NIBEmpresa "
        Dim dt As DataTable
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = AcDat.DataTable_Get(sSql)
        AcDat = Nothing
        Return dt
    End Function
    Function LerMovimentosIndividuais(sNib As String, sDt As String) As DataTable
        Dim sSql As String = String.Empty
        ' Sums per employee and employee account within one company account and date, so employee
        ' A with rows 100 and 50 gives one row of 150. Results are ordered by employee account,
        ' not by employee code.
        sSql = " Select CodFunc,NibFunc,sum(Montante) as Montante "
        sSql += " From isi_SEPA_Preparar"
        sSql += " Where DataPrep = Convert(DateTime, '" & SqlTexto(sDt) & "', 102) and NIBEmpresa='" & SqlTexto(sNib) & "' "
        sSql += " group by CodFunc,NibFunc"
        sSql += " Order By NIBFunc "
        Dim dt As DataTable
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = AcDat.DataTable_Get(sSql)
        AcDat = Nothing
        Return dt
    End Function
    Function LerEmpresa() As DataTable
        Dim sSql As String = String.Empty
        ' Every row and column of Empresa, with no filter.
        sSql = "SELECT * From Empresa "
        Dim dt As DataTable
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = AcDat.DataTable_Get(sSql)
        AcDat = Nothing
        Return dt
    End Function
    Function LerPais(sCodigo As String) As DataTable
        Dim sSql As String = String.Empty
        Dim dtDados As New DataTable
        sSql = "SELECT * "
        sSql += " From Paises"
        ' The N prefix makes the code a Unicode literal, and every Paises row with that Cod is
        ' returned.
        sSql += " WHERE Cod = N'" & SqlTexto(sCodigo) & "'  "
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dtDados = AcDat.DataTable_Get(sSql)
        AcDat = Nothing
        Return dtDados
    End Function
    Function LerCdPostal(sCodigo As String) As DataTable
        Dim sSql As String = String.Empty
        Dim dtDados As New DataTable
        sSql = "SELECT * "
        sSql += " From CodPost"
        ' Same lookup pattern as LerPais, applied to CodPost.
        sSql += " WHERE Cod = N'" & SqlTexto(sCodigo) & "'  "
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dtDados = AcDat.DataTable_Get(sSql)
        AcDat = Nothing
        Return dtDados
    End Function
    Function LerData_Imp(sDt As String) As DataTable
        Dim sSql As String = String.Empty
        Dim dtRec As DataTable
        ' Banco joins the company account and SepaFx with a slash, so a row never stamped by
        ' EscreverFxSepa shows the account followed by '/'. Under SQL Server's default null
        ' concatenation, a NULL SepaFx makes Banco NULL.
        sSql = " Select p.NIBEmpresa+'/'+p.SepaFx as Banco,p.CodFunc,f.Nome,p.NIBFunc,sum(p.Montante) as Montante"
        sSql += " From isi_SEPA_Preparar As p"
        sSql += " inner Join Func1 as f ON f.NFunc=p.CodFunc"
        sSql += " where p.DataPrep=Convert(DateTime, '" & SqlTexto(sDt) & "', 102)"
        ' f.NFunc is grouped so it can be used in ORDER BY. Amounts are summed per company
        ' account, employee and employee account.
        sSql += " Group by p.NIBEmpresa,p.CodFunc,f.Nome,p.NIBFunc,f.NFunc,p.SepaFx "
        sSql += " order by p.NIBEmpresa,f.NFunc "
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dtRec = AcDat.DataTable_Get(sSql)
        AcDat = Nothing
        Return dtRec
    End Function
    Function LerMovimentosParaGravar(sNib As String, sDt As String) As DataTable
        Dim sSql As String = String.Empty
        ' Unlike LerMovimentosIndividuais, this returns the raw rows with every column, including
        ' Id, without aggregating them.
        sSql = " Select * "
        sSql += " From isi_SEPA_Preparar"
        sSql += " Where DataPrep = Convert(DateTime, '" & SqlTexto(sDt) & "', 102) and NIBEmpresa='" & SqlTexto(sNib) & "' "
        sSql += " Order By NIBFunc "
        Dim dt As DataTable
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        dt = AcDat.DataTable_Get(sSql)
        AcDat = Nothing
        Return dt
    End Function
    ''' <summary>
    ''' Adds one statement per row of dtIn but never reads the rows' contents: every UPDATE sets
    ''' SepaFx to sFic on the single Id iIndice. The list runs through ExecutaSqlEmTransacao and its
    ''' result is returned.
    ''' </summary>
    Function EscreverFxSepa(dtIn As DataTable, iIndice As Long, sFic As String) As Boolean
        Dim sSql As String = String.Empty
        Dim bRet As Boolean = False
        Dim dDados As New List(Of String)
        For Each row As DataRow In dtIn.Rows
            If iIndice > 0 Then
                sSql = " UPDATE isi_SEPA_Preparar "
                sSql += " SET SepaFx = '" & SqlTexto(sFic) & "' "
                sSql += " WHERE Id=" & iIndice & " "
            End If
            dDados.Add(sSql)
        Next
        Dim AcDat As New Geral.AcessoDados
        AcDat.ConectionString = Variaveis.mySession.ConnectionString.ToString
        bRet = AcDat.ExecutaSqlEmTransacao(dDados)
        AcDat = Nothing
        Return bRet
    End Function
End Class
