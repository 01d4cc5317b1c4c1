' Serialises as a deletion stub: the target document's id and current revision, plus a "_deleted"
' flag that defaults to true.
Imports Newtonsoft.Json
<JsonObject(MemberSerialization.OptIn)> Public Class CloudantDeletionObject
    Inherits CloudantObject
    Public Sub New(parentId As String, parentRev As String)
        MyBase.New()
        Id = parentId
        Revision = parentRev
    End Sub
    <JsonProperty("_deleted")> Public Deleted As Boolean = True
    <JsonProperty("_rev")> Public Property Revision As String
End Class
