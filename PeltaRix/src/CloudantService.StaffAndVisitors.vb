' Pushes datastore staff records, staff movement events, visitor details and visitor activity into
' Cloudant documents. Each Push method first moves the previous batch into a cached field and
' stores the new batch in a local field. It then skips any item whose serialized form equals the
' cached item with the same key, looks up the matching Cloudant document, and either builds a new
' document, edits the existing one or queues a deletion. Staff, event and visitor changes are
' collected and sent in one _bulk_docs post, while visitor activity is written one document at a
' time. On an exception each method restores the cached batch as the local one, logs to the event
' log and returns False, so the next call compares against the last batch that went through.
Imports System.Security.Cryptography
Imports HardwareFingerprintGenerator
Imports SelvoNia.Structures
Imports RestSharp
Imports System.ServiceProcess
Imports System.Data.OleDb
Imports System.Configuration.Install
Imports Newtonsoft.Json.Linq
Imports RestSharp.Serialization.Json
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports SelvoNia
Imports System.Management
Imports GallaLia
Imports System.Runtime.CompilerServices

Partial Public Class CloudantService
    Inherits System.ServiceProcess.ServiceBase

#Region "Declarations"

#End Region

#Region "Functions"

    ''' <summary>
    ''' Looks in the in-memory club list first. On a miss it reloads the whole list from the
    ''' datastore and searches once more, returning "Not Found" if the ID is still absent. The
    ''' return type is undeclared, so callers receive an Object. Because every miss replaces
    ''' _localClubs, each lookup of an unknown ID costs a full reload.
    ''' </summary>
    Private Function GetClubName(clubId As String)
        Dim club As Club = (From d In _localClubs Where d.ID = clubId).FirstOrDefault()
        If club IsNot Nothing Then
            Return club.Name
        End If
        _localClubs = _datastoreClient.GetClubs()
        club = _localClubs.FirstOrDefault(Function(d) d.ID = clubId)
        If club IsNot Nothing Then
            Return club.Name
        End If
        Return "Not Found"
    End Function

    ''' <summary>
    ''' Syncs one batch of DBS records into "personnel" and "SIP_" documents, returning True once
    ''' the bulk post has been sent. New enabled records become new documents, changed ones are
    ''' rewritten, and disabled ones have their documents deleted. On the first run, Cloudant
    ''' personnel with no record in the batch are deleted as well.
    ''' </summary>
    Private Function PushDBSRecords(datastoreDbsRecords As List(Of DBSRecord)) As Boolean
        If datastoreDbsRecords Is Nothing OrElse datastoreDbsRecords.Count = 0 Then
            ' If we fail to pull the records down from the datastore we won't have a valid object to work with. This has to be nulled or bad things happen.
            ' In the event that we have tried to pull DBS records from the datastore, and we find that there aren't any, something has gone wrong! We are unable to 
            ' determine exactly what has happened, and we have no way of differentiating between "we don't have any" and "we tried to pull but got nothing".
            ' As a result, this makes it dangerous to use the persionnel first time run approach (adding personnel who have already been added to cloudant) given that
            ' the side effects appear likely to remove personnel from the cloudant object which may cause data loss/integrity issues.
            _personnelFirstTimeRun = False
            ' The cached and local batches are left untouched here, so the next non-empty batch is
            ' compared against the last one that was accepted.
            Return False
        End If

        ' If DBS records haven't changed, then we don't want to push anything!
        _cachedDatastoreDbs = _localDatastoreDbs
        ' Order matters: the old local batch must be moved into the cache before it is
        ' overwritten, because the loop below compares against _cachedDatastoreDbs. When there is
        ' no cached batch, every record passes the unchanged check.
        _localDatastoreDbs = datastoreDbsRecords

        Try
            Dim cloudantPersonnel As List(Of CloudantStaff)
            ' If it is the first time that the service has run, or if there are multiple DBS changes, then get the entire personnel object from cloudant
            If _personnelFirstTimeRun OrElse datastoreDbsRecords.Count > 1 Then
                ' Example: a batch of five records, or any batch on the first run, downloads every
                ' personnel document. A batch of one record downloads just that document. That
                ' download can come back as Nothing, which is why the Find below uses c?.Id.
                cloudantPersonnel = CloudantHelper.GetListOfCloudantObjects(Of CloudantStaff)(_cloudantEngine, "personnel")
            Else
                ' if there is only a single record, let's just pull that record down to reduce processor usage - we don't need the entire personnel object to 
                ' change a single record.
                cloudantPersonnel = New List(Of CloudantStaff)
                cloudantPersonnel.Add(CloudantHelper.GetCloudantStaff(_cloudantEngine, datastoreDbsRecords.First().ID))
            End If


            ' Holds a mix of Staff, CloudantStaff, CloudantSignedInStaff and
            ' CloudantDeletionObject items, all serialized together by MakeBulkJson into one bulk
            ' request.
            Dim uploadObjects As New List(Of Object)
            For Each dbsRecord As DBSRecord In datastoreDbsRecords
                ' If DBS records haven't changed, then we don't want to push them!
                If _cachedDatastoreDbs IsNot Nothing Then
                    ' Records are matched to the previous batch by ID and compared as serialized
                    ' strings. Any field difference, including LastActivityDate, counts as a
                    ' change. An identical record is skipped before any datastore or Cloudant call
                    ' is made for it.
                    Dim previousDbsRecord As DBSRecord = (From record In _cachedDatastoreDbs Where record.ID = dbsRecord.ID).FirstOrDefault()
                    Dim previousDbsRecordJson As String = previousDbsRecord.ToSerializedString()
                    Dim currentDbsRecordJson = dbsRecord.ToSerializedString()
                    If previousDbsRecordJson = currentDbsRecordJson Then Continue For
                End If
                ' Scan codes are fetched only for records that passed the unchanged check. They
                ' are used both to fill a new document and to decide in HasStaffChanged whether an
                ' existing one needs rewriting.
                Dim currentScancodes = _datastoreClient.GetScanCodesByUserID(dbsRecord.ID)
                ' Match Cloudant and DBS
                Dim cloudantStaff As CloudantStaff = Nothing
                If cloudantPersonnel IsNot Nothing Then
                    cloudantStaff = cloudantPersonnel.Find(Function(c) c?.Id = dbsRecord.ID)
                End If
                ' When no Cloudant document exists, a disabled record queues nothing. Disabling
                ' only has an effect when there is a document to delete.
                If cloudantStaff Is Nothing Then
                    If dbsRecord.EnableRecord = True Then
                        ' If there is no match, add a new one to the DB
                        Dim newPerson As New Staff
                        ' A new document gets CreatedTime and UpdatedTime set to now, Counted
                        ' reset to False, and DbName and ChangedSource tagged with _entityId.
                        ' Action and Location fall back to empty strings when the record has none.
                        newPerson.Id = dbsRecord.ID
                        newPerson.FirstName = dbsRecord.FirstName
                        newPerson.LastName = dbsRecord.Surname
                        newPerson.Email = dbsRecord.EmailAddress
                        newPerson.UpdatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
                        newPerson.Type = "personnel"
                        newPerson.IsStaff = dbsRecord.MemberOfStaff
                        newPerson.EvacGroup = dbsRecord.EvacuationGroup
                        newPerson.Counted = False
                        newPerson.Action = If(dbsRecord.LastActivity, String.Empty)
                        newPerson.ActionTime = CloudantHelper.ConvertDateTimeToString(dbsRecord.LastActivityDate, False)
                        newPerson.AppType = "evac"
                        newPerson.evacassistance = dbsRecord.EvacAssistance
                        newPerson.CreatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
                        newPerson.Scancodes = currentScancodes
                        newPerson.DbName = $"evac_{_entityId}"
                        newPerson.Location = If(dbsRecord.LastEventLocation, String.Empty)
                        newPerson.Position = dbsRecord.StaffPosition
                        newPerson.ChangedSource = $"base_{_entityId}"
                        uploadObjects.Add(newPerson)
                    End If
                Else
                    ' Removing the matched entry is how the first-run cleanup finds strays. Any
                    ' entry still in cloudantPersonnel after the loop is treated as having no
                    ' record and is queued for deletion.
                    cloudantPersonnel.Remove(cloudantStaff)
                    ' The signed-in document ID is the record ID with "SIP_" in front, so record
                    ' 42 maps to "SIP_42". It is fetched here because both the delete path and the
                    ' update path use it.
                    Dim cloudantSIP As CloudantSignedInStaff = CloudantHelper.GetCloudantSignedInStaff(_cloudantEngine, $"SIP_{dbsRecord.ID}")

                    If dbsRecord.EnableRecord = False Then
                        ' A deletion needs both the document ID and its current revision.
                        ' Disabling removes the staff document and, when one exists, its signed-in
                        ' document in the same bulk post.
                        uploadObjects.Add(New CloudantDeletionObject(cloudantStaff.Id, cloudantStaff.Revision))
                        If cloudantSIP IsNot Nothing Then
                            uploadObjects.Add(New CloudantDeletionObject(cloudantSIP.Id, cloudantSIP.Revision))
                        End If
                    Else
                        ' If the SIP has changed, update that record
                        If CloudantComparisonHelper.HasSignedInStaffChanged(dbsRecord, cloudantSIP) Then
                            ' Only identity fields are copied onto the signed-in document here.
                            ' Its Action and ActionTime are set by PushDBSEvents.
                            cloudantSIP.FirstName = dbsRecord.FirstName
                            cloudantSIP.LastName = dbsRecord.Surname
                            cloudantSIP.Email = dbsRecord.EmailAddress
                            cloudantSIP.evacassistance = dbsRecord.EvacAssistance
                            cloudantSIP.Position = dbsRecord.StaffPosition
                            cloudantSIP.IsStaff = dbsRecord.MemberOfStaff
                            uploadObjects.Add(cloudantSIP)
                        End If
                        ' Otherwise, update existing entry in the DB
                        If CloudantComparisonHelper.HasStaffChanged(cloudantStaff, dbsRecord, currentScancodes) Then
                            ' Every field is rewritten once a change is detected, including
                            ' resetting Counted to False. CreatedTime is kept as it was, unlike in
                            ' the new-person path.
                            cloudantStaff.FirstName = dbsRecord.FirstName
                            cloudantStaff.LastName = dbsRecord.Surname
                            cloudantStaff.Email = dbsRecord.EmailAddress
                            cloudantStaff.UpdatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
                            cloudantStaff.Type = "personnel"
                            cloudantStaff.IsStaff = dbsRecord.MemberOfStaff
                            cloudantStaff.EvacGroup = dbsRecord.EvacuationGroup
                            cloudantStaff.Counted = False
                            cloudantStaff.Action = If(dbsRecord.LastActivity, String.Empty)
                            cloudantStaff.ActionTime = CloudantHelper.ConvertDateTimeToString(dbsRecord.LastActivityDate, False)
                            cloudantStaff.AppType = "evac"
                            cloudantStaff.evacassistance = dbsRecord.EvacAssistance
                            cloudantStaff.Scancodes = currentScancodes
                            cloudantStaff.DbName = $"evac_{_entityId}"
                            cloudantStaff.ChangedSource = $"base_{_entityId}"
                            cloudantStaff.Location = If(dbsRecord.LastEventLocation, "")
                            cloudantStaff.Position = dbsRecord.StaffPosition
                            ' RemoteWorking is True only when the location is exactly "Remote
                            ' Working". Nothing or any other text gives False.
                            cloudantStaff.RemoteWorking = dbsRecord.LastEventLocation = "Remote Working"
                            uploadObjects.Add(cloudantStaff)
                        End If
                    End If
                End If

            Next
            If _personnelFirstTimeRun Then
                _personnelFirstTimeRun = False ' Only remove records the first time we run. We need all objects to be cached on adapter start for us to know if we need to remove them or not.
                ' Each leftover personnel document is queued for deletion. Its "SIP_" document is
                ' fetched one at a time and deleted too if it exists.
                For Each cs In cloudantPersonnel
                    uploadObjects.Add(New CloudantDeletionObject(cs.Id, cs.Revision))
                    Dim cloudantSIP As CloudantSignedInStaff = CloudantHelper.GetCloudantSignedInStaff(_cloudantEngine, $"SIP_{cs.Id}")
                    If cloudantSIP IsNot Nothing Then uploadObjects.Add(New CloudantDeletionObject(cloudantSIP.Id, cloudantSIP.Revision))
                Next
            End If
            ' The post is sent even when uploadObjects is empty. The other Push methods check the
            ' count before posting.
            _cloudantEngine.HttpPost("_bulk_docs", CloudantHelper.MakeBulkJson(uploadObjects, False))
            Return True
        Catch ex As Exception
            ' Any failure is logged to the event log and reported as False. Because the bulk
            ' post is the last step, nothing from this batch is posted once an exception is
            ' raised, so the cache goes back to the previous batch and the next call compares
            ' against that.
            _localDatastoreDbs = _cachedDatastoreDbs
            EventLog.WriteEntry("PushDBSRecords failed: " & ex.ToString(), EventLogEntryType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies sign-in and sign-out events to the person's staff document and "SIP_" document. The
    ''' cache swap happens before the null check, so a Nothing batch leaves no cached events, and
    ''' every event in the following batch is then treated as changed.
    ''' </summary>
    Private Function PushDBSEvents(dbsEvents As List(Of DBSEvent)) As Boolean
        _cachedDatastoreDbsEvent = _localDatastoreDbsEvent
        _localDatastoreDbsEvent = dbsEvents
        If dbsEvents Is Nothing Then
            CloudantEngine.WriteLog("dbsEvents is nothing :(")
            Return False
        End If
        Dim uploadObjects As New List(Of Object)
        Try
            For Each dbsEvent As DBSEvent In dbsEvents
                ' If DBS events haven't changed, then we don't want to push them
                If _cachedDatastoreDbsEvent IsNot Nothing Then
                    ' Events are matched to the previous batch by DBSID. FirstOrDefault picks the
                    ' first earlier event for that person to compare against.
                    Dim previousDbsEvent As DBSEvent = (From record In _cachedDatastoreDbsEvent Where record.DBSID = dbsEvent.DBSID).FirstOrDefault()
                    Dim previousDbsEventJson As String = previousDbsEvent.ToSerializedString()
                    Dim currentDbsEventJson = dbsEvent.ToSerializedString()
                    If previousDbsEventJson = currentDbsEventJson Then Continue For
                End If
                CloudantEngine.WriteLog($"PushDBSEvents pull Cloudant Staff member {dbsEvent.DBSID}")
                ' This check fixes the occurence when you get a null reference exception when location does not exist in the event set (happens very rarely) *Observed on DBS Live values
                If dbsEvent.Loc Is Nothing Then
                    dbsEvent.Loc = ""
                End If
                ' allow 1 second difference on Event Out to make sure it is counted later than a single IN/OUT event
                If dbsEvent.EventType = "OUT" Then
                    dbsEvent.EventDateTime = dbsEvent.EventDateTime.AddSeconds(1)
                End If
                ' Make sure that we aren't updating something with an older event
                Dim cloudantStaff As CloudantStaff = CloudantHelper.GetCloudantStaff(_cloudantEngine, dbsEvent.DBSID)
                Dim dbsAction As String = dbsEvent.EventType
                Dim actionTime As DateTime
                ' The event time snaps to the stored ActionTime when they lie within one second of
                ' each other. The converted strings then match, and the change checks below see no
                ' difference. Example: stored 10:00:00.4 and an OUT event at 09:59:59.8 become
                ' 10:00:00.8 after the added second; the gap is 0.4 s, so the time becomes
                ' 10:00:00.4. With no staff document, TryParse fails and no snapping happens.
                If DateTime.TryParse(cloudantStaff?.ActionTime, actionTime) Then
                    If actionTime > dbsEvent.EventDateTime.AddSeconds(-1) AndAlso
                        actionTime < dbsEvent.EventDateTime.AddSeconds(1) Then dbsEvent.EventDateTime = actionTime
                End If
                Dim dbsActionTime As String = CloudantHelper.ConvertDateTimeToString(dbsEvent.EventDateTime, False)

                ' An event whose person has no basic record is skipped, and nothing is queued for
                ' it.
                Dim dbsRecord As DBSRecord = _datastoreClient.GetBasicDBSRecord(dbsEvent.DBSID)
                If dbsRecord Is Nothing Then Continue For

                ' OUT events go through even for disabled records, so a sign-out still reaches the
                ' staff document. The signed-in document is only handled for enabled records,
                ' further down.
                If dbsRecord.EnableRecord OrElse dbsEvent.EventType = "OUT" Then


                    Dim scancodes As List(Of String) = _datastoreClient.GetScanCodesByUserID(dbsEvent.DBSID)
                    ' A new staff document takes its identity fields from the record. Its action,
                    ' time and location come from this event rather than from the record's last
                    ' activity.
                    If cloudantStaff Is Nothing Then
                        ' If there is no match, add a new one to the DB

                        Dim cloudStaff As New Staff With {
                            .Id = dbsRecord.ID,
                            .FirstName = dbsRecord.FirstName,
                            .LastName = dbsRecord.Surname,
                            .Email = dbsRecord.EmailAddress,
                            .UpdatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False),
                            .Type = "personnel",
                            .IsStaff = dbsRecord.MemberOfStaff,
                            .EvacGroup = dbsRecord.EvacuationGroup,
                            .evacassistance = dbsRecord.EvacAssistance,
                            .Counted = False,
                            .Action = If(dbsAction, String.Empty),
                            .ActionTime = dbsActionTime,
                            .AppType = "evac",
                            .CreatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False),
                            .Scancodes = scancodes,
                            .DbName = $"evac_{_entityId}",
                            .Location = dbsEvent.Loc,
                            .Position = dbsRecord.StaffPosition,
                            .ChangedSource = $"base_{_entityId}",
                            .RemoteWorking = dbsEvent.Loc = "Remote Working"
                        }
                        uploadObjects.Add(cloudStaff)

                        CloudantEngine.WriteLog($"PushDBSEvents writing new staff document for {dbsEvent.DBSID}")
                    Else
                        ' Otherwise, update existing entry in the DB
                        If cloudantStaff.Action <> dbsAction OrElse cloudantStaff.ActionTime <> dbsActionTime OrElse cloudantStaff.Location <> dbsEvent.Loc Then
                            cloudantStaff.Action = If(dbsAction, String.Empty)
                            cloudantStaff.ActionTime = dbsActionTime
                            cloudantStaff.Location = dbsEvent.Loc
                            cloudantStaff.Counted = False
                            cloudantStaff.UpdatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
                            cloudantStaff.ChangedSource = $"base_{_entityId}"
                            cloudantStaff.RemoteWorking = cloudantStaff.Location = "Remote Working"

                            uploadObjects.Add(cloudantStaff)
                            CloudantEngine.WriteLog($"PushDBSEvents writing change for {dbsEvent.DBSID}")
                        End If

                    End If

                    ' Only disabled records reach this point through an OUT event. They stop after
                    ' the staff update, and the test here looks at EnableRecord alone.
                    If Not dbsRecord.EnableRecord Then
                        CloudantEngine.WriteLog($"PushDBSEvents NOT writing SIP because MemberOfStaff {dbsRecord.MemberOfStaff} or EnableRecord {dbsRecord.EnableRecord}")
                        Continue For
                    End If

                    ' ok SIP paths *changes

                    Dim cloudantSip As CloudantSignedInStaff = CloudantHelper.GetCloudantSignedInStaff(_cloudantEngine, $"SIP_{dbsEvent.DBSID}")

                    ' A missing signed-in document is created as "signedInPersonnel" with
                    ' ActionSuccess True and an empty ErrorMessage, keyed "SIP_" plus the record
                    ' ID.
                    If cloudantSip Is Nothing Then
                        Dim newSIP = New SignedInStaff With {
                            .Id = $"SIP_{dbsRecord.ID}",
                            .FirstName = dbsRecord.FirstName,
                            .LastName = dbsRecord.Surname,
                            .IsStaff = dbsRecord.MemberOfStaff,
                            .Type = "signedInPersonnel",
                            .Action = If(dbsAction, String.Empty),
                            .evacassistance = dbsRecord.EvacAssistance,
                            .ActionTime = dbsActionTime,
                            .AppType = "evac",
                            .DbName = $"evac_{_entityId}",
                            .ChangedSource = $"base_{_entityId}",
                            .Position = dbsRecord.StaffPosition,
                            .Email = dbsRecord.EmailAddress,
                            .ActionSuccess = True,
                            .ErrorMessage = String.Empty,
                            .RemoteWorking = dbsEvent.Loc = "Remote Working"
                        }
                        uploadObjects.Add(newSIP)
                        CloudantEngine.WriteLog($"PushDBSEvents writing SIP for SIP_{dbsEvent.DBSID} as SIP is NEW")
                    Else
                        ' The signed-in document is rewritten only when its action or time
                        ' differs. A change of location alone leaves it untouched, even though its
                        ' RemoteWorking flag comes from the location.
                        If dbsActionTime <> cloudantSip.ActionTime OrElse
                                dbsAction <> cloudantSip.Action Then
                            cloudantSip.IsStaff = dbsRecord.MemberOfStaff
                            cloudantSip.evacassistance = dbsRecord.EvacAssistance
                            cloudantSip.Action = If(dbsAction, String.Empty)
                            cloudantSip.ActionTime = dbsActionTime
                            cloudantSip.ChangedSource = $"base_{_entityId}"
                            cloudantSip.RemoteWorking = dbsEvent.Loc = "Remote Working"
                            cloudantSip.ActionSuccess = True
                            cloudantSip.ErrorMessage = String.Empty
                            uploadObjects.Add(cloudantSip)
                            CloudantEngine.WriteLog($"PushDBSEvents writing SIP for SIP_{dbsEvent.DBSID} as Action {dbsAction} or ActionTime {dbsActionTime} changed")
                        Else
                            CloudantEngine.WriteLog($"PushDBSEvents NOT writing SIP for SIP_{dbsEvent.DBSID} as Action {cloudantSip.Action} or ActionTime {cloudantSip.ActionTime} NOT changed")
                        End If
                    End If
                End If
            Next
            ' A batch in which every event was unchanged, skipped or already current makes no
            ' request at all.
            If (uploadObjects.Count > 0) Then
                _cloudantEngine.HttpPost("_bulk_docs", CloudantHelper.MakeBulkJson(uploadObjects, False))
            End If

            Return True
        Catch ex As Exception
            _localDatastoreDbsEvent = _cachedDatastoreDbsEvent
            EventLog.WriteEntry("PushDBSEvents failed: " & ex.ToString(), EventLogEntryType.Error)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Creates or rewrites a "visitor" document for each visitor that changed since the last batch.
    ''' A photo from the datastore is attached when one is available, and otherwise a fixed
    ''' placeholder picture is used.
    ''' </summary>
    Private Function PushVisitors(localDatastoreVisitors As List(Of ExtendedVisitorDetails)) As Boolean
        _cachedDatastoreVisitors = _localDatastoreVisitors
        _localDatastoreVisitors = localDatastoreVisitors

        CloudantEngine.WriteLog("Line 2154, Attempting to add a cloudant visitor to the changes list")
        If localDatastoreVisitors Is Nothing Then Return False
        ' A Nothing batch returns False and an empty one returns True. Both return after the swap,
        ' so an empty batch becomes the cache for the next call.
        If Not localDatastoreVisitors.Any() Then Return True
        Try
            ' All visitor documents are downloaded once per call, whatever the batch size. They
            ' are matched in memory by VisitorID.
            Dim cloudantVisitors As List(Of CloudantVisitor) = CloudantHelper.GetListOfCloudantObjects(Of CloudantVisitor)(_cloudantEngine, "visitor")

            Dim uploadObjects As New List(Of Object)

            ' The embedded PNG is decoded, resized to 240 by 180 and re-encoded once per call. The
            ' same PictureAttachment instance is then shared by every visitor that gets no photo
            ' of its own.
            Dim attachmentImage As String = ImageToBase64(ResizeImage(Base64ToImage("iVBORw0KGgoAAAANSUhEUgAAAPAAAAC0CAQAAAAAlWljAAABH0lEQVR42u3RAQ0AAAzCsOPf9HVAOglrTtPFAsACLMACLMACLMCABViABViABViAAQuwAAuwAAuwAAswYAEWYAEWYAEWYMACLMACLMACLMCABViABViABViABRiwAAuwAAuwAAswYAEWYAEWYAEWYMACLMACLMACLMACDFiABViABViABRiwAAuwAAuwAAuwAAMWYAEWYAEWYAEGLMACLMACLMACDFiABViABViABViAAQuwAAuwAAuwAAMWYAEWYAEWYAEGLMACLMACLMACLMCABViABViABViAAQuwAAuwAAuwAAswYAEWYAEWYAEWYMACLMACLMACLMCABViABViABViABRiwAAuwAAuwAAswYAEWYAEWYAEWYMACrNYe6J4AtdAWxOcAAAAASUVORK5CYII="), 240, 180),
                                                         System.Drawing.Imaging.ImageFormat.Png)

            Dim attachment As New PictureAttachment With {
                .Picture = New Picture() With {
                    .ContentType = "image/png",
                    .ImageData = attachmentImage
                }
            }


            For Each visitor As ExtendedVisitorDetails In localDatastoreVisitors
                ' If it is a cached thing, then we don't want to push it.
                If _cachedDatastoreVisitors IsNot Nothing Then
                    ' Visitors are matched to the previous batch by BarcodeID, while the Cloudant
                    ' lookup below matches by VisitorID.
                    Dim previousVisitor As ExtendedVisitorDetails = (From record In _cachedDatastoreVisitors Where record.BasicDetails.BarcodeID = visitor.BasicDetails.BarcodeID).FirstOrDefault()
                    Dim previousVisitorJson As String = previousVisitor.ToSerializedString()
                    Dim currentVisitorJson As String = visitor.ToSerializedString()
                    If previousVisitorJson = currentVisitorJson Then Continue For
                End If

                ' Builds the visitor's scan code list from a single barcode.
                Dim scancodes As List(Of String) = CloudantHelper.GetScanCodeListFromStringArray(New String() {visitor.BasicDetails.BarcodeID})
                Dim cloudantVisitor As CloudantVisitor = cloudantVisitors.FirstOrDefault(Function(d) d.Id = visitor.BasicDetails.VisitorID)
                If cloudantVisitor Is Nothing Then

                    ' Build the visitor
                    Dim newVisitor As New Visitor With {
                        .Id = visitor.BasicDetails.VisitorID,
                        .FullName = visitor.BasicDetails.VisitorName,
                        .FirstName = String.Empty, ' Doesn't appear to be available APSW side for database turning cloudant in to a visitor
                        .LastName = visitor.BasicDetails.VisitorName,
                        .Email = String.Empty,
                        .evacassistance = visitor.BasicDetails.EvacAssistance,
                        .Company = If(visitor.BasicDetails.CompanyName, String.Empty),
                        .VehicleReg = If(visitor.BasicDetails.VehicleReg, String.Empty),
                        .Event = String.Empty,
                        .UpdatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False),
                        .Type = "visitor",
                        .Counted = False,
                        .Action = If(visitor.BasicDetails.LastActivity, String.Empty),
                        .ActionTime = CloudantHelper.ConvertDateTimeToString(visitor.BasicDetails.LastActivityTime, False),
                        .Location = If(visitor.BasicDetails.LastLocation, String.Empty),
                        .AppType = "evac",
                        .CreatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False),
                        .Visiting = If(visitor.BasicDetails.Visiting, String.Empty),
                        .Scancodes = scancodes,
                        .DbName = $"evac_{_entityId}",
                        .ChangedSource = $"base_{_entityId}",
                        .Attachments = attachment, ' THIS ISN'T WORKING HOW IT SHOULD BE, LOOK AT COMPARE FUNCTION, PULLING DOWN WHAT SHOULD BE SAME DATA YET AS NULL FLAGS
                        .ProfilePic = String.Empty
                    }

                    ' THIS IS A WORKAROUND FOR BROKEN NEWMOVEMENT PROCESS
                    Dim visitorPhotoResult As Dictionary(Of String, String) = _datastoreClient.GetVisitorPhoto(visitor.BasicDetails.VisitorID, False)
                    ' The placeholder is replaced only when a result exists and its "response"
                    ' entry is "OK". The same bitmap is resized twice: to a 240 by 180 PNG
                    ' attachment and to a 150 by 150 JPEG stored in ProfilePic. A missing
                    ' dictionary key raises an exception, which fails the whole batch.
                    If visitorPhotoResult IsNot Nothing AndAlso visitorPhotoResult.Item("response") = "OK" Then
                        Dim visitorPic = visitorPhotoResult.Item("ImageData")
                        Dim visitorBitmap As Bitmap = Base64ToImage(visitorPic)
                        visitorPic = ImageToBase64(ResizeImage(visitorBitmap, 240, 180), System.Drawing.Imaging.ImageFormat.Png)
                        newVisitor.Attachments = New PictureAttachment With {
                            .Picture = New Picture() With {
                                .ContentType = "image/png",
                                .ImageData = visitorPic
                            }
                        }
                        newVisitor.ProfilePic = ImageToBase64(ResizeImage(visitorBitmap, 150, 150), System.Drawing.Imaging.ImageFormat.Jpeg)
                    End If
                    ' END THIS IS A WORKAROUND FOR BROKEN NEWMOVEMENT PROCESS

                    CloudantEngine.WriteLog("Line 2222, Attempting to add a cloudant visitor to the changes list")
                    uploadObjects.Add(newVisitor)
                    CloudantEngine.WriteLog("cloudantChanges.Add(newCloudantVisitor) completed without any exception")
                Else
                    ' Every field but the creation time is rewritten whether or not it differs,
                    ' so any visitor that passed the cache check is queued. The attachment is
                    ' reset to the placeholder first, so a failed photo fetch replaces the
                    ' previous photo with the placeholder.
                    cloudantVisitor.FullName = visitor.BasicDetails.VisitorName
                    cloudantVisitor.FirstName = String.Empty
                    cloudantVisitor.evacassistance = visitor.BasicDetails.EvacAssistance
                    cloudantVisitor.LastName = visitor.BasicDetails.VisitorName
                    cloudantVisitor.Email = String.Empty
                    cloudantVisitor.Company = If(visitor.BasicDetails.CompanyName, String.Empty)
                    cloudantVisitor.VehicleReg = If(visitor.BasicDetails.VehicleReg, String.Empty)
                    cloudantVisitor.UpdatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
                    cloudantVisitor.Type = "visitor"
                    cloudantVisitor.Counted = False
                    ' Unlike the new-visitor path, Action has no empty-string fallback, so a
                    ' Nothing LastActivity is stored as Nothing.
                    cloudantVisitor.Action = visitor.BasicDetails.LastActivity
                    cloudantVisitor.ActionTime = CloudantHelper.ConvertDateTimeToString(visitor.BasicDetails.LastActivityTime, False)
                    cloudantVisitor.AppType = "evac"
                    ' The existing CreatedTime is kept, and it is set to now only when the
                    ' document has none.
                    cloudantVisitor.CreatedTime = If(cloudantVisitor.CreatedTime, CloudantHelper.ConvertDateTimeToString(DateTime.Now, False))
                    cloudantVisitor.Visiting = If(visitor.BasicDetails.Visiting, String.Empty)
                    cloudantVisitor.Scancodes = scancodes
                    cloudantVisitor.FullName = visitor.BasicDetails.VisitorName
                    cloudantVisitor.DbName = $"evac_{_entityId}"
                    cloudantVisitor.ChangedSource = $"base_{_entityId}"
                    cloudantVisitor.Location = If(visitor.BasicDetails.LastLocation, String.Empty)
                    cloudantVisitor.Attachments = attachment
                    cloudantVisitor.ProfilePic = String.Empty

                    ' THIS IS A WORKAROUND FOR BROKEN NEWMOVEMENT PROCESS
                    Dim visitorPhotoResult As Dictionary(Of String, String) = _datastoreClient.GetVisitorPhoto(visitor.BasicDetails.VisitorID, False)
                    ' This is the same photo rule as for new visitors. Without an OK result, the
                    ' placeholder assigned just above stays in place and ProfilePic stays empty.
                    If visitorPhotoResult IsNot Nothing AndAlso visitorPhotoResult.Item("response") = "OK" Then
                        Dim visitorPic = visitorPhotoResult.Item("ImageData")
                        Dim visitorBitmap As Bitmap = Base64ToImage(visitorPic)
                        visitorPic = ImageToBase64(ResizeImage(visitorBitmap, 240, 180), System.Drawing.Imaging.ImageFormat.Png)
                        cloudantVisitor.Attachments = New PictureAttachment With {
                            .Picture = New Picture() With {
                                .ContentType = "image/png",
                                .ImageData = visitorPic
                            }
                        }
                        cloudantVisitor.ProfilePic = ImageToBase64(ResizeImage(visitorBitmap, 150, 150), System.Drawing.Imaging.ImageFormat.Jpeg)
                    End If
                    ' END THIS IS A WORKAROUND FOR BROKEN NEWMOVEMENT PROCESS
                    CloudantEngine.WriteLog("Attempting to add a cloudant visitor to the changes list")
                    uploadObjects.Add(cloudantVisitor)
                    CloudantEngine.WriteLog("cloudantChanges.Add(newCloudantVisitor) completed without any exception")
                End If
            Next

            If uploadObjects.Count > 0 Then
                _cloudantEngine.HttpPost("_bulk_docs", CloudantHelper.MakeBulkJson(uploadObjects, True))
            End If


            Return True
        Catch ex As Exception
            ' Image decoding or resizing errors on photo data also end up here, so one bad photo
            ' fails the whole visitor batch.
            _localDatastoreVisitors = _cachedDatastoreVisitors
            EventLog.WriteEntry("PushVisitors failed: " & ex.ToString(), EventLogEntryType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates only the action fields of visitors that already have a Cloudant document; visitors
    ''' without one are never created here. It keeps a cache separate from PushVisitors, so both can
    ''' process the same list independently. Each document is written as soon as it is matched
    ''' rather than in one bulk post. An exception partway through therefore leaves the earlier
    ''' writes in Cloudant while the cache rolls back, and the next call writes those visitors
    ''' again.
    ''' </summary>
    Private Function PushVisitorActivity(localDatastoreVisitors As List(Of ExtendedVisitorDetails)) As Boolean
        _cachedDatastoreVisitorActivity = _localDatastoreVisitorActivity
        _localDatastoreVisitorActivity = localDatastoreVisitors
        If localDatastoreVisitors Is Nothing Then Return False
        Try
            Dim cloudantVisitors As List(Of CloudantVisitor) = CloudantHelper.GetListOfCloudantObjects(Of CloudantVisitor)(_cloudantEngine, "visitor")
            For Each visitor As ExtendedVisitorDetails In localDatastoreVisitors
                ' If it is a cached thing, then we don't want to push it.
                If _cachedDatastoreVisitorActivity IsNot Nothing Then
                    Dim previousVisitor As ExtendedVisitorDetails = (From record In _cachedDatastoreVisitorActivity Where record.BasicDetails.BarcodeID = visitor.BasicDetails.BarcodeID).FirstOrDefault()
                    Dim previousVisitorJson As String = previousVisitor.ToSerializedString()
                    Dim currentVisitorJson As String = visitor.ToSerializedString()
                    If previousVisitorJson = currentVisitorJson Then Continue For
                End If
                ' Matched by VisitorID within the full download above. UpdatedTime, Action,
                ' ActionTime and ChangedSource are the only fields changed.
                Dim cloudantVisitor As CloudantVisitor = cloudantVisitors.FirstOrDefault(Function(d) d.Id = visitor.BasicDetails.VisitorID)
                If cloudantVisitor IsNot Nothing Then
                    ' Update cloudant
                    cloudantVisitor.UpdatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
                    cloudantVisitor.Action = visitor.BasicDetails.LastActivity
                    cloudantVisitor.ActionTime = CloudantHelper.ConvertDateTimeToString(visitor.BasicDetails.LastActivityTime, False)
                    cloudantVisitor.ChangedSource = $"base_{_entityId}"
                    CloudantHelper.WriteCloudantObject(_cloudantEngine, cloudantVisitor)
                End If
            Next
            ' An empty batch still downloads all visitor documents before returning True.
            Return True
        Catch ex As Exception
            _localDatastoreVisitorActivity = _cachedDatastoreVisitorActivity
            EventLog.WriteEntry("PushVisitorActivity failed: " & ex.ToString(), EventLogEntryType.Error)
            Return False
        End Try
    End Function

#End Region


End Class
