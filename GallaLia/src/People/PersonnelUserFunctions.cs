/*
 * Sets three per-personnel flags on the server (auto picture, auto code and record enabled), each
 * by an async PUT whose path carries the record id and the new value.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace GallaLia.People
{
    public static class PersonnelUserFunctions
    {
        public static async Task<Dictionary<string, string>> ToggleAutoPictureValue(NetworkInfo networkInfo, Guid dbsID, bool autoPictureStateValue)
        {
            // The target state is sent explicitly, so the server is given the value rather than
            // asked to flip it. bool.ToString gives True or False, e.g.
            // 'Personnel/AutoPicture/<guid>/True'.
            var httpWebRequest = Helpers.CreateWebRequest(networkInfo, "PUT", "Personnel/AutoPicture/" + dbsID.ToString() + "/" + autoPictureStateValue.ToString(), true);

            return await Helpers.GetResultAsync<Dictionary<string, string>>(httpWebRequest);
        }

        public static async Task<Dictionary<string, string>> ToggleAutoCodeValue(NetworkInfo networkInfo, Guid dbsID, bool autoCodeStateValue)
        {
            var httpWebRequest = Helpers.CreateWebRequest(networkInfo, "PUT", "Personnel/AutoCode/" + dbsID.ToString() + "/" + autoCodeStateValue.ToString(), true);

            return await Helpers.GetResultAsync<Dictionary<string, string>>(httpWebRequest);
        }

        public static async Task<Dictionary<string, string>> TogglePersonnelRecordEnabledValue(NetworkInfo networkInfo, Guid dbsID,
            bool enableStateValue)
        {
            // The verbatim @ prefix changes nothing here, because the literal holds no
            // backslashes.
            var httpWebRequest = Helpers.CreateWebRequest(networkInfo, "PUT",
                @"Personnel/Active/" + dbsID.ToString() + "/" + enableStateValue.ToString(), true);
    
            return await Helpers.GetResultAsync<Dictionary<string, string>>(httpWebRequest);
        }
    }
}
