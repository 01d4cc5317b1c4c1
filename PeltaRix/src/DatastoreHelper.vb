''' <summary>
''' Look-ups in the local datastore that the Cloudant documents need.
''' </summary>
Public Module DatastoreHelper

    ''' <summary>
    ''' The name of today's open group tracking activity with this id, which is the trip a pupil
    ''' signed out with it is on. "" when the id is blank or no open activity matches.
    ''' </summary>
    Public Function GetTripNameFromId(datastoreClient As DatastoreClient, groupTrackingId As String) As String
        If String.IsNullOrWhiteSpace(groupTrackingId) Then Return String.Empty
        Dim activity = datastoreClient.GetGroupTrackingActivity(groupTrackingId)
        Return If(activity?.ActivityName, String.Empty)
    End Function

End Module
