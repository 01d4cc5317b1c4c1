' Pupil maps a pupil document to and from JSON. OptIn serialization means only members carrying
' JsonProperty are written or read. The constructor gives Location and Scancodes safe starting
' values before Newtonsoft fills the object. CreateFrom builds a new document from a PupilRecord:
' it copies identity, names, form and last activity, fills fixed defaults for flags, marks and app
' type, and stamps creation and update times with the current time.
Imports SelvoNia.Structures
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)>
Public Class Pupil
    Inherits CloudantObject

    ''' <summary>
    ''' Newtonsoft runs this constructor before reading, so a document without "loc" or
    ''' "norletra_scancode" keeps "" and an empty list rather than Nothing.
    ''' </summary>
    Public Sub New()
        Location = String.Empty
        Scancodes = New List(Of String)()
    End Sub

    <JsonProperty(PropertyName:="first_name")>
    Public Property FirstName() As String

    <JsonProperty(PropertyName:="last_name")>
    Public Property LastName() As String

    <JsonProperty(PropertyName:="type")>
    Public Property Type() As String

    <JsonProperty(PropertyName:="form_group")>
    Public Property Form() As String

    <JsonProperty(PropertyName:="year")>
    Public Property Year() As String

    ''' <summary>
    ''' IsEarlyLeaver, IsLateArrival, IsSixthForm and Counted are plain Booleans, so a document
    ''' missing these keys reads them as False.
    ''' </summary>
    <JsonProperty(PropertyName:="early_leaver")>
    Public Property IsEarlyLeaver() As Boolean

    <JsonProperty(PropertyName:="late_arrival")>
    Public Property IsLateArrival() As Boolean

    <JsonProperty(PropertyName:="sixth_form")>
    Public Property IsSixthForm() As Boolean

    <JsonProperty(PropertyName:="counted")>
    Public Property Counted() As Boolean

    <JsonProperty(PropertyName:="norletra_action")>
    Public Property Action() As String

    <JsonProperty(PropertyName:="norletra_action_time")>
    Public Property ActionTime() As String

    <JsonProperty(PropertyName:="loc")>
    Public Property Location() As String

    <JsonProperty(PropertyName:="norletra_app_type")>
    Public Property AppType() As String

    <JsonProperty(PropertyName:="mis_am_mark")>
    Public Property MisAmMark() As String

    <JsonProperty(PropertyName:="mis_am_mark_time")>
    Public Property MisAmMarkTime() As String

    <JsonProperty(PropertyName:="mis_pm_mark")>
    Public Property MisPmMark() As String

    <JsonProperty(PropertyName:="mis_pm_mark_time")>
    Public Property MisPmMarkTime() As String

    ''' <summary>
    ''' The constructor's empty list lets callers add scancodes without a null check; CreateFrom
    ''' leaves it empty.
    ''' </summary>
    <JsonProperty(PropertyName:="norletra_scancode")>
    Public Property Scancodes As List(Of String)

    <JsonProperty(PropertyName:="dbname")>
    Public Property DbName As String

    <JsonProperty(PropertyName:="created_time")>
    Public Property CreatedTime As String

    <JsonProperty(PropertyName:="updated_time")>
    Public Property UpdatedTime As String

    <JsonProperty(PropertyName:="changed_source")>
    Public Property ChangedSource As String

    <JsonProperty(PropertyName:="trip")>
    Public Property TripName As String

    <JsonProperty(PropertyName:="auto_account")>
    Public Property AutoAccount As Boolean

    ''' <summary>
    ''' Create a Pupil object from a <see cref="PupilRecord">PupilRecord</see>
    ''' </summary>
    Public Shared Function CreateFrom(pupilRecord As PupilRecord) As Pupil

        ' Id comes from PupilID. Each name passes the preferred form first and the recorded form
        ' second to GetPreferedString. A Nothing activity text or location becomes an empty string
        ' through If(x, String.Empty). The flags, Counted and AutoAccount start False, both MIS
        ' marks start as "-" with empty times, and AppType is "evac". DbName and ChangedSource are
        ' not set, so they stay Nothing.
        Dim pupil = New Pupil With {
            .Id = pupilRecord.PupilID,
            .Type = "pupil",
            .FirstName = CloudantHelper.GetPreferedString(pupilRecord.PreferredFirstname, pupilRecord.FirstName),
            .LastName = CloudantHelper.GetPreferedString(pupilRecord.PreferredSurname, pupilRecord.Surname),
            .Form = pupilRecord.Form,
            .Year = pupilRecord.Year,
            .IsEarlyLeaver = False,
            .IsLateArrival = False,
            .TripName = String.Empty,
            .Action = If(pupilRecord.LastActivity, String.Empty),
            .ActionTime = CloudantHelper.ConvertDateTimeToString(pupilRecord.LastActivityDate, False),
            .Location = If(pupilRecord.LastActivityLocation, String.Empty),
            .MisAmMark = "-",
            .MisPmMark = "-",
            .MisAmMarkTime = String.Empty,
            .MisPmMarkTime = String.Empty,
            .AppType = "evac",
            .UpdatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False),
            .CreatedTime = CloudantHelper.ConvertDateTimeToString(DateTime.Now, False),
            .Counted = False,
            .AutoAccount = False
        }

        ' CreatedTime and UpdatedTime come from two separate DateTime.Now reads, so they can
        ' differ slightly if the clock moves between them; nothing here stores the pupil.
        Return pupil

    End Function

End Class
