Namespace Structures

    Public Class Club
        Public ID As String
        Public Name As String
    End Class

    Public Class ClubMember
        Public ClubID As String
        Public PupilID As String
    End Class

    ''' <summary>
    ''' An action on a recurring club, with the day of the week the pupil is booked into it.
    ''' </summary>
    Public Class ClubActions
        Public ClubID As String
        Public PupilID As String
        Public Action As String
        Public DayOfWeek As String
    End Class

    Public Class RecurringClub
        Public ID As String
        Public Name As String
    End Class

    ''' <summary>
    ''' An event and the group it is for. Questions are filled only when asked for.
    ''' </summary>
    Public Class EventDetails
        Public EventID As String
        Public EventName As String
        Public GroupID As String
        Public StartDate As Date
        Public EndDate As Date
        Public Questions As List(Of CustomQuestions)
    End Class

    ''' <summary>
    ''' An event repeated on a schedule: the days of the week it runs on and, optionally, the
    ''' weeks of the month (e.g. the first Tuesday). The server fills in ID when it is added.
    ''' </summary>
    Public Class RecurringEventDetails
        Public ID As String
        Public StartDate As Date
        Public StartTime As String
        Public Duration As Integer
        Public EventType As String
        Public Colour As String
        Public Icon As String
        Public ShortName As String
        Public DaysOfWeek As List(Of DayOfWeek)
        Public WeeksOfMonth As List(Of Integer)
    End Class

    Public Class GroupDetails
        Public GroupID As String
        Public GroupName As String
    End Class

    Public Class GroupMember
        Public GroupID As String
        Public MemberID As String
    End Class

    ''' <summary>
    ''' A place trips go to. The server fills in ID when it is added.
    ''' </summary>
    Public Class Destination
        Public ID As String
        Public Name As String
        Public Enabled As Boolean
    End Class

    ''' <summary>
    ''' A tracked group activity (a trip): a pupil group taken to a destination by staff.
    ''' EndDateTime stays Nothing until the activity is completed.
    ''' </summary>
    Public Class GroupTrackingActivity
        Public ActivityID As String
        Public ActivityName As String
        Public GroupID As String
        Public DestinationID As String
        Public StaffMembers As List(Of String)
        Public StartDateTime As Date
        Public EndDateTime As Date?
        Public Completed As Boolean
    End Class

    ''' <summary>
    ''' Today's count of members out and back for one tracked activity.
    ''' </summary>
    Public Class TrackingSummary
        Public ActivityID As String
        Public ActivityName As String
        Public SignedOut As Integer
        Public SignedIn As Integer
    End Class

End Namespace
