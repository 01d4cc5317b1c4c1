Imports SyvoNor.SIMSConnect
Imports SelvoNia.Structures
Imports System.Xml
Imports System.Text.RegularExpressions
''' <summary>
''' Fetches session attendance for each class group and links each mark to a known pupil through
''' PersonID.
''' </summary>
Public Class SimsFunctions
    Private Url As String
    Private Key As String
    Private netinfo As NetworkInfo
    Private Students As List(Of PupilRecord)
    Public Sub New(ByVal SimsURL As String, ByVal SIMSKey As String)
        netinfo = New NetworkInfo
        netinfo.baseurl = SimsURL
        netinfo.EncryptionKey = SIMSKey
        Students = New List(Of PupilRecord)
    End Sub
    ''' <summary>
    ''' Replaces the pupil list used for matching. Until this is called the list is empty, so no row
    ''' gets a PupilID.
    ''' </summary>
    Public Sub SetStudents(s As List(Of PupilRecord))
        Students = s
    End Sub


    ''' <summary>
    ''' retrieving attendances from SIMS
    ''' </summary>
    Public Function GetAttendances(bglist As List(Of String)) As List(Of FormAttendance)
        Dim collections As New List(Of FormAttendance)
        For Each abd In bglist
            ' A group whose fetch or parsing throws adds no rows, and the remaining groups are
            ' still collected.
            Try
                Dim subc As List(Of FormAttendance) = SIMSGetAttendance(abd)
                collections.AddRange(subc)
            Catch ex As Exception

            End Try
        Next
        Return collections
    End Function

    Private Function SIMSGetAttendance(Group As String) As List(Of FormAttendance)
        Dim Mappings As New Dictionary(Of String, String)
        Dim samL As New List(Of FormAttendance)
        ' Formatting and then parsing back keeps only whole seconds, e.g. 09:05:12.480 becomes
        ' 09:05:12.
        Dim TargetTime As String = Format(DateTime.Now, "yyyy-MM-ddTHH:mm:ss")
        Dim x As XmlDocument = ClientFunctions.GetSessionAttendanceByGroup(netinfo, Group, CDate(TargetTime))
        Dim xlist As XmlNodeList = x.GetElementsByTagName("Attendance")
        For Each node As XmlNode In xlist
            Dim fatt As New FormAttendance
            For Each subnode As XmlNode In node.ChildNodes
                If subnode.Name = "PersonID" Then
                    fatt.MISID = subnode.InnerXml

                    ' The first pupil with a matching PersonID wins. With no match, MISID is still
                    ' kept and PupilID stays unset.
                    Dim dabas As PupilRecord = Students.Where(Function(S) S.PersonID = fatt.MISID).FirstOrDefault
                    If dabas Is Nothing = False Then
                        fatt.PupilID = dabas.PupilID
                    End If

                End If
                If subnode.Name = "SessionName" Then fatt.Session = subnode.InnerXml
                If subnode.Name = "AttendanceMark" Then fatt.Mark = subnode.InnerXml
                ' An empty or non-numeric Minute, as for a pupil who was not late, leaves 0.
                If subnode.Name = "Minute" Then Integer.TryParse(subnode.InnerXml, fatt.MinsLate)
                If subnode.Name = "Comments" Then fatt.Reason = subnode.InnerXml
            Next
            ' Every Attendance node yields a row, even when some of its child elements are absent.
            samL.Add(fatt)
        Next

        Return samL
    End Function
End Class
