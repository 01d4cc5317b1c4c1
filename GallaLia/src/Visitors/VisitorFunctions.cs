using System.Collections.Generic;

namespace GallaLia.Visitors
{
    public static class VisitorFunctions
    {
        public static Dictionary<string, string> ValidateNhsCovidPass(NetworkInfo networkInfo, string covidPass)
        {
            var httpWbRequest = Helpers.CreateWebRequest(networkInfo, "POST", "Visitors/ValidateNhsCovidPass", true);
            Helpers.WriteToWebRequest(httpWbRequest, covidPass);
            return Helpers.RunWebRequest<Dictionary<string, string>>(httpWbRequest);
        }

        public static Dictionary<string, string> SendPrebookCovidApprovalNotification(NetworkInfo networkInfo, string id)
        {
	        return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "POST", $"Visitors/SendPrebookCovidApprovalNotification/{id}", true));
        }
    }
}
