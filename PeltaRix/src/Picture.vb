' Attachment metadata as stored with a document. It adds revision position, digest, length and a
' stub flag to the inherited content type and data.
Imports Newtonsoft.Json
<JsonObject(MemberSerialization.OptIn)> Public Class Picture
    Inherits EmptyPicture

    <JsonProperty("revpos")> Public Property RevisionPosition As Integer
    <JsonProperty("digest")> Public Property Digest As String
    <JsonProperty("length")> Public Property PictureDataLength As Integer
    <JsonProperty("stub")> Public Property Stub As Boolean
End Class
