Imports System.Globalization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Document reads and writes over a <see cref="CloudantEngine"/>, and the text forms used in
''' documents. Times are stored as UTC in ISO 8601 form ending in Z.
''' </summary>
Public Module CloudantHelper

    Private Const SecondsFormat As String = "yyyy-MM-dd'T'HH:mm:ss'Z'"
    Private Const MillisecondsFormat As String = "yyyy-MM-dd'T'HH:mm:ss.fff'Z'"

    ''' <summary>
    ''' A local (or unspecified) time becomes UTC text. Without milliseconds, two times within the
    ''' same second give the same text, so stored times can be compared as strings. For example,
    ''' 10:15:30.6 in UTC+1 gives "...T09:15:30Z".
    ''' </summary>
    Public Function ConvertDateTimeToString(value As Date, withMilliseconds As Boolean) As String
        Return value.ToUniversalTime().ToString(If(withMilliseconds, MillisecondsFormat, SecondsFormat), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Rewrites a stored UTC time in the whole-second form of ConvertDateTimeToString, for example
    ''' "2026-01-05T09:15:30.412Z" gives "2026-01-05T09:15:30Z". Text without an offset is taken as
    ''' UTC; text that is not a time is returned unchanged.
    ''' </summary>
    Public Function TidyUtcDateString(value As String) As String
        Dim parsed As Date
        If Date.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, parsed) Then
            Return parsed.ToString(SecondsFormat, CultureInfo.InvariantCulture)
        End If
        Return value
    End Function

    ''' <summary>
    ''' The preferred name unless it is blank.
    ''' </summary>
    Public Function GetPreferedString(preferred As String, fallback As String) As String
        Return If(String.IsNullOrWhiteSpace(preferred), fallback, preferred)
    End Function

    ''' <summary>
    ''' Fetches the requested ids in one _bulk_get. Never returns Nothing: an empty request gives an
    ''' empty result without a call.
    ''' </summary>
    Public Function BulkGet(Of T As CloudantObject)(engine As CloudantEngine, request As BulkGetDocument) As BulkDocumentResult(Of T)
        Dim result As BulkDocumentResult(Of T) = Nothing
        If request.Docs IsNot Nothing AndAlso request.Docs.Count > 0 Then
            result = JsonConvert.DeserializeObject(Of BulkDocumentResult(Of T))(engine.HttpPost("_bulk_get", JsonConvert.SerializeObject(request)))
        End If
        If result Is Nothing Then result = New BulkDocumentResult(Of T)
        If result.Results Is Nothing Then result.Results = New List(Of Result(Of T))
        Return result
    End Function

    ''' <summary>
    ''' The _bulk_docs body {"docs":[...]}. With omitNulls, members that are Nothing are left out,
    ''' as documents holding an attachment object or a nullable flag need.
    ''' </summary>
    Public Function MakeBulkJson(docs As List(Of Object), omitNulls As Boolean) As String
        Dim settings As New JsonSerializerSettings With {
            .NullValueHandling = If(omitNulls, NullValueHandling.Ignore, NullValueHandling.Include)
        }
        Return JsonConvert.SerializeObject(New With {Key .docs = docs}, settings)
    End Function

    ''' <summary>
    ''' Every stored document whose "type" is the given one. Nothing when the database cannot be
    ''' read. Times stay the text they were stored as, not turned into dates and back.
    ''' </summary>
    Public Function GetListOfCloudantObjects(Of T As CloudantObject)(engine As CloudantEngine, type As String) As List(Of T)
        Try
            Dim settings As New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None}
            Dim rows As JToken = JsonConvert.DeserializeObject(Of JObject)(engine.HttpGet("_all_docs?include_docs=true"), settings)("rows")
            Return rows.Select(Function(row) row("doc")).
                Where(Function(document) document IsNot Nothing AndAlso document.Type = JTokenType.Object AndAlso CStr(document("type")) = type).
                Select(Function(document) document.ToObject(Of T)()).ToList()
        Catch ex As Exception
            CloudantEngine.WriteLog($"Reading the {type} documents failed: {ex.Message}")
            Return Nothing
        End Try
    End Function

    Public Function GetCloudantPupil(engine As CloudantEngine, pupilId As String) As CloudantPupil
        Return GetCloudantDocument(Of CloudantPupil)(engine, pupilId)
    End Function

    Public Function GetCloudantStaff(engine As CloudantEngine, staffId As String) As CloudantStaff
        Return GetCloudantDocument(Of CloudantStaff)(engine, staffId)
    End Function

    ''' <summary>
    ''' Takes the document id itself, SIP_{staff id}.
    ''' </summary>
    Public Function GetCloudantSignedInStaff(engine As CloudantEngine, signedInStaffId As String) As CloudantSignedInStaff
        Return GetCloudantDocument(Of CloudantSignedInStaff)(engine, signedInStaffId)
    End Function

    ''' <summary>
    ''' Nothing when the document does not exist.
    ''' </summary>
    Private Function GetCloudantDocument(Of T As CloudantObject)(engine As CloudantEngine, id As String) As T
        Return JsonConvert.DeserializeObject(Of T)(engine.HttpGet(Uri.EscapeDataString(id)))
    End Function

    ''' <summary>
    ''' For a pupil held in the cache of stored pupils, queues a deletion with the stored document's
    ''' current revision; the cache entry goes once the deletion is posted. A cached pupil that is no
    ''' longer stored is only dropped from the cache.
    ''' </summary>
    Public Sub DeleteCloudantPupilIfNotNull(cloudantPupils As Dictionary(Of String, Pupil), engine As CloudantEngine, cloudantDocsForUpload As List(Of Object), pupilId As String)
        If Not cloudantPupils.ContainsKey(pupilId) Then Return
        Dim storedPupil = GetCloudantPupil(engine, pupilId)
        If storedPupil Is Nothing Then
            cloudantPupils.Remove(pupilId)
        Else
            cloudantDocsForUpload.Add(New CloudantDeletionObject(storedPupil.Id, storedPupil.Revision))
        End If
    End Sub

    ''' <summary>
    ''' The codes as a list, blank ones left out.
    ''' </summary>
    Public Function GetScanCodeListFromStringArray(scanCodes As String()) As List(Of String)
        Return scanCodes.Where(Function(code) Not String.IsNullOrWhiteSpace(code)).ToList()
    End Function

    ''' <summary>
    ''' Writes one document under its own id; it must carry its current _rev if it exists already.
    ''' </summary>
    Public Sub WriteCloudantObject(engine As CloudantEngine, document As CloudantObject)
        engine.HttpPut(Uri.EscapeDataString(document.Id), JsonConvert.SerializeObject(document))
    End Sub

End Module
