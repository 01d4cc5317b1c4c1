/*
 * Exposes the server's door access operations as synchronous static calls for doors, readers,
 * users, user associations, listeners, departments, access levels, visitor cards and Salto staging
 * sync. Read calls deserialize lists through Helpers.RunWebRequest<T>. Most changes send an object
 * body with WriteToWebRequest and read a string dictionary back with GetResult, though a few read
 * their dictionary through RunWebRequest<T> instead. Parameters travel as path segments formatted
 * into the URL: bools become True or False, and string or integer IDs are inserted as given.
 */
using GallaLia.Core;
using SelvoNia.DoorAccessControl;
using SelvoNia.Structures;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net;
using System.Net.Http;

namespace GallaLia.DoorAccess
{
    public static class DoorAccessFunctions
    {
        public static List<Door> GetDoors(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "DoorAccess/GetDoors", true);
            var result = Helpers.RunWebRequest<List<Door>>(request);
            return result;
        }

        public static List<Reader> GetDoorReaders(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "DoorAccess/GetDoorReaders", true);
            var result = Helpers.RunWebRequest<List<Reader>>(request);
            return result;
        }

        public static List<User> GetUsers(NetworkInfo networkInfo, bool activeUsersOnly)
        {
            // activeUsersOnly becomes the segment True or False, e.g. DoorAccess/GetUsers/False.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", string.Format("DoorAccess/GetUsers/{0}", activeUsersOnly), true);
            var result = Helpers.RunWebRequest<List<User>>(request);
            return result;
        }

        public static List<UserAssociation> GetDoorAccessUserAssociations(NetworkInfo networkInfo)
        {
            // string.Format has no placeholders here, so the path is the literal unchanged.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", string.Format("DoorAccess/GetDoorAccessUserAssociations"), true);
            var result = Helpers.RunWebRequest<List<UserAssociation>>(request);
            return result;
        }

        public static Dictionary<string, string> AddDoorAccessUserAssociation(NetworkInfo networkInfo, UserAssociation userAssociation)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", "DoorAccess/AddDoorAccessUserAssociation", true);
            // Add and update send the same UserAssociation body with PUT, and only the endpoint
            // path tells them apart.
            Helpers.WriteToWebRequest(request, userAssociation);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static Dictionary<string, string> UpdateDoorAccessUserAssociation(NetworkInfo networkInfo, UserAssociation userAssociation)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", "DoorAccess/UpdateDoorAccessUserAssociation", true);
            Helpers.WriteToWebRequest(request, userAssociation);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static Dictionary<string, string> DeleteDoorAccessUserAssociation(NetworkInfo networkInfo, string userAssociationID)
        {
            // Deletion needs only the association's ID in the path and writes no body.
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", string.Format("DoorAccess/DeleteDoorAccessUserAssociation/{0}", userAssociationID), true);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static List<DoorListener> GetDoorListeners(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "DoorAccess/GetDoorListeners", true);
            var result = Helpers.RunWebRequest<List<DoorListener>>(request);
            return result;
        }

        public static Dictionary<string, string> AddDoorListener(NetworkInfo networkInfo, DoorListener doorListener)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", "DoorAccess/AddDoorListener", true);
            Helpers.WriteToWebRequest(request, doorListener);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static Dictionary<string, string> DeleteDoorListener(NetworkInfo networkInfo, string doorListenerID)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", string.Format("DoorAccess/DeleteDoorListener/{0}", doorListenerID), true);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static List<SelvoNia.DoorAccessControl.Department> GetDepartments(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "DoorAccess/GetDepartments", true);
            var result = Helpers.RunWebRequest<List<SelvoNia.DoorAccessControl.Department>>(request);
            return result;
        }

        public static List<AccessLevel> GetAccessLevels(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "DoorAccess/GetAccessLevels", true);
            var result = Helpers.RunWebRequest<List<AccessLevel>>(request);
            return result;
        }

        /// <summary>
        /// Visitor accounts come back as the same User type that GetUsers returns.
        /// </summary>
        public static List<User> GetVisitorAccounts(NetworkInfo networkInfo)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "DoorAccess/GetVisitorAccounts", true);
            var result = Helpers.RunWebRequest<List<User>>(request);
            return result;
        }

        public static SaltoStagingTableSync GetSaltoStagingUserTableSync(NetworkInfo networkInfo, bool syncPupils, bool syncPersonnel)
        {
            // Both flags become path segments in parameter order, e.g. syncPupils true and
            // syncPersonnel false give DoorAccess/Salto/UserTableSync/True/False.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"DoorAccess/Salto/UserTableSync/{syncPupils}/{syncPersonnel}", true);
            var result = Helpers.RunWebRequest<SaltoStagingTableSync>(request);
            return result;
        }

        public static Dictionary<string, string> AssignVisitorCard(NetworkInfo networkInfo, UserAssociation userAssociation, DateTime expiryDateTime)
        {
            // The invariant culture keeps the yyyy-MM-dd HH:mm:ss.fff pattern from changing with
            // the machine's locale. HtmlEncode leaves digits, hyphens, colons, dots and the space
            // untouched, so the string enters the path exactly as formatted.
            var expiryDateTimeEncoded = WebUtility.HtmlEncode(expiryDateTime.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture));
            var request = Helpers.CreateWebRequest(networkInfo, "PUT",
                string.Format("DoorAccess/AssignVisitorCard/{0}", expiryDateTimeEncoded), true);
            // The association goes in the body while the expiry travels in the path, and the body
            // is written before the reply is read.
            Helpers.WriteToWebRequest(request, userAssociation);
            var result = Helpers.RunWebRequest<Dictionary<string, string>>(request);
            return result;
        }

        public static Dictionary<string, string> UnassignVisitorCard(NetworkInfo networkInfo, string doorAccessID, string userAssociationID)
        {
            // Unassigning is a PUT with both IDs in the path and no body written.
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", string.Format("DoorAccess/UnassignVisitorCard/{0}/{1}", doorAccessID, userAssociationID), true);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static Dictionary<string, string> CreateDoorAccessUsersFromPersonnelAndPupils(NetworkInfo networkInfo)
        {
            // A GET with no parameters, where the path alone names the operation; the string
            // dictionary reply is read through RunWebRequest<T>.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "DoorAccess/CreateDoorAccessUsersFromPersonnelAndPupils", true);
            var result = Helpers.RunWebRequest<Dictionary<string, string>>(request);
            return result;
        }

        public static Dictionary<string, string> DisableDoorAccessUsers(NetworkInfo networkInfo, List<User> doorUserstoDisable)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "POST", "DoorAccess/DisableDoorAccessUsers", true);
            // The whole list of users is written as one body, so a single POST covers all of them.
            Helpers.WriteToWebRequest(request, doorUserstoDisable);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static Dictionary<string, string> UpdateCard(NetworkInfo networkInfo, int userId, string tokenId, bool isCardLost)
        {            
            // userId, tokenId and isCardLost each become one path segment, e.g. userId 12, tokenId
            // AB12 and isCardLost true give DoorAccess/UpdateCard/12/AB12/True; nothing is written
            // as a body.
            var request = Helpers.CreateWebRequest(networkInfo, "PUT",
                $"DoorAccess/UpdateCard/{userId}/{tokenId}/{isCardLost}", true);
	    var result = Helpers.RunWebRequest<Dictionary<string, string>>(request);
            return result;
        }
}
}
