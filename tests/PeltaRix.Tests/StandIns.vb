Imports System.Threading

''' <summary>Starts a stand-in of stubs/ as a process for the tests, in a folder of its own, and stops it.</summary>
Public Class StandInProcess
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()

    Public ReadOnly Folder As String
    Public ReadOnly ReadyLine As String
    Private ReadOnly _process As Process

    ''' <summary>Runs FileName with Arguments in a new folder until it prints a line containing ReadyText.</summary>
    Public Sub New(fileName As String, arguments As String, readyText As String)
        Folder = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        _process = Process.Start(New ProcessStartInfo(fileName, arguments) With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardOutput = True})
        Dim line As String = _process.StandardOutput.ReadLine()
        While line IsNot Nothing AndAlso Not line.Contains(readyText)
            line = _process.StandardOutput.ReadLine()
        End While
        If line Is Nothing Then Throw New InvalidOperationException($"{fileName} {arguments} did not start")
        ReadyLine = line
        Dim drain As New Thread(Sub() _process.StandardOutput.ReadToEnd()) With {.IsBackground = True}
        drain.Start()
    End Sub

    ''' <summary>The NorletraCore stand-in with its seed, on a free port; it writes the service's connection settings file into its folder.</summary>
    Public Shared Function StartCore(Optional extra As String = "") As StandInProcess
        Dim stub = Path.Combine(Root, "stubs", "NorletraCore")
        Return New StandInProcess("mono", $"""{Path.Combine(stub, "bin", "Debug", "net48", "NorletraCore.exe")}"" --port 0 --seed ""{Path.Combine(stub, "seed.json")}"" {extra}", " ready on ")
    End Function

    Public ReadOnly Property Url As String
        Get
            Return ReadyLine.Substring(ReadyLine.IndexOf("http", StringComparison.Ordinal)).Trim()
        End Get
    End Property

    Private Shared Function FindRoot() As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "BackEnd.sln"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return dir
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _process.Kill()
        Catch ex As InvalidOperationException
        End Try
        _process.WaitForExit(5000)
        _process.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
