' Club event document for an existing record: the same JSON layout as NewPupilClubEvent plus a
' "_rev" revision field. CreateFrom fills the id, names, form, year and scan codes from a pupil.
' It sets the app type to "evac" and the type to "club", and it stamps both times from the local
' clock. Revision stays Nothing until the caller sets it.
Imports Newtonsoft.Json
<JsonObject(MemberSerialization.OptIn)> Public Class PupilClubEvent
    Inherits CloudantObject


    ''' <summary>
    ''' CreateFrom leaves this Nothing; the derived CloudantPupilClubEvent declares its own property
    ''' under the same JSON name.
    ''' </summary>
    <JsonProperty("_rev")> Public Property Revision As String

    ''' <summary>
    ''' CreateFrom never sets ClubName, ClubId, Location, Counted, Action, ActionTime, DbName or
    ''' ChangedSource, so these keep Nothing or False unless the caller fills them.
    ''' </summary>
    <JsonProperty("club_name")> Public Overloads Property ClubName As String
    <JsonProperty("club_id")> Public Overloads Property ClubId As String
    <JsonProperty("first_name")> Public Overloads Property FirstName As String
    <JsonProperty("last_name")> Public Overloads Property LastName As String
    <JsonProperty("year")> Public Overloads Property Year As String
    <JsonProperty("form")> Public Overloads Property Form As String
    <JsonProperty("loc")> Public Overloads Property Location As String
    <JsonProperty("updated_time")> Public Overloads Property UpdatedTime As String
    <JsonProperty("type")> Public Overloads Property Type As String
    <JsonProperty("counted")> Public Overloads Property Counted As Boolean
    <JsonProperty("norletra_action")> Public Overloads Property Action As String
    <JsonProperty("norletra_action_time")> Public Overloads Property ActionTime As String
    <JsonProperty("norletra_app_type")> Public Overloads Property AppType As String
    <JsonProperty("created_time")> Public Overloads Property CreatedTime As String
    <JsonProperty("norletra_scancode")> Public Overloads Property ScanCodes As New List(Of String)
    <JsonProperty("dbname")> Public Overloads Property DbName As String
    <JsonProperty("changed_source")> Public Overloads Property ChangedSource As String
    Public Shared Function CreateFrom(pupil As Pupil) As PupilClubEvent
        Dim pupilClubEvent = New PupilClubEvent
        pupilClubEvent.AppType = "evac"
        ' Now is read separately here and for UpdatedTime, so the created and updated stamps may
        ' differ slightly.
        pupilClubEvent.CreatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
        pupilClubEvent.FirstName = pupil.FirstName
        pupilClubEvent.Form = pupil.Form
        ' Pupil id "P42" becomes "CLUB_P42", which separates the event from the pupil's own
        ' document id.
        pupilClubEvent.Id = $"CLUB_{pupil.Id}"
        pupilClubEvent.LastName = pupil.LastName
        pupilClubEvent.ScanCodes = pupil.Scancodes
        pupilClubEvent.Type = "club"
        pupilClubEvent.UpdatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False)
        pupilClubEvent.Year = pupil.Year
        Return pupilClubEvent
    End Function
End Class
