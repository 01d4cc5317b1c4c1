' Follows a database change feed over a long-lived HTTP connection and turns each change into
' local records and documents written back to the same database. Start hands LongPollAsync to a
' dataflow block that runs it again each time a request ends, so the feed is reopened until Stop
' cancels the shared token. Each streamed line goes through ProcessPolledData, which parses it and
' sends each document to the invitation or personnel handler according to its type field. It then
' saves the latest sequence so the next request resumes from there. Personnel changes are checked
' against today's local events before being stored. The outcome is written back tagged with this
' unit's ChangedSource, so when that write returns on the feed it is recognised and skipped.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading
Imports System.Threading.Tasks.Dataflow
Imports SelvoNia.Structures
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Follows the site's continuous change feed, applies invitation and personnel changes locally, and
''' writes acknowledgements back.
''' </summary>
Public Class LongPoll

    ''' <summary>
    ''' Guards Start against launching a second loop. Only Start and Stop change it, so it stays
    ''' True if the loop ends on its own.
    ''' </summary>
    Private _running As Boolean
    Private ReadOnly _entityId As String
    Private ReadOnly _datastoreClient As DatastoreClient
    Private ReadOnly _cloudantEngine As CloudantEngine
    Private ReadOnly _outerLog As EventLog
    Private ReadOnly _httpClient As HttpClient
    ''' <summary>
    ''' Cancelling it ends the polling loop; Stop puts a fresh one in its place for the next Start.
    ''' </summary>
    Private _longPollCancellationTokenSource As New CancellationTokenSource()
    ''' <summary>
    ''' Used as the since value of the next feed request. With the default "now", a request sees
    ''' only changes made after it connects.
    ''' </summary>
    Private _lastPoll As String = "now"
    ''' <summary>
    ''' The most recent sequence seen on the feed. ProcessPolledData copies it into _lastPoll and
    ''' persists it, so a restart resumes where the last run stopped.
    ''' </summary>
    Private _lastSeq As String
    ''' <summary>
    ''' Only the exact value "1" turns on capture of coordinates and an address for remote-working
    ''' events in ProcessPersonnelJsonDocument.
    ''' </summary>
    Public Property RemoteWorkerGPSCoordinates As String
    ''' <summary>
    ''' Must be assigned before any address lookup. If it is Nothing, the failure is caught inside
    ''' IAGet, and the lookup yields an empty string.
    ''' </summary>
    Public IAClient As HttpClient

    Public Sub New(baseAddress As String, username As String, password As String, entityId As String, datastoreClient As DatastoreClient, cloudantEngine As CloudantEngine, eventLog As EventLog, proxy As IWebProxy)
        _entityId = entityId
        _datastoreClient = datastoreClient
        _cloudantEngine = cloudantEngine
        _outerLog = eventLog
        If Not proxy Is Nothing Then
            Dim handler As New HttpClientHandler()
            handler.Proxy = proxy
            _httpClient = New HttpClient(handler)
        Else
            _httpClient = New HttpClient()
        End If
        _httpClient.BaseAddress = New Uri(baseAddress)
        ' A timeout of -1 milliseconds means no timeout, which the continuous feed needs because a
        ' single response stays open indefinitely.
        _httpClient.Timeout = TimeSpan.FromMilliseconds(-1)
        ' Basic authentication expects base64 of "username:password". For example, "u" and "p"
        ' become the bytes of "u:p".
        Dim byteArray As Byte() = System.Text.Encoding.ASCII.GetBytes(username & ":" & password)
        _httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(byteArray))

        'Check if there's a last sequence ID stored locally.
        _lastSeq = _datastoreClient.GetSetting("<CloudantLastSeq>")
        ' A stored sequence replaces the "now" default, so changes made while the service was down
        ' are still delivered.
        If Not String.IsNullOrEmpty(_lastSeq) Then
            _lastPoll = _lastSeq
        End If
    End Sub

    Public Sub Start()
        If Not _running Then
            ' Posting one item starts the first run. Every later run is triggered by the block
            ' itself. The posted timestamp is never read.
            CreateNeverEndingTask(AddressOf LongPollAsync, _httpClient, _longPollCancellationTokenSource.Token).Post(DateTimeOffset.Now)
            _running = True
        End If
    End Sub

    Public Sub [Stop]()
        ' Cancelling stops both the block and the read loop inside LongPollAsync, which checks the
        ' same token between lines.
        If _running Then _longPollCancellationTokenSource.Cancel()
        ' A cancelled source cannot be reused, so a fresh one is made for the next Start. This
        ' also happens when nothing was running.
        _longPollCancellationTokenSource = New CancellationTokenSource()
        _running = False
    End Sub

    ''' <summary>
    ''' Builds a self-feeding ActionBlock. After each run of action completes, the block posts a new
    ''' item to itself, so action repeats back to back until the token cancels the block. Because
    ''' LongPollAsync catches its own exceptions, a failed request simply leads to the next one.
    ''' </summary>
    Private Shared Function CreateNeverEndingTask(Of T)(action As Func(Of T, CancellationToken, Task), client As T, cancellationToken As CancellationToken) As ITargetBlock(Of DateTimeOffset)
        If action Is Nothing Then Throw New ArgumentNullException("action")
        Dim block As ActionBlock(Of DateTimeOffset) = Nothing
        ' The lambda refers to block, so the variable is declared first and assigned here.
        ' Otherwise the repost would have nothing to target.
        block = New ActionBlock(Of DateTimeOffset)(Async Function(now)
                                                       Await action(client, cancellationToken)
                                                       block.Post(DateTimeOffset.Now)
                                                   End Function, New ExecutionDataflowBlockOptions() With {.CancellationToken = cancellationToken})
        Return block
    End Function


    ''' <summary>
    ''' Handles one line of the continuous feed. Heartbeat lines arrive empty and return early. A
    ''' whole JSON object is handled directly, while any other text is split on line breaks and each
    ''' piece is parsed separately.
    ''' </summary>
    Private Sub ProcessPolledData(cloudantData As String)
        CloudantEngine.WriteLog(String.Format("Long poll data: {0}", cloudantData))
        ' The feed's heartbeat sends blank lines while idle, and these end up here as empty
        ' strings.
        If cloudantData = "" Then Return
        Dim jdoc As JObject = Nothing
        Dim parseable = True
        Try
            jdoc = JObject.Parse(cloudantData)
        Catch ex As Exception
            parseable = False
        End Try

        ' An exception on any piece stops the rest of this text, but the Finally block still saves
        ' the sequence reached so far.
        Try
            If parseable Then
                ProcessParseableJson(jdoc)
            Else
                'Long poll data can come in two forms - one, a set of 'good' data objects (which can be picked off one at a time with a StringReader.ReadLine())
                'or, a badly formatted collation of 'bad' data objects (which can't be picked off one at a time because there is no separating End Of Line delimiter).
                Dim line As String
                Using reader As New StringReader(cloudantData)
                    Do While True
                        line = reader.ReadLine()
                        If line Is Nothing Then Exit Do
                        If Trim(line) = "" Then Continue Do
                        jdoc = JObject.Parse(line)
                        ProcessParseableJson(jdoc)
                    Loop
                End Using
            End If
        Catch ex As Exception
            _outerLog.WriteEntry(String.Format("Longpoll ProcessPolledData exception {0}", ex))
        Finally
            ' Runs even after a failure, so the resume point moves past a row that threw instead
            ' of replaying it on every reconnect.
            If _lastSeq IsNot Nothing Then
                _lastPoll = _lastSeq
                _datastoreClient.SetSetting("<CloudantLastSeq>", _lastSeq)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A two-key object with last_seq is the feed's closing row, and only its sequence is kept. Any
    ''' other object with at least two keys is treated as a change row. For example,
    ''' {"seq":"7-x","id":"a","changes":[],"doc":{...}} has its doc processed, and then _lastSeq
    ''' becomes "7-x".
    ''' </summary>
    Private Sub ProcessParseableJson(ByVal parsedJsonResponse As JObject)
        If parsedJsonResponse.Count = 2 AndAlso parsedJsonResponse("last_seq") <> "" Then
            'Last_seq row doesn't always come back in the same format, but should be good to return string output.
            _lastSeq = parsedJsonResponse("last_seq")?.ToString
        ElseIf parsedJsonResponse.Count >= 2 Then
            If parsedJsonResponse("doc") IsNot Nothing Then
                ProcessJsonDocument(parsedJsonResponse("doc"))
            End If
            ' The sequence is recorded after the document is handled, and errors inside
            ' ProcessJsonDocument are caught there, so the row still counts as consumed.
            _lastSeq = CStr(parsedJsonResponse("seq"))
        End If
    End Sub

    Private Sub ProcessJsonDocument(jsonDocument As JToken)
        Try
            ' Any other type value, including a missing one, is only logged.
            Select Case CStr(jsonDocument("type"))
                Case "prebookedVisitor"
                    'Process prebooked visitor json here...
                    ProcessPrebookedVisitorJsonDocument(jsonDocument)
                Case "personnel"
                    'Process signedin personnel including staff json here...
                    ProcessPersonnelJsonDocument(jsonDocument)
                Case Else
                    CloudantEngine.WriteLog(String.Format("Unknown json document type ({0}) encountered.", CStr(jsonDocument("type"))))
            End Select
        Catch ex As Exception
            _outerLog.WriteEntry(String.Format("Longpoll ProcessDoc exception {0}", ex))
        End Try
    End Sub

    Private Sub ProcessPrebookedVisitorJsonDocument(jsonDocument As JToken)
        ' A missing _deleted converts to Nothing, which If treats as False, so only an explicit
        ' true removes the local invitation.
        If CType(jsonDocument("_deleted"), Boolean?) Then
            _datastoreClient.DeletePrebooked(CStr(jsonDocument("_id")))
        Else
            Dim setting As String = _datastoreClient.GetSetting("<AnywhereInvitationModule>")
            ' A missing setting is stored as "1" for later calls. This call still holds the empty
            ' value, though, and the next line turns any value other than "1" into "0", so this
            ' document gets SendInvite False.
            If String.IsNullOrEmpty(setting) Then
                _datastoreClient.SetSetting("<AnywhereInvitationModule>", "1")
            End If
            If setting <> "1" Then setting = "0"

            Dim cloudantPrebooked As CloudantPrebooked = JsonConvert.DeserializeObject(Of CloudantPrebooked)(jsonDocument.ToString)

            Dim newPreBooked As New BasicPreBookedDetails With {.PreBookedID = cloudantPrebooked.Id,
                                                                    .FirstName = cloudantPrebooked.FirstName,
                                                                    .Surname = cloudantPrebooked.LastName,
                                                                    .Company = cloudantPrebooked.Company,
                                                                    .EMailAddress = cloudantPrebooked.Email,
                                                                    .EventName = cloudantPrebooked.Event,
                                                                    .VehicleReg = cloudantPrebooked.VehicleReg,
                                                                    .DBSID = cloudantPrebooked.VisitingGuid,
                                                                    .Visiting = cloudantPrebooked.Visiting,
                                                                    .DateOfInvitation = CDate(cloudantPrebooked.VisitPlannedStart),
                                                                    .Expected = CDate(cloudantPrebooked.VisitPlannedStart),
                                                                    .SiteID = "00000000-0000-0000-0000-000000000000",
                                                                    .Comments = cloudantPrebooked.Comments,
                                                                    .LastLocation = If(cloudantPrebooked.Location, String.Empty),
                                                                    .SendInvite = setting = "1"}
            ' Only the feed's add path is used. Whether an existing invitation with the same
            ' PreBookedID is replaced is decided by AddPrebooked.
            _datastoreClient.AddPrebooked(newPreBooked)
        End If
    End Sub


    Private Sub ProcessPersonnelJsonDocument(jsonDocument As JToken)
        'Personnel has been signed IN or OUT. We need to:
        '
        'Check we need to action the change - ie. it didn't originate from the Anywhere device itself.
        '1) Look up the signin DbsEvent for source frequency checking - make sure it's not before last sign in/out time.
        '2) If OK to alter status, update local source data, add entry to DBSEvent table, and ACK back to IA.
        '3) If not OK to change status, ACK back to IA.

        '1) Look up the signin DbsEvent for source frequency checking - make sure it's not before last sign in/out time.
        Dim cloudantStaff As CloudantStaff = JsonConvert.DeserializeObject(Of CloudantStaff)(jsonDocument.ToString)
        ' A document with no action carries no sign-in or sign-out to apply.
        If String.IsNullOrEmpty(cloudantStaff.Action) Then
            Return
        End If
        ' Every write-back below sets ChangedSource to base_ plus the entity id. Without this
        ' check, each acknowledgement would come back on the feed and be processed again.
        If cloudantStaff.ChangedSource = String.Format("base_{0}", _entityId) Then
            'Update has been seen, as it's come from the local comms. Ignore it.
            Return
        End If

        ' Only sign-outs with an empty Location and sign-ins whose Location is "Anywhere App" pass
        ' these two checks. Everything else is dropped without a write-back.
        If cloudantStaff.Action = "OUT" AndAlso Not String.IsNullOrEmpty(cloudantStaff.Location) Then
            Return
        End If
        If cloudantStaff.Action = "IN" AndAlso cloudantStaff.Location <> "Anywhere App" Then
            Return
        End If

        'Create the DbsEvent.
        Dim dbsEvent As New DBSEvent
        cloudantStaff.ActionTime = CloudantHelper.TidyUtcDateString(cloudantStaff.ActionTime)
        ' If the tidied time cannot be parsed, EventDateTime is left at Date's default value. That
        ' value then also takes part in the duplicate comparison.
        Date.TryParse(cloudantStaff.ActionTime, dbsEvent.EventDateTime)
        dbsEvent.DBSID = cloudantStaff.Id
        dbsEvent.EventType = cloudantStaff.Action
        dbsEvent.Site = "00000000-0000-0000-0000-000000000000"
        dbsEvent.Reason = "Remote App"
        dbsEvent.Loc = "Anywhere App"
        If cloudantStaff.AppSignInSignOutHistory IsNot Nothing Then
            ' Only the first history entry is used. The distance is in metres. For example, 2345
            ' gives 2.345, which is shown as "2.3km".
            Dim km As Double = cloudantStaff.AppSignInSignOutHistory(0).DistanceFromFenceCentre / 1000
            dbsEvent.CustomQuestion = "Distance from Site"
            dbsEvent.CustomAnswer = km.ToString("F1") & "km"
            If RemoteWorkerGPSCoordinates = "1" And cloudantStaff.RemoteWorking Then
                dbsEvent.Latitude = cloudantStaff.AppSignInSignOutHistory(0).EventCoords.Latitude.ToString
                dbsEvent.Longitude = cloudantStaff.AppSignInSignOutHistory(0).EventCoords.Longitude.ToString
                dbsEvent.HasRemoteLocation = True
                ' The address comes from IAClient and is an empty string whenever the lookup fails
                ' or returns no addresses.
                dbsEvent.RemoteLocationAddress = GetIAAddress(dbsEvent.Latitude, dbsEvent.Longitude)
            End If
        End If

        'Read staffsignin record.
        Dim newStaffSignin As SignedInStaff = JsonConvert.DeserializeObject(Of CloudantSignedInStaff)(_cloudantEngine.HttpGet(String.Format("SIP_{0}", cloudantStaff.Id)))
        ' When no sign-in document exists for this person, a blank one is filled in later and
        ' written as a new document.
        If newStaffSignin Is Nothing Then
            newStaffSignin = New SignedInStaff
        End If
        cloudantStaff.UpdatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)

        ' The location is set before the duplicate check, so CompareDbsEvent compares the final
        ' location as well.
        If cloudantStaff.RemoteWorking Then dbsEvent.Loc = "Remote Working"
        'Read staff latest dbs event.
        Dim todaysEvents As List(Of DBSEvent) = _datastoreClient.GetTodaysDbsEventsForId(cloudantStaff.Id)
        If todaysEvents IsNot Nothing Then
            ' If an identical event is already recorded today, nothing is stored. The remote
            ' documents are rewritten to match that event, and the sign-in document is marked as
            ' failed.
            If todaysEvents.Any(Function(event_ As DBSEvent) CompareDbsEvent(event_, dbsEvent)) Then
                'do not add into local history, but ACK back to IA
                'ack back to IA
                cloudantStaff.Action = dbsEvent.EventType
                cloudantStaff.ActionTime = dbsEvent.EventDateTime
                cloudantStaff.AppSignInSignOutHistory?.Clear()
                cloudantStaff.ChangedSource = String.Format("base_{0}", _entityId)
                cloudantStaff.Location = dbsEvent.Loc
                cloudantStaff.RemoteWorking = dbsEvent.Loc = "Remote Working"
                CloudantHelper.WriteCloudantObject(_cloudantEngine, cloudantStaff)
                newStaffSignin.ChangedSource = String.Format("base_{0}", _entityId)
                newStaffSignin.ActionSuccess = False
                newStaffSignin.ErrorMessage = "Action failed on local NorleTra Unit"
                CloudantHelper.WriteCloudantObject(_cloudantEngine, newStaffSignin)
                Return
            End If
        Else 'Latest event is null, because no person with such id exist
            todaysEvents = New List(Of DBSEvent)
        End If

        'Add new DbsEvent.
        If Not _datastoreClient.AddDBSEvent(dbsEvent) Then
            Dim lastEvent As DBSEvent = todaysEvents.OrderByDescending(Function(x) x.EventDateTime).FirstOrDefault
            'ack back to IA
            cloudantStaff.Action = If(lastEvent.EventType, String.Empty)
            cloudantStaff.ActionTime = lastEvent.EventDateTime
            cloudantStaff.AppSignInSignOutHistory?.Clear()
            cloudantStaff.ChangedSource = String.Format("base_{0}", _entityId)
            cloudantStaff.Location = lastEvent.Loc
            cloudantStaff.RemoteWorking = lastEvent.Loc = "Remote Working"
            CloudantHelper.WriteCloudantObject(_cloudantEngine, cloudantStaff)
            newStaffSignin.IsStaff = cloudantStaff.IsStaff
            newStaffSignin.ChangedSource = String.Format("base_{0}", _entityId)
            newStaffSignin.ActionSuccess = False
            newStaffSignin.ErrorMessage = "Action failed on local NorleTra Unit"
            CloudantHelper.WriteCloudantObject(_cloudantEngine, newStaffSignin)
            Return
        End If
        ' For remote working, a sign-in is marked as counted with the location "Remote Working". A
        ' sign-out clears the remote-working flag on both documents and marks the person as not
        ' counted.
        If cloudantStaff.RemoteWorking Then
            'Only came back IN offline.
            If cloudantStaff.Action = "IN" Then
                cloudantStaff.Counted = True
                cloudantStaff.Location = "Remote Working"
            Else
                newStaffSignin.RemoteWorking = False
                cloudantStaff.RemoteWorking = False
                cloudantStaff.Counted = False
            End If
        End If
        'ACK back to IA
        cloudantStaff.ChangedSource = String.Format("base_{0}", _entityId)
        ' The person's document is written before the sign-in document. Both carry this unit's
        ' ChangedSource.
        CloudantHelper.WriteCloudantObject(_cloudantEngine, cloudantStaff)

        ' The sign-in document id is always "SIP_" plus the person id, the same id used to read it
        ' above, so this write overwrites it.
        newStaffSignin.Id = String.Format("SIP_{0}", cloudantStaff.Id)
        newStaffSignin.FirstName = cloudantStaff.FirstName
        newStaffSignin.LastName = cloudantStaff.LastName
        newStaffSignin.IsStaff = cloudantStaff.IsStaff
        newStaffSignin.Type = "signedInPersonnel"
        newStaffSignin.Action = If(cloudantStaff.Action, String.Empty)
        newStaffSignin.ActionTime = cloudantStaff.ActionTime
        newStaffSignin.AppType = "evac"
        newStaffSignin.DbName = String.Format("evac_{0}", _entityId)
        newStaffSignin.ChangedSource = String.Format("base_{0}", _entityId)
        newStaffSignin.RemoteWorking = cloudantStaff.RemoteWorking
        newStaffSignin.Position = cloudantStaff.Position
        newStaffSignin.Email = cloudantStaff.Email
        newStaffSignin.ActionSuccess = True
        newStaffSignin.ErrorMessage = String.Empty
        CloudantHelper.WriteCloudantObject(_cloudantEngine, newStaffSignin)
    End Sub

    Private Function GetIAAddress(ByVal Latitude As String, ByVal Longitude As String) As String
        ' IAGet joins the name and the query with a slash. For example, latitude 51.5 and
        ' longitude -0.1 request "getAddressFromLatLong/?latitude=51.5&longitude=-0.1&postcode=1".
        Dim getAddressFromLatLong As String = IAGet("getAddressFromLatLong", "?latitude=" & Latitude & "&longitude=" & Longitude & "&postcode=1", "")

        Dim result As JObject = Nothing
        Try
            result = JObject.Parse(getAddressFromLatLong)
        Catch ex As Exception
            ' IAGet returns an empty string on any error, and that fails to parse here, so every
            ' communication failure ends as "".
            Return ""
        End Try

        If result("addresses").Count > 0 Then
            ' Only the first address in the array is returned.
            Return CStr(result("addresses")(0))
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Blocks the calling thread until the response arrives. With no jsonInnerToken the raw body is
    ''' returned. Otherwise, the named property is returned if it has no children, or its first
    ''' child if it does.
    ''' </summary>
    Private Function IAGet(url As String, urlParams As String, Optional jsonInnerToken As String = "") As String
        Dim response = String.Empty

        Try
            Dim fullURL = String.Format("{0}/{1}", url, urlParams)
            response = IAClient.GetStringAsync(fullURL).GetAwaiter().GetResult()
            If Not String.IsNullOrWhiteSpace(jsonInnerToken) Then
                Dim result = JObject.Parse(response)
                Dim resultToken = result.Item(jsonInnerToken)
                If Not resultToken.HasValues Then
                    'Not a nested object.
                    response = resultToken.ToString()
                Else
                    'Nested object - we're only interested in its first child.
                    response = resultToken.Children().ElementAt(0).ToString()
                End If
            End If
        Catch ex As Exception
            'NorletraAnywhere down - log for future correlation with observed instability:
            _outerLog.WriteEntry(String.Format("Error communicating with NorletraAnywhere: {0}. See Norletra logs table for details.", ex))
            ' Errors are logged twice, to the event log and to the local database log. The caller
            ' then receives the empty string set above.
            _datastoreClient.DBLog(String.Format("Cloudant Service exception talking to NorletraAnywhere: {0}", ex))
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Two events count as the same only when all six fields match exactly, including the full date
    ''' and time. The same action at a different second is therefore a new event.
    ''' </summary>
    Private Function CompareDbsEvent(event_ As DBSEvent, newDbsEvent As DBSEvent) As Boolean
        If event_.DBSID = newDbsEvent.DBSID AndAlso
            event_.EventType = newDbsEvent.EventType AndAlso
            event_.EventDateTime = newDbsEvent.EventDateTime AndAlso
            event_.Site = newDbsEvent.Site AndAlso
            event_.Reason = newDbsEvent.Reason AndAlso
            event_.Loc = newDbsEvent.Loc Then Return True

        Return False
    End Function

    Private Async Function LongPollAsync(client As HttpClient, cancellationToken As CancellationToken) As Task
        Try
            Dim pollvalue = _lastPoll
            ' Falls back to "now" when there is no usable sequence, so the feed starts from the
            ' present instead of replaying all history.
            If String.IsNullOrWhiteSpace(pollvalue) Then
                pollvalue = "now"
            End If

            ' A continuous feed with include_docs returns one JSON row per line, together with its
            ' document. The heartbeat value of 5000 sends a blank line every 5 seconds while idle,
            ' which keeps the read loop turning.
            Dim request As New HttpRequestMessage(HttpMethod.Get, String.Format("evac_{0}/_changes?include_docs=true&filter=monitor/personnel_prebooked&feed=continuous&since={1}&heartbeat=5000", _entityId, pollvalue))

            CloudantEngine.WriteLog("Long Poll Starting...")
            ' Reading the headers only lets processing start while the server keeps the body open.
            ' Waiting for the full content would never finish on a continuous feed.
            Using response = Await client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead)
                Using stream = Await response.Content.ReadAsStreamAsync()
                    Using reader = New StreamReader(stream)
                        ' Cancellation is checked only between lines. Because of the heartbeat, a
                        ' stop is noticed within about one heartbeat interval, not immediately.
                        While Not reader.EndOfStream AndAlso Not cancellationToken.IsCancellationRequested
                            ' Each line is handled fully before the next one is read, so _lastPoll
                            ' is always the sequence of the last processed row.
                            ProcessPolledData(Await reader.ReadLineAsync())
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Failures are logged and swallowed, so the task completes normally, and the dataflow
            ' block starts a new request.
            CloudantEngine.WriteLog(String.Format("Long poll failed: {0}", ex))
        End Try
    End Function
End Class
