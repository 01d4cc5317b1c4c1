Imports Newtonsoft.Json.Linq
Imports SelvoNia.Structures

''' <summary>The service's jobs with NorleTra Anywhere and Cloudant behind the licence check: start-up,
''' permission sync, heartbeat and the enable check.</summary>
<Collection("BehindLicence")>
Public Class SiteStartTests
    Private ReadOnly _site As BehindLicence

    Public Sub New(site As BehindLicence)
        _site = site
    End Sub

    ''' <summary>S2: the service logs in to NorleTra Anywhere and goes on only while it approves Cloudant.</summary>
    <Fact>
    Public Sub AnywhereApprovesCloudantWithUseCloudant1()
        _site.NewService()
        _site.LogIn()
        Assert.True(CBool(_site.Invoke("AskIAForCloudant")))
        _site.SetAnywhere("use_cloudant", 0)
        Assert.False(CBool(_site.Invoke("AskIAForCloudant")))
    End Sub

    ''' <summary>S3: the Cloudant URL from Anywhere and the key pair from the station-key service (asked with
    ''' an Anywhere password holding a double quote) are stored in the datastore.</summary>
    <Fact>
    Public Sub CloudantUrlAndKeysAreStoredInTheDatastore()
        _site.NewService()
        _site.SetAnywhere("password", "feeder""pw")
        _site.Datastore.SetSetting("<NorletraAnywhereApiPassword>", "feeder""pw")
        _site.LogIn()
        _site.Invoke("SyncLocalCloudantSettingsFromNorleTraAnywhere")

        Assert.Equal(_site.CloudantUrl, _site.Datastore.GetSetting("<CloudantUrl>"))
        Assert.Equal(BehindLicence.CloudantKey, _site.Datastore.GetSetting("<CloudantApiUser>"))
        Assert.Equal(BehindLicence.CloudantPassword, _site.Datastore.GetSetting("<CloudantApiPassword>"))
        Assert.Equal("Example Academy", CStr(_site.ReadAnywhere()("site_name")))
    End Sub

    ''' <summary>S4: the site's settings reach Anywhere as true/false, with the derived ones, and so does the key pair.</summary>
    <Fact>
    Public Sub SiteSettingsReachAnywhereAsTrueOrFalse()
        _site.NewService("--set ""<APPDisableEvacModule>=1"" --set ""<AnywhereRemoteSignIn>=0"" --set ""<DisablePupilModule>=1"" --set ""<TreatLocationsAsSites>=1""")
        _site.ConnectCloudant()
        _site.Invoke("RefreshSiteSettingsonIA")

        Dim state = _site.ReadAnywhere()
        Dim settings = CType(state("app_settings"), JObject)
        Assert.Equal("true", CStr(settings("disable_evac")))
        Assert.Equal("true", CStr(settings("disable_remote")))
        Assert.Equal("true", CStr(settings("disable_pupils")))
        Assert.Equal("true", CStr(settings("disable_pupil_evac")))
        Assert.Equal("true", CStr(settings("disable_trips")))
        Assert.Equal("true", CStr(settings("enable_loc")))
        Assert.Equal("true", CStr(settings("disable_evac_alert")))
        Assert.Equal("true", CStr(settings("show_sis")))
        Assert.Equal("false", CStr(settings("disable_prebooks")))
        Assert.Equal("false", CStr(settings("has_anywhere_licence")))
        Assert.Equal(BehindLicence.CloudantKey, CStr(state("station_key")("sku")))
        Assert.Equal(BehindLicence.CloudantPassword, CStr(state("station_key")("skp")))
    End Sub

    ''' <summary>S5: sitedetails gets the entity, licence fields and Anywhere's coordinates; locList the locations of recent events.</summary>
    <Fact>
    Public Sub SiteDetailsAndLocationsReachCloudant()
        _site.NewService()
        _site.SetAnywhere("site", New JObject From {{"latitude", 51.501}, {"longitude", -0.142}, {"radius", 150}})
        _site.Datastore.AddDBSEvent(New DBSEvent With {.DBSID = "S-2001", .EventType = "IN", .EventDateTime = Now, .Loc = "Science Block", .Site = Guid.Empty.ToString()})
        _site.Datastore.AddDBSEvent(New DBSEvent With {.DBSID = "S-2002", .EventType = "IN", .EventDateTime = Now, .Loc = "Anywhere App", .Site = Guid.Empty.ToString()})
        GallaLia.ClientFunctions.AddPupilEvents(_site.Datastore.NetworkDetails, New List(Of PupilEvent) From {
            New PupilEvent With {.PupilID = "P-1001", .EventType = "IN", .EventDateTime = Now, .LocID = "Sports Hall"}})
        _site.ConnectCloudant()
        _site.Run("RefreshSiteSettingsOnCloudant")

        Dim site = _site.CloudantGet("sitedetails")
        Assert.Equal("Example Academy", CStr(site("current_entity")))
        Assert.Equal($"evac_{BehindLicence.Eid}", CStr(site("dbname")))
        Assert.Equal(0, CInt(site("evac_licence")))
        Assert.Equal(JTokenType.Null, site("evac_licence_expires").Type)
        Assert.Equal(51.501, CDbl(site("latitude")), 3)
        Assert.Equal(-0.142, CDbl(site("longitude")), 3)
        Assert.Equal(150, CDbl(site("radius")))
        Assert.Equal("0", _site.Datastore.GetSetting("<CloudantForgetDetails>"))
        Dim locations = _site.CloudantGet("locList")
        Assert.Equal("locationList", CStr(locations("type")))
        Assert.Equal({"Science Block", "Sports Hall"}, locations("locs").Select(Function(l) CStr(l)).OrderBy(Function(l) l))
    End Sub

    ''' <summary>S6: each staff member's NorleTraUser fields reach Anywhere's permissions; staff without a user, or gone locally, are deleted there.</summary>
    <Fact>
    Public Sub StaffPermissionsFollowTheDatastore()
        _site.NewService()
        Dim state = _site.ReadAnywhere()
        state("permissions") = New JObject From {
            {"S-2003", New JObject From {{"UserName", "pshah"}}},
            {"S-9001", New JObject From {{"UserName", "left"}}}}
        _site.WriteAnywhere(state)
        _site.ConnectCloudant()
        _site.Invoke("HandleDbsPermissionsChanges")

        Dim permissions = CType(_site.ReadAnywhere()("permissions"), JObject)
        Assert.Equal({"S-2001", "S-2002"}, permissions.Properties().Select(Function(p) p.Name).OrderBy(Function(n) n))
        Assert.Equal("gokafor", CStr(permissions("S-2001")("UserName")))
        Assert.Equal("g.okafor@school.example", CStr(permissions("S-2001")("Email")))
        Assert.Equal("0", CStr(permissions("S-2001")("Suspended")))
        Assert.Null(permissions("S-2001")("Password"))
        Assert.Equal("treyes", CStr(permissions("S-2002")("UserName")))
    End Sub

    ''' <summary>Anywhere's permissions are rewritten only when they differ: "false" there equals "0" here.</summary>
    <Fact>
    Public Sub StaffPermissionsAreRewrittenOnlyWhenTheyDiffer()
        _site.NewService()
        Dim state = _site.ReadAnywhere()
        state("permissions") = New JObject From {
            {"S-2001", New JObject From {{"UserName", "gokafor"}, {"Email", "g.okafor@school.example"}, {"Suspended", "false"}, {"Note", "kept"}}},
            {"S-2002", New JObject From {{"UserName", "treyes"}, {"Email", "old@school.example"}, {"Suspended", "0"}, {"Note", "dropped"}}}}
        _site.WriteAnywhere(state)
        _site.ConnectCloudant()
        _site.Invoke("HandleDbsPermissionsChanges")

        Dim permissions = CType(_site.ReadAnywhere()("permissions"), JObject)
        Assert.Equal("kept", CStr(permissions("S-2001")("Note")))
        Assert.Null(permissions("S-2002")("Note"))
        Assert.Equal("t.reyes@school.example", CStr(permissions("S-2002")("Email")))
    End Sub

    ''' <summary>On a restart the service finds its own locList and sitedetails and updates them in place.</summary>
    <Fact>
    Public Sub SiteDetailsAndLocationsAreUpdatedOnARestart()
        _site.NewService()
        _site.ConnectCloudant()
        _site.Run("RefreshSiteSettingsOnCloudant")
        Dim first = _site.CloudantGet("locList")
        _site.Datastore.AddDBSEvent(New DBSEvent With {.DBSID = "S-2001", .EventType = "IN", .EventDateTime = Now, .Loc = "Library", .Site = Guid.Empty.ToString()})

        Dim datastore = _site.Field("_datastoreClient")
        _site.Service = New CloudantService()
        _site.Field("_datastoreClient") = datastore
        _site.ConnectCloudant()
        _site.Run("RefreshSiteSettingsOnCloudant")

        Dim locations = _site.CloudantGet("locList")
        Assert.NotEqual(CStr(first("_rev")), CStr(locations("_rev")))
        Assert.Equal({"Library"}, locations("locs").Select(Function(l) CStr(l)))
        Assert.Equal("0", _site.Datastore.GetSetting("<CloudantForgetDetails>"))
    End Sub

    ''' <summary>S10: the heartbeat stamps sitedetails with Anywhere's server time, keeping the rest of the document.</summary>
    <Fact>
    Public Sub HeartbeatStampsSiteDetailsWithTheServerTime()
        _site.NewService("--set ""<ODEnableOfficeDay>=1"" --set ""<ODOfficeDayCapacity>=40""")
        _site.ConnectCloudant()
        _site.Run("RefreshSiteSettingsOnCloudant")
        _site.Invoke("Heartbeat")

        Dim site = _site.CloudantGet("sitedetails")
        Dim seen = Date.ParseExact(CStr(site("heartbeat_seen")), "yyyy-MM-ddTHH:mm:ssZ", Globalization.CultureInfo.InvariantCulture)
        Assert.InRange(seen, Date.UtcNow.AddMinutes(-1), Date.UtcNow.AddMinutes(1))
        Assert.Equal(40, CInt(site("SiteCapacity")))
        Assert.Equal("Example Academy", CStr(site("current_entity")))
        Assert.False(CBool(site("RemoteWorking")))
    End Sub
End Class

''' <summary>S11: the enable check that runs for the life of the service.</summary>
<Collection("BehindLicence")>
Public Class EnableCheckTests
    Private ReadOnly _site As BehindLicence

    Public Sub New(site As BehindLicence)
        _site = site
    End Sub

    ''' <summary>Anywhere's answer changes between checks: ContinuousCheck stops change sync, long poll and
    ''' heartbeat, checks again at once, starts them again, then waits its 15 minutes.</summary>
    <Fact>
    Public Sub EnableCheckStopsAndStartsTheJobsWhenAnywhereChangesItsAnswer()
        Dim anywhere = StartJobsWithAnywhereAnswering(0, 1)

        Assert.Equal({"sync poll heartbeat", "", "sync poll heartbeat", "then: sync poll heartbeat, waiting"}, RunContinuousCheck(anywhere))
    End Sub

    ''' <summary>A check that Anywhere fails to answer counts as not approved, and the checking goes on.</summary>
    <Fact>
    Public Sub EnableCheckGoesOnAfterAnywhereFailsToAnswer()
        Dim anywhere = StartJobsWithAnywhereAnswering(Nothing, 1)

        Assert.Equal({"sync poll heartbeat", "", "sync poll heartbeat", "then: sync poll heartbeat, waiting"}, RunContinuousCheck(anywhere))
    End Sub

    ''' <summary>
    ''' Runs Start behind the licence check to its last steps, which start change sync, the long poll
    ''' and the heartbeat timer. The service then reaches Anywhere through
    ''' a client, logged in, that sets Anywhere's answer to the next one given just before each check
    ''' (Nothing: Anywhere is unreachable for that check) and notes which jobs run at that moment.
    ''' </summary>
    Private Function StartJobsWithAnywhereAnswering(ParamArray answers As Integer?()) As AnswerChangingHandler
        Dim service = _site.NewService("--set ""<UseFullEvac>=0""")
        _site.ConnectCloudant()
        _site.LoadSyncSettings()
        ' Off xunit's thread, so that no work the jobs start runs as an operation of the test, which
        ' xunit waits for.
        Task.Run(Sub() StartJobsAsStartDoes(service)).Wait()

        Dim anywhere As New AnswerChangingHandler(_site, Function() JobsRunning(), answers)
        Dim client As New Net.Http.HttpClient(anywhere) With {.BaseAddress = CType(_site.Field("_norletraAnywhereClient"), Net.Http.HttpClient).BaseAddress}
        _site.Invoke("LoginToAnywhere", client)
        _site.Field("_norletraAnywhereClient") = client
        Return anywhere
    End Function

    ''' <summary>Start's last steps: change sync, the long poll and the heartbeat timer, made and started as Start makes them.</summary>
    Private Sub StartJobsAsStartDoes(service As CloudantService)
        BehindLicence.Invoke(_site.NewChangeSync(), "Start")
        _site.NewLongPoll().Start()
        Dim heartbeat As New Timers.Timer(60000) With {.AutoReset = True}
        AddHandler heartbeat.Elapsed, Sub(sender, e) BehindLicence.Invoke(service, "Heartbeat")
        _site.Field("_heartbeatTimer") = heartbeat
        heartbeat.Start()
    End Sub

    ''' <summary>Runs ContinuousCheck as Start does (Task.Run, not awaited) until its third check, after which it waits its 15 minutes;
    ''' the jobs running at each check, then after the third, whether it still waits; then stops the jobs.</summary>
    Private Function RunContinuousCheck(anywhere As AnswerChangingHandler) As List(Of String)
        Dim check = Task.Run(Function() CType(_site.Invoke("ContinuousCheck"), Task))
        BehindLicence.WaitUntil(Function() anywhere.JobsAtEachCheck.Count >= 3 OrElse check.IsCompleted, 10)
        Dim seen = anywhere.JobsAtEachCheck.ToList()
        seen.Add($"then: {JobsRunning()}, {If(check.IsCompleted, "ended " & check.Exception?.InnerException?.Message, "waiting")}")
        _site.StopService()
        Return seen
    End Function

    ''' <summary>Which of the three jobs run now: change sync, a long poll not cancelled, the heartbeat timer.</summary>
    Private Function JobsRunning() As String
        Dim longPoll = _site.Field("_cloudantLongPoll")
        Dim polling = CBool(BehindLicence.FieldOf(longPoll, "_running")) AndAlso Not CType(BehindLicence.FieldOf(longPoll, "_longPollCancellationTokenSource"), Threading.CancellationTokenSource).IsCancellationRequested
        Return String.Join(" ", {
            If(CBool(BehindLicence.FieldOf(_site.Field("_changesSync"), "_running")), "sync", ""),
            If(polling, "poll", ""),
            If(CType(_site.Field("_heartbeatTimer"), Timers.Timer).Enabled, "heartbeat", "")}.Where(Function(j) j <> ""))
    End Function

    Private Class AnswerChangingHandler
        Inherits Net.Http.DelegatingHandler

        Public ReadOnly JobsAtEachCheck As New List(Of String)
        Private ReadOnly _site As BehindLicence
        Private ReadOnly _jobs As Func(Of String)
        Private ReadOnly _answers As Queue(Of Integer?)

        Public Sub New(site As BehindLicence, jobs As Func(Of String), answers As Integer?())
            MyBase.New(New Net.Http.HttpClientHandler())
            _site = site
            _jobs = jobs
            _answers = New Queue(Of Integer?)(answers)
        End Sub

        Protected Overrides Function SendAsync(request As Net.Http.HttpRequestMessage, cancellationToken As Threading.CancellationToken) As Task(Of Net.Http.HttpResponseMessage)
            If request.RequestUri.AbsolutePath.Contains("/appUseCloudant") Then
                JobsAtEachCheck.Add(_jobs())
                If _answers.Count > 0 Then
                    Dim answer = _answers.Dequeue()
                    If Not answer.HasValue Then Throw New Net.Http.HttpRequestException("NorleTra Anywhere is unreachable")
                    _site.SetAnywhere("use_cloudant", answer.Value)
                End If
            End If
            Return MyBase.SendAsync(request, cancellationToken)
        End Function
    End Class
End Class
