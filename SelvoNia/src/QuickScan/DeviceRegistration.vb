' Plain data holders for scanning devices. QuickScanInfo keeps a device's registration, security
' token, approval and lesson-scan settings. DeviceInfo carries the smaller set of identity,
' address, version and location fields.
Namespace QuickScan
Public Class QuickScanInfo
Public HardwareId As String
Public SecurityToken As Guid
Public LastIpAddress As String
Public LastConnection As Date
Public SoftwareVersion As String
Public Location As String
Public DeviceName As String
Public DevicePin As String
Public DeviceApproved As Boolean
Public DateApproved As Date
Public DateRegistered As Date
Public QuestionsEnabled As Boolean
Public LessonScan As Boolean
Public LessonScanRooms As String

End Class

Public Class DeviceInfo
Public HardwareId As String
Public IpAddress As String
Public SoftwareVersion As String
Public Location As String
Public DeviceName As String
End Class
End Namespace
