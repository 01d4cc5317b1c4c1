' Adds a "_rev" revision field to Visitor for Newtonsoft JSON mapping.
Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)>
Public Class CloudantVisitor
    Inherits Visitor

    Public Sub New()

    End Sub

    <JsonProperty(PropertyName:="_rev")>
    Public Property Revision As String

End Class
