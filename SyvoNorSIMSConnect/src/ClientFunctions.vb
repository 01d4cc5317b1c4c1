' Sends commands to a remote connector and returns its replies as XmlDocuments. Each public method
' builds an instruction string, either a bare command word or a command word, a pipe and an XML
' payload, and passes it to MakeRequest, which is the only code that talks to the server.
' MakeRequest encrypts and URL-encodes the instruction, posts it to baseurl plus "SIMSConnect"
' through the proxy chosen by ConfigureProxy, then strips quotes from the reply, URL-decodes it,
' decrypts it and parses it as XML. Failures while sending or parsing come back as SendError
' documents, not exceptions, but errors raised while a payload is being built reach the caller.
' Option Strict Off lets several members rely on implicit conversions to String and on an untyped
' return.
Option Strict Off
Imports System.Net
Imports System.IO
Imports System.Xml
Imports System.Web
Imports SyvoNor.SIMSConnect.InternalFunctions
Imports System.Text
Imports SelvoNia.Structures
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Public Class ClientFunctions
    ''' <summary>
    ''' Accepts a server certificate only when the handshake reported no policy errors, so a name
    ''' mismatch, an untrusted chain or a missing certificate makes the request fail; MakeRequest
    ''' installs it as the AppDomain-wide ServicePointManager callback.
    ''' </summary>
    Private Shared Function ValidateServerCertificate(ByVal sender As Object,
ByVal certification As X509Certificate,
ByVal chain As X509Chain,
ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' Builds a proxy from networkInfo.proxyinfo, or returns Nothing when there is no proxyinfo or
    ''' no address, and MakeRequest assigns the result straight to request.Proxy.
    ''' </summary>
    Public Shared Function ConfigureProxy(ByVal networkInfo As NetworkInfo) As WebProxy
        Dim myProxy As WebProxy

        If Not networkInfo.proxyinfo Is Nothing AndAlso Not networkInfo.proxyinfo.address Is Nothing Then


            ' The address and port are passed as given; no check is made that portnumber is in
            ' range before the WebProxy is created.
            myProxy = New WebProxy(networkInfo.proxyinfo.address, networkInfo.proxyinfo.portnumber)
            ' Credential setup runs only when a username is present; the password is not checked
            ' and may be Nothing.
            If networkInfo.proxyinfo.username IsNot Nothing Then
                myProxy.Credentials = New NetworkCredential(networkInfo.proxyinfo.username, networkInfo.proxyinfo.userpassword)
                myProxy.UseDefaultCredentials = False
            End If

            Return myProxy
        Else
            ' Once MakeRequest assigns this Nothing to request.Proxy, the request goes out
            ' directly and does not use the system default proxy either.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' This and the other parameterless wrappers send only the command word, with no pipe and no
    ''' XML, and return MakeRequest's document unchanged.
    ''' </summary>
    Public Shared Function GetMedicalTypes(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETMEDICALCONDITIONS")
    End Function

    Public Shared Function GetPupilMedicalConditions(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETMEDICALPERSONCONDITIONS")
    End Function
    Public Shared Function GetContacts(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETCONTACTS")
    End Function
    Public Shared Function GetPupilContacts(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETPUPILCONTACTS")
    End Function

    Public Shared Function GetSIMSPupils(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETPUPILLIST")
    End Function

    Public Shared Function GetSIMSStaff(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETSTAFFLIST")
    End Function

    Public Shared Function GetSIMSEmployees(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETEMPLOYEELIST")
    End Function

    ''' <summary>
    ''' A reachable server with a matching key yields the parsed reply, and any failure yields a
    ''' SendError document, so callers must inspect the result instead of catching exceptions.
    ''' </summary>
    Public Shared Function TestSIMSLink(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "TEST")
    End Function
    Public Shared Function GetSIMSStaffChecks(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETSTAFFCHECKS")
    End Function
    Public Shared Function GetNegativeBehaviourInfo(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETNEGATIVEBEHAVIOURINFO")
    End Function
    Public Shared Function GetPositiveBehaviourInfo(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETPOSITIVEBEHAVIOURINFO")
    End Function
    Public Shared Function GetRoomList(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETROOMLIST")
    End Function
    Public Shared Function GetDinnerMoneyMealTypes(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETDINNERMONEYMEALTYPES")
    End Function
    Public Shared Function GetPupilDietaryPatterns(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETPUPILDIETARYPATTERNS")
    End Function
    Public Shared Function GetContactEmails(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETCONTACTEMAILS")
    End Function
    Public Shared Function GetEmailAddresses(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETEMAILADDRESSES")
    End Function
    Public Shared Function GetContactPhoneNumbers(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETCONTACTPHONENUMBERS")
    End Function

    Public Shared Function GetPhoneNumbers(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETPHONENUMBERS")
    End Function

    Public Shared Function GetRelationshipTypes(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETRELATIONSHIPTYPES")
    End Function
    Public Shared Function GetSIMSConnectorMajorVersionNumber(ConnectorDetails As NetworkInfo) As XmlDocument
        Return MakeRequest(ConnectorDetails, "GETSIMSCONNECTORMAJORVERSIONNUMBER")
    End Function

    ''' <summary>
    ''' Wraps the report name in a single-element document, so "Attendance" is sent as
    ''' "RUNCUSTOMREPORT|&lt;ReportName&gt;Attendance&lt;/ReportName&gt;".
    ''' </summary>
    Public Shared Function RunCustomReport(ConnectorDetails As NetworkInfo, SIMSReportName As String) As XmlDocument
        Dim ReportName As New XmlDocument


        Dim RootElement As XmlElement = ReportName.CreateElement("ReportName")
        ' InnerText escapes markup characters, so a name such as "A&B" is serialized as "A&amp;B"
        ' and the payload stays well-formed.
        RootElement.InnerText = SIMSReportName
        ReportName.AppendChild(RootElement)

        Return MakeRequest(ConnectorDetails, "RUNCUSTOMREPORT|" + ReportName.OuterXml)
    End Function

    ''' <summary>
    ''' Sends one Pupil/PupilID pair per ID, in list order; for IDs "12" and "34" the payload is
    ''' "&lt;root&gt;&lt;Pupils&gt;&lt;Pupil&gt;&lt;PupilID&gt;12&lt;/PupilID&gt;&lt;/Pupil&gt;&lt;Pupil&gt;&lt;PupilID&gt;34&lt;/PupilID&gt;&lt;/Pupil&gt;&lt;/Pupils&gt;&lt;/root&gt;".
    ''' </summary>
    Public Shared Function GetMedicalNotes(ConnectorDetails As NetworkInfo, StudentIDs As List(Of String)) As XmlDocument
        Dim StudentList As New XmlDocument


        Dim RootElement As XmlElement = StudentList.CreateElement("root")
        Dim PupilsElement As XmlElement = StudentList.CreateElement("Pupils")

        ' An empty list still sends "<root><Pupils /></root>"; a Nothing list throws here, outside
        ' MakeRequest's handler, so the exception reaches the caller. Duplicate IDs are sent as
        ' they are.
        For Each StudentID In StudentIDs
            Dim PupilElement As XmlElement = StudentList.CreateElement("Pupil")
            Dim PupilIDElement As XmlElement = StudentList.CreateElement("PupilID")
            PupilIDElement.InnerText = StudentID
            PupilElement.AppendChild(PupilIDElement)
            PupilsElement.AppendChild(PupilElement)
        Next

        RootElement.AppendChild(PupilsElement)
        StudentList.AppendChild(RootElement)


        Return MakeRequest(ConnectorDetails, "GETMEDICALNOTES|" + StudentList.OuterXml)
    End Function

    ''' <summary>
    ''' Builds exactly the same pupil-list payload as GetMedicalNotes; only the command word
    ''' differs.
    ''' </summary>
    Public Shared Function GetMedicalEvents(ConnectorDetails As NetworkInfo, StudentIDs As List(Of String)) As XmlDocument
        Dim StudentList As New XmlDocument


        Dim RootElement As XmlElement = StudentList.CreateElement("root")
        Dim PupilsElement As XmlElement = StudentList.CreateElement("Pupils")

        For Each StudentID In StudentIDs
            Dim PupilElement As XmlElement = StudentList.CreateElement("Pupil")
            Dim PupilIDElement As XmlElement = StudentList.CreateElement("PupilID")
            PupilIDElement.InnerText = StudentID
            PupilElement.AppendChild(PupilIDElement)
            PupilsElement.AppendChild(PupilElement)
        Next

        RootElement.AppendChild(PupilsElement)
        StudentList.AppendChild(RootElement)


        Return MakeRequest(ConnectorDetails, "GETMEDICALEVENTS|" + StudentList.OuterXml)
    End Function

    ''' <summary>
    ''' Same pupil-list shape as GetMedicalNotes, sent under the GETMEDICALPRACTICES command.
    ''' </summary>
    Public Shared Function GetMedicalPractices(ConnectorDetails As NetworkInfo, StudentIDs As List(Of String)) As XmlDocument
        Dim StudentList As New XmlDocument


        Dim RootElement As XmlElement = StudentList.CreateElement("root")
        Dim PupilsElement As XmlElement = StudentList.CreateElement("Pupils")

        For Each StudentID In StudentIDs

            Dim PupilElement As XmlElement = StudentList.CreateElement("Pupil")
            Dim PupilIDElement As XmlElement = StudentList.CreateElement("PupilID")
            PupilIDElement.InnerText = StudentID
            PupilElement.AppendChild(PupilIDElement)
            PupilsElement.AppendChild(PupilElement)

        Next

        RootElement.AppendChild(PupilsElement)
        StudentList.AppendChild(RootElement)


        Return MakeRequest(ConnectorDetails, "GETMEDICALPRACTICES|" + StudentList.OuterXml)
    End Function

    ''' <summary>
    ''' Staff version of the list payload: root, StaffMembers, then one StaffMember/StaffID pair per
    ''' ID, with the same empty and Nothing list behaviour as the pupil lists.
    ''' </summary>
    Public Shared Function GetCarRegistrations(ConnectorDetails As NetworkInfo, StaffMemberIDs As List(Of String)) As XmlDocument
        Dim StaffMemberList As New XmlDocument


        Dim RootElement As XmlElement = StaffMemberList.CreateElement("root")
        Dim StaffMembersElement As XmlElement = StaffMemberList.CreateElement("StaffMembers")

        For Each StaffID In StaffMemberIDs
            Dim StaffMemberElement As XmlElement = StaffMemberList.CreateElement("StaffMember")
            Dim StaffMemberIDElement As XmlElement = StaffMemberList.CreateElement("StaffID")
            StaffMemberIDElement.InnerText = StaffID
            StaffMemberElement.AppendChild(StaffMemberIDElement)
            StaffMembersElement.AppendChild(StaffMemberElement)
        Next

        RootElement.AppendChild(StaffMembersElement)
        StaffMemberList.AppendChild(RootElement)


        Return MakeRequest(ConnectorDetails, "GETCARREGISTRATIONS|" + StaffMemberList.OuterXml)
    End Function

    ''' <summary>
    ''' Same staff-list payload as GetCarRegistrations, sent under the GETSTAFFPOSITIONS command.
    ''' </summary>
    Public Shared Function GetStaffPositions(ConnectorDetails As NetworkInfo, StaffMemberIDs As List(Of String)) As XmlDocument
        Dim StaffMemberList As New XmlDocument


        Dim RootElement As XmlElement = StaffMemberList.CreateElement("root")
        Dim StaffMembersElement As XmlElement = StaffMemberList.CreateElement("StaffMembers")

        For Each StaffID In StaffMemberIDs
            Dim StaffMemberElement As XmlElement = StaffMemberList.CreateElement("StaffMember")
            Dim StaffMemberIDElement As XmlElement = StaffMemberList.CreateElement("StaffID")
            StaffMemberIDElement.InnerText = StaffID
            StaffMemberElement.AppendChild(StaffMemberIDElement)
            StaffMembersElement.AppendChild(StaffMemberElement)
        Next

        RootElement.AppendChild(StaffMembersElement)
        StaffMemberList.AppendChild(RootElement)


        Return MakeRequest(ConnectorDetails, "GETSTAFFPOSITIONS|" + StaffMemberList.OuterXml)
    End Function

    ''' <summary>
    ''' Same pupil-list payload as GetMedicalNotes, sent under the GETDIETARYNEEDS command.
    ''' </summary>
    Public Shared Function GetDietaryNeeds(ConnectorDetails As NetworkInfo, StudentIDs As List(Of String)) As XmlDocument
        Dim StudentList As New XmlDocument


        Dim RootElement As XmlElement = StudentList.CreateElement("root")
        Dim PupilsElement As XmlElement = StudentList.CreateElement("Pupils")

        For Each StudentID In StudentIDs
            Dim PupilElement As XmlElement = StudentList.CreateElement("Pupil")
            Dim PupilIDElement As XmlElement = StudentList.CreateElement("PupilID")
            PupilIDElement.InnerText = StudentID
            PupilElement.AppendChild(PupilIDElement)
            PupilsElement.AppendChild(PupilElement)
        Next

        RootElement.AppendChild(PupilsElement)
        StudentList.AppendChild(RootElement)


        Return MakeRequest(ConnectorDetails, "GETDIETARYNEEDS|" + StudentList.OuterXml)

    End Function
    ''' <summary>
    ''' Sends a single achievement as a one-item list, root, then AchivementItems, then
    ''' AchivementItem, with one child element per field in a fixed order.
    ''' </summary>
    Public Shared Function WriteAchievementInfo(ConnectorDetails As NetworkInfo, Info As SelvoNia.Structures.AchivementInfo) As XmlDocument
        Dim AchievementInfo As New XmlDocument


        Dim RootElement As XmlElement = AchievementInfo.CreateElement("root")
        Dim AchivementItemsElement As XmlElement = AchievementInfo.CreateElement("AchivementItems")
        Dim AchivementItemElement As XmlElement = AchievementInfo.CreateElement("AchivementItem")


        Dim CommentElement As XmlElement = AchievementInfo.CreateElement("Comment")
        CommentElement.InnerText = Info.Comment
        AchivementItemElement.AppendChild(CommentElement)

        Dim EventDateElement As XmlElement = AchievementInfo.CreateElement("EventDate")
        ' Date.ToString uses the current culture's date and time format, so the text sent depends
        ' on the regional settings of the machine running this code.
        EventDateElement.InnerText = Info.EventDate.ToString
        AchivementItemElement.AppendChild(EventDateElement)

        Dim PositiveOutcomeElement As XmlElement = AchievementInfo.CreateElement("PositiveOutcome")
        PositiveOutcomeElement.InnerText = Info.PositiveOutcome
        AchivementItemElement.AppendChild(PositiveOutcomeElement)

        Dim BehaviourTypeElement As XmlElement = AchievementInfo.CreateElement("BehaviourType")
        BehaviourTypeElement.InnerText = Info.BehaviourType
        AchivementItemElement.AppendChild(BehaviourTypeElement)

        Dim PointsElement As XmlElement = AchievementInfo.CreateElement("Points")
        ' Under Option Strict Off any non-String field assigned to InnerText is converted to text
        ' implicitly, which can throw for Nothing values of some types.
        PointsElement.InnerText = Info.Points
        AchivementItemElement.AppendChild(PointsElement)

        Dim StaffIDElement As XmlElement = AchievementInfo.CreateElement("StaffID")
        StaffIDElement.InnerText = Info.StaffID
        AchivementItemElement.AppendChild(StaffIDElement)

        Dim StudentIDElement As XmlElement = AchievementInfo.CreateElement("StudentID")
        StudentIDElement.InnerText = Info.StudentID
        AchivementItemElement.AppendChild(StudentIDElement)

        Dim SubjectElement As XmlElement = AchievementInfo.CreateElement("Subject")
        SubjectElement.InnerText = Info.Subject
        AchivementItemElement.AppendChild(SubjectElement)


        AchivementItemsElement.AppendChild(AchivementItemElement)
        RootElement.AppendChild(AchivementItemsElement)
        AchievementInfo.AppendChild(RootElement)


        ' Command and element names are sent exactly as spelled here, so renaming them changes
        ' what the server receives.
        Return MakeRequest(ConnectorDetails, "WRITEACHIVEMENTINFO|" + AchievementInfo.OuterXml)
    End Function

    ''' <summary>
    ''' Sends one negative behaviour item in the same one-item list form as WriteAchievementInfo,
    ''' but adds Location and Status fields.
    ''' </summary>
    Public Shared Function WriteNegativeBehaviourInfo(ConnectorDetails As NetworkInfo, Info As NegativeBehaviourItem) As XmlDocument
        Dim BehaviourInfo As New XmlDocument


        Dim RootElement As XmlElement = BehaviourInfo.CreateElement("root")
        Dim NagativeBehaviourItemsElement As XmlElement = BehaviourInfo.CreateElement("NagativeBehaviourItems")
        Dim NagativeBehaviourItemElement As XmlElement = BehaviourInfo.CreateElement("NagativeBehaviourItem")

        Dim CommentElement As XmlElement = BehaviourInfo.CreateElement("Comment")
        CommentElement.InnerText = Info.Comment
        NagativeBehaviourItemElement.AppendChild(CommentElement)

        Dim EventDateElement As XmlElement = BehaviourInfo.CreateElement("EventDate")
        EventDateElement.InnerText = Info.EventDate.ToString
        NagativeBehaviourItemElement.AppendChild(EventDateElement)

        Dim LocationElement As XmlElement = BehaviourInfo.CreateElement("Location")
        ' The EventLocation field is written under the element name "Location".
        LocationElement.InnerText = Info.EventLocation
        NagativeBehaviourItemElement.AppendChild(LocationElement)

        Dim NegativeOutcomeElement As XmlElement = BehaviourInfo.CreateElement("NegativeOutcome")
        NegativeOutcomeElement.InnerText = Info.NegativeOutcome
        NagativeBehaviourItemElement.AppendChild(NegativeOutcomeElement)

        Dim NegativeTypeElement As XmlElement = BehaviourInfo.CreateElement("NegativeType")
        NegativeTypeElement.InnerText = Info.NegativeType
        NagativeBehaviourItemElement.AppendChild(NegativeTypeElement)

        Dim PointsElement As XmlElement = BehaviourInfo.CreateElement("Points")
        PointsElement.InnerText = Info.Points
        NagativeBehaviourItemElement.AppendChild(PointsElement)

        Dim StaffIDElement As XmlElement = BehaviourInfo.CreateElement("StaffID")
        StaffIDElement.InnerText = Info.StaffID
        NagativeBehaviourItemElement.AppendChild(StaffIDElement)

        Dim StatusElement As XmlElement = BehaviourInfo.CreateElement("Status")
        StatusElement.InnerText = Info.Status
        NagativeBehaviourItemElement.AppendChild(StatusElement)

        Dim StudentIDElement As XmlElement = BehaviourInfo.CreateElement("StudentID")
        StudentIDElement.InnerText = Info.StudentID
        NagativeBehaviourItemElement.AppendChild(StudentIDElement)

        Dim SubjectElement As XmlElement = BehaviourInfo.CreateElement("Subject")
        SubjectElement.InnerText = Info.Subject
        NagativeBehaviourItemElement.AppendChild(SubjectElement)


        NagativeBehaviourItemsElement.AppendChild(NagativeBehaviourItemElement)
        RootElement.AppendChild(NagativeBehaviourItemsElement)
        BehaviourInfo.AppendChild(RootElement)


        Return MakeRequest(ConnectorDetails, "WRITENEGATIVEBEHAVIOURINFO|" + BehaviourInfo.OuterXml)
    End Function

    ''' <summary>
    ''' Sends a single pupil, still wrapped in the Pupils list shape used by the multi-pupil
    ''' requests.
    ''' </summary>
    Public Shared Function GetTimeTable(ConnectorDetails As NetworkInfo, PupilID As String) As XmlDocument
        Dim PupilList As New XmlDocument


        Dim RootElement As XmlElement = PupilList.CreateElement("root")
        Dim PupilsElement As XmlElement = PupilList.CreateElement("Pupils")


        Dim PupilElement As XmlElement = PupilList.CreateElement("Pupil")
        Dim PupilIDElement As XmlElement = PupilList.CreateElement("PupilID")
        PupilIDElement.InnerText = PupilID
        PupilElement.AppendChild(PupilIDElement)

        PupilsElement.AppendChild(PupilElement)


        RootElement.AppendChild(PupilsElement)
        PupilList.AppendChild(RootElement)


        Return MakeRequest(ConnectorDetails, "GETTIMETABLE|" + PupilList.OuterXml)
    End Function

    ''' <summary>
    ''' Puts PupilID, BaseGroupID and DateToUse under one Pupil element, so all three describe the
    ''' same lookup.
    ''' </summary>
    Public Shared Function DoesMarkExist(ConnectorDetails As NetworkInfo, PupilID As String, BaseGroupID As String, dateToUse As Date) As XmlDocument
        Dim PupilList As New XmlDocument


        Dim RootElement As XmlElement = PupilList.CreateElement("root")
        Dim PupilsElement As XmlElement = PupilList.CreateElement("Pupils")


        Dim PupilElement As XmlElement = PupilList.CreateElement("Pupil")
        Dim PupilIDElement As XmlElement = PupilList.CreateElement("PupilID")
        PupilIDElement.InnerText = PupilID
        PupilElement.AppendChild(PupilIDElement)

        Dim BaseGroupIDElement As XmlElement = PupilList.CreateElement("BaseGroupID")
        BaseGroupIDElement.InnerText = BaseGroupID
        PupilElement.AppendChild(BaseGroupIDElement)

        Dim DateToUseElement As XmlElement = PupilList.CreateElement("DateToUse")
        ' Sends the full date and time in current-culture format, including the time of day.
        DateToUseElement.InnerText = dateToUse.ToString
        PupilElement.AppendChild(DateToUseElement)

        PupilsElement.AppendChild(PupilElement)

        RootElement.AppendChild(PupilsElement)
        PupilList.AppendChild(RootElement)


        Return MakeRequest(ConnectorDetails, "DOESMARKEXIST|" + PupilList.OuterXml)
    End Function

    ''' <summary>
    ''' Sends one Group element holding the group ID and the session date, wrapped in the usual root
    ''' and list form.
    ''' </summary>
    Public Shared Function GetSessionAttendanceByGroup(ConnectorDetails As NetworkInfo, GroupID As String, SessionDate As Date) As XmlDocument
        Dim GroupList As New XmlDocument


        Dim RootElement As XmlElement = GroupList.CreateElement("root")
        Dim GroupsElement As XmlElement = GroupList.CreateElement("Groups")


        Dim GroupElement As XmlElement = GroupList.CreateElement("Group")
        Dim GroupIDElement As XmlElement = GroupList.CreateElement("GroupID")
        GroupIDElement.InnerText = GroupID
        GroupElement.AppendChild(GroupIDElement)

        Dim SessionDateElement As XmlElement = GroupList.CreateElement("SessionDate")
        ' Date strips the time, and VB's implicit Date-to-String conversion then writes only the
        ' date part; 14:30 on a given day becomes that day with no time shown.
        SessionDateElement.InnerText = SessionDate.Date
        GroupElement.AppendChild(SessionDateElement)

        GroupsElement.AppendChild(GroupElement)


        RootElement.AppendChild(GroupsElement)
        GroupList.AppendChild(RootElement)


        Return MakeRequest(ConnectorDetails, "GETSESSIONATTENDANCEBYGROUP|" + GroupList.OuterXml)
    End Function

    ''' <summary>
    ''' Builds a SessionAttendances document directly, without the root wrapper used elsewhere, from
    ''' one node per pupil whose mark is set.
    ''' </summary>
    Public Shared Function WriteSIMSSessionMarks(ConnectorDetails As NetworkInfo, SessionMarks As List(Of SelvoNia.Structures.ExtendedPupil)) As XmlDocument
        Dim PupilList As New XmlDocument

        Dim RootElement As XmlNode = PupilList.CreateElement("SessionAttendances")

        For Each pupil In SessionMarks
            ' In VB a Nothing string compares equal to "", so pupils with a Nothing or empty Mark
            ' are skipped; if every mark is empty the request carries "<SessionAttendances />".
            If pupil.Mark <> "" Then
                ' The date is formatted as fixed "yyyy-MM-dd" instead of by culture. PupilList is
                ' passed in so the returned node belongs to this document, because AppendChild
                ' rejects nodes created by another XmlDocument.
                RootElement.AppendChild(InternalFunctions.formatAttendanceMark(Format(pupil.EventDateTime, "yyyy-MM-dd"), pupil.Session, pupil.PersonID, pupil.Mark, pupil.MinsLate, pupil.Comment, pupil.DinnerCode, PupilList))
            End If
        Next


        PupilList.AppendChild(RootElement)
        Return MakeRequest(ConnectorDetails, "WRITESESSIONMARKS|" + PupilList.OuterXml)
    End Function

    ''' <summary>
    ''' Has no As clause, so under Option Strict Off it returns Object, which holds MakeRequest's
    ''' XmlDocument.
    ''' </summary>
    Public Shared Function WriteLessonMarks(ConnectorDetails As NetworkInfo, LessonMarks As List(Of SelvoNia.Structures.LessonMark))
        Dim outXML As New XmlDocument

        Dim LessonMarkFragments As New StringBuilder

        For Each mark In LessonMarks
            ' Each mark is turned into a text fragment, not a node, and the fragments are joined
            ' in list order.
            LessonMarkFragments.Append(InternalFunctions.formatLessonMark(mark.AttendanceMark, mark.PupilID, mark.EventInstanceID, mark.MinsLate, mark.Comment))
        Next

        ' Assigning InnerXml parses the wrapped text, so malformed fragments or a result without a
        ' single root element throw XmlException here, before any request is made and outside
        ' MakeRequest's handler.
        outXML.InnerXml = InternalFunctions.WrapLessonAttendances(LessonMarkFragments.ToString)

        Return MakeRequest(ConnectorDetails, "WRITELESSONMARKS|" + outXML.OuterXml)
    End Function


    ''' <summary>
    ''' Same pupil-list payload as GetMedicalNotes, sent under the GETPUPILIMAGES command.
    ''' </summary>
    Public Shared Function GetPupilImages(networkInfo As NetworkInfo, IDList As List(Of String)) As XmlDocument
        Dim StudentList As New XmlDocument


        Dim RootElement As XmlElement = StudentList.CreateElement("root")
        Dim PupilsElement As XmlElement = StudentList.CreateElement("Pupils")

        For Each StudentID In IDList
            Dim PupilElement As XmlElement = StudentList.CreateElement("Pupil")
            Dim PupilIDElement As XmlElement = StudentList.CreateElement("PupilID")
            PupilIDElement.InnerText = StudentID
            PupilElement.AppendChild(PupilIDElement)
            PupilsElement.AppendChild(PupilElement)
        Next

        RootElement.AppendChild(PupilsElement)
        StudentList.AppendChild(RootElement)

        Return MakeRequest(networkInfo, "GETPUPILIMAGES|" + StudentList.OuterXml)
    End Function

    ''' <summary>
    ''' Employee version of the list payload: root, Employees, then one Employee/EmployeeID pair per
    ''' ID.
    ''' </summary>
    Public Shared Function GetEmployeeImages(networkInfo As NetworkInfo, IDList As List(Of String)) As XmlDocument
        Dim EmployeeList As New XmlDocument


        Dim RootElement As XmlElement = EmployeeList.CreateElement("root")
        Dim EmployeesElement As XmlElement = EmployeeList.CreateElement("Employees")

        For Each EmployeeID In IDList
            Dim EmployeeElement As XmlElement = EmployeeList.CreateElement("Employee")
            Dim EmployeeIDElement As XmlElement = EmployeeList.CreateElement("EmployeeID")
            EmployeeIDElement.InnerText = EmployeeID
            EmployeeElement.AppendChild(EmployeeIDElement)
            EmployeesElement.AppendChild(EmployeeElement)
        Next

        RootElement.AppendChild(EmployeesElement)
        EmployeeList.AppendChild(RootElement)


        Return MakeRequest(networkInfo, "GETEMPLOYEEIMAGES|" + EmployeeList.OuterXml)
    End Function


    ''' <summary>
    ''' Does one encrypted POST round trip. Any exception while connecting, writing or reading
    ''' becomes SendError("1", "Error making request: …"), and any failure while decoding,
    ''' decrypting or parsing the reply becomes SendError("1", "Error on data format: …").
    ''' </summary>
    Public Shared Function MakeRequest(ByVal networkInfo As NetworkInfo, Instruction As String) As XmlDocument


        Dim result As String = ""
        Try

            ' Replaces the callback for every request made through ServicePointManager in this
            ' AppDomain, not just this one.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateServerCertificate


            Dim request As HttpWebRequest = WebRequest.Create(networkInfo.baseurl & "SIMSConnect")
            request.ContentType = "application/x-www-form-urlencoded"
            request.Method = "POST"

            request.Proxy = ConfigureProxy(networkInfo)


            ' Encryption comes first and URL-encoding second, so the encrypted text survives the
            ' form content type. The body is that encoded string alone, with no name=value pair.
            Instruction = HttpUtility.UrlEncode(EncryptString(Instruction, networkInfo.EncryptionKey))

            Using streamWriter As StreamWriter = New StreamWriter(request.GetRequestStream())
                streamWriter.Write(Instruction)
                streamWriter.Flush()
                ' Closing the writer closes the request stream, which completes the body, and
                ' GetResponse needs that to have happened before it is called.
                streamWriter.Close()

                Dim httpResponse As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                Using streamReader As StreamReader = New StreamReader(httpResponse.GetResponseStream())
                    result = streamReader.ReadToEnd()
                End Using
            End Using

        Catch ex As Exception
            ' The error is returned, not thrown, so callers see connection and HTTP failures as a
            ' document with the same return type as a successful reply.
            Return SendError("1", "Error making request: " + ex.Message)
        End Try


        Try

            ' The literal """" is a one-character string holding a double quote, so a reply made
            ' of a lone quote is treated as no data.
            If result = """" Then
                Return SendError("1", "No data recived")
            End If

            ' Removes every double quote in the reply, not only surrounding ones; a reply of "abc"
            ' in quotes becomes abc.
            result = result.Replace("""", "")


            Dim ResponseDoc As New XmlDocument
            ' Reverses the sending steps in the opposite order, URL-decoding first and then
            ' decrypting with the same EncryptionKey, and the decrypted text must be well-formed
            ' XML.
            ResponseDoc.LoadXml(DecryptString(HttpUtility.UrlDecode(result), networkInfo.EncryptionKey))
            Return ResponseDoc

        Catch ex As Exception
            ' Bad URL encoding, decryption failures and malformed XML all end up here with the
            ' same error code "1", so only the message text tells them apart.
            Return SendError("1", "Error on data format: " + ex.Message)
        End Try


    End Function


End Class
