' Wraps a remote datastore client so the rest of the program can read and write pupils, DBS
' records, visitors, prebookings, settings, scan codes and groups through one object. The
' constructor stores the credentials and calls ConnectServiceToDB, which places a security token
' in NetworkDetails and then clears the username and password there. Every later call passes that
' same NetworkDetails to ClientFunctions or ExtendedPupilFunctions. Most wrappers catch exceptions
' and return an empty collection, an empty string, False or Nothing. A few pass exceptions on.
' EncryptedConnectionSettings and IAPupil are plain data shapes declared alongside.
Imports System.Diagnostics
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Security
Imports System.Threading
Imports System.Xml.Serialization

Imports GallaLia
Imports GallaLia.People
Imports SelvoNia.Structures
Imports Newtonsoft.Json

''' <summary>
''' Each property is written to and read from XML under the element name in its attribute rather
''' than its own name, so renaming a property is harmless but changing an attribute string stops
''' existing XML from loading into that property.
''' </summary>
<Serializable> Public Class EncryptedConnectionSettings
    <System.Xml.Serialization.XmlElement("pilot")> Public Property BaseURL As String
    <System.Xml.Serialization.XmlElement("foot")> Public Property Username As String
    <System.Xml.Serialization.XmlElement("future")> Public Property Password As String
    <System.Xml.Serialization.XmlElement("fashionable")> Public Property PartnerId As String
    <System.Xml.Serialization.XmlElement("jellyfish")> Public Property Location As String

End Class

''' <summary>
''' Public fields only, with every date and time held as a string, so no parsing or validation
''' happens when values are assigned; active is the one numeric field.
''' </summary>
Public Class IAPupil
    Public id As String
    Public forename As String
    Public surname As String
    Public dt_last_event As String
    Public in_out As String
    Public time_last_event As String
    Public email As String
    Public mustergroup As String
    Public last_modified As String
    Public mobile As String
    Public vehicle_reg As String
    Public company As String
    Public active As Integer
End Class
''' <summary>
''' Wraps ClientFunctions calls with one NetworkInfo. Most calls turn an exception into an empty
''' list, an empty string, False or Nothing rather than throwing. Only GetTableUpdates checks the
''' token and reconnects by itself; Reconnect serves callers that found the connection lost.
''' </summary>
Public Class DatastoreClient

    Dim CachedDetails As NetworkInfo
    ''' <summary>
    ''' Kept apart from NetworkDetails because ConnectServiceToDB clears the username and password
    ''' there, and Reconnect and GetTableUpdates need them again to request a fresh token.
    ''' </summary>
    Dim MyUrl As String
    Dim MyUsername As String
    Dim MyPassword As String
    Dim MyPartnerid As String

    ''' <summary>
    ''' Passed to every remote call; after connecting it carries baseUrl, partnerId and
    ''' securityToken, and any token change made in ConnectServiceToDB is seen by all later calls.
    ''' </summary>
    Public Property NetworkDetails As NetworkInfo = New NetworkInfo

    ''' <summary>
    ''' Its Source is assigned in ConnectServiceToDB just before each WriteEntry, so the entry is
    ''' written under that source name.
    ''' </summary>
    Private ReadOnly _log As New EventLog

    Public Sub New(Url As String, username As String, password As String, partnerid As String)
        MyUrl = Url
        MyUsername = username
        MyPassword = password
        MyPartnerid = partnerid

        ' The Boolean result is discarded, so construction succeeds even when no token was
        ' obtained; securityToken then stays Nothing and the wrapped calls fail into their empty
        ' results.
        ConnectServiceToDB(Url, username, password, partnerid)
    End Sub


    ''' <summary>
    ''' Credentials must be on NetworkDetails before GetSecurityToken runs, and they are removed
    ''' right after, so only the token stays there. Returns True when a token came back and False
    ''' when securityToken is Nothing.
    ''' </summary>
    Private Function ConnectServiceToDB(Url As String, username As String, password As String, partnerid As String) As Boolean

        NetworkDetails.baseUrl = Url
        NetworkDetails.userName = username
        NetworkDetails.userPassword = password
        NetworkDetails.partnerId = partnerid
        CachedDetails = NetworkDetails
        NetworkDetails.securityToken = ClientFunctions.GetSecurityToken(NetworkDetails)
        NetworkDetails.userPassword = Nothing
        NetworkDetails.userName = Nothing

        _log.Source = "NorletraAnywhereApp"
        ' Only the length is logged, never the token; a Nothing token becomes 0 through the
        ' null-conditional and If, so a failed connection logs "token length:0".
        Dim tokenLength = If(NetworkDetails.securityToken?.Length, 0).ToString
        _log.WriteEntry("NorletraAnywhereApp Connected to DataStore on " & Url & " with token length:" & tokenLength)

        If (NetworkDetails.securityToken Is Nothing) Then
            Return False
        Else
            Return True


        End If
    End Function


    ''' <summary>
    ''' Requests a new token with the stored credentials, which NetworkDetails no longer holds.
    ''' </summary>
    Public Function Reconnect() As String
        ' Its Boolean is ignored; the caller learns of failure only when the returned token is
        ' Nothing.
        ConnectServiceToDB(MyUrl, MyUsername, MyPassword, MyPartnerid)
        Return NetworkDetails.securityToken
    End Function

    Public Function GetPupilList(IncludeDisabled As Boolean) As List(Of PupilRecord)

        Try
            ' Any exception becomes an empty list, so callers cannot tell a failed request from a
            ' datastore with no pupils.
            Return ClientFunctions.GetPupilList(NetworkDetails, IncludeDisabled)
        Catch ex As Exception
            Return New List(Of PupilRecord)
        End Try

    End Function

    Public Function GetTableUpdates() As Dictionary(Of String, DateTime)

        If Not IsTokenValid() Then


            ' One attempt. When it brings no token the read below fails and gives an empty result;
            ' change sync's SyncManager then finds the token missing and asks for one every 5
            ' seconds.
            ConnectServiceToDB(MyUrl, MyUsername, MyPassword, MyPartnerid)

        End If


        Try
            ' When the token is bad and reconnecting failed, this call throws or returns nothing
            ' useful, and the catch turns that into an empty dictionary.
            Return ClientFunctions.GetTableUpdates(NetworkDetails)
        Catch ex As Exception
            Return New Dictionary(Of String, Date)
        End Try
    End Function

    ''' <summary>
    ''' An exception counts as an invalid token, so a network error also makes GetTableUpdates
    ''' reconnect before reading.
    ''' </summary>
    Public Function IsTokenValid() As Boolean
        Try
            Return ClientFunctions.IsTokenValid(NetworkDetails, NetworkDetails.securityToken)
        Catch ex As Exception
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Returns the value under the "SettingValue" key of the response. A missing key gives "", and
    ''' so does an exception, including one from a Nothing response dictionary. A stored empty value
    ''' looks the same as a failure.
    ''' </summary>
    Public Function GetSetting(SettingName As String) As String
        Dim Result As New Dictionary(Of String, String)
        Dim OutVal As String = ""
        Try
            Result = ClientFunctions.GetSetting(NetworkDetails, SettingName)
            If Result.TryGetValue("SettingValue", OutVal) Then Return OutVal

        Catch ex As Exception
            Return ""
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Same pattern as GetSetting: the returned string is whatever "SettingValue" the response
    ''' echoes, and "" on a missing key or any exception.
    ''' </summary>
    Public Function SetSetting(SettingName As String, SettingValue As String) As String
        Dim Result As New Dictionary(Of String, String)
        Dim OutVal As String = ""
        Try
            Result = ClientFunctions.SetSetting(NetworkDetails, SettingName, SettingValue)
            If Result.TryGetValue("SettingValue", OutVal) Then Return OutVal

        Catch ex As Exception
            Return ""
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' The window is today from 00:00:00 to 23:59:59. There is no Try here, so exceptions from
    ''' ListClubs reach the caller.
    ''' </summary>
    Public Function GetClubs() As List(Of Club)
        Dim SearchdayFrom As New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0, 0)
        Dim SearchdayTo As New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59, 0)

        Return ClientFunctions.ListClubs(NetworkDetails, SearchdayFrom, SearchdayTo, False)

    End Function

    Public Function GetPupilEvents(StartDate As Date, EndDate As Date, PupilID As String, IncludeImg As Boolean) As List(Of PupilEvent)
        Try
            Return ClientFunctions.GetPupilEvents(NetworkDetails, StartDate, EndDate, PupilID, IncludeImg)
        Catch ex As Exception

            Return New List(Of PupilEvent)
        End Try

    End Function


    ''' <summary>
    ''' No Try: exceptions from the call reach the caller, and a response without a "response" key
    ''' makes Item throw KeyNotFoundException. Any value other than "OK" gives False.
    ''' </summary>
    Public Function AddDBSEvent(Ev As DBSEvent) As Boolean


        Dim Resp As New Dictionary(Of String, String)
        Resp = ClientFunctions.AddDBSEvent(NetworkDetails, Ev)

        If Resp.Item("response") = "OK" Then
            Return True
        Else
            Return False
        End If

    End Function


    Public Function GetDBSChanged(SinceDT As Date) As List(Of DBSRecord)

        Try
            ' The window is widened by 10 seconds at both ends. For example, SinceDT 12:00:00 asks
            ' from 11:59:50 to now plus 10 s, so a record near a boundary can come back in two
            ' consecutive polls.
            Return ClientFunctions.GetDBSChanged(NetworkDetails, SinceDT.AddSeconds(-10), Now.AddSeconds(10))

        Catch ex As Exception
            Return New List(Of DBSRecord)
        End Try
    End Function


    Public Function GetBasicDBSRecord(DBSID As String) As DBSRecord

        Try
            Return ClientFunctions.GetBasicDBSRecord(NetworkDetails, DBSID)
        Catch ex As Exception
            ' Failure gives a new, empty DBSRecord rather than Nothing, so a null check does not
            ' detect it.
            Return New DBSRecord
        End Try
    End Function


    Public Function GetVisitorChanged(SinceDT As Date) As List(Of ExtendedVisitorDetails)

        Try
            ' Unlike the DBS reads, this window from SinceDT to Now has no margin at either end.
            Return ClientFunctions.GetVisitorsChanged(NetworkDetails, SinceDT, Now)
        Catch ex As Exception
            Return New List(Of ExtendedVisitorDetails)
        End Try
    End Function


    Public Function GetVisitorActivityChanged(SinceDT As Date) As List(Of ExtendedVisitorDetails)

        Try
            Return ClientFunctions.GetVisitorActivityChanged(NetworkDetails, SinceDT, Now)
        Catch ex As Exception
            Return New List(Of ExtendedVisitorDetails)
        End Try
    End Function


    Public Function GetVisitorPhoto(Id As String, Thumbnail As Boolean) As Dictionary(Of String, String)

        Try
            Return ClientFunctions.GetVisitorPhoto(NetworkDetails, Id, Thumbnail)
        Catch ex As Exception
            ' Returns Nothing on failure, not an empty dictionary, so callers must check for
            ' Nothing before reading keys.
            Return Nothing
        End Try
    End Function

    Public Function GetPrebookedChanged(SinceDT As Date) As List(Of BasicPreBookedDetails)

        Try
            Return ClientFunctions.GetPreBookedChanged(NetworkDetails, SinceDT, Now)
        Catch ex As Exception
            Return New List(Of BasicPreBookedDetails)
        End Try

    End Function

    Public Function GetPrebookedFuture() As List(Of ExtendedPrebookDetails)

        ' The search runs from today at midnight to the same date and time one year later.
        Dim SearchdayFrom As New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)


        Dim SearchdayTo As Date = SearchdayFrom.AddYears(1)

        Try
            Return ClientFunctions.GetPrebookedVisitors(NetworkDetails, SearchdayFrom, SearchdayTo, True, True, False, False)
        Catch ex As Exception
            Return New List(Of ExtendedPrebookDetails)
        End Try

    End Function


    Public Function GetPrebookActivityChanged(SinceDT As Date) As List(Of VisitorActivity)

        Try
            Return ClientFunctions.GetPreBookedActivityByDate(NetworkDetails, SinceDT, Now)
        Catch ex As Exception
            Return New List(Of VisitorActivity)
        End Try
    End Function

    Public Function GetDBSEvents(sinceDt As DateTime) As List(Of DBSEvent)
        Try
            ' "ALL" is passed where GetTodaysDbsEventsForId passes one id. The window is widened
            ' by 30 seconds each side, so events near the edges can repeat across polls.
            Return ClientFunctions.GetDBSEvents(NetworkDetails, "ALL", sinceDt.AddSeconds(-30), Now.AddSeconds(30), False)
        Catch ex As Exception
            Return New List(Of DBSEvent)
        End Try
    End Function

    Function GetTodaysDbsEventsForId(dbsId As String) As List(Of DBSEvent)
        Try
            ' The range covers today from 00:00:00 to 23:59:59 on the local clock.
            Return ClientFunctions.GetDBSEvents(NetworkDetails, dbsId, DateTime.Today, DateTime.Today.AddDays(1).AddSeconds(-1), False)
        Catch ex As Exception
            Return New List(Of DBSEvent)
        End Try
    End Function

    Function GetScanCodesByUserID(ID As String) As List(Of String)
        Dim RetList As New List(Of String)
        Dim Scans As New List(Of ScanInfo)
        Try
            ' On an exception Scans keeps its empty starting list, so the method returns an empty
            ' list rather than failing.
            Scans = ClientFunctions.GetScanCodesByUserID(NetworkDetails, ID)

        Catch ex As Exception

        End Try

        For Each Scn In Scans
            RetList.Add(Scn.ScanID)
        Next

        Return RetList
    End Function

    ''' <summary>
    ''' Groups scan codes by SystemID, keeping the order they arrive in. For example, scans (A,u1),
    ''' (B,u2), (C,u1) give u1 → [A, C] and u2 → [B]. An exception part-way discards everything
    ''' built so far and returns an empty dictionary.
    ''' </summary>
    Public Function GetAllScanCodes() As Dictionary(Of String, List(Of String))
        Try
            Dim Scans = ClientFunctions.ListAllScanCodes(NetworkDetails)

            'This is the dictionary of user IDs->a list of scan codes
            Dim RetDict As New Dictionary(Of String, List(Of String))

            'Goes through the full list of scan codes
            For Each Scn In Scans
                Dim userScanCodes As List(Of String)
                If Not RetDict.TryGetValue(Scn.SystemID, userScanCodes) Then
                    userScanCodes = New List(Of String)
                    RetDict.Add(Scn.SystemID, userScanCodes)
                End If
                userScanCodes.Add(Scn.ScanID)
            Next
            Return RetDict

        Catch ex As Exception

            Return New Dictionary(Of String, List(Of String))
        End Try

    End Function

    ''' <summary>
    ''' True only when the response holds "response" = "OK". Any other value, a missing key or an
    ''' exception gives False.
    ''' </summary>
    Public Function AddPrebooked(Prebook As BasicPreBookedDetails) As Boolean

        Try
            Dim Resp = ClientFunctions.AddPrebookedVisitor(NetworkDetails, Prebook)
            If Resp.Item("response") = "OK" Then
                Return True
            End If

        Catch ex As Exception

            Return False

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Same result rules as AddPrebooked: only an "OK" response returns True.
    ''' </summary>
    Public Function DeletePrebooked(PrebookId As String) As Boolean
        Try

            Dim Resp = ClientFunctions.DeletePrebookedVisitor(NetworkDetails, PrebookId)
            If Resp.Item("response") = "OK" Then
                Return True
            End If

        Catch ex As Exception

            Return False

        End Try

        Return False
    End Function

    Public Function GetGroupTrackingActivity(GTID As String) As GroupTrackingActivity
        Try
            ' Fetches every activity from midnight today to now and filters by ActivityID on this
            ' side. The null-conditionals make a Nothing list return Nothing, and no match also
            ' returns Nothing.
            Dim GroupTracking = ClientFunctions.ListGroupTrackingActivity(NetworkDetails, Date.Today, Now, False)
            Return GroupTracking?.Where(Function(x) x.ActivityID = GTID)?.FirstOrDefault

        Catch ex As Exception

            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' This method and the next three return Nothing on failure, unlike the list readers above that
    ''' return an empty list, so callers need a null check.
    ''' </summary>
    Public Function ListPupilGroups() As List(Of PupilGroup)
        Try
            Return ClientFunctions.ListPupilGroups(NetworkDetails, False)
        Catch ex As Exception

            Return Nothing

        End Try
    End Function
    Public Function ListPupilGroupMembers(GroupId As String) As List(Of PupilGroupMember)
        Try
            Return ClientFunctions.ListPupilGroupMembers(NetworkDetails, GroupId)
        Catch ex As Exception

            Return Nothing

        End Try
    End Function
    Public Function ListPupilGroupMembersSignedOut(GroupId As String) As List(Of PupilGroupMember)
        Try
            Return ClientFunctions.ListPupilGroupMembersSignedOut(NetworkDetails, GroupId)
        Catch ex As Exception

            Return Nothing

        End Try
    End Function

    Public Function ListDestinations() As List(Of Destination)
        Try
            Return ClientFunctions.ListDestinations(NetworkDetails, False)
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Nothing on failure, as with the group and destination lists.
    ''' </summary>
    Function GetLicences() As List(Of Lic)
        Try
            Return ClientFunctions.GetLicences(NetworkDetails)
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Every entry is tagged with the fixed LogType "CloudantService". True only on an "OK"
    ''' response, otherwise False.
    ''' </summary>
    Public Function DBLog(Msg As String) As Boolean

        Try
            Dim logEntry As New LogEntry
            logEntry.LogType = "CloudantService"
            logEntry.LogMessage = Msg
            Dim rslt = ClientFunctions.WriteLog(NetworkDetails, logEntry)
            If rslt.Item("response") = "OK" Then Return True

        Catch ex As Exception
            Return False

        End Try
        Return False
    End Function

    ''' <summary>
    ''' This method and the next two have no Try, so remote exceptions reach the caller unchanged.
    ''' </summary>
    Public Function GetExtendedDbsRecords() As List(Of DBSExtendedRecord)
        Return ClientFunctions.GetExtendedDBSRecords(NetworkDetails, True, True, False)
    End Function

    Public Function GetExtendedDbsRecord(dbsId As String) As DBSExtendedRecord
        Return ClientFunctions.GetExtendedDBSRecord(NetworkDetails, dbsId)
    End Function

    Function GetTodaysEvents() As List(Of EventDetails)
        ' The range runs from today at midnight to the same date one year ahead, so it returns
        ' more than today's events.
        Return ClientFunctions.GetEventsByDate(NetworkDetails, DateTime.Today, DateTime.Today.AddYears(1), False)
    End Function

    ''' <summary>
    ''' These three read through ExtendedPupilFunctions with the same NetworkDetails and fall back
    ''' to an empty list on any exception.
    ''' </summary>
    Function GetPupilMedicalConditions(personId As String) As IEnumerable(Of MedicalCondition)
        Try
            Return ExtendedPupilFunctions.GetMedicalConditions(NetworkDetails, personId)
        Catch ex As Exception
            Return New List(Of MedicalCondition)
        End Try

    End Function

    Function GetPupilDietraryRequirements(personId As String) As IEnumerable(Of DietaryRequirements)
        Try
            Return ExtendedPupilFunctions.GetDietaryRequirements(NetworkDetails, personId)
        Catch ex As Exception
            Return New List(Of DietaryRequirements)
        End Try

    End Function

    Function GetPupilEmergencyContacts(personId As String) As IEnumerable(Of EmergencyContact)
        Try
            Return ExtendedPupilFunctions.GetEmergencyContacts(NetworkDetails, personId)
        Catch ex As Exception
            Return New List(Of EmergencyContact)
        End Try

    End Function

    ''' <summary>
    ''' Only the first event returned for the member is kept; no events, a Nothing result or an
    ''' exception all give Nothing.
    ''' </summary>
    Public Function GetEventByMemberId(memberId As String) As EventDetails
        Try
            Dim result = ClientFunctions.GetEventsByMember(NetworkDetails, memberId)
            Return result?.FirstOrDefault()
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

End Class
