' Data shapes for door access control: a directory user record, plus door, reader, user, token,
' event and access-level types and Paxton- and Salto-specific models. They hold no logic. Several
' String id fields carry DisplayType(String) with DatabaseFieldType(Guid), so they travel as text
' but are tagged as GUID columns. Ids for the same thing are typed differently across classes, so
' code that joins them must convert between String, Integer and Guid.
Imports SelvoNia.Checkpoint
Imports Newtonsoft.Json.Linq

''' <summary>
''' Mirrors a directory user account; fields whose value shape varies are typed Object, so they take
''' whatever value is assigned without conversion.
''' </summary>
Public Class ADUserResponse
    Public GivenName As String
    Public MiddleName As Object
    Public Surname As String
    Public EmailAddress As Object
    Public VoiceTelephoneNumber As Object
    Public EmployeeId As Object
    Public AdvancedSearchFilter As Advancedsearchfilter
    Public Enabled As Boolean
    Public AccountLockoutTime As Object
    ''' <summary>
    ''' LastLogon, LastPasswordSet and LastBadPasswordAttempt are non-nullable Date, so a record
    ''' without one holds Date.MinValue rather than Nothing.
    ''' </summary>
    Public LastLogon As Date
    Public PermittedWorkstations() As Object
    Public PermittedLogonTimes As Object
    Public AccountExpirationDate As Object
    Public SmartcardLogonRequired As Boolean
    Public DelegationPermitted As Boolean
    Public BadLogonCount As Integer
    Public HomeDirectory As Object
    Public HomeDrive As Object
    Public ScriptPath As Object
    Public LastPasswordSet As Date
    Public LastBadPasswordAttempt As Date
    Public PasswordNotRequired As Boolean
    Public PasswordNeverExpires As Boolean
    Public UserCannotChangePassword As Boolean
    Public AllowReversiblePasswordEncryption As Boolean
    Public Certificates() As Object
    Public Context As Context
    Public ContextType As Integer
    Public Description As Object
    Public DisplayName As String
    Public SamAccountName As String
    Public UserPrincipalName As String
    Public Sid As Sid
    Public Guid As String
    Public DistinguishedName As String
    Public StructuralObjectClass As String
    Public Name As String
End Class

''' <summary>
''' Has no members; it only gives the AdvancedSearchFilter field a type.
''' </summary>
Public Class Advancedsearchfilter

End Class

Public Class Context
    Public ContextType As Integer
    Public Name As String
    Public Container As Object
    Public UserName As String
    Public Options As Integer
    Public ConnectedServer As String
End Class

Public Class Sid
    Public BinaryLength As Integer
    Public AccountDomainSid As Accountdomainsid
    Public Value As String
End Class

Public Class Accountdomainsid
    Public BinaryLength As Integer
    Public Value As String
End Class

Namespace DoorAccessControl

    Public Class InstanceInfo
        Public Name As String
        Public Description As String
    End Class

    ''' <summary>
    ''' Bundles the details of one visitor pass; ApprovedDBS and Visiting share the DBSRecord type,
    ''' so only the field used tells them apart.
    ''' </summary>
    Public Class DoorAccessRFIDPass
        Public Visitor As Structures.ExtendedVisitorDetails
        Public Prebooked As Structures.BasicPreBookedDetails
        Public ApprovedDBS As Structures.DBSRecord
        Public Visiting As Structures.DBSRecord
        Public VisitorFullName As String
        Public VisitingEmail As String
        Public VisitingName As String
        Public DoorAccessLevel As String
    End Class

    ''' <summary>
    ''' EventType is Int16 while EventId is Integer, so copying an Integer code above 32767 into
    ''' EventType overflows.
    ''' </summary>
    Public Class EventEntry

        Public EventDateTime As Date
        Public Username As String
        Public UserId As String
        Public EventDescription As String
        Public EventSubDescription As String
        Public EventType As Int16
        Public EventId As Integer
        Public Details As String
        ''' <summary>
        ''' Door address and sub-address are kept as text, matching the Reader and DoorListener
        ''' fields of the same role.
        ''' </summary>
        Public DoorAddressId As String
        Public DoorSubAddressId As String
        Public ScanType As String
        Public Location As String
        Public UserType As String
        Public NorletraUserId As String

    End Class

    Public Class DoorListener
        ''' <summary>
        ''' ID is held as text but tagged DbType.Guid for the database, so it must stay in GUID
        ''' form. UserID, NorletraUserId, NorletraID and NorleTraDepartment below follow the same
        ''' pattern.
        ''' </summary>
        <DisplayType(GetType(String)), DatabaseFieldType(System.Data.DbType.Guid)> Public ID As String
        Public DoorType As String
        Public DoorDescription As String
        Public DoorID As String
        Public DoorSubAddress As String
        Public ScanType As String
        Public Location As String
    End Class

    Public Class UserAssociation
        <DisplayType(GetType(String)), DatabaseFieldType(System.Data.DbType.Guid)> Public ID As String
        ''' <summary>
        ''' DoorAccessID has no GUID tag, unlike ID and UserID, so no GUID form is required of it.
        ''' </summary>
        Public DoorAccessID As String
        <DisplayType(GetType(String)), DatabaseFieldType(System.Data.DbType.Guid)> Public UserID As String
        Public DoorType As String
        Public UserType As String
        Public StartDate As Date
    End Class

    ''' <summary>
    ''' One door-access user; DoorUserId is untagged text, while NorletraUserId carries the GUID
    ''' tag.
    ''' </summary>
    Public Class User
        Public DoorUserId As String
        <DisplayType(GetType(String)), DatabaseFieldType(System.Data.DbType.Guid)> Public NorletraUserId As String
        Public NorletraMemberOfStaff As Boolean
        Public Title As String
        Public FirstName As String
        Public MiddleName As String
        Public Surname As String
        Public MobileNo As String
        Public Email As String
        Public Address As String
        Public County As String
        Public PostCode As String
        Public CarRegistration As String
        Public StaffPosition As String
        Public PinCode As String
        Public TokenId As Integer
        Public TokenTypeId As Integer
        ''' <summary>
        ''' StartDate and EndDate are non-nullable, so a user with no end date still carries
        ''' Date.MinValue unless one is set.
        ''' </summary>
        Public StartDate As Date
        Public EndDate As Date
        Public Department As String
        Public ActiveAccount As Boolean
        Public DepartmentID As Integer
        Public AccessLevelID As Integer
        Public RecordType As String
        ''' <summary>
        ''' Scancodes is Nothing until a list is assigned, so code that loops over it must allow for
        ''' that.
        ''' </summary>
        Public Scancodes As List(Of Structures.ScanInfo)
        Public PreferredFirstname As String
        Public PreferredSurname As String
        Public HasDepartmentChanged As Boolean
    End Class

    ''' <summary>
    ''' Door keeps DatabaseId and DeviceId as Integer, while Reader keeps DoorId and DeviceId as
    ''' String, so matching them needs a conversion.
    ''' </summary>
    Public Class Door
        Public DatabaseId As Integer
        Public DeviceId As Integer
        Public Name As String
    End Class

    Public Class Reader
        Public DoorId As String
        Public SubAddressId As String
        Public ReaderName As String
        Public DeviceId As String
    End Class

    ''' <summary>
    ''' CardNumber is text, so leading zeros and non-digit characters survive.
    ''' </summary>
    Public Class Token
        Public UserId As String
        Public CardNumber As String
    End Class

    Public Class Department
        Public ID As Integer
        Public Name As String
    End Class

    ''' <summary>
    ''' Groups the access levels of one provider with a last-modified date.
    ''' </summary>
    Public Class DoorAccessAccessLevelLookup

        Public Provider As String
        Public DateLastModified As Date
        Public AccessLevels As List(Of AccessLevel)

    End Class

    Public Class AccessLevel
        Public ID As Integer
        Public Name As String
    End Class

    ''' <summary>
    ''' AccessLevel here is a String, not the AccessLevel class with ID and Name.
    ''' </summary>
    Public Class DoorAccessDetail
        Public AllowAccess As Boolean
        Public AccessLevel As String
        Public DoorAccessRecordId As String
    End Class

#Region "PAXTON"

    Public Class PaxtonDoorReader
        Public DoorId As String
        Public DoorReader As PaxtonTurnstileDoorReader
    End Class

#End Region

#Region "SALTO"

    ''' <summary>
    ''' One Salto door event; IsExit marks the direction, and LocalDate stays as unparsed text.
    ''' </summary>
    Public Class SaltoDoorEvent
        Public SaltoAccessKey As String
        Public DoorId As String
        Public DoorName As String
        Public UserId As String
        Public Username As String
        Public IsExit As Boolean
        Public LocalDate As String
        Public OperationID As Integer
        Public OperationName As String
    End Class

    ''' <summary>
    ''' One Salto staging row; the nullable dates stay Nothing until set, and the Integer code
    ''' fields default to zero.
    ''' </summary>
    Public Class SaltoStagingTableModel
        <DisplayType(GetType(String)), DatabaseFieldType(System.Data.DbType.Guid)> Public NorletraID As String
        Public SaltoExternalID As String
        Public Title As String
        Public Firstname As String
        Public Surname As String
        Public RecordType As String
        Public FirstScancode As String
        Public LastScancode As String
        Public UserExpiryDate As Date?
        Public SaltoDoorList As String
        Public SaltoAccessLevelsList As String
        Public ToBeProcessedBySalto As Integer
        Public DateUpdatedBySalto As Date?
        Public SaltoUpdateCode As Integer
        Public SaltoErrorCode As Integer
        Public SaltoErrorMessage As String

        Public DatePushedToExternalTable As Date?
        Public InternalId As Integer

    End Class

    ''' <summary>
    ''' NorletraID is a Guid here but a tagged String in SaltoStagingTableModel, so moving ids
    ''' between them needs Guid parsing, which throws on malformed text.
    ''' </summary>
    Public Class SaltoIdSync
        Public NorletraID As Guid
        Public SaltoExternalID As String
        Public RecordType As String
    End Class

    Public Class SaltoStagingTableSync
        ''' <summary>
        ''' SaltoAccessKey is Object, so it accepts any value; its partner in SaltoDoorEvent is a
        ''' String.
        ''' </summary>
        Public SaltoAccessKey As Object
        Public SaltoIdSync As List(Of SaltoIdSync)
    End Class


#End Region

    Public Class DoorAccessDepartment
        <DisplayType(GetType(String)), DatabaseFieldType(System.Data.DbType.Guid)> Public NorleTraDepartment As String
        Public a As String
        Public DoorAccessAccessLevel As String
    End Class

End Namespace

Namespace NorleTra.DoorAccessControl.EventArguments
    ''' <summary>
    ''' Reports whether an instance was created; the error is held as text in a String field, not as
    ''' an Exception object.
    ''' </summary>
    Public Class InstanceCreatedEventArgs
        Public Success As Boolean
        Public [Exception] As String
    End Class
End Namespace
