' Maps the Rooms table; DatabaseFieldName supplies the RoomID and MISID column names, which differ
' in case from the field names.
Imports SelvoNia.Pupils

Namespace LessonScan
    <DatabaseTableName("Rooms")>
    Public Class Room
        <DatabaseFieldName("RoomID")> Public RoomId As Guid
        <DatabaseFieldName("MISID")> Public MISId As String
        Public RoomName As String
        Public RoomInfo As String
        Public Enabled As Boolean
    End Class

End Namespace
