''' <summary>
''' Holds the values of one application session: connection details, the logged-in user and
''' licensing flags, each a plain property over a private field. Nothing is validated or derived,
''' and each getter returns its field by assigning to the property name, which in Visual Basic sets
''' the return value.
''' </summary>
Public Class sessao

    ''' <summary>
    ''' Stays empty until set; sessao does not build it from Servidor, NomeBaseDados, SqlUser or
    ''' SqlPassword.
    ''' </summary>
    Private myConnectionString As String = String.Empty
    Property ConnectionString() As String
        Get
            ConnectionString = myConnectionString
        End Get
        Set(ByVal Value As String)
            myConnectionString = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts False, so a new session counts as unlicensed until something sets it.
    ''' </summary>
    Private myLicenciado As Boolean = False
    Property Licenciado() As Boolean
        Get
            Licenciado = myLicenciado
        End Get
        Set(ByVal Value As Boolean)
            myLicenciado = Value
        End Set
    End Property

    Private myNomeBaseDados As String = String.Empty
    Property NomeBaseDados() As String
        Get
            NomeBaseDados = myNomeBaseDados
        End Get
        Set(ByVal Value As String)
            myNomeBaseDados = Value
        End Set
    End Property

    Private myServidor As String = String.Empty
    Property Servidor() As String
        Get
            Servidor = myServidor
        End Get
        Set(ByVal Value As String)
            myServidor = Value
        End Set
    End Property

    Private mySqlPassword As String = String.Empty
    Property SqlPassword() As String
        Get
            SqlPassword = mySqlPassword
        End Get
        Set(ByVal Value As String)
            mySqlPassword = Value
        End Set
    End Property

    Private mySqlUser As String = String.Empty
    Property SqlUser() As String
        Get
            SqlUser = mySqlUser
        End Get
        Set(ByVal Value As String)
            mySqlUser = Value
        End Set
    End Property

    Private myUserId As String = String.Empty
    Property User_Id() As String
        Get
            User_Id = myUserId
        End Get
        Set(ByVal Value As String)
            myUserId = Value
        End Set
    End Property

    Private myUserName As String = String.Empty
    Property User_Name() As String
        Get
            User_Name = myUserName
        End Get
        Set(ByVal Value As String)
            myUserName = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0 until a user level is assigned.
    ''' </summary>
    Private myUserNivel As Integer = 0
    Property User_Nivel() As Integer
        Get
            User_Nivel = myUserNivel
        End Get
        Set(ByVal Value As Integer)
            myUserNivel = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts True, so a new session is treated as a demo version until it is set otherwise.
    ''' </summary>
    Private myVersaoDemo As Boolean = True
    Property VersaoDemo() As Boolean
        Get
            VersaoDemo = myVersaoDemo
        End Get
        Set(ByVal Value As Boolean)
            myVersaoDemo = Value
        End Set
    End Property


End Class
