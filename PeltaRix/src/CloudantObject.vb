' Base type that gives each derived document its "_id" JSON field.
Imports Newtonsoft.Json
<JsonObject(MemberSerialization.OptIn)> Public MustInherit Class CloudantObject

    <JsonProperty("_id")>
    Public Property Id As String
End Class
