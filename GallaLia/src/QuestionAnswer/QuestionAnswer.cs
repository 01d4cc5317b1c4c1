/*
 * Sends a batch of question index changes to the server in one PUT, with the int-to-int dictionary
 * as the body, and returns the reply as string pairs.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using SelvoNia.QuestionAnswer;
using Newtonsoft.Json;

namespace GallaLia.QuestionAnswer
{
    public sealed class QuestionAnswer
    {
        public static async Task<Dictionary<string, string>> UpdateQuestionIndex(NetworkInfo networkInfo, Dictionary<int, int> questionsToUpdate)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", @"UpdateQuestionIndex", true);
            // Each dictionary entry pairs two ints. An empty dictionary is not checked for, so it
            // is still written and sent.
            Helpers.WriteToWebRequest(request, questionsToUpdate);

            return await Helpers.GetResultAsync<Dictionary<string, string>>(request);
        }
    }
}
