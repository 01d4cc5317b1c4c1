Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports Newtonsoft.Json.Linq

<CollectionDefinition("BehindLicence")>
Public Class BehindLicenceCollection
    Implements ICollectionFixture(Of BehindLicence)
End Class

''' <summary>
''' The hosts of the jobs behind the licence check, on 127.0.0.1: the NorletraCore stand-in (which
''' holds no NorleTra Anywhere licence), the Cloudant replacement and the NorleTra Anywhere stand-in.
''' The licence check stays in force: a test begins behind it with the service's own private steps,
''' called in the order Start calls them after the check.
''' </summary>
Partial Public Class BehindLicence
    Implements IDisposable

    Public Const Eid As Integer = 3719
    Public Const CoreUser As String = "feeder", CorePassword As String = "feeder-core-pw", CorePartner As String = "site-3719"
    Public Const AnywhereUser As String = "feeder", AnywherePassword As String = "feeder-anywhere-pw"
    Public Const CloudantKey As String = "cloudant-key", CloudantPassword As String = "cloudant-pw"

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "behind-licence-" & Guid.NewGuid().ToString("N"))
    ''' <summary>The NorletraCore stand-in, started afresh from its seed for each test by <see cref="NewService"/>.</summary>
    Public Core As StandInProcess
    Public ReadOnly CloudantUrl As String
    Public ReadOnly AnywherePort As Integer
    Public ReadOnly CloudantDir As String = Path.Combine(Folder, "cloudant")
    Public ReadOnly AnywhereDir As String = Path.Combine(Folder, "anywhere")
    Public ReadOnly EventLogDir As String = Path.Combine(Folder, "eventlog")

    ''' <summary>The service the current test drives, made by <see cref="NewService"/>.</summary>
    Public Service As CloudantService
    ''' <summary>A DatastoreClient of the test's own on the NorletraCore stand-in, for setup and checks.</summary>
    Public Datastore As DatastoreClient

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & EventLogDir)
        Dim cloudantPort = FreePort()
        AnywherePort = FreePort()
        CloudantUrl = $"http://127.0.0.1:{cloudantPort}"
        Try
            Script("cloudant", "start.sh", $"{cloudantPort} {CloudantKey} {CloudantPassword} {Eid} ""{CloudantDir}""")
            Script("anywhere", "start.sh", $"{AnywherePort} ""{AnywhereDir}"" {Eid} {AnywhereUser} {AnywherePassword} {CloudantUrl} {CloudantKey} {CloudantPassword}")
        Catch
            Dispose()
            Throw
        End Try
        ' The service forces https:// onto the Anywhere host (here 127.0.0.1, reached directly); its
        ' fixed hosts, the node server and the station-key service, reach the stand-in through it as
        ' a proxy, as http_proxy would make them.
        Environment.SetEnvironmentVariable("http_proxy", $"http://127.0.0.1:{AnywherePort}")
        Environment.SetEnvironmentVariable("no_proxy", "127.0.0.1,localhost")
        WebRequest.DefaultWebProxy = New WebProxy($"http://127.0.0.1:{AnywherePort}", True, {"127\.0\.0\.1", "localhost"})
        ServicePointManager.DefaultConnectionLimit = 10
        ServicePointManager.Expect100Continue = True
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
    End Sub

    ''' <summary>
    ''' Stops the previous test's service, resets the cloud side (Cloudant's evac_{eid} with its
    ''' sitedetails and design document, the Anywhere state), starts the datastore afresh, then
    ''' makes a CloudantService and runs Start's steps up to the licence check: the event-log source,
    ''' the last sync times and the DatastoreClient (made directly, as CreateDatastoreClient makes it
    ''' from the connection settings file the stand-in wrote). coreArguments go to the datastore
    ''' stand-in, e.g. --set "&lt;Setting&gt;=value".
    ''' </summary>
    Public Function NewService(Optional coreArguments As String = "") As CloudantService
        StopService()
        Script("cloudant", "setup.sh", $"{CloudantUrl} {CloudantKey} {CloudantPassword} {Eid}")
        WriteAnywhere(New JObject From {
            {"eid", CStr(Eid)}, {"username", AnywhereUser}, {"password", AnywherePassword}, {"use_cloudant", 1},
            {"cloudant_url", CloudantUrl}, {"cloudant_key", CloudantKey}, {"cloudant_password", CloudantPassword},
            {"site", Nothing}, {"places", New JArray()}, {"site_name", Nothing}, {"app_settings", Nothing},
            {"station_key", Nothing}, {"permissions", New JObject()}})
        Core?.Dispose()
        Core = StandInProcess.StartCore($"--set ""<NorletraAnywhereHost>=127.0.0.1:{AnywherePort}"" {coreArguments}")
        Datastore = New DatastoreClient(Core.Url, CoreUser, CorePassword, CorePartner)

        ' The service runs without a synchronization context, as under mono-service; under xunit's, an Async Sub
        ' it runs (SyncManager's Stop) would be an operation of the test, which xunit waits for.
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        Service = New CloudantService()
        Field("_eventLog").Source = "NorletraAnywhereApp"
        Invoke("CreateLastSyncTimes")
        Field("_datastoreClient") = New DatastoreClient(Core.Url, CoreUser, CorePassword, CorePartner)
        Return Service
    End Function

    ''' <summary>Start's first steps behind the licence check: the Anywhere clients and the login.</summary>
    Public Sub LogIn()
        Invoke("CreateAnywhereClients")
        Invoke("LoginToAnywhere", Field("_norletraAnywhereClient"))
    End Sub

    ''' <summary>Start's steps behind the licence check up to the Cloudant engine (GetOSVersion, which
    ''' needs WMI, only picks another Cloudant URL on Windows 7, 8 and 2012, so it is left out).</summary>
    Public Sub ConnectCloudant()
        LogIn()
        If Not CBool(Invoke("AskIAForCloudant")) Then Throw New InvalidOperationException("NorleTra Anywhere did not approve Cloudant")
        Invoke("SyncLocalCloudantSettingsFromNorleTraAnywhere")
        Dim keys = CType(Field("_keys"), String())
        Field("_cloudantEngine") = New CloudantEngine(CStr(Field("_cloudantUrl")), CInt(Field("_entityId")), keys(0), keys(1), Field("NorletraAnywhereSettings").MyProxy)
    End Sub

    ''' <summary>Calls a member of the service, public or private; a Task comes back unawaited.</summary>
    Public Function Invoke(name As String, ParamArray args As Object()) As Object
        Return Invoke(Service, name, args)
    End Function

    Public Shared Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        Dim method = target.GetType().GetMethods(Flags).Single(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Try
            Return method.Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Calls a member of the service and waits for it when it returns a Task.</summary>
    Public Function Run(name As String, ParamArray args As Object()) As Object
        Dim result = Invoke(name, args)
        Dim work = TryCast(result, Task)
        If work IsNot Nothing AndAlso Not work.Wait(TimeSpan.FromSeconds(60)) Then Throw New TimeoutException($"{name} did not finish")
        Return result
    End Function

    ''' <summary>A field of the service, public or private.</summary>
    Public Property Field(name As String) As Object
        Get
            Return FieldOf(Service, name)
        End Get
        Set(value As Object)
            SetFieldOf(Service, name, value)
        End Set
    End Property

    Public Shared Function FieldOf(target As Object, name As String) As Object
        Return FindField(target.GetType(), name).GetValue(target)
    End Function

    Public Shared Sub SetFieldOf(target As Object, name As String, value As Object)
        FindField(target.GetType(), name).SetValue(target, value)
    End Sub

    Private Shared Function FindField(type As Type, name As String) As FieldInfo
        While type IsNot Nothing
            Dim found = type.GetField(name, Flags Or BindingFlags.DeclaredOnly)
            If found IsNot Nothing Then Return found
            type = type.BaseType
        End While
        Throw New MissingFieldException(name)
    End Function

    ''' <summary>A document of the site's Cloudant database (dates left as the strings stored), or Nothing when it is not there.</summary>
    Public Function CloudantGet(docPath As String) As JObject
        Using client As New HttpClient()
            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes($"{CloudantKey}:{CloudantPassword}")))
            Using response = client.GetAsync($"{CloudantUrl}/evac_{Eid}/{docPath}").GetAwaiter().GetResult()
                If response.StatusCode = HttpStatusCode.NotFound Then Return Nothing
                response.EnsureSuccessStatusCode()
                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of JObject)(response.Content.ReadAsStringAsync().GetAwaiter().GetResult(),
                    New Newtonsoft.Json.JsonSerializerSettings With {.DateParseHandling = Newtonsoft.Json.DateParseHandling.None})
            End Using
        End Using
    End Function

    ''' <summary>NorleTra Anywhere's state: what it answers and what the service sent it.</summary>
    Public Function ReadAnywhere() As JObject
        Return JObject.Parse(File.ReadAllText(Path.Combine(AnywhereDir, "anywhere.json")))
    End Function

    Public Sub WriteAnywhere(state As JObject)
        Dim file = Path.Combine(AnywhereDir, "anywhere.json")
        IO.File.WriteAllText(file & ".tmp", state.ToString())
        IO.File.Replace(file & ".tmp", file, Nothing)
    End Sub

    ''' <summary>Sets one value of NorleTra Anywhere's state, e.g. use_cloudant or site.</summary>
    Public Sub SetAnywhere(name As String, value As JToken)
        Dim state = ReadAnywhere()
        state(name) = value
        WriteAnywhere(state)
    End Sub

    ''' <summary>Stops what the last service started: change sync, register sync, long poll, heartbeat.</summary>
    Public Sub StopService()
        If Service Is Nothing Then Return
        For Each name In {"_changesSync", "_registerSync", "_cloudantLongPoll"}
            Dim running = FieldOf(Service, name)
            ' Off the test's thread: SyncManager.Stop is an Async Sub, which xunit would wait for.
            If running IsNot Nothing Then Task.Run(Sub() Invoke(running, "Stop")).Wait()
        Next
        CType(FieldOf(Service, "_heartbeatTimer"), Timers.Timer)?.Stop()
        Service = Nothing
    End Sub

    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Shared Sub Script(stub As String, script As String, arguments As String)
        Using process = Diagnostics.Process.Start(New ProcessStartInfo("sh", $"""{Path.Combine(StandInProcess.Root, "stubs", stub, script)}"" {arguments}") With {.UseShellExecute = False})
            If Not process.WaitForExit(60000) OrElse process.ExitCode <> 0 Then Throw New InvalidOperationException($"stubs/{stub}/{script} {arguments} failed")
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            StopService()
        Catch
        End Try
        For Each stub In {"cloudant", "anywhere"}
            Try
                Script(stub, "stop.sh", $"""{Path.Combine(Folder, stub)}""")
            Catch
            End Try
        Next
        Core?.Dispose()
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
