' Pushes pupil state and club attendance from the local datastore to Cloudant as bulk document
' writes. PushPupilChanges reloads the datastore pupil list and keeps the previous list for change
' detection. It works out attendance-based flags and asks ComputeAutoAccount for an auto-account
' decision, then compares each built Pupil with the cached Cloudant copies in _lastPupilSyncData
' and posts the changed ones to _bulk_docs. PushClubChanges builds CLUB_-prefixed documents for
' pupils active today whose latest event carries a club ID, with GetClubEvent creating a new
' document or updating the fetched one. Fields such as _localDatastorePupils,
' _cachedDatastorePupils, _lastPupilSyncData and _pupilFirstTimeRun carry state from one call to
' the next, and _attendanceRegisterLock guards the attendance register while marks are read.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Management
Imports System.ServiceProcess
Imports System.Threading
Imports SelvoNia.Structures
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class CloudantService
    Inherits ServiceBase

    ''' <summary>
    ''' Has no Try block, so exceptions from datastore or Cloudant calls reach the caller; every
    ''' path that finishes returns True.
    ''' </summary>
    Private Function PushClubChanges(ByVal pupilEventsSyncTime As DateTime) As Boolean
        Dim cloudantDocsForUpload As New List(Of Object)
        Dim clubDocList As New BulkGetDocument With {.Docs = New List(Of Doc)}
        Dim datastorePupilEvents As List(Of PupilEvent) = _datastoreClient.GetPupilEvents(pupilEventsSyncTime,
                                                                                          DateAndTime.Now, "ALL", False)

        ' Keeps only events that carry a club ID; this list is used only to choose which pupils to
        ' look at.
        Dim clubEvents As List(Of PupilEvent) =
                datastorePupilEvents.Where(Function(x) x.ClubID IsNot Nothing).ToList()

        If (clubEvents Is Nothing) Then Return True


        'NOTE We probably don't need to do this, but leaving in as a sanity check for now
        ' A list of its own: _localDatastorePupils is the baseline PushPupilChanges compares with.
        Dim localDatastorePupils As List(Of PupilRecord) = _datastoreClient.GetPupilList(True)
        ' Collects pupil IDs from club events strictly after midnight today, so an event stamped
        ' exactly 00:00:00 is left out; a pupil with several club events appears more than once,
        ' which Contains tolerates.
        Dim clubPupilIds = clubEvents.Where(
            Function(record) Not String.IsNullOrWhiteSpace(record.ClubID) AndAlso record.EventDateTime > Date.Today).Select(
            Function(record) record.PupilID).ToList()

        ' Stored in a field rather than a local, so it outlives this call; it holds pupils whose
        ' last activity is today and who had a club event today.
        _todaysDatastorePupilsWithClub = localDatastorePupils.Where(
            Function(record) record.LastActivityDate > Date.Today).Where(Function(x) clubPupilIds.Contains(x.PupilID)).ToList()

        For Each datastorePupil In _todaysDatastorePupilsWithClub
            ' Document IDs are "CLUB_" plus the pupil ID, e.g. pupil 1234 gives "CLUB_1234"; the
            ' lookups further down build the same key.
            clubDocList.Docs.Add(New Doc With {.Id = $"CLUB_{datastorePupil.PupilID}"})
        Next

        ' Entries with no InnerDoc (IDs Cloudant did not return a document for) are dropped, so
        ' those pupils fall to the create branch below; ToDictionary throws if the same ID comes
        ' back twice.
        Dim cloudantClubDictionary = CloudantHelper.BulkGet(Of PupilClubEvent)(_cloudantEngine, clubDocList).Results.SelectMany(
            Function(x) x.Docs.Where(Function(y) y.InnerDoc IsNot Nothing).Select(Function(z) z.InnerDoc)) _
                .ToDictionary(Function(key) key.Id, Function(value) value)

        ' This list includes events without a club ID, so the latest event per pupil is judged
        ' over all event types, not just club events.
        datastorePupilEvents = _datastoreClient.GetPupilEvents(pupilEventsSyncTime, DateAndTime.Now, "ALL", False)
        For Each datastorePupil In _todaysDatastorePupilsWithClub
            Dim datastorePupilEventsQueryable = datastorePupilEvents.Where(Function(x) x.PupilID = datastorePupil.PupilID)

            ' The latest event for the pupil; if that event is a non-club event, the pupil gets no
            ' club document this pass.
            Dim lastPupilEvent = datastorePupilEventsQueryable.OrderByDescending(
                    Function(eventRecord) eventRecord.EventDateTime).FirstOrDefault()

            ' The null-conditional makes a pupil with no events in the window skip quietly.
            If (Not String.IsNullOrWhiteSpace(lastPupilEvent?.ClubID)) Then
                Dim newCloudantPupil = Pupil.CreateFrom(datastorePupil)
                If (cloudantClubDictionary.ContainsKey($"CLUB_{datastorePupil.PupilID}")) Then
                    Dim cloudantPupilClubEvent = cloudantClubDictionary($"CLUB_{datastorePupil.PupilID}")
                    ' GetClubEvent returns Nothing when the stored action and action time already
                    ' match, so unchanged documents are not rewritten.
                    Dim clubEvent = GetClubEvent(newCloudantPupil, lastPupilEvent, cloudantPupilClubEvent)
                    If (clubEvent IsNot Nothing) Then
                        'Copy primary key across
                        clubEvent.Revision = cloudantPupilClubEvent.Revision
                        'Finally add to bulk push docs
                        cloudantDocsForUpload.Add(clubEvent)
                    End If
                Else
                    ' No stored document for this pupil, so a new club document without a revision
                    ' is built, and Cloudant creates it.
                    Dim clubEvent = GetClubEvent(newCloudantPupil, lastPupilEvent)
                    If (clubEvent IsNot Nothing) Then
                        cloudantDocsForUpload.Add(clubEvent)
                    End If
                End If
            End If
        Next
        ' Nothing is posted when no document changed; the response of the post is not inspected.
        If (cloudantDocsForUpload.Count > 0) Then
            _cloudantEngine.HttpPost($"_bulk_docs",
                                     CloudantHelper.MakeBulkJson(cloudantDocsForUpload, False))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the Cloudant pupil list cannot be read or any exception is thrown, and
    ''' True otherwise.
    ''' </summary>
    Private Function PushPupilChanges(ByVal pupilEventsSyncTime As DateTime) As Boolean
        Dim attendanceRegisterFailed = False
        ' attendanceRegisterFailed also records whether the lock was taken: Finally releases only
        ' when the five-second Wait succeeded.
        Try
            'Lock attendance register whilst we compute auto account
            If Not _attendanceRegisterLock.Wait(New TimeSpan(0, 0, 5)) Then
                'Timed out - don't compute auto account marks just push latest local datastore
                attendanceRegisterFailed = True
            End If
            ' The previous list is kept for the per-pupil change check in the loop and for
            ' restoring in Catch.
            _cachedDatastorePupils = _localDatastorePupils
            _localDatastorePupils = _datastoreClient.GetPupilList(True)
            'Work out what potential marks need to be applied to the pupil
            Dim computeSettings = New AutoAccountSettings()
            If (_fullEvacEnabled) Then
                'Get attendance marks from register where this is in effect
                If (Not attendanceRegisterFailed) AndAlso _attendanceRegister IsNot Nothing Then
                    ' The session is upper-cased here before comparing, and the session counts as
                    ' started when any entry for it has mark "/" or "\".
                    computeSettings.AmStarted =
                        _attendanceRegister.FirstOrDefault(
                            Function(x) UCase(x.Session) = "AM" And (x.Mark = "/" Or x.Mark = "\")) IsNot Nothing
                    computeSettings.PmStarted =
                        _attendanceRegister.FirstOrDefault(
                            Function(x) UCase(x.Session) = "PM" And (x.Mark = "\" Or x.Mark = "/")) IsNot Nothing
                ElseIf (_usingCloudMis) Then
                    'Get attendance marks from Mis if using in attendance register mode
                    computeSettings.AmStarted =
                            _localDatastorePupils.FirstOrDefault(
                                Function(x) x.AMMarkDateTime.HasValue AndAlso (Date.Compare(x.AMMarkDateTime.Value.Date, Date.Today.Date) = 0 And (x.AMMark = "/" Or x.AMMark = "\"))) IsNot Nothing
                    ' As with AmStarted just above, a pupil's mark counts towards a started
                    ' session only when its mark time falls on today's date.
                    computeSettings.PmStarted =
                        _localDatastorePupils.FirstOrDefault(
                            Function(x) x.PMMarkDateTime.HasValue AndAlso (Date.Compare(x.PMMarkDateTime.Value.Date, Date.Today.Date) = 0 And (x.PMMark = "\" Or x.PMMark = "/"))) IsNot Nothing
                End If
            End If

            ' Events for all pupils from the last sync time up to now; the latest one per pupil
            ' drives the decisions in the loop.
            Dim localPupilEvents As List(Of PupilEvent) = _datastoreClient.GetPupilEvents(pupilEventsSyncTime,
                                                                                          DateAndTime.Now, "ALL", False)
            Dim cloudantDocsForUpload As New List(Of Object)

            ' Filter for pupil list regardless.
            If _lastPupilSyncData Is Nothing Then
                ' With no cache, every "pupil" document is read from Cloudant and keyed by Id;
                ' Catch clears the cache, so a failed pass rebuilds it next time.
                Dim cloudantPupils = CloudantHelper.GetListOfCloudantObjects(Of CloudantPupil)(_cloudantEngine,
                                                                                               "pupil")
                ' Returning here still runs Finally, so the register lock is released.
                If (cloudantPupils Is Nothing) Then
                    CloudantEngine.WriteLog("Failed to retrieve Cloudant Pupils. Response was null.")
                    Return False
                End If
                _lastPupilSyncData = New Dictionary(Of String, Pupil)
                For Each retrievedPupil In cloudantPupils
                    _lastPupilSyncData.Add(retrievedPupil.Id, retrievedPupil)
                Next
            End If

            Dim selectedLocalPupilEvents = New List(Of Object)
            ' Normally only pupils active since the last PupilEvent sync time are considered.
            Dim localPupilQueryable =
                    _localDatastorePupils.Where(Function(pupilRecord) pupilRecord.LastActivityDate >= _lastSyncTimes("PupilEvent"))

            ' On the first run, or with the cloud MIS, every pupil is considered, whatever its
            ' last activity time.
            If (_pupilFirstTimeRun Or _usingCloudMis) Then
                localPupilQueryable = _localDatastorePupils
            End If
            For Each localPupil In localPupilQueryable

                'OPTIMISATION: Without full register, only perform filtered find if cached record changed
                If _cachedDatastorePupils IsNot Nothing AndAlso Not _pupilFirstTimeRun AndAlso Not _usingCloudMis Then
                    Dim cachedPupil =
                            _cachedDatastorePupils.FirstOrDefault(
                                Function(record) record.PupilID = localPupil.PupilID)

                    ' An unchanged serialised record means nothing new to push for this pupil, so
                    ' it is skipped.
                    If (cachedPupil.ToSerializedString = localPupil.ToSerializedString) Then
                        Continue For
                    End If

                End If
                ' Disabled records are handed to DeleteCloudantPupilIfNotNull with the cache and
                ' upload list, and no pupil document is built.
                If Not localPupil.RecordEnabled Then
                    CloudantHelper.DeleteCloudantPupilIfNotNull(_lastPupilSyncData, _cloudantEngine, cloudantDocsForUpload,
                                                 localPupil.PupilID)
                    Continue For
                End If
                Dim pupilEvents =
                        localPupilEvents.Where(Function(x) x.PupilID = localPupil.PupilID)
                Dim lastPupilEvent =
                        pupilEvents.OrderByDescending(Function(eventRecord) eventRecord.EventDateTime).FirstOrDefault()
                'If here we are confident we are only interested in the most recent event
                If (lastPupilEvent IsNot Nothing OrElse _pupilFirstTimeRun OrElse _usingCloudMis) Then
                    ' Only a latest event without a club (or no event) builds a pupil document
                    ' here; pupils whose latest event is a club event are left to PushClubChanges.
                    If (lastPupilEvent Is Nothing OrElse lastPupilEvent.ClubID Is Nothing) Then
                        If (_simsFunctions Is Nothing AndAlso Not _usingCloudMis) Then
                            'If no events of type club then delete pupil
                            If (lastPupilEvent Is Nothing OrElse lastPupilEvent.EventDateTime <= Date.Today) Then
                                CloudantHelper.DeleteCloudantPupilIfNotNull(_lastPupilSyncData, _cloudantEngine, cloudantDocsForUpload,
                                                             localPupil.PupilID)
                                Continue For
                            End If
                        End If
                        Dim isSixthForm As Boolean = _sixthFormYearGroups.Contains(localPupil.Year)
                        'We can ignore group ins where group version is being actively used
                        If isSixthForm AndAlso lastPupilEvent IsNot Nothing AndAlso lastPupilEvent.EventType = "IN" AndAlso
                           lastPupilEvent.GroupTrackingID IsNot Nothing Then
                            ' A sixth-form pupil whose latest event is an IN with a
                            ' GroupTrackingID is skipped entirely.
                            Continue For
                        End If
                        Dim earlyLeaver = False
                        ' Early leaver: not sixth form, last activity OUT today, and the latest
                        ' event, if any, has no club.
                        If (Not isSixthForm) AndAlso (localPupil.LastActivity = "OUT") AndAlso (localPupil.LastActivityDate > Date.Today) AndAlso (lastPupilEvent?.ClubID Is Nothing) Then
                            earlyLeaver = True
                        End If
                        Dim lateArrival = False
                        ' Late arrival: not sixth form, last activity IN today, and a latest event
                        ' with neither a group tracking ID nor a club.
                        If (Not isSixthForm) AndAlso (localPupil.LastActivity = "IN") AndAlso (localPupil.LastActivityDate > Date.Today) AndAlso (lastPupilEvent IsNot Nothing) AndAlso (String.IsNullOrWhiteSpace(lastPupilEvent.GroupTrackingID)) AndAlso (lastPupilEvent.ClubID Is Nothing) Then
                            lateArrival = True
                        End If
                        ' While _isClubDoc is set, the pupil reaching this point gets no document
                        ' and the flag is cleared, so only that one pupil is skipped.
                        If _isClubDoc Then
                            _isClubDoc = False
                        Else
                            computeSettings.EarlyLeaver = earlyLeaver
                            computeSettings.LateArrival = lateArrival
                            computeSettings.PupilOnTrip = False
                            Dim pupilScancodesForActivePupil As List(Of String) = Nothing
                            ' A pupil with no scancodes gets an empty list, so Scancodes is never
                            ' Nothing on the uploaded document.
                            If (Not _localScancodes.TryGetValue(localPupil.PupilID, pupilScancodesForActivePupil)) Then
                                pupilScancodesForActivePupil = New List(Of String)
                            End If

                            Dim uploadPupil = Pupil.CreateFrom(localPupil)
                            uploadPupil.IsSixthForm = isSixthForm
                            uploadPupil.IsEarlyLeaver = earlyLeaver
                            uploadPupil.IsLateArrival = lateArrival
                            uploadPupil.DbName = $"evac_{_entityId}"
                            uploadPupil.ChangedSource = $"base_{_entityId}"
                            uploadPupil.Scancodes = pupilScancodesForActivePupil
                            uploadPupil.AutoAccount = False

                            ' For an OUT action the trip name is looked up from the latest event's
                            ' group tracking ID; a non-blank name marks the pupil as on a trip for
                            ' ComputeAutoAccount.
                            If (uploadPupil.Action = "OUT") Then
                                uploadPupil.TripName =
                                    DatastoreHelper.GetTripNameFromId(_datastoreClient, lastPupilEvent?.GroupTrackingID)
                                computeSettings.PupilOnTrip = Not String.IsNullOrWhiteSpace(uploadPupil.TripName)
                            End If

                            ' Early leavers are counted straight away, whatever the auto-account
                            ' outcome.
                            If (uploadPupil.IsEarlyLeaver) Then
                                uploadPupil.Counted = True
                            End If

                            Dim autoAccount = False

                            ' Marks reset to "-" for each pupil, so one pupil's marks never carry
                            ' into the next; "-" is not blank, so ComputeAutoAccount still tests
                            ' it against the absence marks.
                            computeSettings.AmMark = "-"
                            computeSettings.PmMark = "-"
                            If (_fullEvacEnabled) Then
                                'Get attendance marks from register where this is in effect
                                If (Not attendanceRegisterFailed) AndAlso _attendanceRegister IsNot Nothing Then
                                    ' Only the first register entry per session for this pupil is
                                    ' used as its mark.
                                    Dim amMark = _attendanceRegister.Where(
                                        Function(x) x.Session = "AM" AndAlso x.PupilID = localPupil.PupilID)
                                    Dim pmMark = _attendanceRegister.Where(
                                        Function(x) x.Session = "PM" AndAlso x.PupilID = localPupil.PupilID)
                                    If (amMark IsNot Nothing And amMark.Any()) Then
                                        computeSettings.AmMark = amMark.FirstOrDefault().Mark.ToString()
                                    End If
                                    If (pmMark IsNot Nothing And pmMark.Any()) Then
                                        computeSettings.PmMark = pmMark.FirstOrDefault().Mark.ToString()
                                    End If
                                    ' autoAccount stays False unless full evacuation is enabled
                                    ' and either the register was read or the cloud MIS supplies
                                    ' marks.
                                    autoAccount = ComputeAutoAccount(localPupil, computeSettings)
                                ElseIf _usingCloudMis Then
                                    ' MIS marks are used only when stamped today; older marks
                                    ' leave the "-" default.
                                    If localPupil.AMMarkDateTime.HasValue Then
                                        If Date.Compare(localPupil.AMMarkDateTime.Value.Date, Date.Today.Date) = 0 Then
                                            computeSettings.AmMark = localPupil.AMMark
                                        End If
                                    End If
                                    If localPupil.PMMarkDateTime.HasValue Then
                                        If Date.Compare(localPupil.PMMarkDateTime.Value.Date, Date.Today.Date) = 0 Then
                                            computeSettings.PmMark = localPupil.PMMark
                                        End If
                                    End If
                                    autoAccount = ComputeAutoAccount(localPupil, computeSettings)
                                End If
                            End If
                            uploadPupil.AutoAccount = False
                            ' An auto-accounted pupil is uploaded as counted and OUT, overriding
                            ' the datastore action.
                            If (autoAccount) Then
                                uploadPupil.Counted = True
                                uploadPupil.Action = "OUT"
                                uploadPupil.AutoAccount = True
                            End If

                            ' Mark fields come from the same source as above: the register when it
                            ' was read, otherwise the datastore record in cloud MIS mode.
                            If (_fullEvacEnabled) Then
                                'Get attendance marks from register where this is in effect
                                If (Not attendanceRegisterFailed) AndAlso _attendanceRegister IsNot Nothing Then
                                    UpdatePupilWithAttendanceMarks(uploadPupil, _attendanceRegister)
                                ElseIf (_usingCloudMis) Then
                                    UpdatePupilWithAttendanceMarks(uploadPupil, localPupil)
                                End If
                            End If

                            Dim cloudantPupilFromCollection As Pupil
                            ' A pupil missing from the cache is uploaded as a new document and
                            ' cached at once, so later passes compare against it.
                            If Not _lastPupilSyncData.TryGetValue(localPupil.PupilID, cloudantPupilFromCollection) Then
                                cloudantDocsForUpload.Add(uploadPupil)
                                _lastPupilSyncData.Add(localPupil.PupilID, uploadPupil)
                            Else

                                'Check if the last existing record is same as recent event. If so, check for auto account out.
                                cloudantPupilFromCollection.ActionTime =
                                    CloudantHelper.TidyUtcDateString(cloudantPupilFromCollection.ActionTime)
                                ' The comparison is told whether the register was read, so it can
                                ' treat marks accordingly.
                                If (CloudantComparisonHelper.HasPupilChanged(uploadPupil, cloudantPupilFromCollection,
                                                                             attendanceRegisterFailed)) Then
                                    uploadPupil.UpdatedTime =
                                        CloudantHelper.ConvertDateTimeToString(Date.Now, False)
                                    Dim cloudantPupilObj = CloudantPupil.CreateFrom(uploadPupil)
                                    ' The current Cloudant document is fetched for its revision
                                    ' and creation time; Cloudant rejects an update whose revision
                                    ' is not current.
                                    Dim cloudantPupilPreChanges =
                                            CloudantHelper.GetCloudantPupil(_cloudantEngine, localPupil.PupilID)
                                    ' With the lock timed out, no marks were read this pass, so
                                    ' the stored MIS marks and times are kept instead of being
                                    ' overwritten.
                                    If attendanceRegisterFailed Then
                                        cloudantPupilObj.MisAmMark = cloudantPupilPreChanges.MisAmMark
                                        cloudantPupilObj.MisAmMarkTime = cloudantPupilPreChanges.MisAmMarkTime
                                        cloudantPupilObj.MisPmMark = cloudantPupilPreChanges.MisPmMark
                                        cloudantPupilObj.MisPmMarkTime = cloudantPupilPreChanges.MisPmMarkTime
                                    End If
                                    cloudantPupilObj.Revision = cloudantPupilPreChanges.Revision
                                    cloudantPupilObj.CreatedTime = cloudantPupilPreChanges.CreatedTime
                                    cloudantDocsForUpload.Add(cloudantPupilObj)
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            ' Cleared only after a pass without exceptions, so a failed first run processes every
            ' pupil again next time.
            _pupilFirstTimeRun = False

            If (cloudantDocsForUpload.Count > 0) Then
                _cloudantEngine.HttpPost($"_bulk_docs",
                                         CloudantHelper.MakeBulkJson(cloudantDocsForUpload, False))
            End If

            ' Called with the same upload list after the post, also when the list is empty.
            SyncLocalCloudantPupils(cloudantDocsForUpload)
            Return True
        Catch e As Exception
            ' Nothing of this pass may count as pushed: the record cache goes back to the previous
            ' list, and the documents are read from Cloudant again, as new pupils are cached above
            ' before the post.
            _localDatastorePupils = _cachedDatastorePupils
            _lastPupilSyncData = Nothing
            EventLog.WriteEntry($"PupilPupilChanges failed: {e}", EventLogEntryType.Error)
            Return False
        Finally
            ' Release pairs only with a successful Wait; after a timeout the lock was never taken.
            If (Not attendanceRegisterFailed) Then
                _attendanceRegisterLock.Release()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Decides whether a pupil is auto-accounted; sixth-form pupils and the auto-account setting
    ''' being off always give False. The checks run in order: the AM session must have started, a
    ''' trip gives True, early leaving gives True, late arrival gives False, then the PM mark is
    ''' tested once PM has started, otherwise the AM mark. E.g. AmStarted True, PmStarted False, no
    ''' trip, early or late flag, and AmMark "X" listed in _autoAccountAbsenceMarks returns True;
    ''' with PmStarted True and PmMark "-" not in the list it returns False.
    ''' </summary>
    Private Function ComputeAutoAccount(ByVal localDatastorePupil As PupilRecord,
                                        ByVal computeSettings As AutoAccountSettings) As Boolean
        If Not _autoAccount Then Return False
        Dim isSixthForm As Boolean = _sixthFormYearGroups.Contains(localDatastorePupil.Year)
        If Not isSixthForm Then
            If (Not computeSettings.AmStarted) Then
                Return False
            End If
            'Don't check specific marks for pupils on trips
            If computeSettings.PupilOnTrip Then
                Return True
            End If
            ' Don't check specific marks for early leavers or latecomers
            If computeSettings.EarlyLeaver Then Return True
            If computeSettings.LateArrival Then Return False
            If (computeSettings.PmStarted) Then
                If (String.IsNullOrWhiteSpace(computeSettings.PmMark)) Then
                    Return False
                End If
                ' A non-blank mark that is not in the absence list falls through to the final
                ' False.
                If _autoAccountAbsenceMarks.Contains(computeSettings.PmMark) Then
                    Return True
                End If
            Else
                If (String.IsNullOrWhiteSpace(computeSettings.AmMark)) Then
                    Return False
                End If
                If _autoAccountAbsenceMarks.Contains(computeSettings.AmMark) Then
                    Return True
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns a new club document when none exists, the existing one updated in place when the
    ''' latest event differs, or Nothing when it matches.
    ''' </summary>
    Private Function GetClubEvent(ByRef newCloudantPupilFromLocalRecord As Pupil, ByVal clubPupilEvent As PupilEvent, Optional ByVal existingClubEvent As PupilClubEvent = Nothing, Optional createdClubEvent As NewPupilClubEvent = Nothing) As Object

        If (existingClubEvent Is Nothing) Then
            ' Any createdClubEvent passed in is replaced; the new document carries no revision, so
            ' Cloudant creates it.
            createdClubEvent = NewPupilClubEvent.CreateFrom(newCloudantPupilFromLocalRecord)
            createdClubEvent.DbName = $"evac_{_entityId}"
            createdClubEvent.ClubId = clubPupilEvent.ClubID
            createdClubEvent.ClubName = GetClubName(clubPupilEvent.ClubID)
            createdClubEvent.Action = clubPupilEvent.EventType
            createdClubEvent.ActionTime = CloudantHelper.ConvertDateTimeToString(clubPupilEvent.EventDateTime, False)
            createdClubEvent.UpdatedTime = CloudantHelper.ConvertDateTimeToString(Date.Now, False)
            createdClubEvent.ChangedSource = $"base_{_entityId}"
            createdClubEvent.Location = clubPupilEvent.LocID
            Return createdClubEvent
        Else
            ' Only the action and the formatted action time are compared, so a change of club or
            ' location alone does not produce an update.
            If (existingClubEvent.Action = clubPupilEvent.EventType AndAlso
                existingClubEvent.ActionTime =
                CloudantHelper.ConvertDateTimeToString(clubPupilEvent.EventDateTime, False)) Then
                Return Nothing
            Else
                ' Mutates the instance held in the caller's dictionary; the caller copies the
                ' revision across before uploading it.
                existingClubEvent.ClubId = clubPupilEvent.ClubID
                existingClubEvent.ClubName = GetClubName(clubPupilEvent.ClubID)
                existingClubEvent.Action = clubPupilEvent.EventType
                existingClubEvent.ActionTime = CloudantHelper.ConvertDateTimeToString(clubPupilEvent.EventDateTime, False)
                existingClubEvent.UpdatedTime = CloudantHelper.ConvertDateTimeToString(Date.Now, False)
                existingClubEvent.ChangedSource = $"base_{_entityId}"
                existingClubEvent.Location = clubPupilEvent.LocID
                Return existingClubEvent
            End If
        End If
    End Function
End Class
