' Holds the JSON form of one pupil: identity fields, action fields, and lists of medical, dietary
' and contact entries. CreateFrom fills only the identity fields, and the Update helpers fill the
' lists afterwards.
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptOut)>
Public Class PupilDetails
    <JsonProperty(PropertyName:="pupil_id")> Public Property Id As String
    <JsonProperty(PropertyName:="first_name")> Public Property FirstName As String
    <JsonProperty(PropertyName:="surname")> Public Property Surname As String
    <JsonProperty(PropertyName:="year")> Public Property Year As String
    <JsonProperty(PropertyName:="form")> Public Property Form As String
    <JsonProperty(PropertyName:="norletra_action")> Public Property Action As String
    <JsonProperty(PropertyName:="norletra_action_time")> Public Property ActionTime As String
    ''' <summary>
    ''' The lists start out empty, so the helpers can call Clear and Add right after CreateFrom
    ''' without checking for Nothing.
    ''' </summary>
    <JsonProperty(PropertyName:="medical_info")> Public Property MedicalInfo As New List(Of MedicalInfo)
    <JsonProperty(PropertyName:="dietary_requirements")> Public Property DietaryInfo As New List(Of DietaryInfo)
    <JsonProperty(PropertyName:="contact_details")> Public Property ContactInfo As New List(Of ContactInfo)

    ''' <summary>
    ''' Copies only id, names, form and year; Action, ActionTime and the lists stay unset until
    ''' something else fills them.
    ''' </summary>
    Public Shared Function CreateFrom(pupil As SelvoNia.Structures.PupilRecord) As PupilDetails
        Return New PupilDetails With {
            .Id = pupil.PupilID,
            .FirstName = pupil.FirstName,
            .Surname = pupil.Surname,
            .Form = pupil.Form,
            .Year = pupil.Year}
    End Function
End Class
