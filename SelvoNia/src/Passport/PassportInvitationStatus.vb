' Holds the send state of one invitation; the ? after SentDate makes that field nullable.
Namespace Passport
    Public Class PassportInvitationStatus
        Public Id As String
        Public Type As RecordType
        Public Sent As Boolean
        Public SentDate? As Date
        Public Name As String
        Public Email As String
        Public PupilName As String
    End Class
End Namespace
