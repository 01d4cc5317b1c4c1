' Pupil record with an added "_rev" revision field, so it can be written back as a revisioned
' document. CreateFrom builds a new instance and copies the listed pupil fields across one at a
' time. It leaves Revision as Nothing until the caller sets it.
Imports Newtonsoft.Json
<JsonObject(MemberSerialization.OptIn)> Public Class CloudantPupil
    Inherits Pupil

    ''' <summary>
    ''' Opt-in serialisation writes this only because of the attribute; any new member needs its own
    ''' JsonProperty to be written.
    ''' </summary>
    <JsonProperty("_rev")> Public Property Revision As String

    ''' <summary>
    ''' Shadows hides Pupil's CreateFrom when the call goes through this type. A Pupil property
    ''' missing from this list keeps its default in the copy, so new Pupil fields must be added
    ''' here.
    ''' </summary>
    Public Shared Shadows Function CreateFrom(pupil As Pupil) As CloudantPupil
        Dim newCloudPupil As New CloudantPupil
        newCloudPupil.Action = pupil.Action
        newCloudPupil.ActionTime = pupil.ActionTime
        newCloudPupil.AppType = pupil.AppType
        newCloudPupil.ChangedSource = pupil.ChangedSource
        newCloudPupil.Counted = pupil.Counted
        newCloudPupil.CreatedTime = pupil.CreatedTime
        newCloudPupil.DbName = pupil.DbName
        newCloudPupil.FirstName = pupil.FirstName
        newCloudPupil.Form = pupil.Form
        newCloudPupil.Id = pupil.Id
        newCloudPupil.IsEarlyLeaver = pupil.IsEarlyLeaver
        newCloudPupil.IsLateArrival = pupil.IsLateArrival
        newCloudPupil.IsSixthForm = pupil.IsSixthForm
        newCloudPupil.LastName = pupil.LastName
        newCloudPupil.Location = pupil.Location
        newCloudPupil.MisAmMark = pupil.MisAmMark
        newCloudPupil.MisAmMarkTime = pupil.MisAmMarkTime
        newCloudPupil.MisPmMark = pupil.MisPmMark
        newCloudPupil.MisPmMarkTime = pupil.MisPmMarkTime
        newCloudPupil.Scancodes = pupil.Scancodes
        newCloudPupil.TripName = pupil.TripName
        newCloudPupil.Type = pupil.Type
        newCloudPupil.UpdatedTime = pupil.UpdatedTime
        newCloudPupil.Year = pupil.Year
        newCloudPupil.AutoAccount = pupil.AutoAccount
        Return newCloudPupil
    End Function
End Class
