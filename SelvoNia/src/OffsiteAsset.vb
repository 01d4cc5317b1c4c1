''' <summary>
''' Tracks one offsite move of an asset; of its two dates, only DateReturned is nullable.
''' </summary>
Public Class OffsiteAsset
    Public Id As Integer
    Public AssetId As Guid
    Public QRCode As String
    Public PreviousOwner As Guid
    Public PreviousLocation As Guid
    Public NewOwner As Guid
    Public IsOffsite As Boolean
    Public DateTaken As Date
    Public DateReturned As Date?
End Class
