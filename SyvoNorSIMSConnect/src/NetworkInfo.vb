''' <summary>
''' Where the SIMS Connect connector is and the key its instructions are encrypted with.
''' baseurl must end in "/", because MakeRequest appends "SIMSConnect" to it.
''' </summary>
Public Class NetworkInfo
    Public Property baseurl As String
    Public Property EncryptionKey As String
    ''' <summary>Nothing, or a proxy without an address, means a direct connection.</summary>
    Public Property proxyinfo As Proxy
End Class

''' <summary>
''' The proxy used by ConfigureProxy. Credentials are sent only when username is set.
''' </summary>
Public Class Proxy
    Public Property address As String
    Public Property portnumber As Integer
    Public Property username As String
    Public Property userpassword As String
End Class
