' Stand-in for System.Management (WMI), which Mono does not implement (it throws
' NotImplementedException). Not the real WMI: it answers only the three queries the licence check
' makes, from this machine's own identifiers on Linux.
Imports System.Collections.Generic

Namespace System.Management

    ''' <summary>
    ''' One WMI object: a class name and its properties.
    ''' </summary>
    Public Class ManagementObject
        Private ReadOnly myPropriedades As New Dictionary(Of String, PropertyData)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' A path such as Win32_LogicalDisk.DeviceID="C:" reads that object; drive C: stands for
        ''' the root file system.
        ''' </summary>
        Public Sub New(ByVal sCaminho As String)
            Me.New(sCaminho.Split("."c)(0), True)
        End Sub

        Friend Sub New(ByVal sClasse As String, ByVal bLer As Boolean)
            Select Case sClasse.ToLowerInvariant
                Case "win32_processor"
                    Junta("ProcessorId", IdentificadorProcessador())
                Case "win32_baseboard"
                    Junta("SerialNumber", PrimeiroFicheiro("/sys/class/dmi/id/board_serial", "/etc/machine-id"))
                Case "win32_logicaldisk"
                    Dim oStat As Mono.Unix.Native.Statvfs
                    Mono.Unix.Native.Syscall.statvfs("/", oStat)
                    Junta("VolumeSerialNumber", oStat.f_fsid.ToString("X"))
                Case Else
                    Throw New ManagementException("Classe não suportada: " & sClasse)
            End Select
        End Sub

        Public ReadOnly Property Properties As Dictionary(Of String, PropertyData)
            Get
                Return myPropriedades
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal sNome As String) As Object
            Get
                Return myPropriedades(sNome).Value
            End Get
        End Property

        Private Sub Junta(ByVal sNome As String, ByVal oValor As Object)
            myPropriedades(sNome) = New PropertyData With {.Name = sNome, .Value = oValor}
        End Sub

        Private Shared Function PrimeiroFicheiro(ByVal ParamArray sFicheiros() As String) As String
            For Each sFicheiro As String In sFicheiros
                If IO.File.Exists(sFicheiro) AndAlso IO.File.ReadAllText(sFicheiro).Trim <> "" Then Return IO.File.ReadAllText(sFicheiro).Trim
            Next
            Return ""
        End Function

        ''' <summary>
        ''' 16 hex digits from the identifying lines of the first processor in /proc/cpuinfo.
        ''' </summary>
        Private Shared Function IdentificadorProcessador() As String
            Dim sTexto As New Text.StringBuilder
            For Each sLinha As String In IO.File.ReadAllLines("/proc/cpuinfo")
                If sLinha.Trim = "" Then Exit For
                Dim sChave As String = sLinha.Split(":"c)(0).Trim.ToLowerInvariant
                If {"vendor_id", "cpu family", "model", "model name", "stepping", "cpu implementer", "cpu variant", "cpu part", "cpu revision"}.Contains(sChave) Then sTexto.AppendLine(sLinha)
            Next
            Dim bHash() As Byte = Security.Cryptography.SHA1.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(sTexto.ToString))
            Return BitConverter.ToString(bHash, 0, 8).Replace("-", "")
        End Function
    End Class

    Public Class PropertyData
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementClass
        Private ReadOnly myClasse As String

        Public Sub New(ByVal sClasse As String)
            myClasse = sClasse
        End Sub

        ''' <summary>
        ''' This machine is one instance of each class.
        ''' </summary>
        Public Function GetInstances() As ManagementObjectCollection
            Return New ManagementObjectCollection From {New ManagementObject(myClasse, True)}
        End Function
    End Class

    ''' <summary>
    ''' Takes "Select * From Class" queries.
    ''' </summary>
    Public Class ManagementObjectSearcher
        Private ReadOnly myClasse As String

        Public Sub New(ByVal sConsulta As String)
            myClasse = Text.RegularExpressions.Regex.Match(sConsulta, "from\s+(\w+)", Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Return New ManagementClass(myClasse).GetInstances()
        End Function
    End Class

    Public Class ManagementException
        Inherits Exception
        Public Sub New(ByVal sMensagem As String)
            MyBase.New(sMensagem)
        End Sub
    End Class

End Namespace
