Namespace Structures

    ''' <summary>
    ''' A visitor row. LastActivity is "IN" or "OUT".
    ''' </summary>
    Public Class BasicVisitorDetails
        Public VisitorID As String
        Public BarcodeID As String
        Public VisitorName As String
        Public CompanyName As String
        Public VehicleReg As String
        Public Visiting As String
        Public EvacAssistance As Boolean?
        Public LastActivity As String
        Public LastActivityTime As Date
        Public LastLocation As String
    End Class

    Public Class ExtendedVisitorDetails
        Public BasicDetails As BasicVisitorDetails
    End Class

    ''' <summary>
    ''' A pre-booked visitor. DBSID is the id of the staff member being visited.
    ''' </summary>
    Public Class BasicPreBookedDetails
        Public PreBookedID As String
        Public FirstName As String
        Public Surname As String
        Public Company As String
        Public EMailAddress As String
        Public EventName As String
        Public VehicleReg As String
        Public DBSID As String
        Public Visiting As String
        Public DateOfInvitation As Date
        Public Expected As Date
        Public SiteID As String
        Public Comments As String
        Public LastLocation As String
        Public SendInvite As Boolean
    End Class

    ''' <summary>
    ''' A pre-booked visitor's activity.
    ''' </summary>
    Public Class VisitorActivity
        Public PreBookedID As String
        Public Action As String
        Public ActionDateTime As Date
        Public Location As String
    End Class

    ''' <summary>
    ''' A pre-booked visitor or event attendee with, when asked for, its activity, answers and image.
    ''' </summary>
    Public Class ExtendedPrebookDetails
        Public BasicDetails As BasicPreBookedDetails
        Public Activity As List(Of VisitorActivity)
        Public Answers As List(Of CustomAnswers)
        Public Image As String
    End Class

    ''' <summary>
    ''' A visitor with, when asked for, its picture.
    ''' </summary>
    Public Class FullVisitorDetails
        Public BasicDetails As BasicVisitorDetails
        Public Picture As String
    End Class

    Public Class getVisitorPhotosRequest
        Public VisitorIDs As List(Of String)
        Public Thumbnail As Boolean
    End Class

    Public Class VisitorImage
        Public VisitorID As String
        Public Image As String
    End Class

    Public Class VisitorComment
        Public VisitorID As String
        Public Comment As String
    End Class

    Public Class VisitorQuickPick
        Public VisitorName As String
        Public CompanyName As String
    End Class

    Public Class VisitorSignature
        Public ID As String
        Public Signature As String
    End Class

    ''' <summary>
    ''' A question asked of visitors or event attendees.
    ''' </summary>
    Public Class CustomQuestions
        Public QuestionID As Integer
        Public Question As String
        Public ActiveForVisitors As Boolean
        Public Retired As Boolean
    End Class

    ''' <summary>
    ''' An answer to question QuestionID given by the visitor or attendee LinkID.
    ''' </summary>
    Public Class CustomAnswers
        Public QuestionID As Integer
        Public LinkID As String
        Public Answer As String
    End Class

    Public Class CompanyCustomQuestions
        Public QuestionID As Integer
        Public Answer As String
    End Class

    Public Class Reason
        Public ID As String
        Public Description As String
    End Class

End Namespace
