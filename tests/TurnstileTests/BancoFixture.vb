Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServer, built) on a free port with a new database made
''' from src/schema.sql, points the program's StringConexao at it, and stops it at the end.
''' </summary>
Public Class BancoFixture
    Implements IDisposable

    Public ReadOnly Porta As Integer
    Public ReadOnly ArquivoBanco As String
    Private ReadOnly Servidor As Process

    Public Sub New()
        Dim raiz As String = AppDomain.CurrentDomain.BaseDirectory
        ' The loop climbs from the test output folder one directory at a time until it reaches the
        ' one holding the solution file.
        Do Until File.Exists(Path.Combine(raiz, "BELVIFEN.slnx"))
            raiz = Path.GetDirectoryName(raiz.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        ' When several builds exist, the most recently written SqlServer.dll is used; First throws
        ' if none has been built.
        Dim dll As String = Directory.GetFiles(Path.Combine(raiz, "stubs", "SqlServer", "bin"), "SqlServer.dll", SearchOption.AllDirectories).OrderByDescending(Function(f) File.GetLastWriteTimeUtc(f)).First()

        Dim livre As New TcpListener(IPAddress.Loopback, 0)
        livre.Start()
        ' Port 0 makes the system pick a free port, and the listener is stopped right away so the
        ' server process can bind that port.
        Porta = CType(livre.LocalEndpoint, IPEndPoint).Port
        livre.Stop()
        ' A GUID in the file name keeps each fixture's database apart.
        ArquivoBanco = Path.Combine(Path.GetTempPath(), "belvifen-" & Guid.NewGuid().ToString("N") & ".db")

        ' The arguments, with each path quoted, are the port, the schema script and the database
        ' file.
        Dim psi As New ProcessStartInfo("dotnet", """" & dll & """ " & Porta & " """ & Path.Combine(raiz, "src", "schema.sql") & """ """ & ArquivoBanco & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Servidor = Process.Start(psi)

        ' Ready when it accepts a connection.
        Dim limite As Date = Date.Now.AddSeconds(30)
        ' This polls every 100 ms; a refused connection raises SocketException, and the loop gives
        ' up once the process has exited or 30 seconds have passed.
        Do
            Try
                Using c As New TcpClient()
                    c.Connect(IPAddress.Loopback, Porta)
                End Using
                Exit Do
            Catch ex As SocketException
                If Servidor.HasExited OrElse Date.Now > limite Then Throw New InvalidOperationException("SQL Server stand-in did not start: " & dll)
                Thread.Sleep(100)
            End Try
        Loop

        ' The string ends with ';' so that tests can append further keywords to it.
        BELVIFEN.StringConexao = "Data Source=127.0.0.1," & Porta & ";Initial Catalog=CalsaTia;User Id=sa;Password=x;"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Servidor.HasExited Then Servidor.Kill()
        ' This waits up to five seconds for the process to end and release the file; if the file
        ' is still in use, it is left behind.
        Servidor.WaitForExit(5000)
        Try
            File.Delete(ArquivoBanco)
        Catch ex As IOException
        End Try
    End Sub
End Class
