' Shapes for single-document JSON exchanges. CloudantResponse reads the "id", "rev", "error",
' "reason" and "ok" members of a write reply. NewCloudantPupilClubEvent adds a "_rev" member to a
' PupilClubEvent.
Imports Newtonsoft.Json
Imports SelvoNia.Structures
''' <summary>
''' OptIn means only members marked with JsonProperty are read or written. Ignore lets extra JSON
''' members pass without an exception.
''' </summary>
<JsonObject(MemberSerialization.OptIn, MissingMemberHandling:=MissingMemberHandling.Ignore)>
Public Class CloudantResponse
    Private _Id As String
    <JsonProperty(PropertyName:="id")>
    Public Property Id() As String
        Get
            Return _Id
        End Get
        Set(value As String)
            _Id = value
        End Set
    End Property

    Private _Rev As String
    <JsonProperty(PropertyName:="rev")>
    Public Property Rev() As String
        Get
            Return _Rev
        End Get
        Set(value As String)
            _Rev = value
        End Set
    End Property

    Private _ErrorType As String
    <JsonProperty(PropertyName:="error")>
    Public Property ErrorType() As String
        Get
            Return _ErrorType
        End Get
        Set(value As String)
            _ErrorType = value
        End Set
    End Property

    Private _ErrorMessage As String
    <JsonProperty(PropertyName:="reason")>
    Public Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
        Set(value As String)
            _ErrorMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Success is False whenever "ok" is absent, since that is the Boolean default.
    ''' </summary>
    Private _Success As Boolean
    <JsonProperty(PropertyName:="ok")>
    Public Property Success() As Boolean
        Get
            Return _Success
        End Get
        Set(value As Boolean)
            _Success = value
        End Set
    End Property
End Class

''' <summary>
''' Under OptIn, only the inherited members that carry JsonProperty in PupilClubEvent are serialized
''' alongside "_rev".
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public Class NewCloudantPupilClubEvent
    Inherits PupilClubEvent

    Private _Revision As String
    <JsonProperty(PropertyName:="_rev")>
    Public Property Revision As String
        Get
            Return _Revision
        End Get
        Set(value As String)
            _Revision = value
        End Set
    End Property
End Class
