/*
 * Posts an email address as the request body and returns the person details the server sends back
 * as string pairs.
 */
using System.Collections.Generic;

namespace GallaLia.People
{
    public static class PersonFunctions
    {
        public static Dictionary<string, string> CollectPersonDetailsFromEmailAddress(NetworkInfo networkInfo, string emailAddress)
        {
            var webRequest = Helpers.CreateWebRequest(networkInfo, "POST", "Person/FromEmailAddress", true);

            // The address goes in the body rather than the path, and the request returned by
            // WriteToWebRequest is the one that is run.
            webRequest = Helpers.WriteToWebRequest(webRequest, emailAddress);

            return Helpers.RunWebRequest<Dictionary<string, string>>(webRequest);
        }
    }
}
