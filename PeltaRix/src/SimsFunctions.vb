' Pulls current session attendance from SIMS for a set of groups through ClientFunctions and
' converts each XML Attendance element into a FormAttendance. The pupil list given to SetStudents
' maps each SIMS PersonID to a PupilID. SetStudents must therefore be called before
' GetAttendances. Otherwise the list is empty and PupilID stays unset.
Imports SyvoNor.SIMSConnect
Imports SelvoNia.Structures
Imports System.Xml
Imports System.Text.RegularExpressions
Public Class SimsFunctions
    Private netinfo As NetworkInfo
    Private Students As List(Of PupilRecord)
    ''' <summary>
    ''' NetworkInfo carries the base URL and key that every ClientFunctions call here uses.
    ''' </summary>
    Public Sub New(ByVal SimsURL As String, ByVal SIMSKey As String)
        netinfo = New NetworkInfo
        netinfo.baseurl = SimsURL
        netinfo.EncryptionKey = SIMSKey
        Students = New List(Of PupilRecord)
    End Sub
    Public Sub SetStudents(s As List(Of PupilRecord))
        Students = s
    End Sub


    ''' <summary>
    ''' retrieving attendances from SIMS
    ''' </summary>
    Public Function GetAttendances(groupIds As List(Of String)) As List(Of FormAttendance)
        Dim attendances As New List(Of FormAttendance)
        For Each groupId In groupIds
            ' A failing group is skipped silently and contributes no rows. The other groups are
            ' still returned.
            Try
                attendances.AddRange(SIMSGetAttendance(groupId))
            Catch ex As Exception

            End Try
        Next
        Return attendances
    End Function

    Private Function SIMSGetAttendance(Group As String) As List(Of FormAttendance)
        Dim attendances As New List(Of FormAttendance)
        ' The round trip through a string and CDate drops fractional seconds from the current
        ' time.
        Dim TargetTime As String = Format(DateTime.Now, "yyyy-MM-ddTHH:mm:ss")
        Dim attendanceDocument As XmlDocument = ClientFunctions.GetSessionAttendanceByGroup(netinfo, Group, CDate(TargetTime))
        ' GetElementsByTagName matches Attendance elements at any depth in the reply.
        Dim attendanceNodes As XmlNodeList = attendanceDocument.GetElementsByTagName("Attendance")
        For Each node As XmlNode In attendanceNodes
            Dim attendance As New FormAttendance
            For Each subnode As XmlNode In node.ChildNodes
                If subnode.Name = "PersonID" Then
                    attendance.MISID = subnode.InnerXml

                    ' FirstOrDefault takes the first pupil with a matching PersonID. With no
                    ' match, PupilID keeps its default.
                    Dim pupil As PupilRecord = Students.Where(Function(S) S.PersonID = attendance.MISID).FirstOrDefault
                    If pupil Is Nothing = False Then
                        attendance.PupilID = pupil.PupilID
                    End If

                End If
                If subnode.Name = "SessionName" Then attendance.Session = subnode.InnerXml
                If subnode.Name = "AttendanceMark" Then attendance.Mark = subnode.InnerXml
                ' An empty or non-numeric Minute, as for a pupil who was not late, leaves 0.
                If subnode.Name = "Minute" Then Integer.TryParse(subnode.InnerXml, attendance.MinsLate)
                If subnode.Name = "Comments" Then attendance.Reason = subnode.InnerXml
            Next
            ' The record is added even if none of the known child elements appeared.
            attendances.Add(attendance)
        Next

        Return attendances
    End Function
End Class
