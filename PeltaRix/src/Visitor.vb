' Defines a visitor document on top of CloudantObject, covering identity, company and vehicle, the
' event, timestamps, scan codes, location and attachments. Newtonsoft maps each member to the
' snake_case or short name in its attribute. Nothing here sets a default, so string members stay
' Nothing and serialize as null under default settings.
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptOut)>
Public Class Visitor
    Inherits CloudantObject
    Public Sub New()

    End Sub
    <JsonProperty(PropertyName:="first_name")> Public Property FirstName As String
    <JsonProperty(PropertyName:="last_name")> Public Property LastName As String
    <JsonProperty(PropertyName:="email")> Public Property Email As String
    <JsonProperty(PropertyName:="company")> Public Property Company As String
    <JsonProperty(PropertyName:="vehicle_reg")> Public Property VehicleReg As String
    ''' <summary>
    ''' The brackets are needed because Event is a Visual Basic keyword; the JSON name is plain
    ''' event.
    ''' </summary>
    <JsonProperty(PropertyName:="event")> Public Property [Event] As String
    <JsonProperty(PropertyName:="updated_time")> Public Property UpdatedTime As String
    <JsonProperty(PropertyName:="type")> Public Property Type As String
    ''' <summary>
    ''' Non-nullable, so an unset value serializes as false, and a missing field reads back as
    ''' false.
    ''' </summary>
    <JsonProperty(PropertyName:="counted")> Public Property Counted As Boolean
    <JsonProperty(PropertyName:="norletra_action")> Public Property Action As String
    <JsonProperty(PropertyName:="norletra_action_time")> Public Property ActionTime As String
    <JsonProperty(PropertyName:="norletra_app_type")> Public Property AppType As String
    <JsonProperty(PropertyName:="created_time")> Public Property CreatedTime As String
    <JsonProperty(PropertyName:="visiting")> Public Property Visiting As String
    ''' <summary>
    ''' Not initialised, so the list is Nothing until it is set or read from JSON.
    ''' </summary>
    <JsonProperty(PropertyName:="norletra_scancode")> Public Property Scancodes As List(Of String)
    <JsonProperty(PropertyName:="full_name")> Public Property FullName As String
    <JsonProperty(PropertyName:="dbname")> Public Property DbName As String

    <JsonProperty(PropertyName:="changed_source")> Public Property ChangedSource As String
    ''' <summary>
    ''' Nullable, so a missing value stays Nothing and is told apart from an explicit false.
    ''' </summary>
    <JsonProperty(PropertyName:="evacassistance")> Public Property evacassistance As Boolean?
    ''' <summary>
    ''' Typed as Object, so whatever JSON arrives is kept as a Newtonsoft token rather than a fixed
    ''' shape.
    ''' </summary>
    <JsonProperty(PropertyName:="_attachments")> Public Property Attachments As Object
    <JsonProperty(PropertyName:="loc")> Public Property Location As String
    <JsonProperty(PropertyName:="profilepic")> Public Property ProfilePic As String
End Class
