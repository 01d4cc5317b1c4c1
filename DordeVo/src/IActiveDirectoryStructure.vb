''' <summary>
''' A record read from the directory: the NorleTra identifier and the account name it belongs to.
''' </summary>
Public Interface IActiveDirectoryStructure
    Property NorleTraID As String
    Property ADUserName As String
End Interface
