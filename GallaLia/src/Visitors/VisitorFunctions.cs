/*
 * Sends two visitor POST requests and parses each reply as a string map. Both use RunWebRequest,
 * so failures stay as raw WebException.
 */
using System.Collections.Generic;

namespace GallaLia.Visitors
{
    public static class VisitorFunctions
    {
        public static Dictionary<string, string> ValidateNhsCovidPass(NetworkInfo networkInfo, string covidPass)
        {
            // covidPass goes out as a JSON string literal and must be written before the response
            // is read. The other call sends no body and keeps ContentLength at 0.
            var httpWebRequest = Helpers.CreateWebRequest(networkInfo, "POST", "Visitors/ValidateNhsCovidPass", true);
            Helpers.WriteToWebRequest(httpWebRequest, covidPass);
            return Helpers.RunWebRequest<Dictionary<string, string>>(httpWebRequest);
        }

        public static Dictionary<string, string> SendPrebookCovidApprovalNotification(NetworkInfo networkInfo, string id)
        {
	        return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "POST", $"Visitors/SendPrebookCovidApprovalNotification/{id}", true));
        }
    }
}
