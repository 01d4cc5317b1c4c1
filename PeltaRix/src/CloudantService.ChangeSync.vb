' Pushes changed rows from the local datastore to Cloudant for one sync cycle and moves each
' table's sync time forward once its push succeeds. CheckLocalDBChanges decides which tables need
' work, then walks them. Each table is read from its entry in _lastSyncTimes and sent to its
' matching Push routine. Prebook and visitor rows are pushed alongside their activity tables, and
' flags stop them being sent twice in the same cycle. Trip-related changes, or a change in the
' trip licence, start a delayed background push of today's trip events.
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports SelvoNia.Structures
Imports Newtonsoft.Json
Imports RestSharp
Imports RestSharp.Serializers
Imports System.Threading.Tasks

Partial Public Class CloudantService
    Inherits System.ServiceProcess.ServiceBase

    Private Sub CheckLocalDBChanges()
        _latestTableUpdates = _datastoreClient.GetTableUpdates() 'First call to SQL process to get LastUPdate time for all tables
        ' On the first cycle every table from the update list is flagged as changed, so all of
        ' them are pushed once. Later cycles get their flags from CheckForChanges.
        If _tableChangesRequired Is Nothing Then
            _tableChangesRequired = New Dictionary(Of String, Boolean)
            For Each vKey In _latestTableUpdates.Keys
                _tableChangesRequired.Add(vKey, True)
            Next
        Else
            _tableChangesRequired = CheckForChanges()
        End If



        Dim wasPrebookChanged = False
        Dim wasVisitorChanged = False
        Dim wasTripEventChanged = False
        ' Resets the status flags each cycle, because they are shared fields that stay set from
        ' the cycle before.
        _isClubDoc = False 'Reset the status for what type of pupil events are being pushed.

        Try
            ' If this fails, the error is logged, _localScancodes keeps its earlier value and the
            ' sync carries on.
            _localScancodes = _datastoreClient.GetAllScanCodes()
        Catch ex As Exception
            CloudantEngine.WriteLog($"Failed retrieving scan codes: {ex.Message}")
        End Try


        PushPupilChanges(_lastSyncTimes("PupilEvent")) 'Script needs to build the pupil records regardless.

        For Each changedItem In _tableChangesRequired
            If changedItem.Value Then ' i.e. this table has changes!!
                Dim currentDate = DateTime.Now
                Dim lastChangeTime As DateTime
                ' A table with no entry in _lastSyncTimes is skipped, even when it is flagged as
                ' changed.
                If _lastSyncTimes.TryGetValue(changedItem.Key, lastChangeTime) Then
                    Dim syncSuccess As Boolean = False
                    Select Case changedItem.Key
                        Case "DBS"
                            HandleDbsPermissionsChanges()
                            syncSuccess = PushDBSRecords(_datastoreClient.GetDBSChanged(lastChangeTime))
                        Case "DBSEvents"
                            syncSuccess = PushDBSEvents(PruneStaffEvents(_datastoreClient.GetDBSEvents(lastChangeTime)))
                        Case "PrebookActivity"
                            ' Prebooks are read from the Prebooked sync time, not from this
                            ' table's time. Their push result is ignored; only the activity push
                            ' sets syncSuccess.
                            Dim prebooks = _datastoreClient.GetPrebookedChanged(_lastSyncTimes("Prebooked"))
                            If _tableChangesRequired.ContainsKey("Prebooked") AndAlso _tableChangesRequired("Prebooked") Then
                                wasPrebookChanged = True
                                PushPrebooked(prebooks)
                            End If
                            syncSuccess = PushPrebookActivity(prebooks, _datastoreClient.GetPrebookActivityChanged(lastChangeTime))
                        Case "Prebooked"
                            Dim prebooks = _datastoreClient.GetPrebookedChanged(_lastSyncTimes("Prebooked"))
                            ' An empty or null result triggers the removal of Cloudant prebooks
                            ' that no longer exist locally.
                            If prebooks Is Nothing OrElse prebooks.Count = 0 Then
                                DeleteCloudantPrebooksIfMissingFromLocal()
                            End If
                            ' The push is skipped only when the PrebookActivity case already ran
                            ' earlier in this loop. In that case syncSuccess stays False, and the
                            ' time is instead set through wasPrebookChanged below.
                            If Not wasPrebookChanged Then 'Don't update twice just because we have already handled this. 
                                syncSuccess = PushPrebooked(prebooks)
                            End If
                        Case "Visitors"
                            If Not wasVisitorChanged Then
                                syncSuccess = PushVisitors(_datastoreClient.GetVisitorChanged(lastChangeTime))
                            End If
                        Case "VisitorActivity"
                            ' Visitors are read from the Visitors sync time, which this case moves on.
                            If _tableChangesRequired.ContainsKey("Visitors") AndAlso _tableChangesRequired("Visitors") Then
                                wasVisitorChanged = True
                                PushVisitors(_datastoreClient.GetVisitorChanged(_lastSyncTimes("Visitors")))
                            End If
                            syncSuccess = PushVisitorActivity(_datastoreClient.GetVisitorActivityChanged(lastChangeTime))
                        Case "ClubEvent"
                            Try
                                ' These events are fetched only to detect group tracking IDs. The
                                ' push itself reads again from the ClubEvent sync time.
                                Dim events = _datastoreClient.GetPupilEvents(lastChangeTime, DateAndTime.Now, "ALL", False)
                                If events.Any(Function(x) Not String.IsNullOrEmpty(x.GroupTrackingID)) Then
                                    wasTripEventChanged = True
                                End If
                                syncSuccess = PushClubChanges(_lastSyncTimes("ClubEvent"))
                            Catch ex As Exception
                                ' On an exception the sync time is not moved, so the same window
                                ' is tried again next cycle.
                                syncSuccess = False
                            End Try
                        Case "PupilEvent"
                            Try
                                Dim events = _datastoreClient.GetPupilEvents(lastChangeTime, DateAndTime.Now, "ALL", False)
                                If events.Any(Function(x) Not String.IsNullOrEmpty(x.GroupTrackingID)) Then
                                    wasTripEventChanged = True
                                End If
                                syncSuccess = PushPupilChanges(_lastSyncTimes("PupilEvent"))
                            Catch ex As Exception
                                syncSuccess = False
                            End Try
                        Case "Events"
                            Try
                                _localEvents = _datastoreClient.GetTodaysEvents()
                                syncSuccess = True
                            Catch ex As Exception
                                syncSuccess = False
                            End Try

                        ' Table keys not listed here leave syncSuccess False, so their sync time
                        ' never moves.
                        Case Else

                    End Select
                    '>>>>>>>>>>>>>>>>>>
                    '>> Update last push time for the current document/Script time on successful push
                    '>>>>>>>>>>>>>>>>>>
                    'This causes any overlap to be examined again, so minor overlap should be positive. Especially as it will only look to fetch data since last time it ran, so could do just a second every time.
                    If syncSuccess Then
                        ' For example, a push that starts at 10:00:05 stores 10:00:04, so the next
                        ' read covers that last second again.
                        _lastSyncTimes(changedItem.Key) = currentDate.AddSeconds(-1)
                    End If
                    ' These flags stay set for the rest of the loop. The Prebooked and Visitors
                    ' times are therefore set again on each later iteration, using that
                    ' iteration's currentDate and without the one-second overlap.
                    If wasPrebookChanged Then
                        _lastSyncTimes("Prebooked") = currentDate
                    End If
                    If wasVisitorChanged Then
                        _lastSyncTimes("Visitors") = currentDate
                    End If
                End If
            End If
        Next
        Dim latestAdvancedTripStatus = CheckLicence(GetLicenseFromDB("NorleTra Advanced Trip Management"))
        ' A change in the licence state in either direction counts as a trip change, so trip
        ' documents are pushed again.
        If latestAdvancedTripStatus <> _latestSyncAdvancedTripEnabled Then wasTripEventChanged = True
        _latestSyncAdvancedTripEnabled = latestAdvancedTripStatus
        If wasTripEventChanged Then
            ' The task is not awaited, so this method returns at once. Any exception inside it is
            ' not seen here. After CHANGES_INTERVAL it reads every pupil event since midnight.
            Task.Run(Async Function()
                         Await Task.Delay(CHANGES_INTERVAL)
                         Dim events = _datastoreClient.GetPupilEvents(Date.Today, DateAndTime.Now, "ALL", False)
                         PushTripEvents(events)
                     End Function)
        End If
    End Sub

End Class

''' <summary>
''' With opt-in serialization, only members marked with JsonProperty are written. This includes
''' inherited Prebooked members, which are written only if they carry the attribute themselves.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public Class CloudantPrebooked
    Inherits Prebooked
    ''' <summary>
    ''' Maps to Cloudant's "_rev" field, the document revision sent back when a document is updated.
    ''' </summary>
    <JsonProperty(PropertyName:="_rev")>
    Public Property Revision As String

End Class
