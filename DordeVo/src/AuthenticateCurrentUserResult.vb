''' <summary>
''' Result holder for AuthenticateCurrentUser, with success flag, error text and field values.
''' </summary>
Public Class AuthenticateCurrentUserResult
    Public Success As Boolean
    Public Exception As String
    Public Result As Dictionary(Of String, String)

End Class
