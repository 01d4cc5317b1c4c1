' Copies dietary requirement records from SelvoNia.Structures into a pupil's list of JSON-ready
' DietaryInfo entries, which serialize as description and notes.
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptOut)>
Public Class DietaryInfo
    <JsonProperty(PropertyName:="description")> Public Property Decription As String
    <JsonProperty(PropertyName:="notes")> Public Property Notes As String
End Class


Public Class DietaryInfoHelper
    Public Sub New()
    End Sub

    Friend Shared Sub UpdateDietaryInfo(pupil As PupilDetails, dietaryRequirements As IEnumerable(Of SelvoNia.Structures.DietaryRequirements))
        ' Clearing first makes each call replace the list rather than append to it, and an empty
        ' input leaves it empty.
        pupil.DietaryInfo.Clear()
        For Each r In dietaryRequirements
            pupil.DietaryInfo.Add(New DietaryInfo With {.Decription = r.Description, .Notes = r.Notes})
        Next
    End Sub
End Class
