Imports SelvoNia.Structures

''' <summary>(M2) Write requests change what a later read returns.</summary>
Public Class WriteRequestTests
    Implements IClassFixture(Of ConnectorFixture)

    ''' <summary>
    ''' All tests in this class write to one shared connector, so each test writes to a different
    ''' record or reply to keep the single-item checks below independent of test order.
    ''' </summary>
    Private ReadOnly Info As NetworkInfo

    Public Sub New(Fixture As ConnectorFixture)
        Info = Fixture.Info
    End Sub

    <Fact>
    Public Sub SessionMarksAreReadBackAndPupilsWithoutAMarkAreSkipped()
        ' Pupil 101 gets an empty Mark, which the read-back below expects to be skipped rather
        ' than written as a blank mark.
        ClientFunctions.WriteSIMSSessionMarks(Info, New List(Of ExtendedPupil) From {
            New ExtendedPupil With {.PersonID = "103", .EventDateTime = Now, .Session = "PM", .Mark = "L", .MinsLate = 5, .Comment = "Dentist"},
            New ExtendedPupil With {.PersonID = "101", .EventDateTime = Now, .Session = "PM", .Mark = ""}})

        ' The filter keeps only PM marks, so that the group's AM marks for the day are not
        ' counted.
        Dim PM = ClientFunctions.GetSessionAttendanceByGroup(Info, "7", Now).GetElementsByTagName("Attendance").Cast(Of XmlNode).
            Where(Function(m) m("SessionName").InnerText = "PM").ToList
        ' Exactly one PM mark shows that only pupil 103 was written and the empty-mark entry for
        ' 101 added nothing.
        Dim Mark As XmlNode = Assert.Single(PM)
        ' MinsLate 5 is expected back as the text "5" in the Minute element.
        Assert.Equal({"103", "L", "5", "Dentist"}, {"PersonID", "AttendanceMark", "Minute", "Comments"}.Select(Function(n) Mark(n).InnerText))
    End Sub

    <Fact>
    Public Sub LessonMarkIsReadBackInTheTimetable()
        ' The comment holds <, > and &, so the test checks that these characters survive the write
        ' and come back unchanged.
        ClientFunctions.WriteLessonMarks(Info, New List(Of LessonMark) From {
            New LessonMark With {.PupilID = "101", .EventInstanceID = "5002", .AttendanceMark = "N", .MinsLate = 0, .Comment = "Sent home <ill> & collected"}})

        Dim Lesson As XmlNode = ClientFunctions.GetTimeTable(Info, "101").SelectSingleNode("/Timetable/Lesson[EventInstanceID='5002']")
        Assert.Equal("N", Lesson("AttendanceMark").InnerText)
        Assert.Equal("Sent home <ill> & collected", Lesson("Comments").InnerText)
    End Sub

    <Fact>
    Public Sub AchievementIsReadBackWithThePositiveBehaviourInfo()
        ClientFunctions.WriteAchievementInfo(Info, New AchivementInfo With {
            .StudentID = "102", .StaffID = "S9", .EventDate = Now, .BehaviourType = "ACH1", .PositiveOutcome = "Certificate", .Points = 3, .Subject = "Maths", .Comment = "Great work"})

        ' Only this test writes an achievement to this class's connector, and Assert.Single
        ' expects that one write to be the whole reply.
        Dim Item As XmlNode = Assert.Single(ClientFunctions.GetPositiveBehaviourInfo(Info).SelectNodes("//AchivementItem").Cast(Of XmlNode))
        Assert.Equal({"102", "ACH1", "3"}, {"StudentID", "BehaviourType", "Points"}.Select(Function(n) Item(n).InnerText))
    End Sub

    <Fact>
    Public Sub NegativeBehaviourIsReadBackWithTheNegativeBehaviourInfo()
        ClientFunctions.WriteNegativeBehaviourInfo(Info, New NegativeBehaviourItem With {
            .StudentID = "201", .StaffID = "S10", .EventDate = Now, .EventLocation = "Hall", .NegativeType = "BEH2", .NegativeOutcome = "Detention", .Status = "Open", .Points = 1, .Subject = "PE", .Comment = "Late"})

        ' The reply's Location element is expected to carry the EventLocation value "Hall" that
        ' was written.
        Dim Item As XmlNode = Assert.Single(ClientFunctions.GetNegativeBehaviourInfo(Info).SelectNodes("//NagativeBehaviourItem").Cast(Of XmlNode))
        Assert.Equal({"201", "Hall", "BEH2"}, {"StudentID", "Location", "NegativeType"}.Select(Function(n) Item(n).InnerText))
    End Sub
End Class
