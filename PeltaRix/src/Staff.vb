' Defines the JSON shapes of staff documents, each opted in so only JsonProperty members are
' mapped. SignedInStaff holds the core sign-in fields. Staff extends it with evacuation group,
' scancodes, location and a sign-in history list, and the Cloudant-prefixed subclasses add the
' "_rev" revision. CloudantStaffActivity and CloudantEventCoords describe the entries of that
' history list.
Imports SelvoNia.Structures
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)>
Public Class CloudantStaff
    Inherits Staff

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only the Cloudant-prefixed classes carry "_rev", so a plain Staff or SignedInStaff is
    ''' written without a revision.
    ''' </summary>
    <JsonProperty(PropertyName:="_rev")>
    Public Property Revision As String

End Class

<JsonObject(MemberSerialization.OptIn)>
Public Class Staff
    Inherits SignedInStaff

    Public Sub New()

        ' The implicit base constructor has already blanked the SignedInStaff strings.
        ' ErrorMessage here sets Staff's shadowing property, not the base one.
        UpdatedTime = String.Empty
        EvacGroup = String.Empty
        CreatedTime = String.Empty
        Scancodes = New List(Of String)()
        Location = String.Empty
        AppSignInSignOutHistory = New List(Of CloudantStaffActivity)()
        ErrorMessage = String.Empty

    End Sub

    <JsonProperty(PropertyName:="updated_time")>
    Public Property UpdatedTime As String

    ''' <summary>
    ''' Shadows makes this a separate property with the same "staff" key. A Staff reference reads
    ''' and writes this one, while a SignedInStaff reference to the same object uses the base
    ''' property.
    ''' </summary>
    <JsonProperty(PropertyName:="staff")>
    Public Shadows Property IsStaff As Boolean

    <JsonProperty(PropertyName:="evac_group")>
    Public Property EvacGroup As String

    <JsonProperty(PropertyName:="counted")>
    Public Property Counted As Boolean

    <JsonProperty(PropertyName:="created_time")>
    Public Property CreatedTime As String

    <JsonProperty(PropertyName:="norletra_scancode")>
    Public Property Scancodes As List(Of String)

    <JsonProperty(PropertyName:="loc")>
    Public Property Location As String

    ''' <summary>
    ''' A document without "appSignInOutHistory" keeps the empty list from the constructor.
    ''' </summary>
    <JsonProperty(PropertyName:="appSignInOutHistory")>
    Public Property AppSignInSignOutHistory As List(Of CloudantStaffActivity)

    ''' <summary>
    ''' Through a Staff reference, ActionSuccess and ErrorMessage reach these JsonIgnore shadows
    ''' rather than the base "console_success" and "console_message" properties.
    ''' </summary>
    <JsonIgnore>
    Public Shadows Property ActionSuccess() As Boolean

    <JsonIgnore>
    Public Shadows Property ErrorMessage() As String

End Class

<JsonObject(MemberSerialization.OptIn)>
Public Class CloudantSignedInStaff
    Inherits SignedInStaff

    Public Sub New()

    End Sub

    <JsonProperty(PropertyName:="_rev")>
    Public Property Revision As String

End Class

<JsonObject(MemberSerialization.OptIn)>
Public Class SignedInStaff
    Inherits CloudantObject

    <JsonProperty(PropertyName:="first_name")>
    Public Property FirstName As String

    <JsonProperty(PropertyName:="last_name")>
    Public Property LastName As String

    <JsonProperty(PropertyName:="email")>
    Public Property Email As String

    <JsonProperty(PropertyName:="staff")>
    Public Property IsStaff As Boolean

    <JsonProperty(PropertyName:="type")>
    Public Property Type As String

    <JsonProperty(PropertyName:="norletra_action")>
    Public Property Action As String

    <JsonProperty(PropertyName:="norletra_action_time")>
    Public Property ActionTime As String

    <JsonProperty(PropertyName:="norletra_app_type")>
    Public Property AppType As String

    <JsonProperty(PropertyName:="dbname")>
    Public Property DbName As String

    <JsonProperty(PropertyName:="changed_source")>
    Public Property ChangedSource As String

    <JsonProperty(PropertyName:="position")>
    Public Property Position As String

    <JsonProperty(PropertyName:="remoteWorking", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property RemoteWorking As Boolean

    <JsonProperty(PropertyName:="console_success", NullValueHandling:=NullValueHandling.Ignore)>
    Public Property ActionSuccess As Boolean

    ''' <summary>
    ''' This nullable flag stays Nothing when the key is absent, and with default settings Nothing
    ''' is written as null.
    ''' </summary>
    <JsonProperty(PropertyName:="evacassistance")>
    Public Property evacassistance As Boolean?

    <JsonProperty(PropertyName:="console_message")>
    Public Property ErrorMessage As String

    ''' <summary>
    ''' Every string starts empty rather than Nothing. The Booleans default to False and
    ''' evacassistance to Nothing.
    ''' </summary>
    Public Sub New()

        FirstName = String.Empty
        LastName = String.Empty
        Email = String.Empty
        Type = String.Empty
        Action = String.Empty
        ActionTime = String.Empty
        AppType = String.Empty
        DbName = String.Empty
        ChangedSource = String.Empty
        Position = String.Empty
        ErrorMessage = String.Empty

    End Sub


End Class

<JsonObject(MemberSerialization.OptIn)>
Public Class CloudantEventCoords

    <JsonProperty(PropertyName:="latitude")>
    Public Property Latitude As Double

    <JsonProperty(PropertyName:="longitude")>
    Public Property Longitude As Double

End Class

<JsonObject(MemberSerialization.OptIn)>
Public Class CloudantStaffActivity

    <JsonProperty(PropertyName:="distanceFromFenceCentre")>
    Public Property DistanceFromFenceCentre As Double

    <JsonProperty(PropertyName:="geoFenceRadius")>
    Public Property GeoFenceRadius As Double

    <JsonProperty(PropertyName:="statusAtEvent")>
    Public Property StatusAtEvent As String

    <JsonProperty(PropertyName:="eventTime")>
    Public Property EventTime As String

    ''' <summary>
    ''' EventCoords stays Nothing when an entry has no "eventCoords" object.
    ''' </summary>
    <JsonProperty(PropertyName:="eventCoords")>
    Public Property EventCoords As CloudantEventCoords

    <JsonProperty(PropertyName:="lastTransitionTime")>
    Public Property LastTransitionTime As String

    <JsonProperty(PropertyName:="lastTransitionDirection")>
    Public Property LastTransitionDirection As String

    <JsonProperty(PropertyName:="norletra_action")>
    Public Property Action As String

End Class
