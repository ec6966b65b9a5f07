Imports System.Data.SqlClient
''' <summary>
''' Connection settings kept in the [SQL] section of the program's settings file: Servidor,
''' Username, Password (stored with Encripta) and Empresa (the database).
''' </summary>
Public Class Base

    Private Const sChave As String = "isiGeral"

    Function Directoria_Criar(ByVal sDirectoria As String) As Boolean
        Try
            IO.Directory.CreateDirectory(sDirectoria)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks for the server, user, password and database, offering what the file already holds, and
    ''' saves them. False when any answer is left empty or cancelled; nothing is saved then.
    ''' </summary>
    Function Ligacaodados_Criar(ByVal sFicheiroIni As String) As Boolean
        Dim oIni As New ini With {.FicheiroIni = sFicheiroIni}
        Dim sServidor As String = InputBox("Servidor SQL", "Ligação aos dados", oIni.Ler("SQL", "Servidor"))
        If sServidor.Trim = "" Then Return False
        Dim sUser As String = InputBox("Utilizador SQL", "Ligação aos dados", oIni.Ler("SQL", "Username"))
        If sUser.Trim = "" Then Return False
        Dim sPwd As String = InputBox("Senha SQL", "Ligação aos dados", "")
        If sPwd = "" Then Return False
        Dim sEmpresa As String = InputBox("Base de dados", "Ligação aos dados", oIni.Ler("SQL", "Empresa"))
        If sEmpresa.Trim = "" Then Return False
        oIni.Escrever("SQL", "Servidor", sServidor.Trim)
        oIni.Escrever("SQL", "Username", sUser.Trim)
        oIni.Escrever("SQL", "Password", Encripta(sPwd))
        oIni.Escrever("SQL", "Empresa", sEmpresa.Trim)
        Return True
    End Function

    ''' <summary>
    ''' Reads the four keys back and builds the SqlClient connection string. False when any key is
    ''' empty.
    ''' </summary>
    Function LigacaoBaseDados(ByRef sLigacao As String, ByRef sServidor As String, ByRef sUser As String, ByRef sPwd As String, ByRef sBaseDados As String, ByVal sFicheiroIni As String) As Boolean
        Dim oIni As New ini With {.FicheiroIni = sFicheiroIni}
        sServidor = oIni.Ler("SQL", "Servidor")
        sUser = oIni.Ler("SQL", "Username")
        sPwd = Desencripta(oIni.Ler("SQL", "Password"))
        sBaseDados = oIni.Ler("SQL", "Empresa")
        If sServidor = "" Or sUser = "" Or sPwd = "" Or sBaseDados = "" Then Return False
        Dim oLigacao As New SqlConnectionStringBuilder With {.DataSource = sServidor, .InitialCatalog = sBaseDados, .UserID = sUser, .Password = sPwd}
        sLigacao = oLigacao.ConnectionString
        Return True
    End Function

    ''' <summary>
    ''' Turns a password into the text stored in a settings file. Desencripta gives it back.
    ''' </summary>
    Function Encripta(ByVal sTexto As String) As String
        Return Convert.ToBase64String(Mistura(Text.Encoding.UTF8.GetBytes(sTexto)))
    End Function

    ''' <summary>
    ''' Reverses Encripta; "" for text that Encripta did not write.
    ''' </summary>
    Function Desencripta(ByVal sTexto As String) As String
        Try
            Return Text.Encoding.UTF8.GetString(Mistura(Convert.FromBase64String(sTexto)))
        Catch ex As FormatException
            Return ""
        End Try
    End Function

    Private Function Mistura(ByVal bDados() As Byte) As Byte()
        For i As Integer = 0 To bDados.Length - 1
            bDados(i) = bDados(i) Xor CByte(AscW(sChave(i Mod sChave.Length)))
        Next
        Return bDados
    End Function

End Class
