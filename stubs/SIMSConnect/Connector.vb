' Stand-in for the SIMS Connect connector, the program on a school's SIMS server that
' SyvoNor.SIMSConnect.ClientFunctions talks to (not available here). It listens on 127.0.0.1, takes
' POST {baseurl}SIMSConnect, decrypts the instruction with the project's own InternalFunctions and
' answers from the seed data it holds in memory. Write instructions change that data, so later reads
' show them; nothing is written back to the seed file.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Xml
Imports SyvoNor.SIMSConnect

Public Class Connector
    Implements IDisposable

    Private ReadOnly Data As New XmlDocument
    Private ReadOnly Key As String
    Private ReadOnly Listener As New HttpListener

    Public Sub New(SeedFile As String, Key As String)
        Me.Key = Key
        Data.Load(SeedFile)
        ' An attendance date of "today" stands for the day the stand-in starts.
        For Each DateElement As XmlElement In Data.SelectNodes("/SIMSConnect/SessionAttendances/Attendance/Date")
            If DateElement.InnerText.Equals("today", StringComparison.OrdinalIgnoreCase) Then DateElement.InnerText = Format(Today, "yyyy-MM-dd")
        Next
    End Sub

    Public Sub Start(Port As Integer)
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Dim Worker As New Thread(AddressOf Serve) With {.IsBackground = True}
        Worker.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub

    Private Sub Serve()
        While Listener.IsListening
            Dim Context As HttpListenerContext
            Try
                Context = Listener.GetContext()
            Catch ex As Exception
                Return ' the listener was closed
            End Try
            Try
                Respond(Context)
            Catch ex As Exception
                Console.Error.WriteLine("SIMS Connect stand-in: " & ex.Message)
                Context.Response.StatusCode = 500
            Finally
                Context.Response.Close()
            End Try
        End While
    End Sub

    ''' <summary>
    ''' The body is the URL-encoded cipher text of "COMMAND" or "COMMAND|xml". The reply is the
    ''' quoted, URL-encoded cipher text of the answer; an instruction the connector does not know
    ''' gets a lone quote, which the client reads as no data.
    ''' </summary>
    Private Sub Respond(Context As HttpListenerContext)
        If Context.Request.HttpMethod <> "POST" OrElse Not Context.Request.Url.AbsolutePath.EndsWith("/SIMSConnect") Then
            Context.Response.StatusCode = 404
            Return
        End If

        Dim Body As String
        Using Reader As New StreamReader(Context.Request.InputStream)
            Body = Reader.ReadToEnd()
        End Using
        Dim Instruction As String
        Try
            Instruction = InternalFunctions.DecryptString(HttpUtility.UrlDecode(Body), Key)
        Catch ex As Exception
            ' Not encrypted with this connector's key.
            Context.Response.StatusCode = 400
            Return
        End Try

        ' The payload may hold "|" in its text, so only the first one separates the command word.
        Dim Separator As Integer = Instruction.IndexOf("|"c)
        Dim Command As String = If(Separator < 0, Instruction, Instruction.Substring(0, Separator))
        Dim Payload As XmlDocument = Nothing
        If Separator >= 0 Then
            Payload = New XmlDocument
            Payload.LoadXml(Instruction.Substring(Separator + 1))
        End If

        Dim Reply As XmlNode
        SyncLock Data
            Reply = Answer(Command, Payload)
        End SyncLock
        Dim ReplyText As String = """"
        If Reply IsNot Nothing Then ReplyText = """" & HttpUtility.UrlEncode(InternalFunctions.EncryptString(Reply.OuterXml, Key)) & """"
        Dim Bytes As Byte() = Encoding.UTF8.GetBytes(ReplyText)
        Context.Response.ContentType = "application/json"
        Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
    End Sub

    Private Function Answer(Command As String, Payload As XmlDocument) As XmlNode
        Select Case Command
            Case "GETSESSIONATTENDANCEBYGROUP" : Return SessionAttendanceByGroup(Payload)
            Case "DOESMARKEXIST" : Return MarkExists(Payload)
            Case "RUNCUSTOMREPORT" : Return CustomReport(Payload)
            Case "WRITESESSIONMARKS" : Return WriteSessionMarks(Payload)
            Case "WRITELESSONMARKS" : Return WriteLessonMarks(Payload)
            Case "WRITEACHIVEMENTINFO" : Return AddItems(Payload, "AchivementItem", "PositiveBehaviourInfo", "AchivementItems")
            Case "WRITENEGATIVEBEHAVIOURINFO" : Return AddItems(Payload, "NagativeBehaviourItem", "NegativeBehaviourInfo", "NagativeBehaviourItems")
        End Select

        ' Every other instruction reads the seed list whose Command attribute names it. A payload
        ' such as root/Pupils/Pupil/PupilID keeps only the entries whose PupilID is one of those sent.
        Dim List As XmlElement = Data.DocumentElement.ChildNodes.OfType(Of XmlElement).
            FirstOrDefault(Function(e) e.GetAttribute("Command").Split(" "c).Contains(Command))
        If List Is Nothing Then Return Nothing
        Dim Reply As XmlElement = List.CloneNode(True)
        Reply.RemoveAttribute("Command")
        If Payload IsNot Nothing Then
            Dim Wanted As List(Of XmlNode) = Payload.SelectNodes("/root/*/*/*").Cast(Of XmlNode).ToList
            For Each Entry As XmlElement In Reply.ChildNodes.OfType(Of XmlElement).ToList
                If Not Wanted.Any(Function(id) Value(Entry, id.Name) = id.InnerText) Then Reply.RemoveChild(Entry)
            Next
        End If
        Return Reply
    End Function

    ''' <summary>
    ''' The marks held for the group's pupils on the session date (sent in the current culture's
    ''' short date form), as Attendance elements with PersonID, SessionName, AttendanceMark, Minute
    ''' and Comments.
    ''' </summary>
    Private Function SessionAttendanceByGroup(Payload As XmlDocument) As XmlNode
        Dim Group As XmlElement = Payload.SelectSingleNode("/root/Groups/Group")
        Dim Members As List(Of String) = GroupMembers(Value(Group, "GroupID"))
        Dim SessionDate As String = Format(Date.Parse(Value(Group, "SessionDate")), "yyyy-MM-dd")
        Dim Reply As XmlElement = Data.CreateElement("SessionAttendances")
        For Each Mark As XmlElement In Data.SelectNodes("/SIMSConnect/SessionAttendances/Attendance")
            If Members.Contains(Value(Mark, "PersonID")) AndAlso Value(Mark, "Date") = SessionDate Then Reply.AppendChild(Mark.CloneNode(True))
        Next
        Return Reply
    End Function

    ''' <summary>
    ''' Whether the pupil, a member of the base group, has a non-empty mark on the day of DateToUse.
    ''' </summary>
    Private Function MarkExists(Payload As XmlDocument) As XmlNode
        Dim Pupil As XmlElement = Payload.SelectSingleNode("/root/Pupils/Pupil")
        Dim PupilID As String = Value(Pupil, "PupilID")
        Dim Day As String = Format(Date.Parse(Value(Pupil, "DateToUse")), "yyyy-MM-dd")
        Dim Exists As Boolean = GroupMembers(Value(Pupil, "BaseGroupID")).Contains(PupilID) AndAlso
            Data.SelectNodes("/SIMSConnect/SessionAttendances/Attendance").Cast(Of XmlElement).
                Any(Function(m) Value(m, "PersonID") = PupilID AndAlso Value(m, "Date") = Day AndAlso Value(m, "AttendanceMark") <> "")
        Dim Reply As XmlElement = Data.CreateElement("Pupils")
        Dim Entry As XmlElement = Reply.AppendChild(Data.CreateElement("Pupil"))
        SetValue(Entry, "PupilID", PupilID)
        SetValue(Entry, "MarkExists", If(Exists, "true", "false"))
        Return Reply
    End Function

    Private Function CustomReport(Payload As XmlDocument) As XmlNode
        Dim Name As String = Payload.DocumentElement.InnerText
        Dim Report As XmlElement = Data.SelectNodes("/SIMSConnect/Reports/Report").Cast(Of XmlElement).
            FirstOrDefault(Function(r) r.GetAttribute("Name") = Name)
        If Report Is Nothing Then Return InternalFunctions.SendError("2", "No report named " & Name).DocumentElement
        Return Report
    End Function

    ''' <summary>
    ''' Each mark replaces the one held for the same person, date and session, or is added.
    ''' </summary>
    Private Function WriteSessionMarks(Payload As XmlDocument) As XmlNode
        Dim Store As XmlElement = Data.DocumentElement("SessionAttendances")
        Dim Written As Integer = 0
        For Each Mark As XmlElement In Payload.SelectNodes("/SessionAttendances/Attendance")
            Dim Held As XmlElement = Store.ChildNodes.OfType(Of XmlElement).FirstOrDefault(
                Function(m) Value(m, "PersonID") = Value(Mark, "PersonID") AndAlso Value(m, "Date") = Value(Mark, "Date") AndAlso
                    String.Equals(Value(m, "SessionName"), Value(Mark, "SessionName"), StringComparison.OrdinalIgnoreCase))
            Dim Imported As XmlNode = Data.ImportNode(Mark, True)
            If Held Is Nothing Then Store.AppendChild(Imported) Else Store.ReplaceChild(Imported, Held)
            Written += 1
        Next
        Return WriteResult(Written)
    End Function

    ''' <summary>
    ''' Each mark is set on the timetable lesson with the same PupilID and EventInstanceID; a mark
    ''' for a lesson not in the timetable is not written.
    ''' </summary>
    Private Function WriteLessonMarks(Payload As XmlDocument) As XmlNode
        Dim Written As Integer = 0
        For Each Mark As XmlElement In Payload.SelectNodes("/LessonAttendances/LessonAttendance")
            Dim Lesson As XmlElement = Data.SelectNodes("/SIMSConnect/Timetable/Lesson").Cast(Of XmlElement).FirstOrDefault(
                Function(l) Value(l, "PupilID") = Value(Mark, "PupilID") AndAlso Value(l, "EventInstanceID") = Value(Mark, "EventInstanceID"))
            If Lesson Is Nothing Then Continue For
            For Each Name In {"AttendanceMark", "Minute", "Comments"}
                SetValue(Lesson, Name, Value(Mark, Name))
            Next
            Written += 1
        Next
        Return WriteResult(Written)
    End Function

    ''' <summary>
    ''' Adds the sent items to the named list's item collection, where the list's read shows them.
    ''' </summary>
    Private Function AddItems(Payload As XmlDocument, ItemName As String, ListName As String, ItemsName As String) As XmlNode
        Dim List As XmlElement = Data.DocumentElement(ListName)
        Dim Items As XmlElement = If(List(ItemsName), List.AppendChild(Data.CreateElement(ItemsName)))
        Dim Written As Integer = 0
        For Each Item As XmlElement In Payload.GetElementsByTagName(ItemName)
            Items.AppendChild(Data.ImportNode(Item, True))
            Written += 1
        Next
        Return WriteResult(Written)
    End Function

    Private Function GroupMembers(GroupID As String) As List(Of String)
        Return Data.SelectNodes("/SIMSConnect/Pupils/Pupil").Cast(Of XmlElement).
            Where(Function(p) Value(p, "BaseGroupID") = GroupID).Select(Function(p) Value(p, "PersonID")).ToList
    End Function

    Private Function WriteResult(Written As Integer) As XmlNode
        Dim Reply As XmlElement = Data.CreateElement("Result")
        SetValue(Reply, "Written", Written)
        Return Reply
    End Function

    Private Shared Function Value(Parent As XmlElement, Name As String) As String
        Return Parent(Name)?.InnerText
    End Function

    Private Shared Sub SetValue(Parent As XmlElement, Name As String, Text As String)
        If Parent(Name) Is Nothing Then Parent.AppendChild(Parent.OwnerDocument.CreateElement(Name))
        Parent(Name).InnerText = If(Text, "")
    End Sub
End Class
