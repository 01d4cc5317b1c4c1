Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

''' <summary>
''' Helpers behind ClientFunctions: the protocol's encryption, the error document returned in place
''' of an exception, and the builders of the session-mark and lesson-mark items. The connector uses
''' the same EncryptString and DecryptString with the same shared key.
''' </summary>
Public Module InternalFunctions
    Private Const IVLength As Integer = 16
    Private Const MacLength As Integer = 32

    ''' <summary>
    ''' AES-256-CBC with a random IV, then HMAC-SHA256 over the IV and the cipher text. The AES key
    ''' and the MAC key are the two halves of SHA-512 of the shared key. The result is the Base64
    ''' text of IV + cipher text + MAC.
    ''' </summary>
    Public Function EncryptString(PlainText As String, Key As String) As String
        Dim Keys As Byte() = DeriveKeys(Key)
        Using Cipher As Aes = Aes.Create()
            Cipher.Key = Keys.Take(32).ToArray
            Cipher.GenerateIV()
            Dim Data As Byte() = Encoding.UTF8.GetBytes(PlainText)
            Dim Message As Byte()
            Using Encryptor As ICryptoTransform = Cipher.CreateEncryptor()
                Message = Cipher.IV.Concat(Encryptor.TransformFinalBlock(Data, 0, Data.Length)).ToArray
            End Using
            Using Mac As New HMACSHA256(Keys.Skip(32).ToArray)
                Return Convert.ToBase64String(Message.Concat(Mac.ComputeHash(Message)).ToArray)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reverses EncryptString. Text made with another key, or changed on the way, fails the MAC
    ''' check and throws a CryptographicException.
    ''' </summary>
    Public Function DecryptString(CipherText As String, Key As String) As String
        Dim Keys As Byte() = DeriveKeys(Key)
        Dim Data As Byte() = Convert.FromBase64String(CipherText)
        If Data.Length < IVLength * 2 + MacLength Then Throw New CryptographicException("The encrypted text is too short.")

        Dim Message As Byte() = Data.Take(Data.Length - MacLength).ToArray
        Dim Expected As Byte()
        Using Mac As New HMACSHA256(Keys.Skip(32).ToArray)
            Expected = Mac.ComputeHash(Message)
        End Using
        ' Every byte is compared, so the time taken does not tell how much of the MAC matched.
        Dim Difference As Integer = 0
        For i As Integer = 0 To MacLength - 1
            Difference = Difference Or (Expected(i) Xor Data(Message.Length + i))
        Next
        If Difference <> 0 Then Throw New CryptographicException("The encrypted text does not match the key.")

        Using Cipher As Aes = Aes.Create()
            Cipher.Key = Keys.Take(32).ToArray
            Cipher.IV = Message.Take(IVLength).ToArray
            Using Decryptor As ICryptoTransform = Cipher.CreateDecryptor()
                Return Encoding.UTF8.GetString(Decryptor.TransformFinalBlock(Message, IVLength, Message.Length - IVLength))
            End Using
        End Using
    End Function

    Private Function DeriveKeys(Key As String) As Byte()
        Using Hash As SHA512 = SHA512.Create()
            Return Hash.ComputeHash(Encoding.UTF8.GetBytes(Key))
        End Using
    End Function

    ''' <summary>
    ''' The document returned instead of an exception:
    ''' &lt;Error&gt;&lt;Code&gt;1&lt;/Code&gt;&lt;Message&gt;...&lt;/Message&gt;&lt;/Error&gt;.
    ''' </summary>
    Public Function SendError(Code As String, Message As String) As XmlDocument
        Dim ErrorDoc As New XmlDocument
        Dim RootElement As XmlElement = ErrorDoc.CreateElement("Error")
        AddElement(RootElement, "Code", Code)
        AddElement(RootElement, "Message", Message)
        ErrorDoc.AppendChild(RootElement)
        Return ErrorDoc
    End Function

    ''' <summary>
    ''' One session mark, created by Doc so that it can be appended to Doc's SessionAttendances
    ''' element. Its children are those of the Attendance elements the connector returns for
    ''' GETSESSIONATTENDANCEBYGROUP, plus the date and the dinner code.
    ''' </summary>
    Public Function formatAttendanceMark(EventDate As String, Session As String, PersonID As String, Mark As String,
                                         MinsLate As Integer, Comment As String, DinnerCode As String,
                                         Doc As XmlDocument) As XmlNode
        Dim AttendanceElement As XmlElement = Doc.CreateElement("Attendance")
        AddElement(AttendanceElement, "PersonID", PersonID)
        AddElement(AttendanceElement, "Date", EventDate)
        AddElement(AttendanceElement, "SessionName", Session)
        AddElement(AttendanceElement, "AttendanceMark", Mark)
        AddElement(AttendanceElement, "Minute", MinsLate)
        AddElement(AttendanceElement, "Comments", Comment)
        AddElement(AttendanceElement, "DinnerCode", DinnerCode)
        Return AttendanceElement
    End Function

    ''' <summary>
    ''' One lesson mark as an XML fragment. The values are escaped, so the joined fragments always
    ''' parse.
    ''' </summary>
    Public Function formatLessonMark(AttendanceMark As String, PupilID As String, EventInstanceID As String,
                                     MinsLate As Integer, Comment As String) As String
        Dim Doc As New XmlDocument
        Dim LessonElement As XmlElement = Doc.CreateElement("LessonAttendance")
        AddElement(LessonElement, "PupilID", PupilID)
        AddElement(LessonElement, "EventInstanceID", EventInstanceID)
        AddElement(LessonElement, "AttendanceMark", AttendanceMark)
        AddElement(LessonElement, "Minute", MinsLate)
        AddElement(LessonElement, "Comments", Comment)
        Return LessonElement.OuterXml
    End Function

    ''' <summary>
    ''' Puts the lesson-mark fragments under one LessonAttendances root.
    ''' </summary>
    Public Function WrapLessonAttendances(LessonMarks As String) As String
        Return "<LessonAttendances>" & LessonMarks & "</LessonAttendances>"
    End Function

    Private Sub AddElement(Parent As XmlElement, Name As String, Value As String)
        Dim Child As XmlElement = Parent.OwnerDocument.CreateElement(Name)
        Child.InnerText = If(Value, "")
        Parent.AppendChild(Child)
    End Sub
End Module
