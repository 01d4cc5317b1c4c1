Imports System.Configuration.Install
Imports System.Net
Imports System.Net.Http
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading
Imports EncDecLib
Imports GallaLia
Imports SelvoNia
Imports SelvoNia.Structures
Imports Microsoft.VisualBasic.ApplicationServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Timers
Imports PeltaRix.DatastoreClient

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class CloudantService
    Inherits ServiceBase

    Private Const TSL1_CLOUDANT_URL As String = "https://sync.vendorportal.example"

    Private Const EventLogName As String = "NorletraAnywhereApp"

    'Cloud based variables to retrieve from Cloud DB
    Private _encryptionKey As String
    ''' <summary>
    ''' Default entity id only. CreateAnywhereClients overwrites it from the datastore before either
    ''' HTTP client is built, and both base addresses embed it as rest/&lt;id&gt;/.
    ''' </summary>
    Private _entityId As Integer = 3719

    ''' <summary>
    ''' The API username and password are filled by CreateAnywhereClients and sent by
    ''' LoginToAnywhere as query parameters.
    ''' </summary>
    Private _norletraAnywhereApiUsername As String
    Private _norletraAnywhereApiPassword As String
    ''' <summary>
    ''' Stays Nothing until CreateAnywhereClients runs, so IAGet and WriteAnywherePermissions need
    ''' that call first. Its base address ends in rest/&lt;entity id&gt;/, and the relative paths
    ''' they pass resolve beneath it.
    ''' </summary>
    Private _norletraAnywhereClient As HttpClient
    ''' <summary>
    ''' Client used only by NodeGet. It is built the same way as the Anywhere client and shares the
    ''' same proxy settings.
    ''' </summary>
    Private _nodeClient As HttpClient
    Private _cloudantUrl As String = "https://vendoraccount.cloudant.example"
    Private _datastoreUrl As String
    Private _datastoreUsername As String = "service@vendorportal.example"
    Private _datastorePassword As String = "<DATASTORE_PASSWORD>"
    Private _datastorePartnerId As String = "<DATASTORE_PARTNER_ID>"
    Private _fullEvacEnabled As Boolean = False
    Private _usingCloudMis As Boolean = False

    ''' <summary>
    ''' Proxy settings are cached here for the life of the service. CreateHttpClient fills them from
    ''' the datastore only while ProxyAddress is Nothing, so later clients reuse the same values.
    ''' </summary>
    Private ReadOnly NorletraAnywhereSettings As New NorletraAnywhereSettings

    Private _latestTableUpdates As New Dictionary(Of String, DateTime)
    Private _currentTableUpdates As New Dictionary(Of String, DateTime)
    Private _tableChangesRequired As Dictionary(Of String, Boolean)

    Private _lastSyncTimes As Dictionary(Of String, DateTime)
    Private _lastPupilSyncData As Dictionary(Of String, Pupil)
    Private _attendanceRegister As List(Of FormAttendance)
    Private _latestSyncAdvancedTripEnabled As Boolean
    Private _personnelFirstTimeRun As Boolean = True
    Private _pupilFirstTimeRun As Boolean = True

    ''' <summary>
    ''' With an initial and maximum count of 1, this semaphore lets one holder at a time work with
    ''' the attendance register.
    ''' </summary>
    Private ReadOnly _attendanceRegisterLock As New SemaphoreSlim(1, 1)

    Private _localDatastorePupils As List(Of PupilRecord)
    Private _todaysDatastorePupilsWithClub As List(Of PupilRecord)
    Private _cachedDatastorePupils As List(Of PupilRecord) = Nothing
    Private _localDatastoreDbs As List(Of DBSRecord) = Nothing
    Private _cachedDatastoreDbs As List(Of DBSRecord) = Nothing
    'local event record = a record of when which pupil was using which dbs, cached event record is this diff from the cloud to weed out which events are new.
    Private _localDatastoreDbsEvent As List(Of DBSEvent) = Nothing
    Private _cachedDatastoreDbsEvent As List(Of DBSEvent) = Nothing
    Private _localDatastoreVisitors As List(Of ExtendedVisitorDetails) = Nothing
    Private _cachedDatastoreVisitors As List(Of ExtendedVisitorDetails) = Nothing
    Private _localDatastoreVisitorActivity As List(Of ExtendedVisitorDetails) = Nothing
    Private _cachedDatastoreVisitorActivity As List(Of ExtendedVisitorDetails) = Nothing
    Private _localDatastorePrebooks As List(Of BasicPreBookedDetails) = Nothing
    Private _cachedDatastorePrebooks As List(Of BasicPreBookedDetails) = Nothing
    Private _localDatastorePrebookActivity As List(Of VisitorActivity) = Nothing
    Private _cachedDatastorePrebookActivity As List(Of VisitorActivity) = Nothing
    Private _isClubDoc As Boolean = False
    Private _localClubs As List(Of Club)

    Private ReadOnly _sixthFormYearGroups As New HashSet(Of String)

    Private _localScancodes As Dictionary(Of String, List(Of String))
    Private _localEvents As List(Of EventDetails)

    Private _heartbeatTimer As Timers.Timer

    Private _autoAccount As Boolean
    Private _autoAccountAbsenceMarks As String

    Private Const REGISTER_INTERVAL As Integer = 300000
    Private Const CHANGES_INTERVAL As Integer = 10000
    Private Const HEARTBEAT_INTERVAL As Integer = 60000

    Private _cloudantEngine As CloudantEngine
    Private _datastoreClient As DatastoreClient
    Private _simsFunctions As SimsFunctions

    Private _changesSync As SyncManager
    Private _registerSync As SyncManager

    Private _cloudantLongPoll As LongPoll

    Private _keys As String()

    Private ReadOnly _eventLog As New EventLog

    ''' <summary>
    ''' Set by CheckAnywhereLicence and sent by RefreshSiteSettingsonIA. Until a licence is checked,
    ''' the flag is False and the expiry string is Nothing, which interpolates into the settings URL
    ''' as an empty value.
    ''' </summary>
    Private _hasAnywhereLicence As Boolean
    Private _anywhereLicenceExpires As String

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

#Region "General begins the OnStart"
    ''' <summary>OnStart</summary>
    ''' <remarks>Starts up main processes. Called when starting the service.</remarks>
    Protected Overrides Sub OnStart(args As String())
        ' Any exception from Start is logged and the process exits with code 1, so the service
        ' does not keep running after a failed start.
        Try
            Start()
        Catch ex As Exception
            ' Writing to the event log can itself throw. That error is swallowed so that
            ' Environment.Exit is still reached.
            Try
                _eventLog.WriteEntry($"Failed to start service, error: {ex.Message}", EventLogEntryType.Error)
            Catch
            End Try
            Environment.Exit(1)
        End Try
    End Sub

    ''' <summary>
    ''' Queries WMI's Win32_OperatingSystem class and returns the Caption of the last instance
    ''' enumerated. If no instance comes back, os is never assigned and Nothing is returned.
    ''' </summary>
    Private Function GetOSVersion() As String

        Dim ObjGetOS As New Management.ManagementClass("Win32_OperatingSystem")
        Dim ObjGetOSInstance As Management.ManagementObjectCollection = ObjGetOS.GetInstances
        Dim os As String

        For Each ObjMgmt As Management.ManagementObject In ObjGetOSInstance
            os = CType(ObjMgmt("Caption"), String)
            ' Each management object is disposed as soon as its caption is read. The collection
            ' and the class are disposed afterwards.
            ObjMgmt.Dispose()
        Next

        ObjGetOSInstance.Dispose()
        ObjGetOS.Dispose()
        Return os

    End Function

    ''' <summary>AskIAForCloudant</summary>
    ''' <returns>Boolean</returns>
    ''' <remarks>Asks Norletra Anywhere if our site is configured to use Cloudant.</remarks>
    Private Function AskIAForCloudant() As Boolean


        ' IAGet returns an empty string on any communication failure. JObject.Parse then throws
        ' and the catch returns False, so an unreachable server reads as "not using Cloudant".
        Dim jsonData As String = IAGet("appUseCloudant", "?rt=json")

        Try
            Dim parsedData As JObject = JObject.Parse(jsonData)
            ' Only the value 1 counts as enabled. 0 or any other number falls through to False.
            If CInt(parsedData("use_cloudant")) = 1 Then
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Records the licence as present, along with its expiry text, even when it has already
    ''' expired. Only the return value says whether it is still current.
    ''' </summary>
    Private Function CheckAnywhereLicence(licence As Lic) As Boolean

        If licence Is Nothing Then
            Return False
        End If

        Try
            ' The fixed-width year-to-second format makes plain string comparison follow time
            ' order, because the first differing digit decides.
            Dim expires As String = licence.ExpiryDate.ToString("yyyy-MM-ddTHH:mm:ss")
            _hasAnywhereLicence = True
            _anywhereLicenceExpires = expires

            ' An expiry equal to the current second compares as not greater, so it counts as
            ' expired.
            If expires > Now.ToString("yyyy-MM-ddTHH:mm:ss") Then
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns the first licence whose Description matches exactly. It returns Nothing when none
    ''' match or when the list is empty or unavailable, and only the unavailable case is logged.
    ''' </summary>
    Private Function GetLicenseFromDB(description As String) As Lic


        Dim licences As List(Of Lic) = _datastoreClient.GetLicences()

        If (licences Is Nothing OrElse licences.Count = 0) Then
            _eventLog.WriteEntry("Unable to read Licences from Local Datastore")
            Return Nothing
        End If

        Dim cloudCoreAnywhereLicence As Lic = licences.Where(Function(x) x.Description = description).FirstOrDefault

        Return cloudCoreAnywhereLicence
    End Function

    ''' <summary>
    ''' Same expiry test as CheckAnywhereLicence, but nothing is recorded in the licence fields.
    ''' </summary>
    Private Function CheckLicence(licence As Lic) As Boolean

        If licence Is Nothing Then
            Return False
        End If

        Try
            Dim expires As String = licence.ExpiryDate.ToString("yyyy-MM-ddTHH:mm:ss")

            If expires > Now.ToString("yyyy-MM-ddTHH:mm:ss") Then
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Builds a map of staff id to permission set from the data array of the getStaffPermissions
    ''' response. Any failure returns Nothing, which makes UpdateAnywherePermissions stop without
    ''' changing anything.
    ''' </summary>
    Private Function GetAnywhereStaffPermissions(Optional DBSID As String = "") As Dictionary(Of String, Dictionary(Of String, String))

        Dim response As String = IAGet("getStaffPermissions", "?rt=json")
        Dim anywhereStaffPermissions As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))

        Try
            Dim Parsed As JToken = JObject.Parse(response)("data")

            For Each singleResponse As JToken In Parsed
                Dim staffId As String = singleResponse("staff_id")
                Dim permissionsToken As JToken = singleResponse("permissions")

                Dim permissions = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(permissionsToken.ToString)

                ' errorStr is dropped because GetLocalNorletraUserPermissions also skips that
                ' field. Leaving it in would not cause a mismatch, since only local keys are
                ' compared, but it would stay on the Anywhere side.
                If permissions.ContainsKey("errorStr") Then
                    permissions.Remove("errorStr")
                End If

                ' Ensures every set carries its own id under DBSID, taken from staff_id when the
                ' server did not send one.
                If Not permissions.ContainsKey("DBSID") Then
                    permissions.Add("DBSID", staffId)
                End If

                'Only add the designated user back into the anywhereStaffPermissions object.
                If DBSID = "" Or DBSID = staffId Then
                    ' Dictionary.Add throws on a repeated staff_id. The catch then turns the whole
                    ' result into Nothing.
                    anywhereStaffPermissions.Add(staffId, permissions)
                End If


            Next singleResponse

        Catch ex As Exception
            Return Nothing
        End Try

        Return anywhereStaffPermissions

    End Function

    ''' <summary>
    ''' Uses reflection over NorleTraUser's public fields to turn each DBS record's UserInfo into a
    ''' name-to-string map keyed by record ID. Records without UserInfo map to Nothing, which
    ''' UpdateAnywherePermissions treats as "delete this user".
    ''' </summary>
    Private Function GetLocalNorletraUserPermissions(Optional dbsId As String = Nothing) As Dictionary(Of String, Dictionary(Of String, String))

        Dim norletraUserPermissions As New Dictionary(Of String, Dictionary(Of String, String))

        Dim dbsRecords As List(Of DBSExtendedRecord)

        If String.IsNullOrWhiteSpace(dbsId) Then
            dbsRecords = _datastoreClient.GetExtendedDbsRecords()
        Else
            ' With an id, only that record is read, so the result has at most one key.
            dbsRecords = New List(Of DBSExtendedRecord) From {_datastoreClient.GetExtendedDbsRecord(dbsId)}
        End If

        ' GetFields returns public fields only, so any properties of NorleTraUser are not copied.
        Dim userPermissionFields As FieldInfo() = GetType(NorleTraUser).GetFields()


        For Each dbsRecord As DBSExtendedRecord In dbsRecords
            If (dbsRecord.UserInfo Is Nothing) Then
                ' A duplicate record ID makes Add throw, and nothing in this method catches it.
                norletraUserPermissions.Add(dbsRecord.BasicDetails.ID, Nothing)
            Else
                Dim userPermissionSet As New Dictionary(Of String, String)

                For Each permissionInfo As FieldInfo In userPermissionFields

                    ' Password and errorStr are never copied, so they are never compared or sent.
                    If (permissionInfo.Name = "errorStr" Or permissionInfo.Name = "Password") Then Continue For

                    Dim permissionValue As Object = permissionInfo.GetValue(dbsRecord.UserInfo)

                    'SelvoNia.NorletraUser sets both Boolean with 0 and 1 values.  Other code is fairly tolerant about permission values
                    If (permissionInfo.FieldType Is GetType(Boolean)) Then
                        ' Booleans are sent as numbers, e.g. True becomes "1" and False becomes
                        ' "0".
                        permissionValue = Convert.ToInt32(permissionValue)
                    End If

                    ' A Nothing field stays Nothing rather than becoming an empty string.
                    userPermissionSet.Add(permissionInfo.Name, If(permissionValue Is Nothing, Nothing, permissionValue.ToString))
                Next

                norletraUserPermissions.Add(dbsRecord.BasicDetails.ID, userPermissionSet)
            End If

        Next

        Return norletraUserPermissions

    End Function

    ''' <summary>
    ''' Reconciles Anywhere with the local permissions. It deletes users that have no local user
    ''' info, writes new users, and rewrites changed ones. It then deletes Anywhere users absent
    ''' locally. If either input is Nothing, it logs and returns before making any call.
    ''' </summary>
    Private Sub UpdateAnywherePermissions(norletraUserPermissions As Dictionary(Of String, Dictionary(Of String, String)), anywhereStaffPermissions As Dictionary(Of String, Dictionary(Of String, String)))

        If anywhereStaffPermissions Is Nothing Then
            CloudantEngine.WriteLog("Unable to update anywhere staff permissions: anywhereStaffPermissions is nothing!")
            Exit Sub
        End If

        If norletraUserPermissions Is Nothing Then
            CloudantEngine.WriteLog("Unable to update anywhere staff permissions: norletraUserPermissions is nothing!")
            Exit Sub
        End If

        For Each norletraPermissionSet As KeyValuePair(Of String, Dictionary(Of String, String)) In norletraUserPermissions

            ' A local record without user info means the user should hold no Anywhere permissions.
            ' The delete is sent only if Anywhere actually has the user.
            If (norletraPermissionSet.Value Is Nothing) Then
                If anywhereStaffPermissions.ContainsKey(norletraPermissionSet.Key) Then
                    IAGet("deleteStaffPermissions", $"?staff_id={norletraPermissionSet.Key}")
                End If
            Else

                Dim anywherePermissionSet As Dictionary(Of String, String) = Nothing

                If (Not anywhereStaffPermissions.TryGetValue(norletraPermissionSet.Key, anywherePermissionSet)) Then
                    'this is a new user
                    WriteAnywherePermissions(norletraPermissionSet.Key, norletraPermissionSet.Value)
                Else
                    ' Only local keys are compared, so extra Anywhere-side keys such as DBSID
                    ' never trigger a rewrite.
                    If Not ComparePermissions(norletraPermissionSet.Value, anywherePermissionSet) Then
                        'permission or user has changed - just replace permissions, don't bother trying to do it in single
                        'calls
                        WriteAnywherePermissions(norletraPermissionSet.Key, norletraPermissionSet.Value)
                    End If
                End If
            End If


        Next

        ' This loop handles only ids missing from the local map. Local ids with a Nothing value
        ' were already deleted by the first loop.
        For Each anywhereUserId As KeyValuePair(Of String, Dictionary(Of String, String)) In anywhereStaffPermissions
            If Not norletraUserPermissions.ContainsKey(anywhereUserId.Key) Then
                'user has been removed
                IAGet("deleteStaffPermissions", $"?staff_id={anywhereUserId.Key}")
            End If
        Next

    End Sub

    ''' <summary>ComparePermissions</summary>
    ''' <param name="localUserPermissions"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks>Check Anywhere permissions match with local permissions in datastore</remarks>
    Private Function ComparePermissions(localUserPermissions As Dictionary(Of String, String), anywhereUserPermissions As Dictionary(Of String, String)) As Boolean

        For Each localKvp As KeyValuePair(Of String, String) In localUserPermissions

            Dim anywherePermission As String = Nothing

            If Not anywhereUserPermissions.TryGetValue(localKvp.Key, anywherePermission) Then
                Return False
            End If

            ' A VB String compared with = Nothing is also true for "", so Nothing and empty values
            ' count as equal here.
            If localKvp.Value = Nothing AndAlso anywherePermission = Nothing Then
                Continue For
            End If


            ' A value passes if it is ordinally identical or if HelperFunctions.CompareAsBoolean
            ' accepts the pair. Otherwise the sets differ.
            If Not (String.Equals(localKvp.Value, anywherePermission, StringComparison.Ordinal) OrElse HelperFunctions.CompareAsBoolean(anywherePermission, localKvp.Value)) Then
                Return False
            End If

        Next

        Return True
    End Function

    ''' <summary>
    ''' Posts {staff_id, permissions} as JSON to setStaffPermissions. Errors are only logged and
    ''' nothing is returned to the caller.
    ''' </summary>
    Private Sub WriteAnywherePermissions(staffId As String, permissions As Dictionary(Of String, String))

        Dim jsonPermisions = New With {.staff_id = staffId, .permissions = New Dictionary(Of String, String)}

        For Each kvp As KeyValuePair(Of String, String) In permissions
            jsonPermisions.permissions.Add(kvp.Key, kvp.Value)
        Next

        Try

            Dim serialiseData As String = JsonConvert.SerializeObject(jsonPermisions)
            Dim datastring = New StringContent(serialiseData, Encoding.UTF8, "application/json")

            datastring.Headers.Clear()                          ' resetting any headers as a postcondition of calling datastring's constructor.
            ' The constructor's Content-Type carries a charset parameter. After Clear, the header
            ' is re-added as plain application/json.
            datastring.Headers.Add("Content-Type", "application/json")

            Dim result As HttpResponseMessage = _norletraAnywhereClient.PostAsync("setStaffPermissions", datastring).GetAwaiter().GetResult()
            ' The body is read but not used. Only exceptions reach the catch.
            result.Content.ReadAsStringAsync().GetAwaiter().GetResult()

        Catch ex As Exception
            _eventLog.WriteEntry($"Error communicating with NorletraAnywhere: {ex.ToString()}.")
        End Try

    End Sub

    ''' <summary>
    ''' Must run before any Anywhere or node request. It reads the entity id, API credentials and
    ''' host from the local datastore.
    ''' </summary>
    Private Sub CreateAnywhereClients()

        ' CInt throws if the stored entity id is not numeric, and then neither client is created.
        _entityId = CInt(_datastoreClient.GetSetting("<NorletraAnywhereEid>"))
        _norletraAnywhereApiUsername = _datastoreClient.GetSetting("<NorletraAnywhereApiUsername>")
        _norletraAnywhereApiPassword = _datastoreClient.GetSetting("<NorletraAnywhereApiPassword>")

        'setup the anywhere http client

        Dim norletraAnywhereHost As String = _datastoreClient.GetSetting("<NorletraAnywhereHost>")
        If Not norletraAnywhereHost.StartsWith("https://") Then
            norletraAnywhereHost = $"https://{norletraAnywhereHost}"
        End If

        ' The trailing slash matters: relative paths such as appUseCloudant/?rt=json resolve
        ' beneath it. Without it, the entity id segment would be replaced.
        Dim url As String = $"{norletraAnywhereHost}/rest/{_entityId}/"

        _norletraAnywhereClient = CreateHttpClient(New Uri(url))


        'setup the node norletra anywhere (NorletraAnywhereNode) http client

        ' whatever the solution here, there's just 1 API: rest/<eid>, the version number shouldn't be part of the address
        Dim nodeurl As String = $"http://api.vendorportal.example/rest/{_entityId}/"

        _nodeClient = CreateHttpClient(New Uri(nodeurl))

    End Sub

    ''' <summary>
    ''' Proxy settings are loaded on the first call only. If the stored proxy IP comes back Nothing,
    ''' they are reloaded on the next call.
    ''' </summary>
    Private Function CreateHttpClient(baseAddress As Uri) As HttpClient

        If NorletraAnywhereSettings.ProxyAddress Is Nothing Then
            'these have to be read from the local datastore because the cloud DB is only contactable via 
            'the IA webserver

            Dim useProxy = _datastoreClient.GetSetting("<NorletraAnywhereUseProxy>")
            ' An empty setting means no proxy. Any other value is passed through for conversion to
            ' the UseProxy flag.
            NorletraAnywhereSettings.UseProxy = If(useProxy = "", False, useProxy)

            NorletraAnywhereSettings.ProxyAddress = _datastoreClient.GetSetting("<NorletraAnywhereProxyIP>")
            NorletraAnywhereSettings.ProxyPort = _datastoreClient.GetSetting("<NorletraAnywhereProxyPort>")
            NorletraAnywhereSettings.ProxyDomain = _datastoreClient.GetSetting("<NorletraAnywhereProxyDomain>")
            NorletraAnywhereSettings.ProxyUsername = _datastoreClient.GetSetting("<NorletraAnywhereProxyUsername>")
            NorletraAnywhereSettings.ProxyPassword = _datastoreClient.GetSetting("<NorletraAnywhereProxyPassword>")
            NorletraAnywhereSettings.ChangePort = 0
            NorletraAnywhereSettings.MyProxy = Nothing

        End If

        If (NorletraAnywhereSettings.UseProxy) Then
            NorletraAnywhereSettings.ChangePort = NorletraAnywhereSettings.ProxyPort
            NorletraAnywhereSettings.MyProxy = New WebProxy(NorletraAnywhereSettings.ProxyAddress, NorletraAnywhereSettings.ChangePort)
            ' Credentials are attached only when a username is set. The domain is included only
            ' when it is non-empty.
            If (NorletraAnywhereSettings.ProxyUsername <> "" And Not NorletraAnywhereSettings.ProxyUsername Is Nothing) Then
                If NorletraAnywhereSettings.ProxyDomain = "" Then
                    NorletraAnywhereSettings.MyProxy.Credentials = New NetworkCredential(NorletraAnywhereSettings.ProxyUsername, NorletraAnywhereSettings.ProxyPassword)
                Else
                    NorletraAnywhereSettings.MyProxy.Credentials = New NetworkCredential(NorletraAnywhereSettings.ProxyUsername, NorletraAnywhereSettings.ProxyPassword, NorletraAnywhereSettings.ProxyDomain)
                End If
            End If

            Dim clientHandler As New HttpClientHandler With {
                .Proxy = NorletraAnywhereSettings.MyProxy
            }

            Dim httpClient = New HttpClient(clientHandler)

            httpClient.BaseAddress = baseAddress
            Return httpClient
        End If

        ' Without a proxy setting, a plain HttpClient is returned with only the base address set.
        Dim client = New HttpClient
        client.BaseAddress = baseAddress
        Return client
    End Function

    ''' <summary>
    ''' Sends the credentials on a GET to login and ignores the body, so success means only that no
    ''' exception occurred. GetStringAsync also throws on a non-success status. Failures are logged
    ''' to both the event log and the datastore, then rethrown to the caller.
    ''' </summary>
    Private Sub LoginToAnywhere(client As HttpClient)
        Try
            Dim url As String = $"login?un={_norletraAnywhereApiUsername}&pw={_norletraAnywhereApiPassword}"
            client.GetStringAsync(url).GetAwaiter().GetResult()
        Catch ex As Exception
            _eventLog.WriteEntry($"Error login into NorletraAnywhere: {ex.Message}. See Norletra logs table for details.")
            _datastoreClient.DBLog($"Cloudant Service exception login into NorletraAnywhere: {ex.Message}")
            Throw New InvalidOperationException("Failed to login to NorleTra Anywhere!", ex)
        End Try
    End Sub

    ''' <summary>IAGet</summary>
    ''' <param name="url"></param>
    ''' <param name="urlParams"></param>
    ''' <param name="jsonInnerToken"></param>
    ''' <returns>String</returns>
    ''' <remarks>Gets from Norletra Anywhere and retrieves inner JSON data if jsonInnerToken parameter given</remarks>
    Private Function IAGet(url As String, urlParams As String, Optional jsonInnerToken As String = "") As String
        ' Starts empty, so a failed request returns "" rather than Nothing, and callers that parse
        ' it fall into their own catch.
        Dim iaData As String = String.Empty

        Try
            ' E.g. url appUseCloudant with params ?rt=json gives appUseCloudant/?rt=json, resolved
            ' against rest/<entity id>/.
            Dim uri As String = $"{url}/{urlParams}"

            iaData = _norletraAnywhereClient.GetStringAsync(uri).GetAwaiter().GetResult()

            If Not String.IsNullOrWhiteSpace(jsonInnerToken) Then
                ' If the response lacks this token, dataToken is Nothing. The resulting exception
                ' is logged and the raw response is returned, since iaData was already assigned.
                Dim dataToken As JToken = JObject.Parse(iaData)(jsonInnerToken)

                ' A scalar token is returned as its own text. Otherwise only the first child is
                ' returned, e.g. the first element of an array.
                If Not dataToken.HasValues Then
                    iaData = dataToken.ToString()
                Else
                    iaData = dataToken.Children().ElementAt(0).ToString()
                End If
            End If
        Catch ex As Exception
            _eventLog.WriteEntry($"Error communicating with NorletraAnywhere: {ex.ToString()}. See Norletra logs table for details.")
            _datastoreClient.DBLog($"Cloudant Service exception talking to NorletraAnywhere: {ex.ToString()}")
        End Try

        Return iaData
    End Function

    ''' <summary>
    ''' Resolves url against the node client's base address. Errors are logged and an empty string
    ''' is returned.
    ''' </summary>
    Private Function NodeGet(url As String) As String
        Try
            Return _nodeClient.GetStringAsync(url).GetAwaiter().GetResult()
        Catch ex As Exception
            _eventLog.WriteEntry($"Error communicating with NorletraAnywhere: {ex.ToString()}. See Norletra logs table for details.")
            _datastoreClient.DBLog($"Cloudant Service exception talking to NorletraAnywhere: {ex.ToString()}")
        End Try


        Return String.Empty

    End Function

    ''' <summary>
    ''' Only "1" maps to "true". Nothing, "0" and anything else, including "true", map to "false".
    ''' </summary>
    Private Function ConvertStringBooleanToString(s As String) As String

        If s Is Nothing Then
            Return "false"
        End If

        If (s = "0") Then
            Return "false"
        End If

        If (s = "1") Then
            Return "true"
        End If

        Return "false"

    End Function

    ''' <summary>
    ''' Converts local flags to true/false, derives the dependent flags, and sends them all in one
    ''' setAppSettings query. It then sends the station key pair. _keys must already hold at least
    ''' two entries.
    ''' </summary>
    Private Sub RefreshSiteSettingsonIA()

        Dim ODisable As String = ConvertStringBooleanToString(_datastoreClient.GetSetting("<APPDisableEvacModule>"))
        Dim ODDisableRemote As String = _datastoreClient.GetSetting("<AnywhereRemoteSignIn>")
        ' The remote sign-in setting is inverted into a disable flag: "0" becomes "1", and any
        ' other value, including Nothing, becomes "0".
        If ODDisableRemote = "0" Then
            ODDisableRemote = "1"
        Else
            ODDisableRemote = "0"
        End If


        Dim ODOnOffice As String = ConvertStringBooleanToString(_datastoreClient.GetSetting("<ODEnableOfficeDay>"))
        Dim ODDisableRemote2 As String = ConvertStringBooleanToString(ODDisableRemote)
        Dim PBDisable As String = ConvertStringBooleanToString(_datastoreClient.GetSetting("<APPDisableVisitorBooking>"))
        Dim PDisable As String = ConvertStringBooleanToString(_datastoreClient.GetSetting("<APPDisableSignedInStaff>"))
        Dim APPDisableEvac As String = ConvertStringBooleanToString(_datastoreClient.GetSetting("<APPDisablePupilEvac>"))
        Dim PupilDisable As String = ConvertStringBooleanToString(_datastoreClient.GetSetting("<DisablePupilModule>"))
        Dim locsAsSites As String = ConvertStringBooleanToString(_datastoreClient.GetSetting("<TreatLocationsAsSites>"))
        Dim APPDisableEvacAlert As String = ConvertStringBooleanToString(_datastoreClient.GetSetting("<APPDisableEvacAlert>"))
        Dim trips As String = ConvertStringBooleanToString(_datastoreClient.GetSetting("<APPDisableTrips>"))

        If trips = "" Then
            trips = "true"
        End If

        ' showSIS is the inverse of PDisable. PDisable is always "true" or "false", so exactly one
        ' of the two checks applies.
        Dim showSIS As String = "false"
        If PDisable = "true" Then
            showSIS = "false"
        End If
        If PDisable = "false" Then
            showSIS = "true"
        End If

        ' Treating locations as sites forces the evacuation alert off.
        If (locsAsSites = "true") Then
            APPDisableEvacAlert = "true"
        End If

        ' Disabling the pupil module also disables pupil evacuation and trips, whatever their own
        ' settings say.
        If (PupilDisable = "true") Then
            APPDisableEvac = "true"
            trips = "true"
        End If

        Dim hasAnywhereLicence As String

        If _hasAnywhereLicence Then
            hasAnywhereLicence = "true"
        Else
            hasAnywhereLicence = "false"
        End If

        ' site_capacity carries only the office-day flag as true/false, not the number that
        ' SetSiteCapacity computes.
        Dim settingURL As String = $"?disable_evac={ODisable}&disable_pupils={PupilDisable}&disable_prebooks={PBDisable}&enable_loc={locsAsSites}&show_sis={showSIS}&disable_remote={ODDisableRemote2}&disable_evac_alert={APPDisableEvacAlert}&disable_trips={trips}&disable_pupil_evac={APPDisableEvac}&has_anywhere_licence={hasAnywhereLicence}&anywhere_licence_expires={_anywhereLicenceExpires}&site_capacity={ODOnOffice}"
        IAGet("setAppSettings", settingURL)

        ' Built outside the Try, so a missing or short _keys array throws to the caller and the
        ' station key is not sent.
        Dim settingURLKeys As String = $"?sku={_keys(0)}&skp={_keys(1)}"

        Try
            IAGet("setStationKey", settingURLKeys)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Writes SiteCapacity into the given JObject in place. It uses the configured capacity only
    ''' when office day is "1" and the capacity parses as an integer; otherwise 0, e.g. "abc" gives
    ''' 0.
    ''' </summary>
    Private Sub SetSiteCapacity(parsedSiteDetails As JObject)

        Dim siteCapacity As Integer

        ' AndAlso skips reading the capacity setting when office day is off. A failed TryParse
        ' also leaves siteCapacity at 0.
        If _datastoreClient.GetSetting("<ODEnableOfficeDay>") = "1" AndAlso
                Integer.TryParse(_datastoreClient.GetSetting("<ODOfficeDayCapacity>"), siteCapacity) Then

        Else
            siteCapacity = 0
        End If

        parsedSiteDetails("SiteCapacity") = siteCapacity

    End Sub
#End Region

End Class
