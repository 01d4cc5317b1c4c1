' Visitor feedback question for Json.NET with lowercase keys; QuestionText maps to qtext and
' IsMandatory to mandatory.
Imports Newtonsoft.Json

Namespace VisitorFeedback
Public Class Question
    <JsonProperty(PropertyName:="id")>
    Public Id As Guid

    <JsonProperty(PropertyName:="name")>
    Public Name As String

    <JsonProperty(PropertyName:="qtext")>
    Public QuestionText As String

    <JsonProperty(PropertyName:="mandatory")>
    Public IsMandatory As Boolean

End Class
End Namespace
