''' <summary>
''' Result holds the records found; Exception tells why Success is False.
''' </summary>
Public Class QueryResult
    Public Success As Boolean
    Public Exception As String
    Public Result As IEnumerable(Of IActiveDirectoryStructure)

End Class
