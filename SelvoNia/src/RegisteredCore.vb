''' <summary>
''' Core record mapped to RegisteredCores; lock flags start unlocked, and the nullable in-use flags
''' allow an unknown state.
''' </summary>
<DatabaseTableName("RegisteredCores")>
Public Class RegisteredCore
Public ID As Guid
Public HardwareID As String
Public Name As String
Public LocationName As String
Public Locked As Boolean = False
Public PupilLocked As Boolean = False
Public PersonnelLocked As Boolean = False
Public PupilUnlockSingleUse As Boolean = False
Public LastSeen As Date

Public BarcodeInUse As Boolean?
Public RFIDInUse As Boolean?

End Class
