' Club event that re-declares "_rev" with Shadows, hiding the inherited Revision property.
Imports Newtonsoft.Json
<JsonObject(MemberSerialization.OptIn)> Public Class CloudantPupilClubEvent
    Inherits PupilClubEvent

    <JsonProperty("_rev")> Public Shadows Property Revision As String

End Class
