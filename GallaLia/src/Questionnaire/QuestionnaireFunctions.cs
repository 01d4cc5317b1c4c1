/*
 * Client calls for questionnaires: templates, questionnaires sent to people, registration
 * questionnaires, surveys, and member questionnaires assigned to companies. Every method builds a
 * request with Helpers.CreateWebRequest, writes an object body for the add calls, then reads the
 * reply with GetResult, or with GetResultAsync for the two outstanding checks. Add and delete
 * calls return the server's string pairs, and list calls return typed lists. From the company
 * member section on, the methods pass three arguments to CreateWebRequest, where the earlier ones
 * pass true as a fourth. GetQuestionnaireTemplates and GetQuestionnaires each have one overload
 * with an id segment and one without.
 */
using GallaLia;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

// ReSharper disable once CheckNamespace
namespace GallaLia.Questionnaire
{
    using SelvoNia.Questionnaire;

    public static class QuestionnaireFunctions
    {
        public static Dictionary<string, string> AddQuestionnaireTemplate(NetworkInfo networkInfo, QuestionnaireTemplate questionnaireTemplate)
        {
            // The template travels as the PUT body, so nothing about it appears in the path.
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", @"AddQuestionnaireTemplate", true);
            Helpers.WriteToWebRequest(request, questionnaireTemplate);

            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        public static List<QuestionnaireTemplate> GetQuestionnaireTemplates(NetworkInfo networkInfo, string id)
        {
            // The id is a string appended unchanged, whereas the parameterless overload further
            // down calls the same route with no segment.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", @"GetQuestionnaireTemplates/" + id, true);
            return Helpers.GetResult<List<QuestionnaireTemplate>>(request);
        }

        public static Dictionary<string, string> DeleteQuestionnaireTemplate(NetworkInfo networkInfo, Guid id)
        {
            // The Guid is interpolated in its hyphenated form, e.g.
            // 'DeleteQuestionnaireTemplate/<guid>'.
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", $"DeleteQuestionnaireTemplate/{id}", true);
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        public static async Task<bool> CheckForOutstandingQuestionnairesAgainstPersonnel(NetworkInfo networkInfo, string dbsId)
        {
            // The personnel id is a string placed straight into the path, and the reply is read as
            // true or false.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", @"CheckForOutstandingQuestionnairesAgainstPersonnel/" + dbsId, true);
            return await Helpers.GetResultAsync<bool>(request);
        }

        public static async Task<bool> CheckForOutstandingQuestionnaireAgainstCompany(NetworkInfo networkInfo, string companyId)
        {
            // This has the same shape as the personnel check but is keyed by a company id, and its
            // route spells Questionnaire in the singular.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", @"CheckForOutstandingQuestionnaireAgainstCompany/" + companyId, true);
            return await Helpers.GetResultAsync<bool>(request);
        }

        public static Dictionary<string, string> AddQuestionnaire(NetworkInfo networkInfo, Questionnaire questionnaire)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", @"AddQuestionnaire", true);
            // Add uses PUT with the questionnaire as the body, matching the template and
            // registration add calls.
            Helpers.WriteToWebRequest(request, questionnaire);

            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        public static List<Survey> GetAvailableSurveys(NetworkInfo networkInfo)
        {
            // The request carries no id and no body.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", @"GetAvailableSurveys", true);
            return Helpers.GetResult<List<Survey>>(request);
        }

        public static List<Questionnaire> GetQuestionnaires(NetworkInfo networkInfo, string id)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", @"GetQuestionnaires/" + id, true);
            return Helpers.GetResult<List<Questionnaire>>(request);
        }

        public static List<Questionnaire> GetUnauthorisedQuestionnaires(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", @"GetUnauthorisedQuestionnaires", true);
            return Helpers.GetResult<List<Questionnaire>>(request);
        }

        public static Dictionary<string, string> GetQuestionnaireFiles(NetworkInfo networkInfo, Guid id)
        {
            // Files come back as string pairs rather than as a typed list.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"GetQuestionnaireFiles/{id}", true);
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        public static Dictionary<string, string> DeleteQuestionnaire(NetworkInfo networkInfo, Guid id)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", $"DeleteQuestionnaire/{id}", true);
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        public static Dictionary<string, string> ResendQuestionnaire(NetworkInfo networkInfo, Guid id)
        {
            // Resend is issued as a GET with no body, so the questionnaire is identified only by
            // the Guid in the path.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"ResendQuestionnaire/{id}", true);
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        public static Dictionary<string, string> AddRegistrationQuestionnaire(NetworkInfo networkInfo, RegistrationQuestionnaire registrationQuestionnaire)
        {
            // The registration questionnaire is the PUT body, following the same add pattern as
            // templates and questionnaires.
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", @"AddRegistrationQuestionnaire", true);
            Helpers.WriteToWebRequest(request, registrationQuestionnaire);

            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        public static List<RegistrationQuestionnaire> GetRegistrationQuestionnaires(NetworkInfo networkInfo, string id)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", @"GetRegistrationQuestionnaires/" + id, true);
            return Helpers.GetResult<List<RegistrationQuestionnaire>>(request);
        }

        public static Dictionary<string, string> DeleteRegistrationQuestionnaire(NetworkInfo networkInfo, Guid id)
        {
            // The Guid is the only selector, placed as the final path segment.
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", $"DeleteRegistrationQuestionnaire/{id}", true);
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        /// <summary>
        /// Assign a member questionnaire to an Norletra Store Company.
        /// </summary>
        /// <param name="networkInfo">Norletra Network object for the client's environment</param>
        /// <param name="companyId">The Norletra Master Company identifier</param>
        /// <param name="templateId">The member questionnaire template id</param>
        /// <param name="sendToExistingMembers">Automatically add the template questionnaire to members</param>
        /// <returns>Dictionary</returns>
        public static Dictionary<string, string> AssignMemberQuestionnaireTemplateToCompany(NetworkInfo networkInfo, Guid companyId, Guid templateId, bool sendToExistingMembers)
        {
            // sendToExistingMembers formats as True or False in the last path segment, e.g.
            // '.../<companyId>/<templateId>/True', and the assignment is sent as a GET.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"AssignMemberQuestionnaireTemplateToCompany/{companyId}/{templateId}/{sendToExistingMembers}");
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        /// <summary>
        /// Removes a member questionnaire the Norletra Store Company.
        /// </summary>
        /// <param name="networkInfo">Norletra Network object for the client's environment</param>
        /// <param name="companyId">The Norletra Master Company identifier</param>
        /// <param name="templateId">The member questionnaire template id</param>
        /// <returns>Dictionary</returns>
        public static Dictionary<string, string> RemoveMemberQuestionnaireTemplateFromCompany(NetworkInfo networkInfo, Guid companyId, Guid templateId)
        {
            // Both Guids go in the path with the company first, the same order used when
            // assigning.
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", $"RemoveMemberQuestionnaireTemplateFromCompany/{companyId}/{templateId}");
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        /// <summary>
        /// Get a list of assigned member questionnaire templates for a company.
        /// </summary>
        /// <param name="networkInfo">Norletra Network object for the client's environment</param>
        /// <param name="companyId">The Norletra Master Company identifier</param>
        /// <returns>List of member questionnaire templates</returns>
        public static List<QuestionnaireTemplate> GetCompanyMemberQuestionnaireTemplates(NetworkInfo networkInfo, Guid companyId)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"GetCompanyMemberQuestionnaireTemplates/{companyId}");
            return Helpers.GetResult<List<QuestionnaireTemplate>>(request);
        }

        /// <summary>
        /// Get a list of unauthorised company member questionnaires.
        /// </summary>
        /// <param name="networkInfo">Norletra Network object for the client's environment</param>
        /// <param name="companyId">The Norletra Master Company identifier</param>
        /// <returns>List of member questionnaires</returns>
        public static List<Questionnaire> GetUnauthorisedCompanyMemberQuestionnaires(NetworkInfo networkInfo, Guid companyId)
        {
            // The unauthorised and completed lists share this path shape and differ only in the
            // route name.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"GetUnauthorisedCompanyMemberQuestionnaires/{companyId}");
            return Helpers.GetResult<List<Questionnaire>>(request);
        }

        /// <summary>
        /// Get a list of completed company member questionnaires.
        /// </summary>
        /// <param name="networkInfo">Norletra Network object for the client's environment</param>
        /// <param name="companyId">The Norletra Master Company identifier</param>
        /// <returns>List of member questionnaires</returns>
        public static List<Questionnaire> GetCompletedCompanyMemberQuestionnaires(NetworkInfo networkInfo, Guid companyId)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"GetCompletedCompanyMemberQuestionnaires/{companyId}");
            return Helpers.GetResult<List<Questionnaire>>(request);
        }

        /// <summary>
        /// Member questionnaires for a personnel record.
        /// </summary>
        /// <param name="networkInfo">Norletra Network object for the client's environment</param>
        /// <returns>List of member questionnaires</returns>
        public static List<SemiSlaveCompanyMemberQuestionnaire> GetMemberQuestionnaires(NetworkInfo networkInfo)
        {
            // The interpolated string holds no placeholders, so the path is the fixed text
            // GetMemberQuestionnaires, and no id is sent.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"GetMemberQuestionnaires");
            return Helpers.GetResult<List<SemiSlaveCompanyMemberQuestionnaire>>(request);
        }

        public static List<SemiSlaveQuestionnaireQuestions> GetQuestionnaireQuestions(NetworkInfo networkInfo)
        {
            // No id is sent here either, and the whole reply is read as one list.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"GetQuestionnaireQuestions");

            return Helpers.GetResult<List<SemiSlaveQuestionnaireQuestions>>(request);
        }

        public static List<QuestionnaireTemplate> GetQuestionnaireTemplates(NetworkInfo networkInfo)
        {
            // This is the same route as the overload taking an id, but with no trailing segment
            // and without the fourth CreateWebRequest argument.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", @"GetQuestionnaireTemplates");
            return Helpers.GetResult<List<QuestionnaireTemplate>>(request);
        }

        public static List<Questionnaire> GetQuestionnaires(NetworkInfo networkInfo)
        {
            // This is the counterpart of GetQuestionnaires(networkInfo, id) with no id segment and
            // three CreateWebRequest arguments.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", @"GetQuestionnaires");
            return Helpers.GetResult<List<Questionnaire>>(request);
        }
    }
}
