''' <summary>
''' Carries a report call's outcome: success flag, message, date range, count, report body and file
''' format.
''' </summary>
Public Class NorletraCloudReportResponse
    Public Success As Boolean
    Public Message As String
    Public DateRange As String
    Public Count As Integer
    Public Report As Object 'Keeps it as general
    Public FileFormat As String
End Class
