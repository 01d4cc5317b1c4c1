''' <summary>
''' Defines company records: Company is a flat row mapped to the Company table by its
''' DatabaseTableName attribute, and ExtendedCompany wraps one Company with lists of checks,
''' documents, custom fields and custom questions plus a single questionnaire flag. Nullable Guid
''' fields such as PrimaryContact and AssociatedStaffMember can stay Nothing, while each Notify flag
''' is a separate Boolean beside them. Sign-in and sign-out questions are held as lists of nullable
''' integers.
''' </summary>
Public Class ExtendedCompany
    Public BasicCompanyInfo As Company
    Public Checks As List(Of Structures.DBSChecks)
    Public Documents As List(Of Structures.FileInfo)
    Public CustomFields As List(Of Structures.DBSCustomField)
    Public OutstandingOrExpiredQuestionnaires As Boolean
    Public CustomQuestions As List(Of Structures.CompanyCustomQuestions)
End Class

<DatabaseTableName("Company")>
Public Class Company

    Public CompanyID As Guid
    Public CompanyName As String
    Public PrimaryContact As Guid?
    Public Address As String
    Public PostCode As String
    Public Enabled As Boolean
    Public NotifyPrimaryContact As Boolean
    Public Logo As String
    Public Tennant As Boolean
    Public Contractor As Boolean
    Public CompanyEMail As String
    Public CompanyTelephone As String
    Public AskCompany As Boolean
    Public AskEMail As Boolean
    Public AskReg As Boolean
    Public AskVisiting As Boolean
    Public TakePhoto As Boolean
    Public Agreement As Integer?
    Public Badge As Integer?
    Public AllowSelfSignIn As Boolean
    Public CompanyNumber As String
    Public AskVisitorReg As Boolean
    Public TakeVisitorPhoto As Boolean
    Public AskVisitorVisiting As Boolean
    Public CompanyInfo As String
    Public AssociatedStaffMember As Guid?
    Public NotifyAssociatedStaffMember As Boolean
    Public LastActivityDate As Date?
    Public LastActivity As String
    Public LastActivityLocation As String
    Public CollectSelfRegistrationEMail As String
    Public CollectSelfRegistrationReg As String
    Public CollectSelfRegistrationPosition As String
    Public CollectSelfRegistrationMobile As String
    Public TakePhotoOnSelfRegistration As Boolean
    Public RequireRecordAuthorisation As Boolean
    Public RequireStaffScanForSelfSignIn As Boolean
    ''' <summary>
    ''' The element type is Integer?, so these lists may hold Nothing entries.
    ''' </summary>
    Public SignInQuestions As List(Of Integer?)
    Public SignOutQuestion As List(Of Integer?)
End Class
