/*
 * Lists, deletes and adds personnel prebooks. The list call puts a link id and a date range in the
 * path, delete uses the booking's Guid, and add posts the whole booking object.
 */
using SelvoNia;
using System;
using System.Collections.Generic;


namespace GallaLia.Personnel
{
    public class PersonnelBookingsFunctions
    {
        public static List<PersonnelBookings> GetPersonnelPrebooks(NetworkInfo networkInfo, string linkId, DateTime dateFrom, DateTime dateTo)
        {
            // Both dates use the 24-hour pattern yyyy-MM-dd HH:mm:ss, so 2 pm gives hour 14.
            // HtmlEncode only rewrites characters such as <, > and &, so the digits, hyphens,
            // colons and space pass through unchanged.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", @"Personnel/Prebook/" + linkId + "/" + global::System.Net.WebUtility.HtmlEncode(dateFrom.ToString("yyyy-MM-dd HH:mm:ss")) + "/" + global::System.Net.WebUtility.HtmlEncode(dateTo.ToString("yyyy-MM-dd HH:mm:ss")), true);
            return Helpers.GetResult<List<PersonnelBookings>>(request);
        }

        public static Dictionary<string, string> DeletePersonnelPrebook(NetworkInfo networkInfo, Guid id)
        {
            var request = Helpers.CreateWebRequest(networkInfo, "DELETE", $"Personnel/Prebook/{id}", true);
            return Helpers.GetResult<Dictionary<string, string>>(request);
        }

        public static Dictionary<string,string> AddPersonnelPrebook(NetworkInfo networkInfo, PersonnelBookings personnelBookings)
        {
            // Create, write and read are nested in one expression, which works because
            // WriteToWebRequest returns the request that GetResult then sends.
            return Helpers.GetResult<Dictionary<string, string>>(Helpers.WriteToWebRequest(Helpers.CreateWebRequest(networkInfo, "POST", @"Personnel/Prebook", true), personnelBookings));
        }

    }
}
