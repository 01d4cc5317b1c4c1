' Placeholder attachment body: a plain-text content type with a fixed base64 data string.
Imports Newtonsoft.Json
<JsonObject(MemberSerialization.OptIn)> Public Class EmptyPicture
    <JsonProperty("content_type")> Public Property ContentType As String = "text/plain"
    <JsonProperty("data")> Public Property ImageData As String = "SW5WZW50cnk="
End Class
