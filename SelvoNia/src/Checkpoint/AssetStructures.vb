' Plain data holders for checkpoint devices and their actions, and for assets with owner, location
' and photo; no type here has logic.
Namespace Checkpoint

    Public Class Action
        Public ActionId As Guid?
        Public ActionName As String
        Public ActionType As String
        Public ActionData As String
    End Class

    Public Class Device
        Public CheckpointId As Guid
        Public CheckpointName As String
        Public CheckpointLocation As String
        Public CheckpointLastActivity As Date?
        Public CheckpointDeviceRegistrationCompletionDate As Date?
        Public CheckpointDeviceMarkedForRemoval As Boolean
        ''' <summary>
        ''' Flagged NonPersistent, unlike the other Device fields, so Actions is marked to be kept
        ''' out of what is stored for the device.
        ''' </summary>
        <NonPersistent> Public Actions As List(Of Action)

    End Class

End Namespace

Public Class Asset
    Public Id As Guid
    Public ModelName As String
    Public ManufacturerName As String
    Public Description As String
    Public LocationId As Guid?
    Public LocationName As String
    Public OwnerId As Guid?
    Public OwnerName As String
    Public QRCode As String
    Public Photo As AssetPhoto
End Class

Public Class AssetPhoto
    Public Photo As String
End Class
