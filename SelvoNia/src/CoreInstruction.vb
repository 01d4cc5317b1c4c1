''' <summary>
''' Maps a CoreInstructions row; the ? after InstructionId and InstructionDate makes both fields
''' nullable.
''' </summary>
<DatabaseTableName("CoreInstructions")>
Public Class CoreInstruction
    Public InstructionId? As Guid
    Public CoreId As Guid
    Public InstructionType As String
    Public EventId As String
    Public InstructionDate? As Date

End Class
