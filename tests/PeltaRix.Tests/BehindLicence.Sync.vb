Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports GallaLia
Imports Newtonsoft.Json.Linq
Imports SelvoNia.Structures

' Setup for the tests of change sync, register sync and the change feed.
Partial Public Class BehindLicence

    ''' <summary>
    ''' Start's steps after the site settings that the sync jobs read: sixth-form years, auto-account,
    ''' table update times, MIS (SIMS connection or cloud MIS), scan codes, events and clubs. The
    ''' tests then run the passes that Start's SyncManagers would run.
    ''' </summary>
    Public Sub LoadSyncSettings()
        Dim datastore = CType(Field("_datastoreClient"), DatastoreClient)
        CType(Field("_sixthFormYearGroups"), HashSet(Of String)).UnionWith(datastore.GetSetting("<SixthFormYearGroups>").Split("|"c))
        Field("_autoAccount") = datastore.GetSetting("<PupilEvacAutoAccount>") = "1"
        Field("_autoAccountAbsenceMarks") = datastore.GetSetting("<PupilEvacAutoAccountMarks>")
        Field("_currentTableUpdates") = datastore.GetTableUpdates()
        Dim misUsed = datastore.GetSetting("<MISUsed>")
        Field("_fullEvacEnabled") = datastore.GetSetting("<UseFullEvac>") = "1"
        If misUsed = "SIMS" AndAlso CBool(Field("_fullEvacEnabled")) Then
            Field("_simsFunctions") = New SimsFunctions(datastore.GetSetting("<SIMSConnectURL>"), datastore.GetSetting("<SIMSConnectKey>"))
        End If
        Field("_usingCloudMis") = misUsed = "NorleTra Cloud"
        Field("_localScancodes") = datastore.GetAllScanCodes()
        Field("_localEvents") = datastore.GetTodaysEvents()
        Field("_localClubs") = datastore.GetClubs()
    End Sub

    ''' <summary>Change sync's SyncManager, made as Start makes it and not yet started; afterPass, if given, runs after each pass.</summary>
    Public Function NewChangeSync(Optional afterPass As Action = Nothing) As Object
        Dim interval = CInt(GetType(CloudantService).GetField("CHANGES_INTERVAL", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
        Dim checkChanges = CType([Delegate].CreateDelegate(GetType(Action), Service, GetType(CloudantService).GetMethod("CheckLocalDBChanges", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)), Action)
        Dim pass As Action = Sub()
                                 checkChanges()
                                 afterPass?.Invoke()
                             End Sub
        Field("_changesSync") = Activator.CreateInstance(GetType(CloudantService).Assembly.GetType("PeltaRix.SyncManager"), CType(Field("_datastoreClient"), DatastoreClient), pass, interval, New Action(Of String)(AddressOf CloudantEngine.WriteLog))
        Return Field("_changesSync")
    End Function

    ''' <summary>The change feed's LongPoll, made as Start makes it and not yet started.</summary>
    Public Function NewLongPoll() As LongPoll
        Dim keys = CType(Field("_keys"), String())
        Dim poll As New LongPoll(CStr(Field("_cloudantUrl")), keys(0), keys(1), CStr(Field("_entityId")), CType(Field("_datastoreClient"), DatastoreClient), CType(Field("_cloudantEngine"), CloudantEngine), CType(Field("_eventLog"), EventLog), Field("NorletraAnywhereSettings").MyProxy)
        poll.RemoteWorkerGPSCoordinates = Datastore.GetSetting("<RemoteWorkerGPSCoordinates>")
        poll.IAClient = CType(Field("_norletraAnywhereClient"), Net.Http.HttpClient)
        Field("_cloudantLongPoll") = poll
        Return poll
    End Function

    ''' <summary>The SIMS Connect stand-in with its seed on a free port, set as the site's SIMS connection.</summary>
    Public Function StartSims() As SIMSConnectStandIn.Connector
        Dim port = FreePort()
        Dim sims As New SIMSConnectStandIn.Connector(Path.Combine(StandInProcess.Root, "stubs", "SIMSConnect", "seed.xml"), "shared key")
        sims.Start(port)
        Datastore.SetSetting("<SIMSConnectURL>", $"http://127.0.0.1:{port}/")
        Datastore.SetSetting("<SIMSConnectKey>", "shared key")
        Return sims
    End Function

    ''' <summary>Stores a pupil record in the datastore; a mark given is taken now.</summary>
    Public Sub AddPupil(id As String, personId As String, firstName As String, year As String, baseGroup As String, Optional amMark As String = "")
        ClientFunctions.AddPupilRecord(Datastore.NetworkDetails, New PupilRecord With {
            .PupilID = id, .PersonID = personId, .FirstName = firstName, .Surname = "Test", .Form = baseGroup, .Year = year,
            .BaseGroupID = baseGroup, .RecordEnabled = True, .AMMark = amMark, .AMMarkDateTime = If(amMark = "", Nothing, CType(Now, Date?)),
            .PMMark = "", .LastActivity = "", .LastActivityDate = Today.AddDays(-1), .LastActivityLocation = ""})
    End Sub

    ''' <summary>Signs a pupil in or out now, optionally with a club or a tracked group (trip).</summary>
    Public Sub AddPupilEvent(pupilId As String, eventType As String, Optional clubId As String = Nothing, Optional tripId As String = Nothing)
        ClientFunctions.AddPupilEvents(Datastore.NetworkDetails, New List(Of PupilEvent) From {
            New PupilEvent With {.PupilID = pupilId, .EventDateTime = Now, .EventType = eventType, .LocID = "Main Reception", .ClubID = clubId, .GroupTrackingID = tripId}})
    End Sub

    ''' <summary>Writes documents to the site's Cloudant database in one _bulk_docs; the reply rows.</summary>
    Public Function CloudantWrite(ParamArray docs As JObject()) As JArray
        Using client As New HttpClient()
            client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes($"{CloudantKey}:{CloudantPassword}")))
            Dim body As New StringContent(New JObject From {{"docs", New JArray(docs)}}.ToString(), Encoding.UTF8, "application/json")
            Using response = client.PostAsync($"{CloudantUrl}/evac_{Eid}/_bulk_docs", body).GetAwaiter().GetResult()
                response.EnsureSuccessStatusCode()
                Return JArray.Parse(response.Content.ReadAsStringAsync().GetAwaiter().GetResult())
            End Using
        End Using
    End Function

    ''' <summary>The sequence of the site database's latest change.</summary>
    Public Function CloudantSeq() As String
        Return CStr(CloudantGet("")("update_seq"))
    End Function

    ''' <summary>Waits up to the timeout for the condition; whether it came true.</summary>
    Public Shared Function WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 20) As Boolean
        Dim deadline = Now.AddSeconds(seconds)
        While Not condition()
            If Now > deadline Then Return False
            Threading.Thread.Sleep(250)
        End While
        Return True
    End Function
End Class
