/*
 * Wraps three visitor endpoints. Each builds its request with the NetworkInfo credential headers
 * and reads the reply through GetResult, so 401 and 500 replies surface as typed exceptions. The
 * email address and the record type are placed into the URL path as they are, and no request sends
 * a body.
 */
using SelvoNia.Passport;
using SelvoNia.Structures;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace GallaLia
{
	public static class PassportFunctions
	{
		public static IEnumerable<PassportPupilAssociationDetails> GetPupilAssociationDetailsForVisitor(NetworkInfo networkInfo, string emailAddress)
		{
			return Helpers.GetResult<IEnumerable<PassportPupilAssociationDetails>>(Helpers.CreateWebRequest(networkInfo, "GET", $"Visitors/PupilAssociationDetails/{emailAddress}/", true));
		}

		public static async Task<IEnumerable<PassportInvitationStatus>> GetPupilContactsInvitationStatus(NetworkInfo networkInfo)
		{
			return await Helpers.GetResultAsync<IEnumerable<PassportInvitationStatus>>(Helpers.CreateWebRequest(networkInfo, "GET", $"Visitors/PupilContactsInvitationStatus/", true));
		}

		public static async Task<Dictionary<string, string>> SendPassportInvitationEmail(NetworkInfo networkInfo, RecordType recordType, string email)
		{
			return await Helpers.GetResultAsync<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "POST", $"Visitors/SendPassportInvitationEmail/{recordType}/{email}", true));
		}
	}
}
