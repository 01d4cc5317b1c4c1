using System.Collections.Generic;
using SelvoNia;
using System.IO;
using DirectoryServices = System.DirectoryServices.AccountManagement;

namespace GallaLia
{
    /// <summary>
    /// Stateless wrapper over the directory and the API; every call builds and sends its own
    /// request.
    /// </summary>
    public sealed class ActiveDirectory
    {
        /// <summary>
        /// Sends the current user's SID and username, together with the SID of the given AD group, to the API for single sign-on
        /// </summary>
        /// <param name="baseUrl">The base URL of the API.</param>
        /// <param name="ADgroupName">The name of the group in AD that the API will be using.</param>
        /// <returns>
        /// The response returned by the API.
        /// </returns>
        public static string PerformADSSOAuth(string baseUrl, string ADgroupName)
        {
            using (DirectoryServices.PrincipalContext context = new DirectoryServices.PrincipalContext(DirectoryServices.ContextType.Domain))
            {
                // FindByIdentity returns null when no group matches, so group.Sid would then throw
                // a NullReferenceException before any request is sent.
                DirectoryServices.GroupPrincipal group = DirectoryServices.GroupPrincipal.FindByIdentity(context, ADgroupName);
                // This is the identity the process runs under, not one passed in, so SSO always
                // signs in as the current Windows account.
                var user = DirectoryServices.UserPrincipal.Current;

                var ADSSOData = new SelvoNia.Structures.ADSSOData
                {
                    ADGroupSID = group.Sid.ToString(),
                    ADSID = user.Sid.ToString(),
                    ADUsername = user.SamAccountName
                };

                // No stored credentials exist yet at sign-in, so the unauthenticated request
                // builder is used.
                var request = Helpers.CreateWebRequestNoAuth(baseUrl, "POST", "/PerformADSSOAuth", true);
                request = Helpers.WriteToWebRequest(request, ADSSOData);
                return Helpers.RunWebRequest<string>(request);
            }
        }

        /// <summary>
        /// The function takes in a username and password and sends them to the API for Active Directory authentication
        /// </summary>
        /// <param name="baseUrl">The base URL of the API.</param>
        /// <param name="username">The username of the user you want to authenticate.</param>
        /// <param name="password">The password to use for authentication.</param>
        /// <returns>
        /// The response returned by the API.
        /// </returns>
        public static string PerformADAuth(string baseUrl, string username, string password)
        {
            var adData = new SelvoNia.Structures.ADData()
            {
                ADUsername = username,
                ADPassword = password
            };
            // The password travels in the request body, so the base URL decides how it is
            // protected in transit.
            var request = Helpers.CreateWebRequestNoAuth(baseUrl, "POST", "/PerformADAuth", true);
            request = Helpers.WriteToWebRequest(request, adData);
            return Helpers.RunWebRequest<string>(request);
        }
        /// <summary>
        /// This function takes a distinguished name as a filter and returns a list of ADUserResponse objects
        /// </summary>
        /// <param name="networkInfo">The network information of the server you want to connect to.</param>
        /// <param name="distinguishedNameFilter">This is the filter for the AD users. It is a string that can be used to filter the users returned.</param>
        /// <returns>
        /// A list of ADUserResponse objects
        /// </returns>
        public static List<ADUserResponse> GetADUsers(NetworkInfo networkInfo, string distinguishedNameFilter)
        {
            // The filter is URL encoded, so characters such as '&', '=' or '#' in a distinguished
            // name stay inside the one query value the API receives.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "/GetADUsers?distinguishedNameFilterString=" + global::System.Net.WebUtility.UrlEncode(distinguishedNameFilter), true);
            return Helpers.RunWebRequest<List<ADUserResponse>>(request);
        }
    }
}
