Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Xml.Serialization
Imports GallaLia
Imports SelvoNia
Imports SyvoNor
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports SelvoNia.Structures
Imports EncDecLib
Imports System.Configuration.Install
Imports HardwareFingerprintGenerator

Partial Public Class CloudantService
    Inherits System.ServiceProcess.ServiceBase

    Private Function GetLocationList() As List(Of String)
        Dim FiveDaysAgo As Date = Date.Today.AddDays(-5)

        ' Start with DBS Events
        Dim DbsEvents As List(Of DBSEvent) = _datastoreClient.GetDBSEvents(FiveDaysAgo)
        Dim Locations As New List(Of String)
        Try
            ' If any source fails, its location list stays empty and the other sources are still
            ' read.
            Locations = DbsEvents.Select(Function(x) x.Loc).Distinct.ToList
        Catch
            'Final catch, somehow there are no locations. 
            'Do nothing and move on
        End Try
        'Strip out the hardcoded "Anywhere App" location.
        If Locations.Exists(Function(value) value = "Anywhere App") Then Locations.Remove("Anywhere App")

        'Then get all activity changed in Prebooks and add those locations
        Dim PrebookActivities As List(Of VisitorActivity) = _datastoreClient.GetPrebookActivityChanged(FiveDaysAgo)
        Dim ActivityLocations As New List(Of String)
        Try
            ActivityLocations = PrebookActivities.Select(Function(x) x.Location).Distinct.ToList
        Catch
            'Do nothing and move on
        End Try

        'Then get all activity changed in Visitor Log and add those locations
        Dim VisitorActivities As List(Of ExtendedVisitorDetails) = _datastoreClient.GetVisitorActivityChanged(FiveDaysAgo)
        Dim VisitorLocations As New List(Of String)
        Try
            VisitorLocations = VisitorActivities.Select(Function(x) x.BasicDetails.LastLocation).Distinct.ToList
        Catch
            'Do nothing and move on
        End Try

        'Then get all Pupil Events and add those locations
        Dim PupilEvents As List(Of PupilEvent) = _datastoreClient.GetPupilEvents(FiveDaysAgo, Now, "ALL", False)
        Dim PupilLocations As New List(Of String)
        Try
            PupilLocations = PupilEvents.Select(Function(x) x.LocID).Distinct.ToList
        Catch
            'Do nothing and move on
        End Try

        'Then combine all lists, and then strip out blank list entries.
        Dim AllLocations = Locations.Union(ActivityLocations.Union(VisitorLocations.Union(PupilLocations))).ToList
        Return AllLocations.Where(Function(list) Not String.IsNullOrEmpty(list)).ToList

    End Function

    ''' <summary>
    ''' Creates the DatastoreClient according to the stored ConnectionSettings.norleTra file
    ''' </summary>
    Private Function CreateDatastoreClient() As DatastoreClient
        'Use HardwareFingerprintGenerator to get machine-specific key (used to lock the contents of the ConnectionSettings.norleTra file)
        _encryptionKey = HardwareFingerprintGenerator.HardwareFingerprintGenerator.GetSafeIdentifierCpuBiosMbu()

        Dim EncryptedConnectionSettings As EncryptedConnectionSettings
        'Open and deserialize *ConnectionSettings.norleTra
        Using encXrmlFile As TextReader = New StreamReader("C:\ProgramData\NorleTra\NorleTra Core\1.0.0.0\ConnectionSettings.norleTra")
            'Setup so that we can read in *EncryptedConnectionSettings.norleTra 
            Dim xXmlEncryptedConnectionSettings As XmlSerializer = New XmlSerializer(GetType(EncryptedConnectionSettings))
            EncryptedConnectionSettings = CType(xXmlEncryptedConnectionSettings.Deserialize(encXrmlFile), EncryptedConnectionSettings)
        End Using

        'Decrypt fields using key from GetSafeIdentifierCpuBiosMbu
        _datastoreUrl = DecryptString(EncryptedConnectionSettings.BaseURL, _encryptionKey)
        _datastoreUsername = DecryptString(EncryptedConnectionSettings.Username, _encryptionKey)
        _datastorePassword = DecryptString(EncryptedConnectionSettings.Password, _encryptionKey)
        _datastorePartnerId = DecryptString(EncryptedConnectionSettings.PartnerId, _encryptionKey)

        'Create Datastore client and return it
        Return New DatastoreClient(_datastoreUrl, _datastoreUsername, _datastorePassword, _datastorePartnerId)

    End Function

    Private Sub SyncLocalCloudantSettingsFromNorleTraAnywhere()
        'Get the apiUsername and apiPassword from Datastore (if they exist)
        Dim cloudantApiUsername = _datastoreClient.GetSetting("<CloudantApiUser>")
        Dim cloudantApiPassword = _datastoreClient.GetSetting("<CloudantApiPassword>")
        _cloudantUrl = _datastoreClient.GetSetting("<CloudantUrl>")

        Dim cloudantUrlFromAnywhereServer = IAGet("getCloudantUrl", "", "cloudant_url")
        ' Throws before anything is stored, so a blank URL from the server never overwrites the
        ' stored one.
        If String.IsNullOrWhiteSpace(cloudantUrlFromAnywhereServer) Then
            Throw New Exception("NorleTra Anywhere returned an invalid Cloudant Url!")
        End If
        ' Credentials are fetched again when the forget flag is "1", when the stored URL differs
        ' from the server's URL, or when either credential is blank.
        If (_datastoreClient.GetSetting("<CloudantForgetDetails>") = "1") OrElse (_cloudantUrl <> cloudantUrlFromAnywhereServer) OrElse (String.IsNullOrWhiteSpace(cloudantApiUsername) OrElse String.IsNullOrWhiteSpace(cloudantApiPassword)) Then
            'Setting retrieved from DB has failed to meet 1 or more of the necessary criteria to allow use of it.
            _cloudantUrl = cloudantUrlFromAnywhereServer
            _datastoreClient.SetSetting("<CloudantUrl>", cloudantUrlFromAnywhereServer)
            'Retrieve the Api Key from NorleTra Anywhere.
            _keys = GetCloudantApiKeysFromNorleTraAnywhere(_entityId.ToString, _norletraAnywhereApiUsername, _norletraAnywhereApiPassword) '(cloudantPartner, cloudantApiKey)
            ' The settings are only written when the fetched keys differ from the stored ones.
            If (cloudantApiUsername <> _keys(0)) OrElse (cloudantApiPassword <> _keys(1)) Then
                'ApiKey retrieved from DB has failed to meet 1 or more of the necessary criteria / Doesn't match retrieved criteria. Replace.
                _datastoreClient.SetSetting("<CloudantApiUser>", _keys(0))
                _datastoreClient.SetSetting("<CloudantApiPassword>", _keys(1))
            End If
        Else
            'Existing settings retained, use DB settings.
            _keys = {cloudantApiUsername, cloudantApiPassword} '(cloudantPartner, cloudantApiKey)
        End If
    End Sub

    Protected Overrides Sub OnStop()
        ' The client may never have been created, hence the null check.
        _norletraAnywhereClient?.Dispose()
    End Sub

    ''' <summary>
    ''' Get my NorletraAnywhere Credentials
    ''' </summary>
    Private Function GetCloudantApiKeysFromNorleTraAnywhere(entityId As String, norletraAnywhereUsername As String, norletraAnywherePassword As String) As String()
        Dim NorletraAnywhereApiKeysURL = "https://appmanager.example/stationkey"
        Dim parameters As String
        Dim MyRestClient = New RestClient(NorletraAnywhereApiKeysURL) With {
            .Proxy = NorletraAnywhereSettings.MyProxy
        }
        Dim MyRestRequest = New RestRequest(Method.POST)
        MyRestRequest.AddHeader("cache-control", "no-cache")
        MyRestRequest.AddHeader("content-type", "application/json")

        Dim customerName = _datastoreClient.GetSetting("<CustomerName>")
        If customerName Is Nothing OrElse customerName = "" Then
            'Set the CustomerName value
            customerName = "Norletra Site"
        End If
        parameters = New JObject From {{"siteid", entityId}, {"sitename", customerName}, {"username", norletraAnywhereUsername}, {"passwd", norletraAnywherePassword}}.ToString(Newtonsoft.Json.Formatting.None)
        MyRestRequest.AddParameter("application/json", parameters, ParameterType.RequestBody)

        Try
            Dim MyRestResponse As IRestResponse = MyRestClient.Execute(MyRestRequest)
            CloudantEngine.WriteLog($"{NorletraAnywhereApiKeysURL} returned ({MyRestResponse.StatusCode})")
            ' The status code is logged before parsing, so a failed call still leaves a trace.
            Dim MyResponseJson = JObject.Parse(MyRestResponse.Content.ToString)

            Dim cloudantUsername As String = MyResponseJson("apiUsername").ToString
            Dim cloudantPassword As String = MyResponseJson("apiPassword").ToString

            Return {cloudantUsername, cloudantPassword}
        Catch ex As Exception
            ' Any failure, such as a network error, a body that is not JSON, or a missing field,
            ' gives two empty strings instead of an exception.
            Return {"", ""}
        End Try
    End Function

    Private Sub Heartbeat()
        Dim heartbeatResponse As String = Nothing
        Dim sitedetails As String = Nothing
        Try
            heartbeatResponse = NodeGet("getServerTime?rt=json")
            Dim heartbeatJson As JObject = JObject.Parse(heartbeatResponse)

            Dim remoteWorker = _datastoreClient.GetSetting("<RemoteWorker>")
            Dim remoteWorkerGpsEnabled = _datastoreClient.GetSetting("<RemoteWorkerGPSCoordinates>")

            ' The timestamp comes from the server's clock, not the local machine's. In the format
            ' below, "T" and "Z" are copied as literal characters.
            Dim unconverted_date As Date = CType(heartbeatJson("UTCDateTime"), Date)
            Dim converted_date As String = unconverted_date.ToString("yyyy-MM-ddTHH:mm:ssZ")
            sitedetails = _cloudantEngine.HttpGet("sitedetails")
            Dim sitedetailsJson As JObject = JObject.Parse(sitedetails)
            ' The current sitedetails document is read and written back whole, so any fields not
            ' touched here are kept as they are.
            sitedetailsJson("heartbeat_seen") = converted_date

            SetSiteCapacity(sitedetailsJson) 'ML10410 

            ' The remote working flags are only written when both settings exist. "1" means true
            ' and any other value means false.
            If Not String.IsNullOrEmpty(remoteWorker) And Not String.IsNullOrEmpty(remoteWorkerGpsEnabled) Then
                sitedetailsJson("RemoteWorking") = (remoteWorker = "1")
                sitedetailsJson("RemoteWorkerGPSCoordinates") = (remoteWorkerGpsEnabled = "1")
            End If

            sitedetails = sitedetailsJson.ToString
            _cloudantEngine.HttpPut("sitedetails", sitedetails)
        Catch ex As Exception
            ' Both raw responses are logged. If any step fails, the PUT is skipped and the
            ' exception is not rethrown.
            CloudantEngine.WriteLog($"Heartbeat threw an error: {ex}.{Environment.NewLine}IAServerTimeResponse={heartbeatResponse} & SiteDetails={sitedetails}")
        End Try
    End Sub


    ''' <summary>
    ''' RemoteCertificationValidationCallback accepting certificates that pass standard validation
    ''' Returns true only when there are no SSL policy errors
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="certificate"></param>
    ''' <param name="chain"></param>
    ''' <param name="sslPolicyErrors"></param>
    ''' <returns></returns>
    Public Function ValidateServerCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Returns False for any SSL policy error, including a name mismatch or a broken chain.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Private Function PruneStaffEvents(dbsEvents As List(Of DBSEvent)) As List(Of DBSEvent)
        Dim PrunedEvents As New List(Of DBSEvent)

        For Each dbsid As String In dbsEvents.Select(Function(event1) event1.DBSID).Distinct
            ' Keeps only the latest event per DBSID. OrderBy is stable, so when two events share a
            ' time, the one later in the input wins. Empty input gives an empty list.
            PrunedEvents.Add(dbsEvents.Where(Function(event1) event1.DBSID = dbsid).OrderBy(Function(x) x.EventDateTime).Last)
        Next
        Return PrunedEvents
    End Function

    ''' <summary>
    ''' Populates Pupil's MisAmMark, MisAmMarkTime, MisPmMark, & MisPmMarkTime.
    ''' </summary>
    ''' <param name="cloudantPupil">Cloudant's unique Pupil object.</param>
    ''' <param name="pupil">Datastore's generic PupilRecord object.</param>
    Private Sub UpdatePupilWithAttendanceMarks(ByVal cloudantPupil As Pupil, ByVal pupil As PupilRecord)
        ' The mark is copied first and then cleared below unless its timestamp falls on today's
        ' date. For example, an AM mark dated yesterday leaves both MisAmMark and MisAmMarkTime
        ' empty.
        cloudantPupil.MisAmMark = If(pupil.AMMark, String.Empty)
        If pupil.AMMarkDateTime IsNot Nothing AndAlso pupil.AMMarkDateTime.Value.Date = Date.Now.Date Then
            cloudantPupil.MisAmMarkTime = CloudantHelper.ConvertDateTimeToString(pupil.AMMarkDateTime.Value, True)
        Else
            cloudantPupil.MisAmMark = String.Empty
            cloudantPupil.MisAmMarkTime = String.Empty
        End If
        cloudantPupil.MisPmMark = If(pupil.PMMark, String.Empty)
        If pupil.PMMarkDateTime IsNot Nothing AndAlso pupil.PMMarkDateTime.Value.Date = Date.Now.Date Then
            cloudantPupil.MisPmMarkTime = CloudantHelper.ConvertDateTimeToString(pupil.PMMarkDateTime.Value, True)
        Else
            cloudantPupil.MisPmMark = String.Empty
            cloudantPupil.MisPmMarkTime = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Populates Pupil's MisAmMark, MisAmMarkTime, MisPmMark, & MisPmMarkTime.
    ''' </summary>
    ''' <param name="cloudantPupil">Cloudant's unique Pupil object.</param>
    ''' <param name="attendanceRegister">Datastore's unique FormAttendance list.</param>
    Private Sub UpdatePupilWithAttendanceMarks(ByVal cloudantPupil As Pupil, attendanceRegister As List(Of FormAttendance))
        ' Returns without changing the pupil when there is no SIMS connection, so the marks from
        ' the records store are left as they are.
        If _simsFunctions Is Nothing OrElse cloudantPupil Is Nothing OrElse attendanceRegister Is Nothing Then Return
        Dim currentDateTime As String = CloudantHelper.ConvertDateTimeToString(Date.Now, False)
        ' A mark is only overwritten when it differs. The stored time is the moment the change was
        ' seen here, not the time the mark was taken. Session values other than "am" or "pm", in
        ' any case, are ignored.
        For Each pupilSession As FormAttendance In attendanceRegister
            If pupilSession.PupilID = cloudantPupil.Id Then
                If pupilSession.Session.ToLower = "am" Then
                    If cloudantPupil.MisAmMark <> pupilSession.Mark Then
                        cloudantPupil.MisAmMark = pupilSession.Mark
                        cloudantPupil.MisAmMarkTime = currentDateTime
                    End If
                End If
                If pupilSession.Session.ToLower = "pm" Then
                    If cloudantPupil.MisPmMark <> pupilSession.Mark Then
                        cloudantPupil.MisPmMark = pupilSession.Mark
                        cloudantPupil.MisPmMarkTime = currentDateTime
                    End If
                End If
            End If
        Next
    End Sub

    Private Function BoolToInt(BoolVal) As Object
        ' In VB, CInt(True) is -1 and CInt(False) is 0. Math.Abs maps these to 1 and 0.
        Return Math.Abs(CInt(BoolVal))
    End Function

    Private Function CheckForChanges() As Dictionary(Of String, Boolean)
        Dim cloudantChanges = New Dictionary(Of String, Boolean)

        'We compare the updates retrieved from the Local Datastore (_latestTableUpdates) to the ones taken when the database 
        'was last synced (_lastSyncTimes). When we find a table that has been updated since then it is added as a table to be synced.

        For Each updateItem In _latestTableUpdates
            Dim lastSyncTime As Date
            ' A table counts as changed when its update time is later than its last full sync
            ' time. For example, last sync 09:00 and update 09:05 gives True.
            If _lastSyncTimes.TryGetValue(updateItem.Key, lastSyncTime) Then
                If updateItem.Value > lastSyncTime Then
                    cloudantChanges.Add(updateItem.Key, True)
                    Continue For
                End If
            End If

            ' Otherwise it is compared with the update time seen on an earlier pass. The first
            ' time a table is seen, its time is only recorded and the table reports False, so it
            ' does not count as a change.
            Dim currentSyncTime As DateTime
            Dim key = updateItem.Key
            If _currentTableUpdates.TryGetValue(key, currentSyncTime) Then
                If updateItem.Value > currentSyncTime Then
                    _currentTableUpdates(key) = updateItem.Value
                    cloudantChanges.Add(updateItem.Key, True)
                    Continue For
                End If
            Else
                _currentTableUpdates.Add(key, updateItem.Value)
            End If

            ' Every table in _latestTableUpdates gets exactly one entry, so callers can index the
            ' result by any table name from that source.
            cloudantChanges.Add(updateItem.Key, False)
        Next

        Return cloudantChanges
    End Function

    Private Sub CreateLastSyncTimes()
        Dim midnightToday = Date.Today
        ' DBS starts at 1900-01-01, so any DBS update time counts as newer on the first pass. All
        ' other tables start at midnight today, so only today's changes are picked up.
        _lastSyncTimes = New Dictionary(Of String, DateTime) From {
            {"DBS", Date.Parse("1900-01-01")},
            {"DBSEvents", midnightToday},
            {"PrebookActivity", midnightToday},
            {"Prebooked", midnightToday},
            {"Visitors", midnightToday},
            {"VisitorActivity", midnightToday},
            {"PupilEvent", midnightToday},
            {"Pupils", midnightToday},
            {"Events", midnightToday},
            {"ClubEvent", midnightToday}
        }
    End Sub

    ''' <summary>
    ''' Check DBS permissions on local Norletra and compares them to the ones on Cloudant.
    ''' Cloudant is updated to match those from local Norletra.
    ''' </summary>
    Private Sub HandleDbsPermissionsChanges()
        Dim localNorletraPermissions = GetLocalNorletraUserPermissions(Nothing)
        Dim anywherePermissions = GetAnywhereStaffPermissions("")
        UpdateAnywherePermissions(localNorletraPermissions, anywherePermissions)
    End Sub

    ''' <summary>
    ''' Lists all changes in local Pupils and if changes are found it adds them to _lastPupilSyncData if they don't exist, updates if they exist!
    ''' </summary>
    ''' <param name="cloudantChanges"></param>
    Private Sub SyncLocalCloudantPupils(cloudantChanges As List(Of Object))
        For Each updatedRecord In cloudantChanges
            ' A deletion only removes the cached pupil. Records of any type other than deletion or
            ' Pupil are skipped.
            Dim CloudantDeleteObject = TryCast(updatedRecord, CloudantDeletionObject)
            If CloudantDeleteObject IsNot Nothing Then
                'This is a Deletion Document and Datastore deletions are not currently supported.
                If _lastPupilSyncData.ContainsKey(CloudantDeleteObject.Id) Then _lastPupilSyncData.Remove(CloudantDeleteObject.Id)
            Else
                Dim pupil = TryCast(updatedRecord, Pupil)
                If pupil IsNot Nothing Then
                    Dim savedPupil As Pupil
                    ' A new pupil is cached by reference.
                    If Not _lastPupilSyncData.TryGetValue(pupil.Id, savedPupil) Then
                        _lastPupilSyncData.Add(pupil.Id, pupil)
                    Else
                        ' An existing entry is updated field by field in place, so every holder of
                        ' the cached object sees the change. Id is not copied because it is the
                        ' key.
                        savedPupil.Action = pupil.Action
                        savedPupil.ActionTime = pupil.ActionTime
                        savedPupil.AppType = pupil.AppType
                        savedPupil.ChangedSource = pupil.ChangedSource
                        savedPupil.Counted = pupil.Counted
                        savedPupil.CreatedTime = pupil.CreatedTime
                        savedPupil.DbName = pupil.DbName
                        savedPupil.FirstName = pupil.FirstName
                        savedPupil.Form = pupil.Form
                        savedPupil.IsEarlyLeaver = pupil.IsEarlyLeaver
                        savedPupil.IsLateArrival = pupil.IsLateArrival
                        savedPupil.IsSixthForm = pupil.IsSixthForm
                        savedPupil.LastName = pupil.LastName
                        savedPupil.Location = pupil.Location
                        savedPupil.MisAmMark = pupil.MisAmMark
                        savedPupil.MisAmMarkTime = pupil.MisAmMarkTime
                        savedPupil.MisPmMark = pupil.MisPmMark
                        savedPupil.MisPmMarkTime = pupil.MisPmMarkTime
                        savedPupil.Scancodes = pupil.Scancodes
                        savedPupil.TripName = pupil.TripName
                        savedPupil.Type = pupil.Type
                        savedPupil.UpdatedTime = pupil.UpdatedTime
                        savedPupil.Year = pupil.Year
                        savedPupil.AutoAccount = pupil.AutoAccount
                    End If
                End If
            End If
        Next
    End Sub

    Private Sub RefreshRegister()
        Dim timer = Stopwatch.StartNew()
        Try
            ' The lock is held while the pupil list and the register are replaced together, so
            ' readers of _attendanceRegister do not see one of them updated without the other.
            _attendanceRegisterLock.Wait()
            _localDatastorePupils = _datastoreClient.GetPupilList(True)
            Dim groupIds = _localDatastorePupils.Select(Function(x) x.BaseGroupID).Distinct.ToList
            _simsFunctions?.SetStudents(_localDatastorePupils)
            ' This is Nothing when there is no SIMS connection.
            _attendanceRegister = _simsFunctions?.GetAttendances(groupIds)
        Finally
            timer.Stop()
            CloudantEngine.WriteLog($"RefreshRegister took {timer.ElapsedMilliseconds}ms")
            _attendanceRegisterLock.Release()
            ' This is set even when the refresh throws.
            _pupilFirstTimeRun = True
        End Try
    End Sub

End Class
