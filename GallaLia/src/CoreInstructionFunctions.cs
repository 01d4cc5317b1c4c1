/*
 * Client calls for core instructions: one sends a CoreInstruction as a PUT body and reads back
 * string pairs, the other lists the instructions for a core id.
 */
using SelvoNia;
using System;
using System.Collections.Generic;

namespace GallaLia
{
    public static class CoreInstructionFunctions
    {
        public static Dictionary<string, string> AddCoreInstruction(NetworkInfo networkInfo, CoreInstruction coreInstruction)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "PUT", $"AddCoreInstruction", true);
            // The value WriteToWebRequest returns is discarded and the original request is run, so
            // the body has to land on that same request object.
            Helpers.WriteToWebRequest(request, coreInstruction);
            return Helpers.RunWebRequest<Dictionary<string, string>>(request);
        }

        public static IEnumerable<CoreInstruction> GetCoreInstructions(NetworkInfo networkInfo, Guid coreId)
        {
            return Helpers.RunWebRequest<IEnumerable<CoreInstruction>>(Helpers.CreateWebRequest(networkInfo, "GET", $"GetCoreInstructions/{coreId}", true));
        }
    }
}
