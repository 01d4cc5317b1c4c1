''' <summary>
''' Implements IActiveDirectoryStructure through NorleTraID and ADUserName; every other property
''' is a plain record field.
''' </summary>
Public Class UserRecord
    Implements IActiveDirectoryStructure
    ''' <summary>
    ''' Auto-implemented, so code that goes through the interface and code that uses this class read
    ''' and write the same backing value, which starts as Nothing.
    ''' </summary>
    Public Property NorleTraID As String Implements IActiveDirectoryStructure.NorleTraID
    Public Property Forename As String
    Public Property MiddleName As String
    Public Property Surname As String
    Public Property Title As String
    ''' <summary>
    ''' A plain Date cannot be Nothing, so an unset birth date reads as Date.MinValue rather than as
    ''' missing.
    ''' </summary>
    Public Property DateOfBirth As Date
    Public Property VisitorType As String
    Public Property EmailAddress As String
    Public Property StaffPosition As String
    Public Property CRBNumber As String
    Public Property RequiresBadge As Boolean
    Public Property RequiresDayBadge As Boolean
    Public Property Notes As String
    Public Property CarReg As String
    Public Property Company As String
    ''' <summary>
    ''' Starts at 0 until it is set, and no range is enforced here.
    ''' </summary>
    Public Property BadgeType As Integer
    Public Property HouseNameNumber As String
    Public Property Address As String
    Public Property PostCode As String
    Public Property County As String
    Public Property TimeCardRequired As Boolean
    Public Property MemberOfStaff As Boolean
    Public Property EnableRecord As Boolean
    Public Property ApiUser As Boolean
    Public Property EvacuationGroup As String
    Public Property MobileNumber As String
    Public Property PersonID As String
    ''' <summary>
    ''' Starts as Nothing, and HasPhoto below is stored separately rather than derived from this
    ''' array, so the two can disagree unless they are set together.
    ''' </summary>
    Public Property Image As Byte()
    Public Property MISID As String
    Public Property SiteId As String
    Public Property TakePhotoOnSignin As Boolean
    Public Property UpdateCodeOnSignin As Boolean
    Public Property ManualImportID As String
    Public Property HasPhoto As Boolean
    Public Property LastActivity As String
    Public Property LastActivityDate As Date
    Public Property TrustID As String
    Public Property ADUserName As String Implements IActiveDirectoryStructure.ADUserName
    ''' <summary>
    ''' Unlike the other dates here, this one is nullable, so Nothing marks an absent value instead
    ''' of Date.MinValue.
    ''' </summary>
    Public Property CRBCheckLastRequest As Date?
    Public Property Department As String
    Public Property Resident As Boolean
End Class
