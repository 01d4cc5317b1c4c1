' Runs a Windows service that waits until a licence check and a remote enablement check both pass,
' then publishes site settings and a location list to Cloudant and starts background
' synchronisation. Main either drives OnStart and OnStop from a console or hands the service to
' the service control manager. Start performs the startup steps in a fixed order, because each
' step builds shared fields that later steps read: the datastore client, the keys, the Cloudant
' engine, the sync managers, the long poll and the heartbeat timer. ContinuousCheck then starts or
' stops those same workers whenever the enablement answer changes.
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Threading
Imports SelvoNia
Imports SyvoNor
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class CloudantService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Encodes an image in the given format and returns it as Base64 text. A null image, or any
    ''' exception while saving or encoding, yields an empty string, so callers cannot tell a failure
    ''' from an empty result.
    ''' </summary>
    Public Shared Function ImageToBase64(image As Image, format As System.Drawing.Imaging.ImageFormat) As String
        If image Is Nothing Then Return String.Empty

        Dim base64String As String = Nothing
        Try

            ' The image is saved into a memory stream so that the bytes of the chosen format can
            ' be encoded without touching the disk.
            Using ms As New MemoryStream
                image.Save(ms, format)
                base64String = Convert.ToBase64String(ms.ToArray())
            End Using

            Return base64String
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overloads Overrides Sub Dispose(disposing As Boolean)
        ' The Finally block ensures that the base class is disposed even if disposing the
        ' components container throws.
        Try
            If disposing AndAlso (components IsNot Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' The main entry point for the process
    ''' </summary>
    <MTAThread>
    Shared Sub Main(args As String())
        Dim ServicesToRun As System.ServiceProcess.ServiceBase()
        Dim service1 = New CloudantService
        ' When the process is run from a console, OnStart is called directly, the process waits
        ' for a line of input, and then OnStop is called. This allows the service to be run
        ' without installing it.
        If Environment.UserInteractive Then
            service1.OnStart(args)
            Console.WriteLine("Press any key to exit...")
            Console.ReadLine()
            service1.OnStop()
        Else
            ' More than one NT Service may run within the same process. To add
            ' another service to this process, change the following line to
            ' create a second service object. For example,
            '
            '   ServicesToRun = New ServiceBase () {New Service1, New MySecondUserService}
            '
            ServicesToRun = New System.ServiceProcess.ServiceBase() {service1}
            ' ServiceBase.Run blocks and dispatches start and stop requests from the service
            ' control manager to the listed services.
            System.ServiceProcess.ServiceBase.Run(ServicesToRun)
        End If
    End Sub

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = EventLogName
    End Sub

    ''' <summary>
    ''' Performs the whole startup sequence. Any exception in it logs a message and ends the process
    ''' with exit code 1, so a partial startup never keeps running.
    ''' </summary>
    Private Async Function Start() As Task
        Try
            ' If the marker file exists, startup waits in 100 ms steps until a debugger attaches,
            ' so the code that follows can be stepped through from its start.
            If File.Exists("C:\program files\NorleTra\V4\Cloudant.debug") Then
                While Not Debugger.IsAttached
                    Thread.Sleep(100)
                End While
            End If

            ' Between 02:00 and 05:00, startup waits a random 1 to 899 seconds (Random.Next
            ' excludes its upper bound). For example, a draw of 450 gives Task.Delay(450000),
            ' which is 7.5 minutes. This spreads out startups that happen in that window.
            If Now > Today.AddHours(2) AndAlso Now < Today.AddHours(5) Then
                Dim delaySeconds As Integer = New Random().Next(1, 900)
                CloudantEngine.WriteLog(String.Format("Delaying start up for: {0} seconds", delaySeconds))
                Await Task.Delay(delaySeconds * 1000)
                CloudantEngine.WriteLog("Startup delayed, proceeding.")
            End If

            ' These process-wide settings must be in place before any HTTP client below makes a
            ' request. The SecurityProtocol flags are combined so that TLS 1.0, 1.1 and 1.2 can
            ' all be negotiated.
            ServicePointManager.DefaultConnectionLimit = 10
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

            _eventLog.Source = EventLogName
            CreateLastSyncTimes()
            _datastoreClient = CreateDatastoreClient()

            ' Without a licence, startup warns once and then checks again every 3600000 ms (one
            ' hour), looping indefinitely. None of the later steps run until a check passes.
            Dim hasLicence As Boolean = CheckAnywhereLicence(GetLicenseFromDB("NorleTra Anywhere"))
            If Not hasLicence Then
                _eventLog.WriteEntry("NorletraAnywhereApp service delayed start: No NorletraAnywhere Licence found, please contact Norletra Support", EventLogEntryType.Warning)
            End If
            While Not hasLicence
                Await Task.Delay(3600000)
                hasLicence = CheckAnywhereLicence(GetLicenseFromDB("NorleTra Anywhere"))
            End While

            CreateAnywhereClients()
            LoginToAnywhere(_norletraAnywhereClient)

            ' AskIAForCloudant is polled every 900000 ms (15 minutes) until it returns true. A
            ' warning is written before each wait.
            Dim cloudantEnabled As Boolean = AskIAForCloudant()
            While Not cloudantEnabled
                _eventLog.WriteEntry("NorleTra Anywhere has disabled NorleTraEvacFeederService. Asking again in 15 minutes.", EventLogEntryType.Warning)
                Await Task.Delay(900000)
                cloudantEnabled = AskIAForCloudant()
            End While

            SyncLocalCloudantSettingsFromNorleTraAnywhere()

            ' Both keys must be non-blank. If either one is blank, the <CloudantForgetDetails>
            ' flag is set to "1" before the restart delay is awaited.
            If String.IsNullOrWhiteSpace(_keys(0)) OrElse String.IsNullOrWhiteSpace(_keys(1)) Then
                _datastoreClient.SetSetting("<CloudantForgetDetails>", "1")
                Await HelperFunctions.DelayServiceRestart(_eventLog, "Incorrect credentials")
            End If

            _datastoreClient.GetSetting("<RemoteWorker>")
            Dim remoteWorkerGpsCoordinates As String = _datastoreClient.GetSetting("<RemoteWorkerGPSCoordinates>")

            Dim osVersion As String = GetOSVersion()
            ' The matches are substring checks. "Windows 8" also matches 8.1, and "2012" matches
            ' any version string that contains it. Any other OS keeps the value that _cloudantUrl
            ' already held.
            If osVersion.Contains("Windows 7") Then
                EventLog.WriteEntry("Detected Windows 7 OS. Using NorleTra Proxy Base Url")
                CloudantEngine.WriteLog("Detected Windows 7 OS. Using NorleTra Proxy Base Url")
                _cloudantUrl = TSL1_CLOUDANT_URL
            ElseIf osVersion.Contains("Windows 8") Then
                EventLog.WriteEntry("Detected Windows 8 OS. Using NorleTra Proxy Base Url")
                CloudantEngine.WriteLog("Detected Windows 8 OS. Using NorleTra Proxy Base Url")
                _cloudantUrl = TSL1_CLOUDANT_URL
            ElseIf osVersion.Contains("2012") Then
                EventLog.WriteEntry("Detected Windows Server 2012 OS. Using NorleTra Proxy Base Url")
                CloudantEngine.WriteLog("Detected Windows Server 2012 OS. Using NorleTra Proxy Base Url")
                _cloudantUrl = TSL1_CLOUDANT_URL
            End If

            ' The engine has to be built after the URL choice above and before the refresh calls
            ' below, because RefreshSiteSettingsOnCloudant reads _cloudantEngine.
            _cloudantEngine = New CloudantEngine(_cloudantUrl, _entityId, _keys(0), _keys(1), NorletraAnywhereSettings.MyProxy)

            RefreshSiteSettingsonIA()
            Await RefreshSiteSettingsOnCloudant()

            Dim localPermissions = GetLocalNorletraUserPermissions(Nothing)
            Dim anywherePermissions = GetAnywhereStaffPermissions("")
            UpdateAnywherePermissions(localPermissions, anywherePermissions)

            Dim sixthFormYearGroups As String = _datastoreClient.GetSetting("<SixthFormYearGroups>")
            ' The setting is split on "|". For example, "12|13" adds "12" and "13". An empty
            ' setting adds a single empty string.
            _sixthFormYearGroups.UnionWith(sixthFormYearGroups.Split("|"c))

            _datastoreClient.GetSetting("<PupilEvacAutoAccount>")
            _autoAccount = _datastoreClient.GetSetting("<PupilEvacAutoAccount>") = "1"
            _autoAccountAbsenceMarks = _datastoreClient.GetSetting("<PupilEvacAutoAccountMarks>")
            _currentTableUpdates = _datastoreClient.GetTableUpdates()

            Dim misUsed As String = _datastoreClient.GetSetting("<MISUsed>")
            _fullEvacEnabled = _datastoreClient.GetSetting("<UseFullEvac>") = "1"

            ' A register SyncManager is created only for SIMS when full evacuation is enabled. In
            ' every other case _registerSync stays Nothing, which is why it is started with ?.
            ' below.
            If misUsed = "SIMS" AndAlso _fullEvacEnabled Then
                Dim simsConnectUrl As String = _datastoreClient.GetSetting("<SIMSConnectURL>")
                Dim simsConnectKey As String = _datastoreClient.GetSetting("<SIMSConnectKey>")
                _simsFunctions = New SimsFunctions(simsConnectUrl, simsConnectKey)
                _registerSync = New SyncManager(_datastoreClient, AddressOf RefreshRegister, REGISTER_INTERVAL, AddressOf CloudantEngine.WriteLog)
            End If

            If misUsed = "NorleTra Cloud" Then
                _usingCloudMis = True
            End If

            ' If loading scan codes or events fails, the error is logged and startup continues,
            ' leaving the field at its previous value.
            Try
                _localScancodes = _datastoreClient.GetAllScanCodes()
            Catch ex As Exception
                _datastoreClient.DBLog(String.Format("AACloudant Failed to get scancodes: {0}", ex))
            End Try

            Try
                _localEvents = _datastoreClient.GetTodaysEvents()
            Catch ex As Exception
                _datastoreClient.DBLog(String.Format("AACloudant Failed to get events: {0}", ex))
            End Try

            _localClubs = _datastoreClient.GetClubs()

            ' The change sync runs CheckLocalDBChanges every CHANGES_INTERVAL. The long poll, the
            ' heartbeat timer and ContinuousCheck are started only after the local caches above
            ' have been loaded.
            _changesSync = New SyncManager(_datastoreClient, AddressOf CheckLocalDBChanges, CHANGES_INTERVAL, AddressOf CloudantEngine.WriteLog)
            _changesSync.Start()
            _registerSync?.Start()

            _cloudantLongPoll = New LongPoll(_cloudantUrl, _keys(0), _keys(1), CStr(_entityId), _datastoreClient, _cloudantEngine, _eventLog, NorletraAnywhereSettings.MyProxy)
            _cloudantLongPoll.RemoteWorkerGPSCoordinates = remoteWorkerGpsCoordinates
            _cloudantLongPoll.IAClient = _norletraAnywhereClient
            _cloudantLongPoll.Start()

            ' AutoReset makes Heartbeat fire repeatedly every HEARTBEAT_INTERVAL instead of only
            ' once.
            _heartbeatTimer = New System.Timers.Timer(HEARTBEAT_INTERVAL)
            _heartbeatTimer.AutoReset = True
            AddHandler _heartbeatTimer.Elapsed, AddressOf Heartbeat
            _heartbeatTimer.Enabled = True
            _heartbeatTimer.Start()

            ' ContinuousCheck is started without being awaited, so Start can finish while that
            ' loop runs for the life of the process.
            Task.Run(Function() ContinuousCheck())

            _eventLog.WriteEntry("AACloudant OnStart Completed")
        Catch ex As Exception
            ' A failure while writing the log entry is swallowed, so that Environment.Exit(1) is
            ' still reached.
            Try
                _eventLog.WriteEntry(String.Format("Failed to start service, error: {0}", ex.Message), EventLogEntryType.Error)
            Catch logEx As Exception
            End Try
            Environment.Exit(1)
        End Try
    End Function

    ''' <summary>
    ''' Polls AskIAForCloudant and starts or stops the change sync, the long poll and the heartbeat
    ''' timer only when the answer changes. lastState begins as True because Start reaches this loop
    ''' only after enablement succeeded. After a change, the loop asks again at once without a
    ''' delay. When the answer stays the same, it waits 15 minutes before asking again.
    ''' </summary>
    Private Async Function ContinuousCheck() As Task
        Dim lastState As Boolean = True
        While True
            Dim cloudantEnabled As Boolean = AskIAForCloudant()
            If cloudantEnabled = lastState Then
                Await Task.Delay(900000)
            Else
                lastState = cloudantEnabled
                If cloudantEnabled Then
                    _changesSync.Start()
                    _cloudantLongPoll.Start()
                    ' The heartbeat timer's Enabled flag is checked before calling Start or Stop,
                    ' so the timer is not toggled again when it is already in the wanted state.
                    If Not _heartbeatTimer.Enabled Then
                        _heartbeatTimer.Start()
                    End If
                Else
                    _changesSync.Stop()
                    _cloudantLongPoll.Stop()
                    If _heartbeatTimer.Enabled Then
                        _heartbeatTimer.Stop()
                    End If
                End If
            End If
        End While
    End Function

    ''' <summary>
    ''' Rebuilds the sitedetails document and writes it back with stamped local values, then does
    ''' the same for the locList document. This runs only when &lt;CustomerName&gt; is set. An empty
    ''' sitedetails response ends the process.
    ''' </summary>
    Private Async Function RefreshSiteSettingsOnCloudant() As Task
        Dim latitude As Single
        Dim longitude As Single
        Dim radius As Single

        ' If the coordinate request or JSON parsing fails, or if property "0" is missing,
        ' latitude, longitude and radius all stay at 0, and those zeros are written to
        ' sitedetails.
        Try
            Dim coordinates As JObject = JObject.Parse(IAGet("getCoordinates", "?rt=json", ""))
            If coordinates("0") IsNot Nothing Then
                latitude = coordinates("0").First.Value(Of Single)("latitude")
                longitude = coordinates("0").First.Value(Of Single)("longitude")
                radius = coordinates("0").First.Value(Of Single)("radius")
            End If
        Catch
        End Try

        Dim customerName As String = _datastoreClient.GetSetting("<CustomerName>")
        If Not String.IsNullOrEmpty(customerName) Then
            Dim siteDetails As String = _cloudantEngine.HttpGet("sitedetails")
            ' An empty response sets <CloudantForgetDetails> to "1" and exits with code 2. If the
            ' flag was already "1", the restart delay is awaited first. A successful read resets
            ' the flag to "0".
            If String.IsNullOrEmpty(siteDetails) Then
                If _datastoreClient.GetSetting("<CloudantForgetDetails>") = "1" Then
                    Await HelperFunctions.DelayServiceRestart(_eventLog, "SiteDetails was null. <CloudantForgetDetails> was already 1")
                End If
                _datastoreClient.SetSetting("<CloudantForgetDetails>", "1")
                EventLog.WriteEntry("SiteDetails was null. <CloudantForgetDetails> set to 1 and exiting service.", EventLogEntryType.Warning)
                Environment.Exit(2)
            End If

            _datastoreClient.SetSetting("<CloudantForgetDetails>", "0")

            Dim siteDetailsJson As JObject = JObject.Parse(siteDetails)
            Dim remoteWorker As String = _datastoreClient.GetSetting("<RemoteWorker>")
            Dim remoteWorkerGpsCoordinates As String = _datastoreClient.GetSetting("<RemoteWorkerGPSCoordinates>")

            ' The local setting takes precedence over the remote one. An empty local value is
            ' first filled from the remote RemoteWorking value, then the local value is written
            ' back into the JSON. For example, a local "0" becomes false in the document even if
            ' Cloudant held true.
            If String.IsNullOrEmpty(remoteWorker) And Not String.IsNullOrEmpty(CStr(siteDetailsJson("RemoteWorking"))) Then
                _datastoreClient.SetSetting("<RemoteWorker>", CStr(BoolToInt(siteDetailsJson("RemoteWorking"))))
                remoteWorker = CStr(BoolToInt(siteDetailsJson("RemoteWorking")))
            End If
            If Not String.IsNullOrEmpty(remoteWorker) Then
                siteDetailsJson("RemoteWorking") = CBool(remoteWorker)
            End If

            If String.IsNullOrEmpty(remoteWorkerGpsCoordinates) And Not String.IsNullOrEmpty(CStr(siteDetailsJson("RemoteWorkerGPSCoordinates"))) Then
                _datastoreClient.SetSetting("<RemoteWorkerGPSCoordinates>", CStr(BoolToInt(siteDetailsJson("RemoteWorkerGPSCoordinates"))))
            End If
            If Not String.IsNullOrEmpty(remoteWorkerGpsCoordinates) Then
                siteDetailsJson("RemoteWorkerGPSCoordinates") = CBool(remoteWorkerGpsCoordinates)
            End If

            ' These fields are stamped on every refresh, so the document always carries the
            ' current entity id, the time and the licence state.
            siteDetailsJson("current_entity") = customerName
            siteDetailsJson("dbname") = String.Format("evac_{0}", _entityId)
            siteDetailsJson("changed_source") = String.Format("base_{0}", _entityId)
            siteDetailsJson("updated_time") = CloudantHelper.ConvertDateTimeToString(Now, True)
            siteDetailsJson("radius") = radius
            siteDetailsJson("latitude") = latitude
            siteDetailsJson("longitude") = longitude
            siteDetailsJson("evac_licence") = If(_hasAnywhereLicence, 1, 0)
            siteDetailsJson("evac_licence_expires") = _anywhereLicenceExpires

            siteDetails = siteDetailsJson.ToString()
            _cloudantEngine.HttpPut("sitedetails", siteDetails)

            ' A failed GET leaves locationList empty. JObject.Parse of an empty string then
            ' throws, which sends control to the Catch block below.
            Dim locationList As String = String.Empty
            Try
                locationList = _cloudantEngine.HttpGet("locList")
            Catch
            End Try

            Try
                Dim locationListJson As JObject = JObject.Parse(locationList)
                locationListJson("type") = "locationList"
                locationListJson("dbname") = String.Format("evac_{0}", _entityId)
                locationListJson("changed_source") = String.Format("base_{0}", _entityId)
                locationListJson("updated_time") = CloudantHelper.ConvertDateTimeToString(Now, True)
                locationListJson("locs") = JArray.FromObject(GetLocationList())
                locationList = locationListJson.ToString()
                _cloudantEngine.HttpPut("locList", locationList)
            Catch
                ' If the existing list cannot be parsed or its PUT fails, a fresh document with
                ' _id "locList" is built and written with the same stamped fields and the current
                ' locations.
                Dim newLocationList As New JObject()
                newLocationList("_id") = "locList"
                newLocationList("type") = "locationList"
                newLocationList("dbname") = String.Format("evac_{0}", _entityId)
                newLocationList("changed_source") = String.Format("base_{0}", _entityId)
                newLocationList("updated_time") = CloudantHelper.ConvertDateTimeToString(Now, True)
                newLocationList("locs") = JArray.FromObject(GetLocationList())
                locationList = newLocationList.ToString()
                _cloudantEngine.HttpPut("locList", locationList)
            End Try
        End If
    End Function

End Class
