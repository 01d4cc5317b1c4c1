Imports SelvoNia.Structures

''' <summary>(M1) Read requests return the connector's data.</summary>
Public Class ReadRequestTests
    Implements IClassFixture(Of ConnectorFixture)

    ''' <summary>
    ''' Each test class gets its own connector from the fixture, so the tests in this class share
    ''' one connector and its seed data, but no writes from another class.
    ''' </summary>
    Private ReadOnly Info As NetworkInfo

    Public Sub New(Fixture As ConnectorFixture)
        Info = Fixture.Info
    End Sub

    <Fact>
    Public Sub PupilListComesFromTheConnector()
        Dim Reply As XmlDocument = ClientFunctions.GetSIMSPupils(Info)

        ' Assert.Equal compares the two sequences in order, so the pupils must come back in this
        ' exact order, not just as the same set.
        Assert.Equal({"101", "102", "103", "201", "202"}, Reply.SelectNodes("/Pupils/Pupil/PersonID").Cast(Of XmlNode).Select(Function(n) n.InnerText))
    End Sub

    <Fact>
    Public Sub IdListRequestReturnsOnlyThosePupils()
        Dim Reply As XmlDocument = ClientFunctions.GetMedicalNotes(Info, New List(Of String) From {"201"})

        ' Assert.Single fails on zero or several notes, so the connector must leave out every
        ' pupil whose ID was not in the list.
        Dim Note As XmlNode = Assert.Single(Reply.SelectNodes("/MedicalNotes/MedicalNote").Cast(Of XmlNode))
        Assert.Equal("Adrenaline pen at reception", Note("Note").InnerText)
    End Sub

    <Fact>
    Public Sub SessionAttendanceIsTheGroupsMarksForThatDay()
        Dim Reply As XmlDocument = ClientFunctions.GetSessionAttendanceByGroup(Info, "7", Now)

        Dim Marks = Reply.GetElementsByTagName("Attendance").Cast(Of XmlNode).ToList
        Assert.Equal({"101", "102"}, Marks.Select(Function(m) m("PersonID").InnerText))
        ' Marks(1) is the second mark, pupil 102; its session, mark, minutes late and comment are
        ' checked field by field.
        Assert.Equal({"AM", "L", "12", "Bus late"}, {"SessionName", "AttendanceMark", "Minute", "Comments"}.Select(Function(n) Marks(1)(n).InnerText))
    End Sub
End Class
