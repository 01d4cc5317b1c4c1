' Attachment map that holds the picture under the key "profilepng"; it stays Nothing until
' assigned.
Imports Newtonsoft.Json
<JsonObject(MemberSerialization.OptIn)> Public Class PictureAttachment
    <JsonProperty("profilepng")> Public Property Picture As Picture
End Class
