Namespace Structures

    ''' <summary>
    ''' A pupil's master record. PupilID is the datastore id and PersonID the MIS (SIMS) person id.
    ''' The AM and PM mark times stay Nothing until a mark is taken.
    ''' </summary>
    Public Class PupilRecord
        Public PupilID As String
        Public PersonID As String
        Public FirstName As String
        Public Surname As String
        Public PreferredFirstname As String
        Public PreferredSurname As String
        Public Form As String
        Public Year As String
        Public BaseGroupID As String
        Public RecordEnabled As Boolean
        Public AMMark As String
        Public AMMarkDateTime As Date?
        Public PMMark As String
        Public PMMarkDateTime As Date?
        Public LastActivity As String
        Public LastActivityDate As Date
        Public LastActivityLocation As String
    End Class

    ''' <summary>
    ''' A pupil sign-in/out or club event. LocID holds the location name; ClubID and
    ''' GroupTrackingID are empty when the event belongs to no club or tracked group.
    ''' </summary>
    Public Class PupilEvent
        Public PupilID As String
        Public EventDateTime As Date
        Public EventType As String
        Public LocID As String
        Public ClubID As String
        Public GroupTrackingID As String
    End Class

    ''' <summary>
    ''' One pupil session (AM/PM) attendance mark. MISID is the SIMS person id.
    ''' </summary>
    Public Class FormAttendance
        Public PupilID As String
        Public MISID As String
        Public Session As String
        Public Mark As String
        Public MinsLate As Integer
        Public Reason As String
    End Class

    ''' <summary>
    ''' A pupil with one session mark, as written back to SIMS. Pupils whose Mark is empty are skipped.
    ''' </summary>
    Public Class ExtendedPupil
        Public PersonID As String
        Public EventDateTime As Date
        Public Session As String
        Public Mark As String
        Public MinsLate As Integer
        Public Comment As String
        Public DinnerCode As String
    End Class

    ''' <summary>
    ''' A lesson attendance mark written back to SIMS. Not the same type as Pupils.LessonMark.
    ''' </summary>
    Public Class LessonMark
        Public PupilID As String
        Public EventInstanceID As String
        Public AttendanceMark As String
        Public MinsLate As Integer
        Public Comment As String
    End Class

    ''' <summary>
    ''' An achievement written to SIMS; each field becomes an XML element of the same name.
    ''' </summary>
    Public Class AchivementInfo
        Public StudentID As String
        Public StaffID As String
        Public EventDate As Date
        Public BehaviourType As String
        Public PositiveOutcome As String
        Public Points As Integer
        Public Subject As String
        Public Comment As String
    End Class

    ''' <summary>
    ''' A negative behaviour entry written to SIMS. EventLocation is sent as the Location element.
    ''' </summary>
    Public Class NegativeBehaviourItem
        Public StudentID As String
        Public StaffID As String
        Public EventDate As Date
        Public EventLocation As String
        Public NegativeType As String
        Public NegativeOutcome As String
        Public Status As String
        Public Points As Integer
        Public Subject As String
        Public Comment As String
    End Class

    ''' <summary>
    ''' A pupil with the events found for the date range asked for.
    ''' </summary>
    Public Class PupilWithEvents
        Public Pupil As PupilRecord
        Public Events As List(Of PupilEvent)
    End Class

    ''' <summary>
    ''' A new autocode for the pupil whose id is PupilID.
    ''' </summary>
    Public Class AutocodeUpdate
        Public PupilID As String
        Public Autocode As String
    End Class

    ''' <summary>
    ''' A pupil's dietary requirement; PersonID is the MIS person id.
    ''' </summary>
    Public Class DietaryRequirements
        Public DietaryID As String
        Public PersonID As String
        Public Description As String
        Public Notes As String
    End Class

    ''' <summary>
    ''' A pupil's medical condition; MisID is the condition's MIS id and PersonID the pupil's.
    ''' </summary>
    Public Class MedicalCondition
        Public MisID As String
        Public PersonID As String
        Public ConditionName As String
        Public Description As String
    End Class

    ''' <summary>
    ''' A pupil's emergency contact, with each of its telephone numbers.
    ''' </summary>
    Public Class EmergencyContact
        Public PersonID As String
        Public ContactName As String
        Public Relationship As String
        Public TelephoneNumber As New List(Of EmergencyContactTelephone)
    End Class

    Public Class EmergencyContactTelephone
        Public TelephoneType As String
        Public TelephoneNumber As String
    End Class

    ''' <summary>
    ''' A group of pupils. The server fills in ID when the group is added.
    ''' </summary>
    Public Class PupilGroup
        Public ID As String
        Public Name As String
        Public Enabled As Boolean
    End Class

    Public Class PupilGroupMember
        Public GroupID As String
        Public PupilID As String
    End Class

    ''' <summary>
    ''' A mark taken outside the MIS. ExceptionState is True when the mark needs attention.
    ''' </summary>
    Public Class ExternalMark
        Public ID As String
        Public PupilID As String
        Public MarkType As String
        Public Mark As String
        Public MarkDate As Date
        Public ExceptionState As Boolean
    End Class

    ''' <summary>
    ''' A session mark taken by class for the form whose id is FormID.
    ''' </summary>
    Public Class ClassMarkSessionMark
        Public FormID As String
        Public PupilID As String
        Public Session As String
        Public Mark As String
    End Class

    Public Class MISRule
        Public ID As String
        Public Name As String
        Public Rule As String
    End Class

    ''' <summary>
    ''' A pupil associated with the visitor (contact) whose address is EmailAddress.
    ''' </summary>
    Public Class PassportPupilAssociationDetails
        Public EmailAddress As String
        Public PupilID As String
        Public Relationship As String
    End Class

End Namespace
