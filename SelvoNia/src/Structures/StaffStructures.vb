Namespace Structures

    ''' <summary>
    ''' A personnel (staff or non-staff, "DBS") record. LastActivity is "IN" or "OUT".
    ''' </summary>
    Public Class DBSRecord
        Public ID As String
        Public FirstName As String
        Public Surname As String
        Public EmailAddress As String
        Public MemberOfStaff As Boolean
        Public StaffPosition As String
        Public EvacuationGroup As String
        Public EvacAssistance As Boolean?
        Public EnableRecord As Boolean
        Public LastActivity As String
        Public LastActivityDate As Date
        Public LastEventLocation As String
    End Class

    ''' <summary>
    ''' A personnel record with its NorleTra user. UserInfo is Nothing when the person has no user.
    ''' </summary>
    Public Class DBSExtendedRecord
        Public BasicDetails As DBSRecord
        Public UserInfo As NorleTraUser
    End Class

    ''' <summary>
    ''' One sign-in/out event of a personnel record. EventType is "IN" or "OUT"; Latitude and
    ''' Longitude are set, with HasRemoteLocation, when the event came with GPS coordinates.
    ''' </summary>
    Public Class DBSEvent
        Public DBSID As String
        Public EventDateTime As Date
        Public EventType As String
        Public Site As String
        Public Loc As String
        Public Reason As String
        Public CustomQuestion As String
        Public CustomAnswer As String
        Public Latitude As String
        Public Longitude As String
        Public HasRemoteLocation As Boolean
        Public RemoteLocationAddress As String
    End Class

    ''' <summary>
    ''' A NorleTra user. These must stay public fields: the service reads every field but errorStr
    ''' and Password by reflection and sends its name and value to NorleTra Anywhere as a permission.
    ''' </summary>
    Public Class NorleTraUser
        Public DBSID As String
        Public UserName As String
        Public Email As String
        Public Suspended As Boolean
        Public Password As String
        Public errorStr As String
    End Class

    ''' <summary>
    ''' A scan code (card or barcode) held by the record whose id is SystemID.
    ''' </summary>
    Public Class ScanInfo
        Public ScanID As String
        Public SystemID As String
    End Class

    ''' <summary>
    ''' A check (from the Check list) held by a personnel record, or by a company.
    ''' </summary>
    Public Class DBSChecks
        Public DBSID As String
        Public CheckID As String
        Public CheckDate As Date?
        Public ExpiryDate As Date?
    End Class

    ''' <summary>
    ''' A kind of check that personnel can hold.
    ''' </summary>
    Public Class Check
        Public CheckID As String
        Public CheckName As String
    End Class

    Public Class DBSCustomField
        Public FieldName As String
        Public FieldValue As String
    End Class

    Public Class Department
        Public ID As String
        Public Name As String
    End Class

    Public Class AbsenceType
        Public ID As String
        Public Name As String
    End Class

    ''' <summary>
    ''' An absence of the personnel record DBSID. EndDate is Nothing while it is open.
    ''' </summary>
    Public Class Absence
        Public ID As String
        Public DBSID As String
        Public AbsenceTypeID As String
        Public StartDate As Date
        Public EndDate As Date?
    End Class

    Public Class HolidayAllowance
        Public DBSID As String
        Public Allowance As Decimal
    End Class

    ''' <summary>
    ''' One day of a personnel record's working week; times are "HH:mm".
    ''' </summary>
    Public Class WorkingHours
        Public DBSID As String
        Public Day As DayOfWeek
        Public StartTime As String
        Public EndTime As String
    End Class

    Public Class FingerPrintInfo
        Public UserID As String
        Public FPData As String
    End Class

    ''' <summary>
    ''' Who a fingerprint belongs to; UserID is Nothing when nobody matched.
    ''' </summary>
    Public Class FingerPrintResponse
        Public UserID As String
        Public Identified As Boolean
    End Class

    Public Class FaceData
        Public UserID As String
        Public Data As String
        Public DateAdded As Date
    End Class

    ''' <summary>
    ''' A badge order of the given badge type, for a personnel record.
    ''' </summary>
    Public Class BadgeOrder
        Public ID As String
        Public BadgeType As String
        Public DBSID As String
        Public OrderDate As Date
    End Class

    Public Class SavedBadgeOrder
        Public ID As String
        Public Name As String
    End Class

    Public Class Order
        Public ID As String
        Public OrderDate As Date
        Public Details As String
    End Class

    Public Class DMMealType
        Public ID As String
        Public Name As String
    End Class

End Namespace
