' Data shapes for one scan round trip. A ScanEvent sends a card code or fingerprint with the
' device's hardware id. The ScanResponse returns a status with either a message or questions. A
' ScanQuestionResponse then sends an answer back tagged with the response's personnel and event
' identifiers.
Namespace QuickScan
Public Class ScanEvent
Public Type As ScanType
Public Scancode As String
Public Fingerprint As Fingerprint
Public HardwareId As String

End Class

Public Class Fingerprint
Public Data As String
Public Format As Integer
Public Version As String
End Class

Public Class ScanQuestionResponse
Public HardwareId As String
Public PersonnelId As String
Public PersonnelType As PersonnelType
Public EventId As Integer
Public Reason As String
Public QuestionId As Integer
Public Answer As String

End Class


Public Class ScanResponse
Public Status As ScanResponseStatus
Public Type As ScanResponseType
Public Message As String
Public CustomQuestion As List(Of ScanQuestion)
Public Reason As ScanQuestion
Public PersonnelId As String
Public PersonnelType As PersonnelType
Public EventId As Integer
End Class

Public Class ScanQuestion
Public QuestionId As Integer
Public Question As String
Public Answers As IEnumerable(Of String)
End Class

End Namespace
