''' <summary>
''' Maps one PersonnelBookings row: a booking tied to something by LinkID and LinkType, with host,
''' invitation, arrival and cancellation details. Each stage pairs a Boolean with nullable dates.
''' Arrival and cancellation also keep a nullable Guid for who performed them. The separate SignedIn
''' date is nullable too.
''' </summary>
<DatabaseTableName("PersonnelBookings")>
Public Class PersonnelBookings
    Public ID As Guid
    Public EndDate As Date?
    Public LinkID As Guid
    Public LinkType As String
    Public Host As Guid
    Public Reason As String
    Public Comments As String
    Public EmailAddress As String
    Public Cancelled As Boolean
    Public CancelledBy As Guid?
    Public CancelledDate As Date?
    Public VehicleReg As String
    Public MobileNumber As String
    Public ArrivalDate As Date?
    Public ArrivedBy As Guid?
    Public Arrived As Boolean
    Public ArrivedLocation As String
    Public InvitationSent As Boolean
    Public SendInvitation As Boolean
    Public InvitationResponse As String
    Public InvitationResponseDate As Date?
    Public InvitationSentDate As Date?
    Public ExpectedDate As Date?
    Public Status As String
    Public SignedIn As Date? ' This is a nullable date for allow the layer above to nullify if not in
End Class
