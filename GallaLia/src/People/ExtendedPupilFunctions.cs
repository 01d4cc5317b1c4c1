/*
 * Wraps the server endpoints for a pupil's extended data: a sync trigger, plus get, add and delete
 * calls for dietary requirements, medical conditions and emergency contacts. Each call builds a
 * request through Helpers, writes an object as the body where one is needed, then reads the reply.
 * Reads return typed collections and writes return a string-to-string dictionary. The three data
 * kinds follow one pattern: GET by person id, PUT the whole object to add, and DELETE by item id
 * and person id.
 */
using System.Collections.Generic;
using SelvoNia.Structures;
using SelvoNia.Pupils;

namespace GallaLia.People
{
    public static class ExtendedPupilFunctions
    {
        public static Dictionary<string, string> SyncExtendedPupilData(NetworkInfo networkInfo)
        {
            // Unlike the other calls here, the sync POST keeps the request returned by
            // WriteToWebRequest and completes it with RunWebRequest rather than GetResult.
            var webRequest = Helpers.CreateWebRequest(networkInfo, "POST", "SyncExtendedPupilData", true);
            webRequest = Helpers.WriteToWebRequest(webRequest, "");
            return Helpers.RunWebRequest<Dictionary<string, string>>(webRequest);
        }

        public static IEnumerable<DietaryRequirements> GetDietaryRequirements(NetworkInfo networkInfo, string personId)
        {
            // The person id is appended as a single path segment, and the reply is read as a
            // sequence of DietaryRequirements.
            var webRequest = Helpers.CreateWebRequest(networkInfo, "GET", "GetDietaryRequirements/" + personId, true);
            return Helpers.GetResult<IEnumerable<DietaryRequirements>>(webRequest);
        }

        public static Dictionary<string, string> AddDietaryRequirement(NetworkInfo networkInfo, DietaryRequirements dietaryRequirement)
        {
            var webRequest = Helpers.CreateWebRequest(networkInfo, "PUT", "AddDietaryRequirement", true);
            // The return value of WriteToWebRequest is not kept here, and the result is read from
            // the original request object.
            Helpers.WriteToWebRequest(webRequest, dietaryRequirement);

            return Helpers.GetResult<Dictionary<string, string>>(webRequest);
        }

        public static Dictionary<string, string> DeleteDietaryRequirement(NetworkInfo networkInfo, string dietaryId, string personId)
        {
            // Delete needs both ids in the path, item id first and then person id, e.g.
            // 'DeleteDietaryRequirement/<dietaryId>/<personId>'.
            var webRequest = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeleteDietaryRequirement/" + dietaryId + "/" + personId, true);
            return Helpers.GetResult<Dictionary<string, string>>(webRequest);
        }

        public static IEnumerable<MedicalCondition> GetMedicalConditions(NetworkInfo networkInfo, string personId)
        {
            var webRequest = Helpers.CreateWebRequest(networkInfo, "GET", "GetMedicalConditions/" + personId, true);
            return Helpers.GetResult<IEnumerable<MedicalCondition>>(webRequest);
        }

        public static Dictionary<string, string> AddMedicalCondition(NetworkInfo networkInfo, MedicalCondition medicalCondition)
        {
            var webRequest = Helpers.CreateWebRequest(networkInfo, "PUT", "AddMedicalCondition", true);
            Helpers.WriteToWebRequest(webRequest, medicalCondition);

            return Helpers.GetResult<Dictionary<string, string>>(webRequest);
        }

        public static Dictionary<string, string> DeleteMedicalCondition(NetworkInfo networkInfo, string misId, string personId)
        {
            // The medical condition is addressed by misId, in the same item-then-person order as
            // the other deletes.
            var webRequest = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeleteMedicalCondition/" + misId + "/" + personId, true);
            return Helpers.GetResult<Dictionary<string, string>>(webRequest);
        }

        public static IEnumerable<EmergencyContact> GetEmergencyContacts(NetworkInfo networkInfo, string personId)
        {
            var webRequest = Helpers.CreateWebRequest(networkInfo, "GET", "GetEmergencyContacts/" + personId, true);
            return Helpers.GetResult<IEnumerable<EmergencyContact>>(webRequest);
        }

        public static Dictionary<string, string> AddEmergencyContact(NetworkInfo networkInfo, EmergencyContact emergencyContact)
        {
            var webRequest = Helpers.CreateWebRequest(networkInfo, "PUT", "AddEmergencyContact", true);
            Helpers.WriteToWebRequest(webRequest, emergencyContact);

            return Helpers.GetResult<Dictionary<string, string>>(webRequest);
        }

        public static Dictionary<string, string> DeleteEmergencyContact(NetworkInfo networkInfo, string contactId, string personId)
        {
            // Contacts use the same order: the contact id first, then the person id.
            var webRequest = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeleteEmergencyContact/" + contactId + "/" + personId, true);
            return Helpers.GetResult<Dictionary<string, string>>(webRequest);
        }
    }
}
