Namespace Structures

    ''' <summary>
    ''' A satellite site known to NorleTra Central.
    ''' </summary>
    Public Class SatelliteInfo
        Public SatelliteID As String
        Public Name As String
        Public LastSync As Date?
    End Class

    ''' <summary>
    ''' A record Central refused, kept until resolved by its CentralID.
    ''' </summary>
    Public Class CentralRejectedRecord
        Public CentralID As String
        Public RecordType As String
        Public RecordData As String
        Public Reason As String
    End Class

    ''' <summary>
    ''' One transfer: the duplicate record FromID is disabled and moved onto ToID.
    ''' </summary>
    Public Class IdCollection
        Public FromID As String
        Public ToID As String
    End Class

    Public Class NorleTraCentralMessage
        Public ID As String
        Public SatelliteID As String
        Public Message As String
        Public CreatedDate As Date
    End Class

End Namespace
