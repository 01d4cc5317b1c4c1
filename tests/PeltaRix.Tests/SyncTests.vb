Imports GallaLia
Imports Newtonsoft.Json.Linq
Imports SelvoNia.Structures

<Collection("BehindLicence")>
Public Class SyncTests
    Private Const NoSite As String = "00000000-0000-0000-0000-000000000000"
    ''' <summary>Datastore settings (beside the seed's full evacuation with SIMS) that auto-account pupils with the absence mark "M".</summary>
    Private Const AutoAccountForM As String = "--set ""<PupilEvacAutoAccount>=1"" --set ""<PupilEvacAutoAccountMarks>=M"""
    Private ReadOnly Site As BehindLicence

    Public Sub New(site As BehindLicence)
        Me.Site = site
    End Sub

    ''' <summary>
    ''' S7: one pass of CheckLocalDBChanges (cloud MIS, auto-account for the absence mark "M") puts
    ''' every table's changes into Cloudant as the service's document classes describe them, with the
    ''' trips 10 s later; a second pass with nothing changed writes nothing.
    ''' </summary>
    <Fact>
    Public Sub ChangeSyncWritesEachTablesDocumentsOnce()
        Site.NewService(AutoAccountForM & " --set ""<MISUsed>=NorleTra Cloud""")
        Dim ni = Site.Datastore.NetworkDetails
        ' Pupils: a late arrival present in the AM register, an absent pupil, two on a trip, two at a club.
        Site.AddPupil("P-1001", "5001", "Amelia", "Year 7", "G-7A", "/")
        Site.AddPupil("P-1004", "5004", "Noah", "Year 8", "G-8B", "M")
        Site.AddPupil("P-1005", "5005", "Leo", "Year 7", "G-7A")
        Site.AddPupil("P-1006", "5006", "Ruby", "Year 9", "G-9C")
        Site.AddPupil("P-1007", "5007", "Maya", "Year 8", "G-8B")
        ClientFunctions.AddGroupTrackingActivity(ni, New GroupTrackingActivity With {.ActivityID = "GT-1", .ActivityName = "Museum Trip", .GroupID = "PG-1",
            .DestinationID = "D-1", .StaffMembers = New List(Of String) From {"Grace Okafor"}, .StartDateTime = Now})
        Site.AddPupilEvent("P-1001", "IN")
        Site.AddPupilEvent("P-1002", "OUT", tripId:="GT-1")
        Site.AddPupilEvent("P-1006", "OUT", tripId:="GT-1")
        Site.AddPupilEvent("P-1005", "IN", clubId:="C-1")
        Site.AddPupilEvent("P-1007", "OUT", clubId:="C-1")
        ' Staff: two sign-in events today; the disabled S-2003 still has documents in Cloudant.
        Site.Datastore.AddDBSEvent(New DBSEvent With {.DBSID = "S-2001", .EventDateTime = Now, .EventType = "IN", .Site = NoSite, .Loc = "Staff Entrance", .Reason = ""})
        Site.Datastore.AddDBSEvent(New DBSEvent With {.DBSID = "S-2002", .EventDateTime = Now, .EventType = "OUT", .Site = NoSite, .Loc = "Staff Entrance", .Reason = ""})
        Site.CloudantWrite(New JObject From {{"_id", "S-2003"}, {"type", "personnel"}}, New JObject From {{"_id", "SIP_S-2003"}, {"type", "signedInPersonnel"}})
        ' Visitors (V-3001 with a photo, V-3002 without) and today's visitor activity.
        For Each visitor In {"V-3002|Dana Kerr", "V-3003|Kim Ode"}
            Dim id = visitor.Split("|"c)(0)
            ClientFunctions.SignInVisitor(ni, New ExtendedVisitorDetails With {.BasicDetails = New BasicVisitorDetails With {
                .VisitorID = id, .BarcodeID = id, .VisitorName = visitor.Split("|"c)(1), .Visiting = "Tom Reyes", .LastLocation = "Main Reception"}})
        Next
        ' Prebooked visitors (PB-4001 from the seed) and their activity.
        Site.Datastore.AddPrebooked(New BasicPreBookedDetails With {.PreBookedID = "PB-4002", .FirstName = "Omar", .Surname = "Diaz", .Company = "Exam Board",
            .DBSID = "S-2002", .Visiting = "Tom Reyes", .DateOfInvitation = Now, .Expected = Today.AddHours(14), .SiteID = NoSite})
        ClientFunctions.AddPrebookedAction(ni, New VisitorActivity With {.PreBookedID = "PB-4001", .Action = "IN", .ActionDateTime = Now, .Location = "Main Reception"})
        ClientFunctions.AddPrebookedAction(ni, New VisitorActivity With {.PreBookedID = "PB-4002", .Action = "IN", .ActionDateTime = Now, .Location = "Science Block"})
        ' A pass stores its start less one second as each table's sync time: let that be after these writes.
        Threading.Thread.Sleep(1100)
        Site.ConnectCloudant()
        Site.LoadSyncSettings()

        Site.Invoke("CheckLocalDBChanges")
        Dim firstPassSeq = Site.CloudantSeq()
        Site.Invoke("CheckLocalDBChanges")
        Dim secondPassEnd = Now
        Assert.True(BehindLicence.WaitUntil(Function() Site.CloudantGet("TRIP_GT-1") IsNot Nothing), "the trip was not pushed")

        Dim amelia = Site.CloudantGet("P-1001"), noah = Site.CloudantGet("P-1004"), oliver = Site.CloudantGet("P-1002")
        Assert.Equal({"pupil", "IN", "/", "False", "True", "evac_3719", "base_3719"}, {amelia("type"), amelia("norletra_action"), amelia("mis_am_mark"), amelia("auto_account"), amelia("late_arrival"), amelia("dbname"), amelia("changed_source")}.Select(Function(v) CStr(v)))
        Assert.Equal({"OUT", "M", "True", "True"}, {noah("norletra_action"), noah("mis_am_mark"), noah("auto_account"), noah("counted")}.Select(Function(v) CStr(v)))
        Assert.Equal({"OUT", "Museum Trip", "True"}, {oliver("norletra_action"), oliver("trip"), oliver("sixth_form")}.Select(Function(v) CStr(v)))
        Assert.Null(Site.CloudantGet("P-1003"))

        For Each club In {"P-1005|IN", "P-1007|OUT"}
            Dim doc = Site.CloudantGet("CLUB_" & club.Split("|"c)(0))
            Assert.Equal({"club", "C-1", "Breakfast Club", club.Split("|"c)(1)}, {doc("type"), doc("club_id"), doc("club_name"), doc("norletra_action")}.Select(Function(v) CStr(v)))
        Next

        For Each person In {"S-2001|IN", "S-2002|OUT"}
            Dim id = person.Split("|"c)(0), action = person.Split("|"c)(1)
            Dim staff = Site.CloudantGet(id), signedIn = Site.CloudantGet("SIP_" & id)
            Assert.Equal({"personnel", action, "Staff Entrance", "signedInPersonnel", action, "True"},
                         {staff("type"), staff("norletra_action"), staff("loc"), signedIn("type"), signedIn("norletra_action"), signedIn("console_success")}.Select(Function(v) CStr(v)))
        Next
        Assert.Equal({"04A1B2C3", "04A1B2C4"}, Site.CloudantGet("S-2001")("norletra_scancode").Select(Function(v) CStr(v)))
        Assert.Null(Site.CloudantGet("S-2003"))
        Assert.Null(Site.CloudantGet("SIP_S-2003"))

        Dim sam = Site.CloudantGet("V-3001?attachments=true"), kim = Site.CloudantGet("V-3003")
        Assert.Equal({"visitor", "Sam Lowe", "Lift Services Ltd", "V0000001", "image/png"}, {sam("type"), sam("full_name"), sam("company"), sam("norletra_scancode")(0), sam("_attachments")("profilepng")("content_type")}.Select(Function(v) CStr(v)))
        Assert.Equal(240, CloudantService.Base64ToImage(CStr(sam("_attachments")("profilepng")("data"))).Width)
        Assert.Equal(150, CloudantService.Base64ToImage(CStr(sam("profilepic"))).Width)
        Assert.Equal("", CStr(Site.CloudantGet("V-3002")("profilepic")))
        ' Visitors signed in today are written by the visitor push, then again by the activity push.
        Assert.Equal({"IN", "Main Reception", "2"}, {kim("norletra_action"), kim("loc"), CStr(kim("_rev")).Split("-"c)(0)}.Select(Function(v) CStr(v)))
        Assert.StartsWith("2-", CStr(Site.CloudantGet("V-3002")("_rev")))

        For Each prebook In {"PB-4001|Lena Frost|Main Reception", "PB-4002|Omar Diaz|Science Block"}
            Dim doc = Site.CloudantGet(prebook.Split("|"c)(0))
            Assert.Equal({"prebookedVisitor", prebook.Split("|"c)(1), "IN", prebook.Split("|"c)(2)}, {doc("type"), doc("full_name"), doc("norletra_action"), doc("loc")}.Select(Function(v) CStr(v)))
        Next

        Dim trip = Site.CloudantGet("TRIP_GT-1")
        Assert.Equal({"trip", "Museum Trip", "Science Museum", "Grace Okafor", "OUT"}, {trip("type"), trip("trip_name"), trip("destination"), trip("staff_member")(0), trip("norletra_action")}.Select(Function(v) CStr(v)))
        Assert.Equal({"P-1002", "P-1006"}, trip("pupil_details").Select(Function(p) CStr(p("pupil_id"))).OrderBy(Function(p) p))

        ' After the first pass only its delayed trip push wrote, however long the second pass's would take.
        Threading.Thread.Sleep(Math.Max(0, CInt((secondPassEnd.AddSeconds(11) - Now).TotalMilliseconds)))
        Assert.Equal({"TRIP_GT-1"}, Site.CloudantGet($"_changes?since={firstPassSeq}")("results").Select(Function(r) CStr(r("id"))))
    End Sub

    ''' <summary>
    ''' S8: RefreshRegister reads the attendance of SIMS groups 7 and 8 (one mark with an empty Minute)
    ''' for the datastore's pupils, and the next pupil pass carries the marks, and the auto-account the
    ''' absence mark "M" gives, into the pupils' Cloudant documents, which the pass before had written
    ''' without marks. A pupil who signs out between a pass's pupil push and its club push is in the
    ''' next pupil push.
    ''' </summary>
    <Fact>
    Public Sub RegisterSyncCarriesSimsMarksIntoPupilDocuments()
        Site.NewService(AutoAccountForM)
        Using sims = Site.StartSims()
            Site.AddPupil("P-7101", "101", "Amy", "Year 7", "7")
            Site.AddPupil("P-7102", "102", "Ben", "Year 7", "7")
            Site.AddPupil("P-8202", "202", "Eve", "Year 8", "8")
            Site.ConnectCloudant()
            Site.LoadSyncSettings()
            Dim pupilSyncTime = CType(Site.Field("_lastSyncTimes"), Dictionary(Of String, Date))("PupilEvent")
            Site.Invoke("PushPupilChanges", pupilSyncTime)
            Assert.Equal("-", CStr(Site.CloudantGet("P-7101")("mis_am_mark")))

            Site.Invoke("RefreshRegister")
            Dim register = CType(Site.Field("_attendanceRegister"), List(Of FormAttendance))
            Assert.Equal({"101 P-7101 AM /", "102 P-7102 AM L", "201  AM /", "202 P-8202 AM M"}, register.Select(Function(a) $"{a.MISID} {a.PupilID} {a.Session} {a.Mark}").OrderBy(Function(a) a))
            Site.Invoke("PushPupilChanges", pupilSyncTime)
        End Using

        Dim amy = Site.CloudantGet("P-7101"), ben = Site.CloudantGet("P-7102"), eve = Site.CloudantGet("P-8202")
        Assert.Equal({"/", "False", "L", "False", "M", "True", "OUT", "True"},
                     {amy("mis_am_mark"), amy("auto_account"), ben("mis_am_mark"), ben("auto_account"), eve("mis_am_mark"), eve("auto_account"), eve("norletra_action"), eve("counted")}.Select(Function(v) CStr(v)))
        Assert.StartsWith(Date.UtcNow.ToString("yyyy-MM-dd"), CStr(amy("mis_am_mark_time")))

        Site.AddPupilEvent("P-7101", "OUT")
        Site.Invoke("PushClubChanges", Today)
        Site.Invoke("PushPupilChanges", Today)
        Assert.Equal("OUT", CStr(Site.CloudantGet("P-7101")("norletra_action")))
    End Sub

    ''' <summary>
    ''' S9: the change feed, from the sequence stored before, brings into the datastore two prebooked
    ''' visitors written to Cloudant together (then deletes one deleted there), but not the service's own
    ''' prebook push, and two remote staff sign-ins as staff events, each acknowledged on the personnel
    ''' document and its SIP_ document; the last sequence seen is stored as &lt;CloudantLastSeq&gt;.
    ''' </summary>
    <Fact>
    Public Sub ChangeFeedBringsPrebooksAndRemoteSignInsIntoTheDatastore()
        Site.NewService()
        Site.ConnectCloudant()
        Site.Datastore.SetSetting("<CloudantLastSeq>", Site.CloudantSeq())
        Site.NewLongPoll().Start()

        ' The seed's prebook PB-4001, pushed by the service before the app's writes, does not come back.
        Site.Invoke("PushPrebooked", Site.Datastore.GetPrebookedChanged(Date.Parse("1900-01-01")))
        Dim actionTime = Date.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")
        Dim written = Site.CloudantWrite(
            New JObject From {{"_id", "PB-9001"}, {"type", "prebookedVisitor"}, {"first_name", "Ivy"}, {"last_name", "Long"}, {"company", "Audit Co"}, {"visiting_guid", "S-2001"},
                              {"visiting", "Grace Okafor"}, {"visit_planned_start", Today.AddDays(1).AddHours(10).ToString("yyyy-MM-ddTHH:mm:ss")}},
            New JObject From {{"_id", "PB-9002"}, {"type", "prebookedVisitor"}, {"first_name", "Raj"}, {"last_name", "Pal"}, {"visiting_guid", "S-2002"},
                              {"visiting", "Tom Reyes"}, {"visit_planned_start", Today.AddDays(2).AddHours(9).ToString("yyyy-MM-ddTHH:mm:ss")}},
            New JObject From {{"_id", "S-2001"}, {"type", "personnel"}, {"first_name", "Grace"}, {"norletra_action", "IN"}, {"norletra_action_time", actionTime},
                              {"loc", "Anywhere App"}, {"changed_source", "app"}, {"appSignInOutHistory", New JArray(New JObject From {{"distanceFromFenceCentre", 1234}})}},
            New JObject From {{"_id", "S-2002"}, {"type", "personnel"}, {"first_name", "Tom"}, {"norletra_action", "OUT"}, {"norletra_action_time", actionTime}, {"loc", ""},
                              {"changed_source", "app"}, {"appSignInOutHistory", New JArray(New JObject From {{"distanceFromFenceCentre", 250}})}})

        Dim prebooks As Func(Of IEnumerable(Of String)) = Function() Site.Datastore.GetPrebookedChanged(Today).Select(Function(p) $"{p.PreBookedID} {p.FirstName} {p.DBSID}")
        Assert.True(BehindLicence.WaitUntil(Function() prebooks().Contains("PB-9001 Ivy S-2001") AndAlso prebooks().Contains("PB-9002 Raj S-2002")), "the prebooks did not reach the datastore")
        Dim lena = Site.Datastore.GetPrebookedChanged(Date.Parse("1900-01-01")).Single(Function(p) p.PreBookedID = "PB-4001")
        Assert.Equal({"False", "2026-01-02 10:00"}, {CStr(lena.SendInvite), lena.DateOfInvitation.ToString("yyyy-MM-dd HH:mm")})
        For Each person In {"S-2001|IN|Anywhere App|1.2km", "S-2002|OUT|Anywhere App|0.3km"}
            Dim id = person.Split("|"c)(0)
            Assert.True(BehindLicence.WaitUntil(Function() CStr(Site.CloudantGet("SIP_" & id)?("changed_source")) = "base_3719"), $"{id} was not acknowledged")
            Assert.Contains(person, Site.Datastore.GetTodaysDbsEventsForId(id).Select(Function(e) $"{e.DBSID}|{e.EventType}|{e.Loc}|{e.CustomAnswer}"))
            Dim staff = Site.CloudantGet(id), signedIn = Site.CloudantGet("SIP_" & id)
            Assert.Equal({"base_3719", person.Split("|"c)(1), "signedInPersonnel", person.Split("|"c)(1), "True"},
                         {staff("changed_source"), staff("norletra_action"), signedIn("type"), signedIn("norletra_action"), signedIn("console_success")}.Select(Function(v) CStr(v)))
        Next

        Site.CloudantWrite(New JObject From {{"_id", "PB-9001"}, {"_rev", written(0)("rev")}, {"_deleted", True}, {"type", "prebookedVisitor"}})
        Assert.True(BehindLicence.WaitUntil(Function() Not prebooks().Any(Function(p) p.StartsWith("PB-9001"))), "the deleted prebook stayed in the datastore")
        Assert.True(BehindLicence.WaitUntil(Function() Site.Datastore.GetSetting("<CloudantLastSeq>") = Site.CloudantSeq()), "the last sequence was not stored")
    End Sub

    ''' <summary>A first PushDBSRecords that fails (Cloudant unreachable) leaves its records to the next,
    ''' which writes them. After its first run PushDBSRecords reads one changed record's document alone: a
    ''' person new to Cloudant then gets a personnel document.</summary>
    <Fact>
    Public Sub OneNewStaffRecordAfterTheFirstRunReachesCloudant()
        Site.NewService()
        Site.ConnectCloudant()
        Site.LoadSyncSettings()
        Dim records = Site.Datastore.GetDBSChanged(Date.Parse("1900-01-01")), engine = Site.Field("_cloudantEngine")
        Site.Field("_cloudantEngine") = New CloudantEngine("http://127.0.0.1:9", BehindLicence.Eid, "key", "password", Nothing)
        Assert.False(CBool(Site.Invoke("PushDBSRecords", records)))
        Site.Field("_cloudantEngine") = engine
        Site.Invoke("PushDBSRecords", records)
        Assert.Equal("Grace", CStr(Site.CloudantGet("S-2001")?("first_name")))
        Dim newcomer As New DBSRecord With {.ID = "S-2004", .FirstName = "Ada", .Surname = "Nwosu", .EmailAddress = "a.nwosu@school.example", .MemberOfStaff = True,
            .StaffPosition = "Teacher", .EvacuationGroup = "Maths", .EnableRecord = True, .LastActivity = "IN", .LastActivityDate = Now, .LastEventLocation = "Staff Entrance"}
        Assert.True(CBool(Site.Invoke("PushDBSRecords", New List(Of DBSRecord) From {newcomer})))
        Dim doc = Site.CloudantGet("S-2004")
        Assert.Equal({"personnel", "Ada", "Maths", "IN"}, {doc("type"), doc("first_name"), doc("evac_group"), doc("norletra_action")}.Select(Function(v) CStr(v)))
    End Sub

    ''' <summary>Change sync, run by its SyncManager as Start makes it, gets a new datastore token with the
    ''' stored credentials when the token is lost, and then runs its pass. Stopped and started again
    ''' while it waits for its next pass, it goes on as one loop: that pass comes 10 s after the first.</summary>
    <Fact>
    Public Sub ChangeSyncGetsANewTokenWhenItsTokenIsLost()
        Site.NewService()
        Site.ConnectCloudant()
        Site.LoadSyncSettings()
        Dim datastore = CType(Site.Field("_datastoreClient"), DatastoreClient)
        datastore.NetworkDetails.securityToken = Nothing
        Dim passEnds As New Concurrent.ConcurrentQueue(Of Date)
        Dim changeSync = Site.NewChangeSync(Sub() passEnds.Enqueue(Now))
        ' Off xunit's thread, so that the loop is not an operation of the test that xunit waits for.
        Task.Run(Sub() BehindLicence.Invoke(changeSync, "Start")).Wait()
        Assert.True(BehindLicence.WaitUntil(Function() passEnds.Count = 1), "change sync did not run")
        Assert.NotNull(Site.CloudantGet("S-2001"))
        Assert.Equal(32, datastore.NetworkDetails.securityToken.Length)

        For Each name In {"Stop", "Start"}
            Task.Run(Sub() BehindLicence.Invoke(changeSync, name)).Wait()
        Next
        Assert.True(BehindLicence.WaitUntil(Function() passEnds.Count >= 2), "change sync did not go on")
        Assert.InRange((passEnds.ElementAt(1) - passEnds.First()).TotalSeconds, 9.5, 30)
    End Sub

End Class
