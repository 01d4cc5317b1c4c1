' Builds emergency contact entries for a pupil and reads polymorphic contact items back from JSON.
' ContactInfoHelper turns each emergency contact into a ContactInfo holding one
' TelephoneContactDetails per number. When reading, ContactDetailsConverter picks the subclass
' from the type_id field, which each subclass sets in its constructor.
' ContactDetailsConcreteClassConverter removes the converter for those subclasses, so the
' converter does not run again on its own output.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

<JsonObject(MemberSerialization.OptOut)>
Public Class ContactInfo
    <JsonProperty(PropertyName:="contact_name")> Public Property Name As String
    <JsonProperty(PropertyName:="relationship")> Public Property Relationship As String
    <JsonProperty(PropertyName:="contact_items")> Public Property ContactDetails As New List(Of ContactDetails)
End Class


Public Class ContactInfoHelper
    Public Sub New()
    End Sub

    Friend Shared Sub UpdateContactInfo(pupil As PupilDetails, emergencyContacts As IEnumerable(Of SelvoNia.Structures.EmergencyContact))
        ' Replaces any existing contacts, so repeated calls do not duplicate entries.
        pupil.ContactInfo.Clear()
        For Each c In emergencyContacts
            Dim ci As New ContactInfo With {.Name = c.ContactName, .Relationship = c.Relationship}
            ' Only telephone items come from this path, and no EmailContactDetails is created
            ' here.
            For Each tel In c.TelephoneNumber
                ci.ContactDetails.Add(New TelephoneContactDetails With {.Type = tel.TelephoneType, .PhoneNumber = tel.TelephoneNumber})
            Next
            pupil.ContactInfo.Add(ci)
        Next
    End Sub
End Class

''' <summary>
''' Reading a ContactDetails always goes through ContactDetailsConverter, because the abstract type
''' cannot be created directly.
''' </summary>
<JsonObject(MemberSerialization.OptOut)>
<JsonConverter(GetType(ContactDetailsConverter))>
Public MustInherit Class ContactDetails
    Private _typeId As String

    <JsonProperty(PropertyName:="contact_type")> Public Property Type As String
    ''' <summary>
    ''' The setter is protected, so only a subclass constructor fixes the value that the converter
    ''' later switches on.
    ''' </summary>
    <JsonProperty(PropertyName:="type_id")> Public Property TypeId As String
        Get
            Return _typeId
        End Get
        Protected Set(value As String)
            _typeId = value
        End Set
    End Property
End Class

<JsonObject(MemberSerialization.OptOut)>
Public Class TelephoneContactDetails
    Inherits ContactDetails
    Public Sub New()
        Me.TypeId = "telephone"

    End Sub
    <JsonProperty(PropertyName:="telephone_number")> Public Property PhoneNumber As String
End Class

<JsonObject(MemberSerialization.OptOut)>
Public Class EmailContactDetails
    Inherits ContactDetails
    Public Sub New()
        Me.TypeId = "email"
    End Sub
    <JsonProperty(PropertyName:="email_address")> Public Property EmailAddress As String
End Class


''' <summary>
''' For a concrete ContactDetails subclass it returns no converter, so that type deserializes field
''' by field. Every other type keeps the default converter lookup.
''' </summary>
Public Class ContactDetailsConcreteClassConverter
    Inherits Serialization.DefaultContractResolver

    Protected Overrides Function ResolveContractConverter(ByVal objectType As Type) As JsonConverter
        If GetType(ContactDetails).IsAssignableFrom(objectType) AndAlso Not objectType.IsAbstract Then
            Return Nothing
        End If
        Return MyBase.ResolveContractConverter(objectType)
    End Function
End Class


Public Class ContactDetailsConverter
    Inherits JsonConverter
    ''' <summary>
    ''' Only the abstract base matches here; the concrete subclasses use the plain path.
    ''' </summary>
    Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return objectType Is GetType(ContactDetails)
    End Function

    Private Shared ReadOnly SpecifiedSubclassConversion As JsonSerializerSettings = New JsonSerializerSettings() With {.ContractResolver = New ContactDetailsConcreteClassConverter()}

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        ' The whole object is loaded first, so type_id can be read no matter where it sits among
        ' the fields.
        Dim jsonObject = JObject.Load(reader)
        Select Case jsonObject("type_id").Value(Of String)()
            Case "email"
                ' The object is parsed again from its text using the resolver settings, not the
                ' caller's serializer, so the subclass fills normally.
                Return JsonConvert.DeserializeObject(Of EmailContactDetails)(jsonObject.ToString(), SpecifiedSubclassConversion)
            Case "telephone"
                Return JsonConvert.DeserializeObject(Of TelephoneContactDetails)(jsonObject.ToString(), SpecifiedSubclassConversion)
            ' Any type_id other than "email" or "telephone" stops deserialization with an
            ' exception.
            Case Else
                Throw New InvalidOperationException("Invalid contact details type_id")
        End Select
    End Function

    ''' <summary>
    ''' Returning False makes Newtonsoft write contact items with its default serialization, so
    ''' WriteJson is never called.
    ''' </summary>
    Public Overrides ReadOnly Property CanWrite As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        Throw New NotImplementedException()
    End Sub
End Class
