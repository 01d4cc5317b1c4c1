' Attachment map that holds one placeholder entry under the key "emptypng".
Imports Newtonsoft.Json
<JsonObject(MemberSerialization.OptIn)> Public Class EmptyPictureAttachment
    <JsonProperty("emptypng")> Public Property Picture As New EmptyPicture
End Class
