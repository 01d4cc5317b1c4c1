Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Shared by the tests: starts the slapd stand-in (stubs/ldap/start.sh) on a free loopback port,
''' with its files in a new temporary folder, and stops it (stop.sh) when the tests are done.
''' </summary>
Public Class LdapDirectory
    Implements IDisposable
    Public ReadOnly Domain As String
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "dordevo-ldap-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Scripts As String = Path.GetDirectoryName(GetType(LdapDirectory).Assembly.Location)

    Public Sub New()
        Do Until Directory.Exists(Path.Combine(Scripts, "stubs", "ldap"))
            Scripts = Path.GetDirectoryName(Scripts)
        Loop
        Scripts = Path.Combine(Scripts, "stubs", "ldap")

        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()

        Run("start.sh", $"{Port} ""{Folder}""")
        Domain = $"127.0.0.1:{Port}/dc=example,dc=com"
    End Sub

    Private Sub Run(Script As String, Arguments As String)
        Using Shell = Process.Start(New ProcessStartInfo("sh", $"""{Path.Combine(Scripts, Script)}"" {Arguments}") With {.UseShellExecute = False})
            Shell.WaitForExit()
            If Shell.ExitCode <> 0 Then Throw New InvalidOperationException($"{Script} exited with {Shell.ExitCode}")
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("stop.sh", $"""{Folder}""")
        Directory.Delete(Folder, True)
    End Sub
End Class
