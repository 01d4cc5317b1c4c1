' Defines a trip document with its staff, timing, source and pupil list, on top of CloudantObject.
' CloudantTrip adds only the _rev value, so a plain Trip serializes without _rev and a
' CloudantTrip includes it.
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptOut)>
Public Class Trip
    Inherits CloudantObject
    Public Sub New()
    End Sub
    <JsonProperty(PropertyName:="trip_name")> Public Property Name As String
    <JsonProperty(PropertyName:="type")> Public Property Type As String
    <JsonProperty(PropertyName:="destination")> Public Property Destination As String
    <JsonProperty(PropertyName:="staff_member")> Public Property StaffMember As String()
    <JsonProperty(PropertyName:="end_time")> Public Property EndTime As String
    <JsonProperty(PropertyName:="updated_time")> Public Property LastUpdated As String
    <JsonProperty(PropertyName:="created_time")> Public Property CreatedTime As String
    <JsonProperty(PropertyName:="changed_source")> Public Property ChangedSource As String
    ''' <summary>
    ''' Action, dbname and ActionTime are public fields, not properties; OptOut serialization still
    ''' writes and reads them under these names.
    ''' </summary>
    <JsonProperty(PropertyName:="norletra_action")> Public Action As String
    <JsonProperty(PropertyName:="dbname")> Public dbname As String
    <JsonProperty(PropertyName:="norletra_action_time")> Public ActionTime As String
    ''' <summary>
    ''' Starts empty, so pupils can be added without first creating the list.
    ''' </summary>
    <JsonProperty(PropertyName:="pupil_details")> Public Property Pupils As New List(Of PupilDetails)
End Class

<JsonObject(MemberSerialization.OptOut)>
Public Class CloudantTrip
    Inherits Trip
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Revision is a public field that serializes as _rev. When it is Nothing, default settings
    ''' write it as null.
    ''' </summary>
    <JsonProperty(PropertyName:="_rev")> Public Revision As String
End Class
