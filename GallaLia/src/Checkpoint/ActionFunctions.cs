/*
 * Wraps the server's checkpoint action endpoints in static calls. Each one builds a request with
 * Helpers.CreateWebRequest from an HTTP method and a relative path, writes a body when one is
 * needed, and deserializes the reply with Helpers.GetResult. No state is kept between calls, so
 * the NetworkInfo passed in decides where every request goes.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;

namespace GallaLia.Checkpoint
{
    public class ActionFunctions
    {
        public static Dictionary<string, string> DeleteAction(NetworkInfo networkInfo, Guid actionId)
        {
            // The Guid is written into the path in its default hyphenated form, so delete and get
            // address the same resource path for one action.
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", $"checkpoint/action/{actionId}", true);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static Dictionary<string, string> GetAction(NetworkInfo networkInfo, Guid actionId)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "GET", $"checkpoint/action/{actionId}", true);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static Dictionary<string, string> SaveAction(NetworkInfo networkInfo, SelvoNia.Checkpoint.Action action)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "POST", @"checkpoint/action", true);
            // The action is written as the request body before the reply is read on the same
            // request.
            Helpers.WriteToWebRequest(request, action);
            var result = Helpers.GetResult<Dictionary<string, string>>(request);
            return result;
        }

        public static Dictionary<int, string> GetActionTypes(NetworkInfo networkInfo)
        {
            // Action types come back keyed by integer, unlike the string-keyed replies of the
            // other calls here.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "checkpoint/actiontypes/lookup", true);
            var result = Helpers.GetResult<Dictionary<int, string>>(request);
            return result;
        }
    }
}
