''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer) on a free loopback port, with a data folder of
''' its own, so each test class begins from the schema and the sample rows.
''' </summary>
Public Class ServidorSql
    Implements IDisposable

    Public ReadOnly Porta As Integer
    Public ReadOnly Pasta As String = IO.Path.Combine(IO.Path.GetTempPath, "sepa_" & Guid.NewGuid.ToString("N"))
    Private ReadOnly oProcesso As Process

    Public Shared ReadOnly Raiz As String = ProcuraRaiz()

    Public Sub New()
        IO.Directory.CreateDirectory(Pasta)
        ' Binding port 0 lets the system pick a free loopback port. The listener is stopped so the
        ' child process can take that port.
        Dim oEscuta As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        oEscuta.Start()
        Porta = CType(oEscuta.LocalEndpoint, Net.IPEndPoint).Port
        oEscuta.Stop()
        Dim sExe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe")
        ' Runs the executable under mono, passing the port, the data folder and two folders under
        ' the repository root.
        Dim oInfo As New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" ""{3}"" ""{4}""", sExe, Porta, Pasta, IO.Path.Combine(Raiz, "001_SepaBELDEMEX", "sql"), IO.Path.Combine(Raiz, "stubs", "SqlServer"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        oProcesso = Process.Start(oInfo)
        ' Reading one output line blocks until the child prints it, so the constructor does not
        ' return before then.
        oProcesso.StandardOutput.ReadLine()
    End Sub

    Public Function Ligacao(ByVal sBase As String) As String
        Return String.Format("Data Source=127.0.0.1,{0};Initial Catalog={1};User ID=sa;Password=teste", Porta, sBase)
    End Function

    Private Shared Function ProcuraRaiz() As String
        Dim sPasta As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries until a folder holds 001_SepaBELDEMEX. Trimming the
        ' trailing '/' makes GetDirectoryName return the parent.
        Do Until IO.Directory.Exists(IO.Path.Combine(sPasta, "001_SepaBELDEMEX"))
            sPasta = IO.Path.GetDirectoryName(sPasta.TrimEnd("/"c))
        Loop
        Return sPasta
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not oProcesso.HasExited Then oProcesso.Kill()
        ' Waiting for exit before the delete lets the process release its files.
        oProcesso.WaitForExit()
        IO.Directory.Delete(Pasta, True)
    End Sub

End Class
