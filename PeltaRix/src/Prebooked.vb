' Maps one JSON record, with snake_case field names, onto a .NET class for Newtonsoft.Json to read
' and write. Each public property carries a JsonProperty attribute that fixes its JSON name, so
' renaming a .NET property does not change the stored JSON. Most values, times included, are kept
' as plain strings with no parsing or format checks.
Imports EncDecLib
Imports Newtonsoft.Json
Imports System.ServiceProcess
Imports System.Configuration.Install

''' <summary>
''' With OptIn, only members marked JsonProperty are serialized, so a new property without the
''' attribute is silently skipped in both directions.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public Class Prebooked
    Inherits CloudantObject
    ''' <summary>
    ''' Gives Json.NET a parameterless way to create the object before it fills the properties.
    ''' </summary>
    Public Sub New()

    End Sub
    <JsonProperty(propertyName:="first_name")>
    Public Property FirstName As String
    <JsonProperty(propertyName:="last_name")>
    Public Property LastName As String
    <JsonProperty(propertyName:="full_name")>
    Public Property FullName As String
    <JsonProperty(propertyName:="email")>
    Public Property Email As String
    <JsonProperty(propertyName:="company")>
    Public Property Company As String
    <JsonProperty(propertyName:="vehicle_reg")>
    Public Property VehicleReg As String
    <JsonProperty(propertyName:="comments")>
    Public Property Comments As String
    <JsonProperty(propertyName:="updated_time")>
    Public Property UpdatedTime As String
    <JsonProperty(propertyName:="event")>
    Public Property [Event] As String
    <JsonProperty(propertyName:="type")>
    Public Property Type As String
    ''' <summary>
    ''' A plain Boolean stays False when the field is missing from the JSON, so "absent" and "false"
    ''' cannot be told apart here, unlike evacassistance.
    ''' </summary>
    <JsonProperty(propertyName:="counted")>
    Public Property Counted As Boolean
    ''' <summary>
    ''' The JSON names carry a norletra_ prefix that the .NET names drop.
    ''' </summary>
    <JsonProperty(propertyName:="norletra_action")>
    Public Property Action As String
    <JsonProperty(propertyName:="norletra_action_time")>
    Public Property ActionTime As String
    <JsonProperty(propertyName:="norletra_app_type")>
    Public Property AppType As String
    <JsonProperty(propertyName:="created_time")>
    Public Property CreatedTime As String
    <JsonProperty(propertyName:="visiting_guid")>
    Public Property VisitingGuid As String
    <JsonProperty(propertyName:="visiting")>
    Public Property Visiting As String
    <JsonProperty(propertyName:="visit_planned_start")>
    Public Property VisitPlannedStart As String
    <JsonProperty(propertyName:="visit_planned_end")>
    Public Property VisitPlannedEnd As String
    <JsonProperty(propertyName:="notified")>
    Public Property Notified As Boolean
    ''' <summary>
    ''' The JSON name is singular but holds an array; the list stays Nothing when the field is
    ''' absent.
    ''' </summary>
    <JsonProperty(propertyName:="norletra_scancode")>
    Public Property Scancodes As List(Of String)
    <JsonProperty(propertyName:="dbname")>
    Public Property DbName As String
    <JsonProperty(propertyName:="changed_source")>
    Public Property ChangedSource As String
    ''' <summary>
    ''' Declared as Object, so whatever JSON shape arrives is kept as a Json.NET token and written
    ''' back as received.
    ''' </summary>
    <JsonProperty(propertyName:="_attachments")>
    Public Property Attachments As Object
    <JsonProperty(propertyName:="loc")>
    Public Property Location As String
    ''' <summary>
    ''' Nullable, so a missing or null value stays Nothing rather than becoming False.
    ''' </summary>
    <JsonProperty(propertyName:="evacassistance")>
    Public Property evacassistance As Boolean?
End Class
