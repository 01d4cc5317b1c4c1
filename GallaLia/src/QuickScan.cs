/*
 * Wraps the quick-scan endpoints, most of them as synchronous and async pairs that build the same
 * URL and differ only in using GetResult or GetResultAsync. Every call carries the NetworkInfo
 * credential headers and names the device by hardwareId in the path. 401 and 500 replies become
 * typed exceptions.
 */
using SelvoNia.QuickScan;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace GallaLia
{
	public sealed class QuickScan
	{
		/// <summary>
		/// The only call here with a body: roomInfo is sent as a JSON string literal in a PUT. The
		/// write is awaited first because the body must be complete before GetResultAsync asks for
		/// the response.
		/// </summary>
		public async static Task<Dictionary<string, string>> UpdateQuickscanRoom(NetworkInfo networkInfo, string hardwareId, string roomInfo)
		{
			var httpWebRequest = Helpers.CreateWebRequest(networkInfo, "PUT", "NorleTraQuickScan/" + hardwareId + "/Room", true);

			await Helpers.WriteToWebRequestAsync(httpWebRequest, roomInfo);

			return await Helpers.GetResultAsync<Dictionary<string, string>>(httpWebRequest);
		}

		/// <summary>
		/// Approval, removal and the flag change below are sent as GET requests that carry all
		/// their data in the path.
		/// </summary>
		public async static Task<Dictionary<string, string>> ApproveQuickScanAsync(NetworkInfo networkInfo, string hardwareId)
		{
			return await Helpers.GetResultAsync<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraQuickScan/ApproveQuickScan/" + hardwareId, true));
		}

		public static Dictionary<string, string> ApproveQuickScan(NetworkInfo networkInfo, string hardwareId)
		{
			return Helpers.GetResult<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraQuickScan/ApproveQuickScan/" + hardwareId, true));
		}

		public async static Task<QuickScanInfo> GetQuickScanAsync(NetworkInfo networkInfo, string hardwareId)
		{
			return await Helpers.GetResultAsync<QuickScanInfo>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraQuickScan/QuickScanInfo/" + hardwareId, true));
		}

		public static QuickScanInfo GetQuickScan(NetworkInfo networkInfo, string hardwareId)
		{
			return Helpers.GetResult<QuickScanInfo>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraQuickScan/QuickScanInfo/" + hardwareId, true));
		}

		/// <summary>
		/// Uses the same route as GetQuickScanAsync without a hardware ID and deserializes the
		/// reply as a list.
		/// </summary>
		public async static Task<IEnumerable<QuickScanInfo>> GetQuickScansAsync(NetworkInfo networkInfo)
		{
			return await Helpers.GetResultAsync<IEnumerable<QuickScanInfo>>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraQuickScan/QuickScanInfo", true));
		}

		public static IEnumerable<QuickScanInfo> GetQuickScans(NetworkInfo networkInfo)
		{
			return Helpers.GetResult<IEnumerable<QuickScanInfo>>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraQuickScan/QuickScanInfo", true));
		}

		public async static Task<Dictionary<string, string>> RemoveQuickScanAsync(NetworkInfo networkInfo, string hardwareId)
		{
			return await Helpers.GetResultAsync<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraQuickScan/RemoveQuickScan/" + hardwareId, true));
		}

		public static Dictionary<string, string> RemoveQuickScan(NetworkInfo networkInfo, string hardwareId)
		{
			return Helpers.GetResult<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraQuickScan/RemoveQuickScan/" + hardwareId, true));
		}

		/// <summary>
		/// The bool is rendered with ToString, so hardwareId "H7" and true give the path
		/// NorleTraQuickScan/SetQuestionsEnabled/H7/True.
		/// </summary>
		public async static Task<Dictionary<string, string>> SetQuestionsEnabledAsync(NetworkInfo networkInfo, string hardwareId, bool questionsEnabled)
		{
			return await Helpers.GetResultAsync<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraQuickScan/SetQuestionsEnabled/" + hardwareId + "/" + questionsEnabled.ToString(), true));
		}

		public static Dictionary<string, string> SetQuestionsEnabled(NetworkInfo networkInfo, string hardwareId, bool questionsEnabled)
		{
			return Helpers.GetResult<Dictionary<string, string>>(Helpers.CreateWebRequest(networkInfo, "GET", "NorleTraQuickScan/SetQuestionsEnabled/" + hardwareId + "/" + questionsEnabled.ToString(), true));
		}
	}
}
