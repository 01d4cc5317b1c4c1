' Maps rows of LessonMarks and PupilTimetables; DatabaseFieldName supplies the upper-case ID
' column names that differ from the field names.
Namespace Pupils

    <DatabaseTableName("LessonMarks")>
    Public Class LessonMark
        <DatabaseFieldName("LessonMarkID")> Public LessonMarkId As Guid
        ''' <summary>
        ''' LessonId is a String while the other ids are Guid, so no GUID form is assumed for it.
        ''' </summary>
        <DatabaseFieldName("LessonID")> Public LessonId As String
        <DatabaseFieldName("PupilID")> Public PupilId As Guid
        Public MarkDateTime As Date
        Public LessonName As String
        <DatabaseFieldName("RoomID")> Public RoomId As Guid
        Public Mark As String
        Public MinsLate As Integer
        Public Comments As String
        Public MISSpecificData As String
        Public Status As String
        ''' <summary>
        ''' StatusDate is non-nullable, so an unset value is Date.MinValue.
        ''' </summary>
        Public StatusDate As Date
        Public Message As String
    End Class

    <DatabaseTableName("PupilTimetables")>
    Public Class Timetable
        <DatabaseFieldName("PupilID")> Public PupilId As Guid
        Public StartDateTime As Date
        Public LessonName As String
        <DatabaseFieldName("RoomID")> Public RoomId As Guid
        Public MISSpecificData As String
    End Class

End Namespace
