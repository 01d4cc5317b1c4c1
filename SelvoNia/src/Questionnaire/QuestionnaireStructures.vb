' Questionnaire data types. Survey maps snake_case JSON names through Newtonsoft JsonProperty
' attributes, and the other classes are plain holders. QuestionnaireTemplate carries defaults such
' as expiry, time to complete, authorisation and site-access flags, and owner. Questionnaire holds
' the same settings for one issued instance, plus send, completion, authorisation, rejection and
' expiry state. The SemiSlave classes and RegistrationQuestionnaire pair an Id with a
' questionnaire, template or company id.
Imports Newtonsoft.Json

Namespace Questionnaire

    Public Class Survey
        <JsonProperty(PropertyName:="survey_id")> Public Id As String
        <JsonProperty(PropertyName:="survey_name")> Public Name As String
        <JsonProperty(PropertyName:="description")> Public Description As String
        ''' <summary>
        ''' Enabled is held as a String rather than a Boolean.
        ''' </summary>
        <JsonProperty(PropertyName:="enabled")> Public Enabled As String
        ''' <summary>
        ''' Nullable, so a missing or null created_date leaves Nothing instead of failing
        ''' deserialisation.
        ''' </summary>
        <JsonProperty(PropertyName:="created_date")> Public CreatedDate As Date?
    End Class

    Public Class Questionnaire

        Public Id As Guid?
        Public TemplateId As Guid?
        Public TemplateName As String
        Public SurveyId As String
        Public LinkId As Guid
        Public LinkType As String
        Public TimeToComplete As Integer
        Public RequiresAuthorisation As Boolean
        Public RequiredForSiteAccess As Boolean
        Public QuestionnaireOwner As Guid
        Public Authorised As Boolean
        Public AuthorisedBy As String
        Public AuthorisedDate As Date?
        Public CreationDate As Date?
        Public SurveySent As Boolean
        Public DateSent As Date?
        Public Completed As Boolean
        Public Results As String
        ''' <summary>
        ''' ExpiryDate is nullable, while Expires and ExpiryDays always hold a value.
        ''' </summary>
        Public Expires As Boolean
        Public ExpiryDays As Integer
        Public ExpiryDate As Date?
        Public Token As String
        Public Type As String
        Public Rejected As Boolean
        Public Comments As String

    End Class

    Public Class QuestionnaireTemplate
        Public Id As Guid?
        Public Name As String
        Public Description As String
        Public SurveyId As String
        Public DefaultExpiry As Integer
        Public TimeToComplete As Integer
        Public RequiresAuthorisation As Boolean
        Public RequiredForSiteAccess As Boolean
        Public DefaultQuestionnaireOwner As Guid
        Public Type As String
        Public EmailSubject As String
        Public EmailBody As String
    End Class

    Public Class SemiSlaveQuestionnaireQuestions
        Public Id As Guid
        ''' <summary>
        ''' QuestionnaireId is nullable, so a row can exist without a questionnaire.
        ''' </summary>
        Public QuestionnaireId As Guid?
        Public QuestionnaireName As String
    End Class

    Public Class SemiSlaveCompanyMemberQuestionnaire
        Public Id As Guid
        Public QuestionnaireTemplateId As Guid?
        Public CompanyId As Guid?
    End Class

    Public Class RegistrationQuestionnaire
        Public Id As Guid?
        Public TemplateId As Guid?
        Public TemplateName As String
        Public CompanyId As Guid
    End Class

End Namespace
