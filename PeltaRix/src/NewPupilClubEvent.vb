' Club event document built from a pupil, using the JSON field names the store expects. CreateFrom
' makes the id by putting "CLUB_" before the pupil id and fixes the app type and document type. It
' stamps the created and updated times from the local clock. It has no "_rev" field, so the JSON
' it produces carries no revision.
Imports Newtonsoft.Json
<JsonObject(MemberSerialization.OptIn)> Public Class NewPupilClubEvent
    Inherits CloudantObject

    <JsonProperty("club_name")> Public Overloads Property ClubName As String
    <JsonProperty("club_id")> Public Overloads Property ClubId As String
    <JsonProperty("first_name")> Public Overloads Property FirstName As String
    <JsonProperty("last_name")> Public Overloads Property LastName As String
    <JsonProperty("year")> Public Overloads Property Year As String
    <JsonProperty("form")> Public Overloads Property Form As String
    <JsonProperty("loc")> Public Overloads Property Location As String
    <JsonProperty("updated_time")> Public Overloads Property UpdatedTime As String
    <JsonProperty("type")> Public Overloads Property Type As String
    ''' <summary>
    ''' CreateFrom leaves this False, as it does ClubName, ClubId, Location, Action, ActionTime,
    ''' DbName and ChangedSource, which stay Nothing.
    ''' </summary>
    <JsonProperty("counted")> Public Overloads Property Counted As Boolean
    <JsonProperty("norletra_action")> Public Overloads Property Action As String
    <JsonProperty("norletra_action_time")> Public Overloads Property ActionTime As String
    <JsonProperty("norletra_app_type")> Public Overloads Property AppType As String
    <JsonProperty("created_time")> Public Overloads Property CreatedTime As String
    <JsonProperty("norletra_scancode")> Public Overloads Property ScanCodes As New List(Of String)
    <JsonProperty("dbname")> Public Overloads Property DbName As String
    <JsonProperty("changed_source")> Public Overloads Property ChangedSource As String
    Public Shared Function CreateFrom(pupil As Pupil) As NewPupilClubEvent
        Dim pupilClubEvent = New NewPupilClubEvent
        pupilClubEvent.AppType = "evac"
        ' DateTime.Now is read here and again for UpdatedTime, so the two stamps can differ
        ' slightly.
        pupilClubEvent.CreatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
        pupilClubEvent.FirstName = pupil.FirstName
        pupilClubEvent.Form = pupil.Form
        ' Pupil id "P42" gives "CLUB_P42", which keeps the event's id distinct from the pupil
        ' document's id.
        pupilClubEvent.Id = $"CLUB_{pupil.Id}"
        pupilClubEvent.LastName = pupil.LastName
        pupilClubEvent.ScanCodes = pupil.Scancodes
        pupilClubEvent.Type = "club"
        pupilClubEvent.UpdatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
        pupilClubEvent.Year = pupil.Year
        Return pupilClubEvent
    End Function
End Class
