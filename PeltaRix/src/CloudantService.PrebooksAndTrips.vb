Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports SelvoNia.Structures

Partial Public Class CloudantService
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Writes a prebookedVisitor document for each prebook that changed since the previous batch.
    ''' A stored document keeps its action, scan codes, attachments and notified flag, which the
    ''' local prebook does not hold. Nothing counts as failure, an empty list as success.
    ''' </summary>
    Private Function PushPrebooked(prebooks As List(Of BasicPreBookedDetails)) As Boolean
        _cachedDatastorePrebooks = _localDatastorePrebooks
        _localDatastorePrebooks = prebooks
        If prebooks Is Nothing Then Return False
        If Not prebooks.Any() Then Return True
        Try
            Dim cloudantPrebooks As List(Of CloudantPrebooked) = CloudantHelper.GetListOfCloudantObjects(Of CloudantPrebooked)(_cloudantEngine, "prebookedVisitor")
            Dim uploadObjects As New List(Of Object)
            For Each prebook As BasicPreBookedDetails In prebooks
                If _cachedDatastorePrebooks IsNot Nothing Then
                    Dim previousPrebook As BasicPreBookedDetails = _cachedDatastorePrebooks.FirstOrDefault(Function(p) p.PreBookedID = prebook.PreBookedID)
                    If previousPrebook.ToSerializedString() = prebook.ToSerializedString() Then Continue For
                End If
                Dim cloudantPrebook As CloudantPrebooked = cloudantPrebooks.FirstOrDefault(Function(p) p.Id = prebook.PreBookedID)
                If cloudantPrebook Is Nothing Then
                    uploadObjects.Add(CreatePrebookedDocument(prebook))
                Else
                    CopyPrebookDetails(prebook, cloudantPrebook)
                    uploadObjects.Add(cloudantPrebook)
                End If
            Next
            If uploadObjects.Count > 0 Then
                _cloudantEngine.HttpPost("_bulk_docs", CloudantHelper.MakeBulkJson(uploadObjects, True))
            End If
            Return True
        Catch ex As Exception
            _localDatastorePrebooks = _cachedDatastorePrebooks
            EventLog.WriteEntry("PushPrebooked failed: " & ex.ToString(), EventLogEntryType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the action, time and location of each prebook's latest activity on its stored
    ''' document. A prebook without a document gets one when it is among the given prebooks;
    ''' otherwise its activity waits until the prebook is pushed.
    ''' </summary>
    Private Function PushPrebookActivity(prebooks As List(Of BasicPreBookedDetails), prebookActivity As List(Of VisitorActivity)) As Boolean
        _cachedDatastorePrebookActivity = _localDatastorePrebookActivity
        _localDatastorePrebookActivity = prebookActivity
        If prebookActivity Is Nothing Then Return False
        If Not prebookActivity.Any() Then Return True
        Try
            Dim cloudantPrebooks As List(Of CloudantPrebooked) = CloudantHelper.GetListOfCloudantObjects(Of CloudantPrebooked)(_cloudantEngine, "prebookedVisitor")
            Dim uploadObjects As New List(Of Object)
            Dim previousLatest As List(Of VisitorActivity) = If(_cachedDatastorePrebookActivity Is Nothing, Nothing, LatestPrebookActivity(_cachedDatastorePrebookActivity))
            For Each activity As VisitorActivity In LatestPrebookActivity(prebookActivity)
                If previousLatest IsNot Nothing Then
                    Dim previousActivity As VisitorActivity = previousLatest.FirstOrDefault(Function(a) a.PreBookedID = activity.PreBookedID)
                    If previousActivity.ToSerializedString() = activity.ToSerializedString() Then Continue For
                End If
                Dim prebookDocument As Prebooked = cloudantPrebooks.FirstOrDefault(Function(p) p.Id = activity.PreBookedID)
                If prebookDocument Is Nothing Then
                    Dim prebook As BasicPreBookedDetails = prebooks?.FirstOrDefault(Function(p) p.PreBookedID = activity.PreBookedID)
                    If prebook Is Nothing Then Continue For
                    prebookDocument = CreatePrebookedDocument(prebook)
                End If
                prebookDocument.Action = If(activity.Action, String.Empty)
                prebookDocument.ActionTime = CloudantHelper.ConvertDateTimeToString(activity.ActionDateTime, False)
                prebookDocument.Location = If(activity.Location, String.Empty)
                prebookDocument.UpdatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
                prebookDocument.ChangedSource = $"base_{_entityId}"
                uploadObjects.Add(prebookDocument)
            Next
            If uploadObjects.Count > 0 Then
                _cloudantEngine.HttpPost("_bulk_docs", CloudantHelper.MakeBulkJson(uploadObjects, True))
            End If
            Return True
        Catch ex As Exception
            _localDatastorePrebookActivity = _cachedDatastorePrebookActivity
            EventLog.WriteEntry("PushPrebookActivity failed: " & ex.ToString(), EventLogEntryType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The last activity of each prebook; activity at the same time keeps the input order.
    ''' </summary>
    Private Shared Function LatestPrebookActivity(prebookActivity As List(Of VisitorActivity)) As List(Of VisitorActivity)
        Return prebookActivity.GroupBy(Function(a) a.PreBookedID).Select(Function(g) g.OrderBy(Function(a) a.ActionDateTime).Last()).ToList()
    End Function

    ''' <summary>
    ''' Called when the prebook table changed but no prebook did, which is what a local deletion
    ''' looks like: deletes every stored prebook that is not among today's and future local
    ''' prebooks. An empty local list cannot be told apart from a failed read, so nothing is deleted
    ''' on it.
    ''' </summary>
    Private Sub DeleteCloudantPrebooksIfMissingFromLocal()
        Try
            Dim localPrebooks As List(Of ExtendedPrebookDetails) = _datastoreClient.GetPrebookedFuture()
            If localPrebooks Is Nothing OrElse localPrebooks.Count = 0 Then Return
            Dim localPrebookIds As New HashSet(Of String)(localPrebooks.Select(Function(p) p.BasicDetails.PreBookedID))
            Dim cloudantPrebooks As List(Of CloudantPrebooked) = CloudantHelper.GetListOfCloudantObjects(Of CloudantPrebooked)(_cloudantEngine, "prebookedVisitor")
            If cloudantPrebooks Is Nothing Then Return
            Dim deletions As List(Of Object) = cloudantPrebooks.Where(Function(p) Not localPrebookIds.Contains(p.Id)).
                Select(Function(p) CObj(New CloudantDeletionObject(p.Id, p.Revision))).ToList()
            If deletions.Count > 0 Then
                _cloudantEngine.HttpPost("_bulk_docs", CloudantHelper.MakeBulkJson(deletions, False))
            End If
        Catch ex As Exception
            EventLog.WriteEntry("DeleteCloudantPrebooksIfMissingFromLocal failed: " & ex.ToString(), EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' A new prebookedVisitor document, not yet acted on.
    ''' </summary>
    Private Function CreatePrebookedDocument(prebook As BasicPreBookedDetails) As Prebooked
        Dim prebookDocument As New Prebooked With {
            .Id = prebook.PreBookedID,
            .Type = "prebookedVisitor",
            .AppType = "evac",
            .Counted = False,
            .Notified = False,
            .Action = String.Empty,
            .ActionTime = String.Empty,
            .Scancodes = New List(Of String),
            .CreatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
        }
        CopyPrebookDetails(prebook, prebookDocument)
        Return prebookDocument
    End Function

    Private Sub CopyPrebookDetails(prebook As BasicPreBookedDetails, prebookDocument As Prebooked)
        prebookDocument.FirstName = If(prebook.FirstName, String.Empty)
        prebookDocument.LastName = If(prebook.Surname, String.Empty)
        prebookDocument.FullName = $"{prebook.FirstName} {prebook.Surname}".Trim()
        prebookDocument.Email = If(prebook.EMailAddress, String.Empty)
        prebookDocument.Company = If(prebook.Company, String.Empty)
        prebookDocument.VehicleReg = If(prebook.VehicleReg, String.Empty)
        prebookDocument.Comments = If(prebook.Comments, String.Empty)
        prebookDocument.Event = If(prebook.EventName, String.Empty)
        prebookDocument.VisitingGuid = If(prebook.DBSID, String.Empty)
        prebookDocument.Visiting = If(prebook.Visiting, String.Empty)
        prebookDocument.VisitPlannedStart = CloudantHelper.ConvertDateTimeToString(prebook.Expected, False)
        prebookDocument.Location = If(prebook.LastLocation, String.Empty)
        prebookDocument.UpdatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
        prebookDocument.DbName = $"evac_{_entityId}"
        prebookDocument.ChangedSource = $"base_{_entityId}"
    End Sub

    ''' <summary>
    ''' Writes one trip document, TRIP_{group tracking id}, for each group tracking activity that is
    ''' the latest event of some pupil today, listing those pupils with their action. The trip is
    ''' OUT while any of them is still out, and ends at the last return. With the Advanced Trip
    ''' Management licence each pupil carries medical, dietary and emergency contact details.
    ''' Stored trips that no pupil's latest event names any more, such as earlier days' trips, are
    ''' deleted.
    ''' </summary>
    Private Function PushTripEvents(pupilEvents As List(Of PupilEvent)) As Boolean
        If pupilEvents Is Nothing Then Return False
        Try
            Dim cloudantTrips As List(Of CloudantTrip) = CloudantHelper.GetListOfCloudantObjects(Of CloudantTrip)(_cloudantEngine, "trip")
            If cloudantTrips Is Nothing Then Return False
            Dim pupils As List(Of PupilRecord) = _datastoreClient.GetPupilList(True)
            Dim tripEvents = pupilEvents.GroupBy(Function(e) e.PupilID).
                Select(Function(g) g.OrderBy(Function(e) e.EventDateTime).Last()).
                Where(Function(e) Not String.IsNullOrEmpty(e.GroupTrackingID)).
                GroupBy(Function(e) e.GroupTrackingID).ToList()
            Dim destinations As List(Of Destination) = _datastoreClient.ListDestinations()
            Dim uploadObjects As New List(Of Object)

            For Each tripGroup In tripEvents
                Dim tripId As String = $"TRIP_{tripGroup.Key}"
                Dim tripDocument As Trip = cloudantTrips.FirstOrDefault(Function(t) t.Id = tripId)
                If tripDocument Is Nothing Then
                    tripDocument = New Trip With {.Id = tripId, .CreatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)}
                End If
                Dim activity As GroupTrackingActivity = _datastoreClient.GetGroupTrackingActivity(tripGroup.Key)
                ' A finished activity is no longer listed, so a stored trip keeps its names.
                If activity IsNot Nothing Then
                    tripDocument.Name = If(activity.ActivityName, String.Empty)
                    tripDocument.Destination = If(destinations?.FirstOrDefault(Function(d) d.ID = activity.DestinationID)?.Name, String.Empty)
                    tripDocument.StaffMember = activity.StaffMembers?.ToArray()
                End If
                tripDocument.Type = "trip"
                tripDocument.StaffMember = If(tripDocument.StaffMember, New String() {})
                tripDocument.Action = If(tripGroup.Any(Function(e) e.EventType = "OUT"), "OUT", "IN")
                tripDocument.ActionTime = CloudantHelper.ConvertDateTimeToString(tripGroup.Max(Function(e) e.EventDateTime), False)
                tripDocument.EndTime = If(tripDocument.Action = "IN", tripDocument.ActionTime, String.Empty)
                tripDocument.LastUpdated = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
                tripDocument.dbname = $"evac_{_entityId}"
                tripDocument.ChangedSource = $"base_{_entityId}"
                tripDocument.Pupils = New List(Of PupilDetails)
                For Each tripEvent In tripGroup
                    Dim pupil As PupilRecord = pupils.FirstOrDefault(Function(p) p.PupilID = tripEvent.PupilID)
                    If pupil Is Nothing Then Continue For
                    Dim details = PupilDetails.CreateFrom(pupil)
                    details.Action = tripEvent.EventType
                    details.ActionTime = CloudantHelper.ConvertDateTimeToString(tripEvent.EventDateTime, False)
                    If _latestSyncAdvancedTripEnabled Then
                        MedicalInfoHelper.UpdateMedicalInfo(details, _datastoreClient.GetPupilMedicalConditions(pupil.PersonID))
                        DietaryInfoHelper.UpdateDietaryInfo(details, _datastoreClient.GetPupilDietraryRequirements(pupil.PersonID))
                        ContactInfoHelper.UpdateContactInfo(details, _datastoreClient.GetPupilEmergencyContacts(pupil.PersonID))
                    End If
                    tripDocument.Pupils.Add(details)
                Next
                uploadObjects.Add(tripDocument)
            Next

            For Each finishedTrip In cloudantTrips.Where(Function(t) Not tripEvents.Any(Function(g) $"TRIP_{g.Key}" = t.Id))
                uploadObjects.Add(New CloudantDeletionObject(finishedTrip.Id, finishedTrip.Revision))
            Next
            If uploadObjects.Count > 0 Then
                _cloudantEngine.HttpPost("_bulk_docs", CloudantHelper.MakeBulkJson(uploadObjects, True))
            End If
            Return True
        Catch ex As Exception
            EventLog.WriteEntry("PushTripEvents failed: " & ex.ToString(), EventLogEntryType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A new bitmap of exactly the given size; the picture is stretched to fill it.
    ''' </summary>
    Public Shared Function ResizeImage(image As Image, width As Integer, height As Integer) As Image
        Dim resized As New Bitmap(width, height)
        Using canvas As Graphics = Graphics.FromImage(resized)
            canvas.CompositingQuality = CompositingQuality.HighQuality
            canvas.InterpolationMode = InterpolationMode.HighQualityBicubic
            canvas.SmoothingMode = SmoothingMode.HighQuality
            canvas.PixelOffsetMode = PixelOffsetMode.HighQuality
            canvas.DrawImage(image, New Rectangle(0, 0, width, height))
        End Using
        Return resized
    End Function

    ''' <summary>
    ''' Decodes base64 image data (PNG, JPEG, ...) into a bitmap that no longer needs the data.
    ''' </summary>
    Public Shared Function Base64ToImage(base64Data As String) As Bitmap
        Using stream As New MemoryStream(Convert.FromBase64String(base64Data))
            Using decoded As Image = Image.FromStream(stream)
                Return New Bitmap(decoded)
            End Using
        End Using
    End Function

End Class
