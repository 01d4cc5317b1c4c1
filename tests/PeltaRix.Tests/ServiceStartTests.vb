Imports System.Threading

Public Class ServiceStartTests

    ''' <summary>S1: hosted by mono-service as the README starts it, the service reads its connection settings,
    ''' connects to the datastore, asks for its licences and, finding no NorleTra Anywhere licence, waits.</summary>
    <Fact>
    Public Sub ServiceConnectsThenWaitsForItsAnywhereLicence()
        Using core = StandInProcess.StartCore()
            Dim eventLog = Path.Combine(core.Folder, "eventlog")
            Dim info As New ProcessStartInfo("mono-service", $"--no-daemon -l:""{Path.Combine(core.Folder, "service.lock")}"" ""{Path.Combine(StandInProcess.Root, "PeltaRix", "src", "bin", "Debug", "net48", "PeltaRix.exe")}""") With {
                .WorkingDirectory = core.Folder, .UseShellExecute = False}
            info.EnvironmentVariables("MONO_IOMAP") = "all"
            info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & eventLog
            ' Between 02:00 and 05:00 its own time the service first waits up to 15 minutes: its clock reads about noon.
            info.EnvironmentVariables("TZ") = $"Etc/GMT{Date.UtcNow.Hour - 12:+0;-0;+0}"
            Using service = Process.Start(info)
                Dim entries As New List(Of String)
                Dim deadline = Now.AddSeconds(60)
                While Now < deadline AndAlso Not entries.Any(Function(e) e.Contains("No NorletraAnywhere Licence found"))
                    Thread.Sleep(500)
                    If Directory.Exists(eventLog) Then entries = Directory.GetFiles(eventLog, "*.log", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)).ToList()
                End While
                Dim stillWaiting = Not service.HasExited
                If stillWaiting Then service.Kill()

                Assert.Contains(entries, Function(e) e.Contains($"Connected to DataStore on {core.Url} with token length:32"))
                Assert.Contains(entries, Function(e) e.Contains("service delayed start: No NorletraAnywhere Licence found"))
                Assert.True(stillWaiting, "the service should wait for a licence, not exit")
            End Using
        End Using
    End Sub

End Class
