' Enumerations shared by scan requests and replies: who was scanned, how, the outcome, and message
' or question.
Namespace QuickScan

    Public Enum PersonnelType
        Staff
        DBS
        Pupil
        Visitor
    End Enum

    Public Enum ScanResponseStatus
        None
        ''' <summary>
        ''' Brackets are needed because Error is a Visual Basic keyword.
        ''' </summary>
        [Error]
        SignedIn
        SignedOut
        LessonOK
        LessonFail
    End Enum

    Public Enum ScanType
        IdCard
        Fingerprint
    End Enum

    Public Enum ScanResponseType
        Message
        Question
    End Enum
End Namespace
