' Checks whether this machine may run an application by querying the licence database reached
' through Lig. VerificaLicenca first logs the access, then looks the machine up in
' isi_Equipamentos by processor id or motherboard serial. A known machine only has its licence's
' expiry checked; an unknown one is registered once the user types a licence password and the seat
' count and expiry allow it. Failures leave a reason in Mensagem, and Info separately loads the
' machine's licence details into the read-only properties. Every query embeds the application code
' from Aplicacao and the access log stores VersaoApp, so both should be set before calling
' VerificaLicenca or Info.
Imports System.Management
Public Class Licenca
    ''' <summary>
    ''' An environment variable that is set but empty is not Nothing, so If keeps that empty value
    ''' instead of falling back to this constant.
    ''' </summary>
    Private Const LigPadrao As String = "Data Source=203.0.113.10;Initial Catalog=isiLic;Persist Security Info=True;User ID=<user>;Password=<password>"
    ''' <summary>
    ''' The licence database: the environment variable ISI_LICENCA_LIGACAO when set, else LigPadrao.
    ''' </summary>
    Private ReadOnly Lig As String = If(Environment.GetEnvironmentVariable("ISI_LICENCA_LIGACAO"), LigPadrao)
    ''' <summary>
    ''' Stays 0 until Aplicacao is set, and every licence query filters on it.
    ''' </summary>
    Private myCodigoAplicacao As Integer
    ''' <summary>
    ''' VerificaLicenca's path through RegistarEquipamento clears this on success, but
    ''' VerificarLicenca and Info leave an earlier message in place when they succeed.
    ''' </summary>
    Private myMensagem As String = String.Empty
    Private mySenha As String = String.Empty
    Private mySenhaContinuar As Boolean = False
    ''' <summary>
    ''' These stay Nothing until a successful Info call fills them.
    ''' </summary>
    Private myVersao As String, myPostos As String, myDataValidade As String, myModulos As String, myCliente As String, myDistribuidor As String
    Private myVersaoApp As String
    Event PedeSenha As EventHandler

    WriteOnly Property Aplicacao() As Integer
        Set(ByVal Value As Integer)
            myCodigoAplicacao = Value
        End Set
    End Property

    ReadOnly Property Mensagem() As String
        Get
            Return myMensagem
        End Get
    End Property
    WriteOnly Property VersaoApp() As String
        Set(ByVal Value As String)
            myVersaoApp = Value
        End Set
    End Property

    ''' <summary>
    ''' Always reads 0, and assignments are discarded.
    ''' </summary>
    Property NomeDaLicenca() As Integer
        Get
            Return 0
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Property Senha() As String
        Get
            Return mySenha
        End Get
        Set(ByVal Value As String)
            mySenha = Value
        End Set
    End Property
    Property SenhaAccao() As Boolean
        Get
            Return mySenhaContinuar
        End Get
        Set(ByVal Value As Boolean)
            mySenhaContinuar = Value
        End Set
    End Property

    ReadOnly Property Versao() As String
        Get
            Return myVersao
        End Get
    End Property

    ReadOnly Property Postos() As String
        Get
            Return myPostos
        End Get
    End Property

    ReadOnly Property DataValidade() As String
        Get
            Return myDataValidade
        End Get
    End Property

    ReadOnly Property Modulos() As String
        Get
            Return myModulos
        End Get
    End Property
    ReadOnly Property Cliente() As String
        Get
            Return myCliente
        End Get
    End Property
    ReadOnly Property Distribuidor() As String
        Get
            Return myDistribuidor
        End Get
    End Property

    ''' <summary>
    ''' The access is logged before the check and whatever its outcome; the log's result is ignored,
    ''' so a failed insert does not change the verdict.
    ''' </summary>
    Public Function VerificaLicenca() As Boolean
        GravaAcesso()
        Dim Resultado As Boolean = False
        Resultado = Verifica()
        Return Resultado
    End Function
    ''' <summary>
    ''' Keeps the first non-empty ProcessorId that WMI reports, because Id is only assigned while it
    ''' is still empty; with no processor instances the result is an empty string.
    ''' </summary>
    Private Function GetCPUId() As String
        Dim Id As String = String.Empty
        Dim s As String = String.Empty
        Dim managClass As ManagementClass = New ManagementClass("Win32_Processor")
        Dim managCollec As ManagementObjectCollection = managClass.GetInstances
        Dim managObj As ManagementObject
        For Each managObj In managCollec
            If Id = String.Empty Then
                Id = managObj.Properties("ProcessorId").Value.ToString
            End If
        Next
        Return Id
    End Function

    Private Function GetHDSerial() As String

        ' Asks WMI for the logical disk whose DeviceID is C: and returns its volume serial number
        ' as text.
        Dim disk As ManagementObject = New ManagementObject("Win32_LogicalDisk.DeviceID=""C:""")

        Dim diskPropriedade As PropertyData = disk.Properties("VolumeSerialNumber")

        Return diskPropriedade.Value.ToString()

    End Function
    ''' <summary>
    ''' Returns the first baseboard SerialNumber that is not blank after trimming; if every one is
    ''' blank, the last value read is returned, and with no boards an empty string.
    ''' </summary>
    Private Function getMotherBoard() As String
        Dim _ret As String = String.Empty
        Dim _MOS As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher("Select * From Win32_BaseBoard")

        For Each _MO As Object In _MOS.Get
            _ret = _MO("SerialNumber").ToString()
            If Trim(_ret) > "" Then Exit For
        Next
        Return _ret
    End Function
    Private Function GetNomeMaquina() As String
        Return System.Net.Dns.GetHostName
    End Function
    ''' <summary>
    ''' Appends one row to isi_Acesso holding the processor id, the current local time, the
    ''' application code and VersaoApp; any exception yields False instead of propagating.
    ''' </summary>
    Private Function GravaAcesso() As Boolean
        Dim sSql As String = String.Empty
        Dim bResultado As Boolean
        Dim dba As New AcessoDados
        dba.ConectionString = Lig
        Try
            sSql = "INSERT INTO dbo.isi_Acesso "
            sSql &= " (Acesso_SerialNumber, Acesso_Data, Aplicacao_Id, Acesso_Versao)"
            ' Single quotes are doubled so that a quote inside the value stays within the N'...'
            ' literal.
            sSql &= " VALUES(N'" & Replace(GetCPUId(), "'", "''") & "',"
            ' The parts are not zero-padded, so month 3 and minute 7 appear as 3 and 7; style 102
            ' tells SQL Server to read the text as year, month, day.
            sSql &= " CONVERT(DATETIME, '" & CStr(Now.Year) & "-" & CStr(Now.Month) & "-" & CStr(Now.Day) & " " & CStr(Now.Hour) & ":" & CStr(Now.Minute) & ":" & CStr(Now.Second) & "', 102), "
            sSql &= CStr(myCodigoAplicacao) & ", "
            sSql &= " N'" & Replace(myVersaoApp, "'", "''") & "')"
            bResultado = dba.ExecutaSql(sSql)
        Catch ex As Exception
            bResultado = False
        End Try
        dba = Nothing
        Return bResultado
    End Function
    ''' <summary>
    ''' Ties an unregistered machine to a licence: prompts for the licence password, finds the
    ''' licence with that password for this application, and inserts the machine only if one more
    ''' seat fits and the expiry has not passed.
    ''' </summary>
    Private Function RegistarEquipamento() As Boolean
        Dim sSql As String = String.Empty 'sql Command
        Dim oLicenca As DataTable 'oTable com a Licença a que o Pc esta a ser ligado
        Dim sLicencaSenha As String = String.Empty
        Dim iQuantosPostos As Integer = 0
        Dim iQuantosPostosPermitidos As Integer = 0
        Dim dValidadeDaLicenca As Date
        'se nao tem equipamento registado esta a querer ligar o pc à licença

        'verificar valor introduzido
        sLicencaSenha = InputBox("Introduza  senha de Licenciamento", "Licenciamento", "")
        ' A blank or whitespace-only answer stops here, and so does Cancel, since InputBox then
        ' returns an empty string.
        If sLicencaSenha.Trim = "" Then
            myMensagem = "Nao foi introduzida a senha de licenciamento"
            Return False
        End If
        'se tem valor
        sSql = "SELECT Licenca_Id, Licenca_Versao, Licenca_NPostos, Licenca_DataValidade FROM isi_Licenca WHERE " & _
              "  (Aplicacao_Id = " & CStr(myCodigoAplicacao) & ") AND (Licenca_Senha = N'" & Replace(sLicencaSenha.Trim, "'", "''") & "')"
        'abrir tabela
        Dim dbaV As New AcessoDados
        dbaV.ConectionString = Lig
        oLicenca = dbaV.DataTable_Get(sSql)
        'esta Licença existe ?
        If oLicenca.Rows.Count = 0 Then
            'Licença indicada não existe.
            myMensagem = "Licença indicada não existe."
            Return False
        End If
        'existe, quantos postos tem registados?
        iQuantosPostos = ContaQuantosPostos(oLicenca.Rows(0).Item("Licenca_Id")) + 1
        ' iQuantosPostos already counts this machine: with 4 machines registered and
        ' Licenca_NPostos of 5 the total is 5 and allowed, while with 5 registered it becomes 6
        ' and is refused.
        iQuantosPostosPermitidos = oLicenca.Rows(0).Item("Licenca_NPostos")
        'registar mais um posto é possivel
        If iQuantosPostos > iQuantosPostosPermitidos Then
            myMensagem = "Número de postos ultapassado."
            Return False
        End If
        'o posto é possivel, a data de validade está OK ?
        dValidadeDaLicenca = oLicenca.Rows(0).Item("Licenca_DataValidade")
        ' Expiry is compared with the current local date and time, so if the stored value has no
        ' time of day the licence already counts as expired throughout that day.
        If Now > dValidadeDaLicenca Then
            myMensagem = "Data de validade ultrapassada."
            Return False
        End If
        'registar
        sSql = "INSERT INTO isi_Equipamentos (Equipamento_Serial, Aplicacao_Id, Licenca_Id, Equipamento_ProcessadorSerial, Equipamento_NomeMaquina)"
        sSql &= " VALUES   "
        ' The machine is stored under its motherboard serial and processor id, the two values
        ' Verifica and Info later match on, plus the host name.
        sSql &= "(N'" & Replace(getMotherBoard(), "'", "''") & "', " & CStr(myCodigoAplicacao) & "," & oLicenca.Rows(0).Item("Licenca_Id") & ", N'" & Replace(GetCPUId(), "'", "''") & "', N'" & Replace(GetNomeMaquina(), "'", "''") & "')"
        dbaV.ExecutaSql(sSql)
        dbaV = Nothing
        myMensagem = ""
        Return True

    End Function

    ''' <summary>
    ''' A machine counts as registered for this application when either its processor id or its
    ''' motherboard serial matches a row, so one of the two may change without losing the
    ''' registration.
    ''' </summary>
    Private Function Verifica() As Boolean
        Dim dba As New AcessoDados
        Dim sSql As String = String.Empty 'sql Command
        Dim oEquip As DataTable 'oTable com o equipamento registado
        Dim bResultado As Boolean
        dba.ConectionString = Lig
        sSql = "SELECT Licenca_Id FROM isi_Equipamentos WHERE (Aplicacao_Id =" & myCodigoAplicacao & ") AND (Equipamento_ProcessadorSerial = N'" & Replace(GetCPUId(), "'", "''") & "' or Equipamento_Serial = N'" & Replace(getMotherBoard(), "'", "''") & "')"
        oEquip = dba.DataTable_Get(sSql)
        If oEquip.Rows.Count = 0 Then  'existe Equipamento registado? NÂO
            bResultado = RegistarEquipamento()
        Else
            ' When several rows match, only the licence of the first row returned is checked.
            bResultado = VerificarLicenca(oEquip.Rows(0)(0))
        End If
        dba = Nothing
        Return bResultado
    End Function
    ''' <summary>
    ''' COUNT on Equipamento_Serial skips rows where that column is NULL, so such machines do not
    ''' take up a seat.
    ''' </summary>
    Private Function ContaQuantosPostos(ByVal licencaId As Integer) As Integer
        'quantos postos estao registados para esta licença
        Dim sSql As String = String.Empty
        Dim oTable As DataTable
        sSql = "SELECT COUNT(Equipamento_Serial) FROM isi_Equipamentos WHERE (Aplicacao_Id = " & CStr(myCodigoAplicacao) & ") AND (Licenca_Id = " & CStr(licencaId) & ")"
        Dim dba As New AcessoDados
        dba.ConectionString = Lig
        oTable = dba.DataTable_Get(sSql)
        dba = Nothing
        ' COUNT always returns exactly one row, so Rows(0) exists even when no machine is
        ' registered and the result is 0.
        Return oTable.Rows(0)(0)
    End Function
    ''' <summary>
    ''' Confirms only that the machine's licence still exists for this application and has not
    ''' expired; the seat count is not checked again here.
    ''' </summary>
    Private Function VerificarLicenca(ByVal LicencaId As Integer) As Boolean
        Dim sSql As String = String.Empty
        Dim oLicenca As DataTable
        sSql = "SELECT Licenca_Id, Licenca_Versao, Licenca_NPostos, Licenca_DataValidade FROM isi_Licenca WHERE " & _
            "  (Aplicacao_Id = " & CStr(myCodigoAplicacao) & ") AND (Licenca_Id = " & CStr(LicencaId) & ")"
        Dim dba As New AcessoDados
        dba.ConectionString = Lig
        oLicenca = dba.DataTable_Get(sSql)

        'esta Licença existe ?
        If oLicenca.Rows.Count = 0 Then
            'Licença indicada não existe.
            myMensagem = "Licença indicada não existe."
            Return False
        End If
        'verificar data
        Dim dValidadeDaLicenca As Date = oLicenca.Rows(0).Item("Licenca_DataValidade")
        If Now > dValidadeDaLicenca Then
            myMensagem = "Data de validade ultrapassada."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Loads version, seats, expiry, modules, client name and distributor name of the licence tied
    ''' to this machine; the inner joins mean a licence without a matching client or distributor row
    ''' is reported as not found.
    ''' </summary>
    Public Function Info() As Boolean
        Dim sSql As String = String.Empty
        Dim oTable As DataTable
        Dim bResultado As Boolean = False
        sSql = "SELECT isi_Licenca.Licenca_Versao AS Versao, "
        sSql &= " isi_Licenca.Licenca_NPostos AS NumeroPostos, "
        sSql &= " isi_Licenca.Licenca_DataValidade AS DataValidade, "
        sSql &= " isi_Licenca.Licenca_Modulos AS Modulos, "
        sSql &= " isi_Cliente.Cliente_Nome, "
        sSql &= " isi_Distribuidores.Distribuidor_Nome"
        sSql &= " From isi_Equipamentos INNER JOIN isi_Licenca ON isi_Equipamentos.Licenca_Id = isi_Licenca.Licenca_Id AND isi_Equipamentos.Aplicacao_Id = isi_Licenca.Aplicacao_Id INNER JOIN isi_Cliente ON isi_Licenca.Cliente_Id = isi_Cliente.Cliente_Id INNER JOIN isi_Distribuidores ON isi_Licenca.Dist_Id = isi_Distribuidores.Distribuidor_Id"
        ' AND binds tighter than OR, so the filter reads as (motherboard match and application) or
        ' (processor match and application).
        sSql &= " WHERE  (isi_Equipamentos.Equipamento_Serial = N'" & Replace(getMotherBoard(), "'", "''") & "') AND (isi_Equipamentos.Aplicacao_Id = " & CStr(myCodigoAplicacao) & " ) "
        sSql &= " OR "
        sSql &= " (isi_Equipamentos.Equipamento_ProcessadorSerial = N'" & Replace(GetCPUId(), "'", "''") & "') AND (isi_Equipamentos.Aplicacao_Id = " & CStr(myCodigoAplicacao) & " ) "
        Dim dba As New AcessoDados
        dba.ConectionString = Lig
        oTable = dba.DataTable_Get(sSql)
        If oTable.Rows.Count = 0 Then
            bResultado = False
            myMensagem = "Não foi possivel encontrar a licença."
        Else
            bResultado = True
            ' Columns are read by position, so the SELECT order must stay as it is; a NULL in any
            ' of them fails the conversion to String.
            myVersao = oTable.Rows(0)(0)
            myPostos = oTable.Rows(0)(1)
            myDataValidade = oTable.Rows(0)(2)
            myModulos = oTable.Rows(0)(3)
            myCliente = oTable.Rows(0)(4)
            myDistribuidor = oTable.Rows(0)(5)
        End If
        dba = Nothing
        oTable = Nothing
        Return bResultado
    End Function
End Class
