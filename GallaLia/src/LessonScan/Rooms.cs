/*
 * Reads and saves lesson-scan room records. The read builds an optional query string from
 * whichever filters are given, and the save writes the whole room list as a PUT body.
 */
using System;
using SelvoNia.LessonScan;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace GallaLia.LessonScan
{
    public class Rooms
    {
        public static async Task<List<Room>> GetLessonScanRooms(NetworkInfo networkInfo, Guid? roomId, bool? recordEnabled)
        {
            // The path always ends in '?', and each filter that is present appends 'key=value&'.
            // With no filters the request is just 'LessonScan/Rooms?'.
            var urlPath = "LessonScan/Rooms?";

            if (roomId.HasValue)
            {
                urlPath += $"RoomId={roomId}&";
            }

            if (recordEnabled.HasValue)
            {
                // recordEnabled is sent under the key RoomEnabled and formats as True or False.
                // For example, both filters give
                // 'LessonScan/Rooms?RoomId=<guid>&RoomEnabled=False&'.
                urlPath += $"RoomEnabled={recordEnabled}&";
            }

            return await Helpers.GetResultAsync<List<Room>>(Helpers.CreateWebRequest(networkInfo, "GET", urlPath, true));
        }

        public static async Task<Dictionary<string, string>> SaveLessonScanRooms(NetworkInfo networkInfo, List<Room> rooms)
        {
            var webRequest = Helpers.CreateWebRequest(networkInfo, "PUT", "LessonScan/Rooms", true);

            Helpers.WriteToWebRequest(webRequest, rooms);

            return await Helpers.GetResultAsync<Dictionary<string, string>>(webRequest);
        }
    }
}
