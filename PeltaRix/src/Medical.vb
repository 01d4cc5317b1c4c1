' Copies medical condition records from SelvoNia.Structures into a pupil's list of JSON-ready
' MedicalInfo entries, with ConditionName serialized as condition_name.
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptOut)>
Public Class MedicalInfo
    <JsonProperty(PropertyName:="condition_name")> Public Property Name As String
    <JsonProperty(PropertyName:="description")> Public Property Description As String
End Class


Public Class MedicalInfoHelper
    Public Sub New()
    End Sub

    Friend Shared Sub UpdateMedicalInfo(pupil As PupilDetails, medicalConditions As IEnumerable(Of SelvoNia.Structures.MedicalCondition))
        ' Clearing first makes each call replace the list rather than append to it, and an empty
        ' input leaves it empty.
        pupil.MedicalInfo.Clear()
        For Each m In medicalConditions
            pupil.MedicalInfo.Add(New MedicalInfo With {.Name = m.ConditionName, .Description = m.Description})
        Next
    End Sub
End Class
