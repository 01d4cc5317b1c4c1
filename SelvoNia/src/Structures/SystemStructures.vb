Namespace Structures

    ''' <summary>
    ''' A licence row, selected by Description.
    ''' </summary>
    Public Class Lic
        Public Description As String
        Public ExpiryDate As Date
    End Class

    Public Class LogEntry
        Public LogType As String
        Public LogMessage As String
    End Class

    ''' <summary>
    ''' Body of SetSetting; the field names are the JSON names the server reads.
    ''' </summary>
    Public Class SetSetting
        Public settingName As String
        Public settingValue As String
    End Class

    ''' <summary>
    ''' Body of PerformADAuth.
    ''' </summary>
    Public Class ADData
        Public ADUsername As String
        Public ADPassword As String
    End Class

    ''' <summary>
    ''' Body of PerformADSSOAuth: the signed-in user's SID and name, and the SID of its group.
    ''' </summary>
    Public Class ADSSOData
        Public ADGroupSID As String
        Public ADSID As String
        Public ADUsername As String
    End Class

    ''' <summary>
    ''' Sent whole as the body of CheckAuthentication.
    ''' </summary>
    Public Class CRNetworkInfo
        Public baseUrl As String
    End Class

    Public Class ActivityStatus
        Public Status As String
    End Class

    Public Class SiteInfo
        Public SiteID As String
        Public Name As String
    End Class

    Public Class UserSettings
        Public UserID As Guid
        Public SettingName As String
        Public SettingValue As String
    End Class

    ''' <summary>
    ''' A stored file. Content is only filled when asked for.
    ''' </summary>
    Public Class FileInfo
        Public FileID As String
        Public Filename As String
        Public UsedBy As String
        Public FileHash As String
        Public Content As String
    End Class

    ''' <summary>
    ''' A bitmap (Base64) to be written by the server to FilePath.
    ''' </summary>
    Public Class BitmapExport
        Public Bitmap As String
        Public FilePath As String
    End Class

    Public Class GetXMLDataObject
        Public Query As String
    End Class

    Public Class GetXMLJoinObject
        Public Query As String
    End Class

    Public Class MailRequest
        Public ToAddress As String
        Public Subject As String
        Public Body As String
    End Class

    Public Class DashboardLayout
        Public ID As String
        Public UserID As String
        Public Layout As String
    End Class

    Public Class Widget
        Public ID As String
        Public Name As String
    End Class

    Public Class SystemRule
        Public ID As String
        Public Name As String
        Public Rule As String
    End Class

    ''' <summary>
    ''' A recorded error. Image is only filled when asked for; Actioned is False until dealt with.
    ''' </summary>
    Public Class SystemError
        Public ID As String
        Public ErrorCode As Integer
        Public Message As String
        Public Image As String
        Public Actioned As Boolean
    End Class

    Public Class Incident
        Public ID As String
        Public PersonID As String
        Public IncidentType As String
        Public IncidentDate As Date
        Public Details As String
    End Class

    Public Class HUDMessage
        Public ID As String
        Public Message As String
        Public MessageDate As Date
    End Class

    Public Class InViewMessage
        Public ID As String
        Public Message As String
        Public StartDate As Date
        Public EndDate As Date
    End Class

    Public Class Notification
        Public ID As String
        Public Name As String
        Public Message As String
    End Class

    Public Class NotificationHistory
        Public NotificationID As String
        Public SentDate As Date
        Public Details As String
    End Class

    Public Class NorleTraReport
        Public ID As String
        Public Name As String
        Public Report As String
    End Class

    Public Class ScheduledReport
        Public ID As Integer
        Public ReportID As String
        Public Schedule As String
    End Class

    Public Class ReportHistory
        Public ReportID As String
        Public ScheduledID As Integer
        Public RunDate As Date
    End Class

    Public Class UploadReportToCloudObject
        Public ReportName As String
        Public ReportData As String
    End Class

    Public Class Language
        Public ID As String
        Public Name As String
        Public Enabled As Boolean
    End Class

    Public Class TranslatedPhrase
        Public LangID As String
        Public Phrase As String
        Public Translation As String
    End Class

    ''' <summary>
    ''' Asks for the translation of a property type into the language IsoCode.
    ''' </summary>
    Public Class Translation
        Public IsoCode As String
        Public PropertyType As String
    End Class

    Public Class Guide
        Public ID As String
        Public Name As String
    End Class

    Public Class Trust
        Public ID As String
        Public Name As String
    End Class

End Namespace
