/*
 * Wraps a server's HTTP routes for staff records, visitor images and signatures, prebooked
 * visitors, events, groups, files, licences and pupil records as static calls. Most methods follow
 * the same path: Helpers.CreateWebRequest builds a request from the NetworkInfo, an HTTP verb and
 * a relative route, with IDs, dates and flags as path segments. When there is a payload,
 * Helpers.WriteToWebRequest or its async form writes it. RunWebRequest, RunWebRequestAsync or
 * GetResultAsync then produces a value of the type given as the type argument. ExpireScanCodes,
 * GetLicences, ImportLicences and AddPupilRecord instead build HttpWebRequest objects themselves.
 * No state is kept between calls; each call carries its own NetworkInfo.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using SelvoNia.Structures;

namespace GallaLia
{
    public sealed partial class ClientFunctions
    {
        /// <summary>
        /// string.Format joins both names into the route as
        /// "AddADMapping/{ADFieldName}/{DBSFieldName}", and no body is written, so the mapping
        /// travels only in the URL. For example, "mail" and "Email" give "AddADMapping/mail/Email".
        /// Neither name may contain '/', or it would add segments.
        /// </summary>
        public static Dictionary<string, string> AddADMapping(NetworkInfo networkInfo, string ADFieldName, string DBSFieldName)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", string.Format("{0}/{1}/{2}", "AddADMapping", ADFieldName, DBSFieldName), true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(client);
        }

        /// <summary>
        /// A bare GET with no parameters; the request is handed to RunWebRequest without any body
        /// being written.
        /// </summary>
        public static Dictionary<string, string> ListADMappings(NetworkInfo networkInfo)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "ListADMappings", true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(client);
        }

        public static Dictionary<string, string> AddDBSRecord(NetworkInfo networkInfo, DBSExtendedRecord ExtendedRecord)
        {
            // The record becomes the request body. RunWebRequest runs the value returned by
            // WriteToWebRequest, not the original request, so the write always happens before the
            // request is sent.
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddDBSRecord", true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, ExtendedRecord));
        }

        /// <summary>
        /// This batch variant uses PUT rather than POST, and the whole sequence is written as one
        /// body. The result of the awaited write goes to GetResultAsync&lt;bool&gt;, so the batch
        /// yields a single bool rather than per-record results.
        /// </summary>
        public static async Task<bool> AddDBSRecordsAsync(NetworkInfo networkInfo, IEnumerable<DBSExtendedRecord> records)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "PUT", "AddDBSRecords", true);
            
            var ret = await Helpers.WriteToWebRequestAsync(client, records);

            return await Helpers.GetResultAsync<bool>(ret);
        }

        /// <summary>
        /// This has the same shape and verb as AddDBSRecordsAsync and differs only in the route,
        /// whose server name itself ends in "Async".
        /// </summary>
        public static async Task<bool> AddDBSRecordsSentFromCentralAsync(NetworkInfo networkInfo, IEnumerable<DBSExtendedRecord> records)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "PUT", "AddDBSRecordsSentFromCentralAsync", true);

            var ret = await Helpers.WriteToWebRequestAsync(client, records);

            return await Helpers.GetResultAsync<bool>(ret);
        }

        public static async Task<bool> AddcsvImporter(NetworkInfo networkInfo, string importerDetails)
        {

            // importerDetails is used twice: it is appended unchanged after "importType=" in the
            // query string, and it is also written as the body. It must therefore already be text
            // that is valid inside a query string.
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "importer?importType=" + importerDetails, true);
            var ret = await Helpers.WriteToWebRequestAsync(client, importerDetails);

            return await Helpers.GetResultAsync<bool>(ret);
        }

        /// <summary>
        /// The whole event list goes in one POST body, and one dictionary comes back for the batch.
        /// </summary>
        public static Dictionary<string, string> FastAddDBSEvents(NetworkInfo networkInfo, List<DBSEvent> Events)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "FastAddDBSEvents", true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, Events));
        }

        /// <summary>
        /// This is the synchronous twin of AddPersonnelRecordsAsync. Both POST to the same
        /// "AddPersonnelRecords" route with the records as the body.
        /// </summary>
        public static Dictionary<string, string> AddPersonnelRecords(NetworkInfo networkInfo, List<DBSExtendedRecord> ExtendedRecords)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddPersonnelRecords", true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, ExtendedRecords));
        }


        public static async Task<Dictionary<string, string>> AddPersonnelRecordsAsync(NetworkInfo networkInfo, IEnumerable<DBSExtendedRecord> extendedRecords)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddPersonnelRecords", true);
            // The inner await finishes writing the body before RunWebRequestAsync starts. Unlike
            // AddDBSRecordsAsync, which uses GetResultAsync, this reads the reply as a dictionary.
            return await Helpers.RunWebRequestAsync<Dictionary<string, string>>(await Helpers.WriteToWebRequestAsync(client, extendedRecords));
        }

        public static Dictionary<string, string> DeleteDBSRecord(NetworkInfo networkInfo, string DBSID)
        {
            // The ID is the only route segment and no body is sent. It is appended as it stands,
            // so it must be a single valid path segment.
            var client = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeleteDBSRecord/" + DBSID, true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(client);
        }

        public static Image GetDBSImage(NetworkInfo networkInfo, string DBSID)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetDBSImage/" + DBSID, true);
            // The server's reply is read as a Base64 string. Convert.FromBase64String throws
            // FormatException on text that is not Base64, and ArgumentNullException if the reply
            // is null. An empty string decodes to zero bytes, which the next line turns into a
            // null result instead of an exception.
            byte[] bytes = Convert.FromBase64String(Helpers.RunWebRequest<string>(client));
            if (bytes.Length == 0) return null;
            // The stream is left open: GDI+ reads from it for as long as the image is in use.
            MemoryStream ms = new MemoryStream(bytes, 0, bytes.Length);
            // Passing true turns on embedded colour management. Image.FromStream throws
            // ArgumentException when the bytes are not a recognised image format. The caller owns
            // the returned Image and is the one to dispose it.
            return Image.FromStream(ms, true);
        }

        public static Dictionary<string, string> ReplaceDBSImage(NetworkInfo networkInfo, string DBSID, string Pic)
        {
            // Only the ID is in the route; the picture text travels in the body, unlike
            // AddVisitorSignature, which puts its data in the URL.
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "ReplaceDBSImage/" + DBSID, true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, Pic));
        }

        public static Dictionary<string, string> ReplaceDBSImageCore(NetworkInfo networkInfo, string DBSID, string Pic, bool TakePhoto)
        {
            // Concatenating the bool uses bool.ToString, so the route ends in "/True" or "/False".
            // For example, DBSID "42" with TakePhoto true gives "ReplaceDBSImageCore/42/True".
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "ReplaceDBSImageCore/" + DBSID + "/" + TakePhoto, true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, Pic));
        }

        public static Dictionary<string, string> CheckDBSEventStatus(NetworkInfo networkInfo, string DBSID)
        {
            // A GET keyed on the ID alone; the status comes back as key/value pairs.
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "CheckDBSEventStatus/" + DBSID, true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(client);
        }

        public static Dictionary<string, string> AddDBSEvent(NetworkInfo networkInfo, DBSEvent DBSEvent)
        {
            // Without the flag, the route is plain "AddDBSEvent". The overload below sends to a
            // route with one more segment.
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddDBSEvent", true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, DBSEvent));
        }

        public static Dictionary<string, string> AddDBSEvent(NetworkInfo networkInfo, DBSEvent DBSEvent, bool overrideAction)
        {
            // Interpolation renders the flag as "True" or "False", so requests go to
            // "AddDBSEvent/True" or "AddDBSEvent/False". This route differs from the one used by
            // the one-argument overload and by AddDBSEventAsync.
            var client = Helpers.CreateWebRequest(networkInfo, "POST", $"AddDBSEvent/{overrideAction}", true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, DBSEvent));
        }

        public static async Task<Dictionary<string, string>> AddDBSEventAsync(NetworkInfo networkInfo, DBSEvent DBSEvent)
        {
            // This is the async form of the one-argument overload: same route and body. The write
            // is awaited before RunWebRequestAsync runs the request.
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddDBSEvent", true);
            return await Helpers.RunWebRequestAsync<Dictionary<string, string>>(await Helpers.WriteToWebRequestAsync(client, DBSEvent));
        }

        public static Dictionary<string, string> AddVisitorSignature(NetworkInfo networkInfo, string VisitorID, string Signature)
        {
            // Both the ID and the signature go into the URL path and nothing is written to the
            // body. The signature must therefore be text that is valid as a single path segment.
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddVisitorSignature/" + VisitorID + "/" + Signature, true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(client);
        }

        public static Dictionary<string, string> DeleteVisitorSignature(NetworkInfo networkInfo, string VisitorID)
        {
            // A DELETE by visitor ID with no body; DeleteVisitorPhoto below has the same shape.
            var client = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeleteVisitorSignature/" + VisitorID, true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(client);
        }

        /// <summary>
        /// Invalidate the Quick pick consent
        /// </summary>
        /// <param name="networkInfo"></param>
        /// <param name="VisitorID"></param>
        /// <returns></returns>
        public static bool TurnOffVisitorQuickPickConsent(NetworkInfo networkInfo, Guid VisitorID)
        {
            // This is the only CreateWebRequest call in the file without the trailing true
            // argument that all the others pass. The route sits under "Visitors/", and the Guid is
            // written in its default 36-character hyphenated form.
            var client = Helpers.CreateWebRequest(networkInfo, "PUT", "Visitors/TurnOffVisitorQuickPickConsent/" + VisitorID);
            return Helpers.RunWebRequest<bool>(client);
        }
        
        public static Dictionary<string, string> DeleteVisitorPhoto(NetworkInfo networkInfo, string VisitorID)
        {
            // A DELETE by visitor ID with no body.
            var client = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeleteVisitorPhoto/" + VisitorID, true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(client);
        }

        public static Dictionary<string, string> GetVisitorSignature(NetworkInfo networkInfo, string VisitorId)
        {
            // Fetches one signature as key/value pairs; for several IDs, GetVisitorSignatures
            // sends them all in one request.
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetVisitorSignature/" + VisitorId, true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(client);
        }

        public static List<VisitorSignature> GetVisitorSignatures(NetworkInfo networkInfo, List<string> IDList)
        {
            // POST is used so the ID list can travel as the body. The reply is typed as a list of
            // VisitorSignature objects, not dictionaries.
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "GetVisitorSignatures", true);
            return Helpers.RunWebRequest<List<VisitorSignature>>(Helpers.WriteToWebRequest(client, IDList));
        }

        public static Dictionary<string, string> AddFaceData(NetworkInfo networkInfo, FaceData FaceData)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddFaceData", true);
            // The FaceData object is the body, and the reply is a dictionary.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, FaceData));
        }

        public static List<FaceData> GetAllFaceData(NetworkInfo networkInfo, DateTime startDate)
        {
            // Only the date is sent. The custom format gives a four-digit year, two-digit month
            // and two-digit day joined by literal hyphens, so the time of day is dropped. That
            // text holds only digits and hyphens, which HtmlEncode leaves unchanged.
            string safe_startDate = WebUtility.HtmlEncode(startDate.ToString("yyyy-MM-dd"));

            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetAllFaceData/" + safe_startDate, true);
            return Helpers.RunWebRequest<List<FaceData>>(client);
        }

        public static Dictionary<string, string> AddPrebookedAction(NetworkInfo networkInfo, VisitorActivity Activity)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddPrebookedAction", true);
            // The activity object is the body; the route carries no ID.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, Activity));
        }

        public static Dictionary<string, string> AddPrebookedVisitor(NetworkInfo networkInfo, BasicPreBookedDetails Prebook)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddPrebookedVisitor", true);
            // The prebook object is the body.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, Prebook));
        }

        public static Dictionary<string, string> DeletePrebookedVisitor(NetworkInfo networkInfo, string PreBookedID)
        {
            // A DELETE by prebook ID with no body.
            var client = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeletePrebookedVisitor/" + PreBookedID, true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(client);
        }

        public static Dictionary<string, string> AddEvent(NetworkInfo networkInfo, EventDetails PBEvent)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddEvent", true);
            // The event object is the body.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, PBEvent));
        }

        public static Dictionary<string, string> AddEventVisitors(NetworkInfo networkInfo, List<BasicPreBookedDetails> Prebooks)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddEventVisitors", true);
            // The whole list of prebooks is sent in one POST body, with one dictionary back for
            // the batch.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, Prebooks));
        }

        public static Dictionary<string, string> DeleteEvent(NetworkInfo networkInfo, string EventID)
        {
            // A DELETE by event ID with no body.
            var client = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeleteEvent/" + EventID, true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(client);
        }

        public static Dictionary<string, string> AddUnbookedAttendee(NetworkInfo networkInfo, ExtendedPrebookDetails EventDetails)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddUnbookedAttendee", true);
            // The attendee details are the body.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, EventDetails));
        }

        public static List<EventDetails> GetEventsByDate(NetworkInfo networkInfo, DateTime FromDate, DateTime ToDate, bool IncludeQuestions)
        {
            string safe_fromDate = WebUtility.HtmlEncode(FromDate.ToString("yyyy-MM-dd"));
            string safe_toDate = WebUtility.HtmlEncode(ToDate.ToString("yyyy-MM-dd"));

            // Three segments follow the route name: the from date, the to date, then the flag as
            // "True" or "False". For example, with IncludeQuestions false the route ends in
            // "/False". Both dates lose their time of day as in GetAllFaceData.
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetEventsByDate/" + safe_fromDate + "/" + safe_toDate + "/" + IncludeQuestions, true);
            return Helpers.RunWebRequest<List<EventDetails>>(client);
        }

        public static List<CustomQuestions> GetEventQuestions(NetworkInfo networkInfo, string EventID)
        {
            // A GET by event ID, with the questions read as a list.
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetEventQuestions/" + EventID, true);
            return Helpers.RunWebRequest<List<CustomQuestions>>(client);
        }

        public static ExtendedPrebookDetails GetEventAttendee(NetworkInfo networkInfo, string AttendeeID, bool IncludeActivity, bool IncludeAnswers)
        {
            // Segment order is fixed: ID, activity flag, answers flag. For example, "A1" with true
            // and false gives "GetEventAttendee/A1/True/False", so swapping the two bool arguments
            // asks for the other data.
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetEventAttendee/" + AttendeeID + "/" + IncludeActivity + "/" + IncludeAnswers, true);
            return Helpers.RunWebRequest<ExtendedPrebookDetails>(client);
        }

        public static Dictionary<string, string> AddGroupMember(NetworkInfo networkInfo, GroupMember Member)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddGroupMember", true);
            // A single member is the body; AddGroupMembers below sends a list to its own route.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, Member));
        }

        public static Dictionary<string, string> AddGroupMembers(NetworkInfo networkInfo, List<GroupMember> Members)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddGroupMembers", true);
            // The whole member list goes in one POST body.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, Members));
        }

        public static Dictionary<string, string> AddGroup(NetworkInfo networkInfo, GroupDetails Group)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddGroup", true);
            // The group object is the body.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, Group));
        }

        public static List<GroupMember> GetGroupMembers(NetworkInfo networkInfo, string GroupID)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetGroupMembers/" + GroupID, true);
            // A GET by group ID, with the members read as a list.
            return Helpers.RunWebRequest<List<GroupMember>>(client);
        }

        public static List<EventDetails> GetEventsByGroup(NetworkInfo networkInfo, string GroupID)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetEventsByGroup/" + GroupID, true);
            // A GET by group ID that returns a list of events.
            return Helpers.RunWebRequest<List<EventDetails>>(client);
        }

        public static List<EventDetails> GetEventsByMember(NetworkInfo networkInfo, string MemberID)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetEventsByMember/" + MemberID, true);
            // A GET by member ID that returns a list of events.
            return Helpers.RunWebRequest<List<EventDetails>>(client);
        }

        public static Dictionary<string, string> GetLastVisitorActivity(NetworkInfo networkInfo, string VisitorID)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetLastVisitorActivity/" + VisitorID, true);
            // A GET by visitor ID; the last activity comes back as key/value pairs.
            return Helpers.RunWebRequest<Dictionary<string, string>>(client);
        }

        public static ExtendedPrebookDetails GetPrebookDetailsById(NetworkInfo networkInfo, string id)
        {
            // This and GetPrebookQuestionsById both return ExtendedPrebookDetails and take the
            // same ID, but they call different routes.
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetPrebookDetailsById/" + id, true);
            return Helpers.RunWebRequest<ExtendedPrebookDetails>(client);
        }

        public static ExtendedPrebookDetails GetPrebookQuestionsById(NetworkInfo networkInfo, string id)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetPrebookQuestionsById/" + id, true);
            return Helpers.RunWebRequest<ExtendedPrebookDetails>(client);
        }


        public static List<ExtendedPrebookDetails> GetPrebookedVisitors(NetworkInfo networkInfo, DateTime FromDate, DateTime ToDate, bool IncludeNonEventAttendees, bool IncludeEventAttendees, bool IncludeActivity, bool IncludeAnswers)
        {
            string safe_fromDate = WebUtility.HtmlEncode(FromDate.ToString("yyyy-MM-dd"));
            string safe_toDate = WebUtility.HtmlEncode(ToDate.ToString("yyyy-MM-dd"));

            // Six segments follow the route name in a fixed order: from date, to date, then four
            // flags as "True" or "False". For example, flags true, false, true, false end the
            // route in "/True/False/True/False".
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetPrebookedVisitors/" + safe_fromDate + "/" + safe_toDate + "/" + IncludeNonEventAttendees + "/" + IncludeEventAttendees + "/" + IncludeActivity + "/" + IncludeAnswers, true);
            return Helpers.RunWebRequest<List<ExtendedPrebookDetails>>(client);
        }

        public static List<ExtendedPrebookDetails> GetPrebookedVisitorsImg(NetworkInfo networkInfo, DateTime FromDate, DateTime ToDate, bool IncludeNonEventAttendees, bool IncludeEventAttendees, bool IncludeActivity, bool IncludeAnswers)
        {
            string safe_fromDate = WebUtility.HtmlEncode(FromDate.ToString("yyyy-MM-dd"));
            string safe_toDate = WebUtility.HtmlEncode(ToDate.ToString("yyyy-MM-dd"));

            // This uses the same parameters, date handling and segment layout as
            // GetPrebookedVisitors; only the route name differs.
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetPrebookedVisitorsImg/" + safe_fromDate + "/" + safe_toDate + "/" + IncludeNonEventAttendees + "/" + IncludeEventAttendees + "/" + IncludeActivity + "/" + IncludeAnswers, true);
            return Helpers.RunWebRequest<List<ExtendedPrebookDetails>>(client);
        }

        public static bool IsTokenValid(NetworkInfo networkInfo, string Token)
        {
            // The token is appended to the path as it stands, and the reply is read directly as a
            // bool.
            var request = Helpers.CreateWebRequest(networkInfo, "GET", "IsTokenValid/" + Token, true);
            return Helpers.RunWebRequest<bool>(request);
        }

        public static int CountEventAttendeesPresent(NetworkInfo networkInfo, string EventID)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "CountEventAttendeesPresent/" + EventID, true);
            // The reply is read as an int rather than a dictionary.
            return Helpers.RunWebRequest<int>(client);
        }

        public static List<ExtendedPrebookDetails> GetAttendees(NetworkInfo networkInfo, string EventID, bool IncludeActivity, bool IncludeAnswers)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetAttendees/" + EventID + "/" + IncludeActivity + "/" + IncludeAnswers, true);
            // Segment order is event ID, activity flag, answers flag. For example, "E7" with false
            // and true gives "GetAttendees/E7/False/True".
            return Helpers.RunWebRequest<List<ExtendedPrebookDetails>>(client);
        }

        public static List<ExtendedPrebookDetails> GetEVentAttendeesByEventIDs(NetworkInfo networkInfo, List<string> EventIDs, bool IncludeActivity, bool IncludeAnswers)
        {
            // POST lets the event ID list travel as the body, while the two flags stay in the
            // route as "True" or "False".
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "GetEVentAttendeesByEventIDs/" + IncludeActivity + "/" + IncludeAnswers, true);
            return Helpers.RunWebRequest<List<ExtendedPrebookDetails>>(Helpers.WriteToWebRequest(client, EventIDs));
        }

        public static Dictionary<string, string> SignInPrebookedFirstTime(NetworkInfo networkInfo, ExtendedPrebookDetails Prebooked)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "SignInPrebookedFirstTime", true);
            // The full prebook details are the body.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, Prebooked));
        }

        public static Dictionary<string, string> AddFile(NetworkInfo networkInfo, SelvoNia.Structures.FileInfo FI)
        {
            var client = Helpers.CreateWebRequest(networkInfo, "POST", "AddFile", true);
            // The type is written as SelvoNia.Structures.FileInfo because System.IO, imported
            // above, also declares FileInfo; a bare name would be ambiguous.
            return Helpers.RunWebRequest<Dictionary<string, string>>(Helpers.WriteToWebRequest(client, FI));
        }

        public static Dictionary<string, string> DeleteFile(NetworkInfo networkInfo, string FileID)
        {
            // A DELETE by file ID with no body.
            var client = Helpers.CreateWebRequest(networkInfo, "DELETE", "DeleteFile/" + FileID, true);
            return Helpers.RunWebRequest<Dictionary<string, string>>(client);
        }

        public static List<SelvoNia.Structures.FileInfo> ListFiles(NetworkInfo networkInfo, string UsedBy, bool IncludeContect)
        {
            // Only the exact empty string is swapped for "empty". Without the swap, the route
            // would be "ListFiles//True" with an empty segment. A null UsedBy is not swapped and
            // concatenates as nothing.
            if (UsedBy == "") UsedBy = "empty";
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "ListFiles/" + UsedBy + "/" + IncludeContect, true);
            return Helpers.RunWebRequest<List<SelvoNia.Structures.FileInfo>>(client);
        }

        public static SelvoNia.Structures.FileInfo GetFile(NetworkInfo networkInfo, string FileID, bool IncludeContect)
        {
            // The bool adds "True" or "False" after the ID.
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetFile/" + FileID + "/" + IncludeContect, true);
            return Helpers.RunWebRequest<SelvoNia.Structures.FileInfo>(client);
        }

        public static SelvoNia.Structures.FileInfo GetFileByHash(NetworkInfo networkInfo, string FileHash, bool IncludeContect)
        {
            // The hash is appended as a path segment, so it must be text with no '/'.
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetFileByHash/" + FileHash + "/" + IncludeContect, true);
            return Helpers.RunWebRequest<SelvoNia.Structures.FileInfo>(client);
        }

        /// <summary>
        /// Returns true if there are any people signed in for this event
        /// </summary>
        /// <param name="networkInfo"></param>
        /// <param name="EventID"></param>
        /// <returns></returns>
        public static bool WasEventAttended(NetworkInfo networkInfo, string EventID)
        {
            // The reply is read directly as a bool.
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "WasEventAttended/" + EventID, true);
            return Helpers.RunWebRequest<bool>(client);
        }

        public static ActivityStatus GetActivityStatus(NetworkInfo networkInfo, DateTime startDate, DateTime finishDate)
        {
            // Both dates keep only year, month and day, as in GetAllFaceData, and form two
            // consecutive route segments.
            string safe_startDate = WebUtility.HtmlEncode(startDate.ToString("yyyy-MM-dd"));
            string safe_finishDate = WebUtility.HtmlEncode(finishDate.ToString("yyyy-MM-dd"));

            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetActivityStatus/" + safe_startDate + "/" + safe_finishDate, true);
            return Helpers.RunWebRequest<ActivityStatus>(client);
        }

        /// <summary>
        /// Returns true if the badge is still in use, i.e an Event has been created with it.
        /// </summary>
        /// <param name="networkInfo"></param>
        /// <param name="FileID"></param>
        /// <returns>true/false</returns>
        public static bool isBadgeInUse(NetworkInfo networkInfo, string FileID)
        {
            // The file ID is the only route segment, and the reply is read directly as a bool.
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "isBadgeInUse/" + FileID, true);
            return Helpers.RunWebRequest<bool>(client);
        }

        /// <summary>
        /// Asks the server to expire scan codes.
        /// </summary>
        /// <returns></returns>
        /// <param name="networkInfo"></param>
        public static Dictionary<string, string> ExpireScanCodes(NetworkInfo networkInfo)
        {
            // This builds the HttpWebRequest directly instead of calling CreateWebRequest. The
            // four credential headers and the proxy are all set here from the NetworkInfo.
            var request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "ExpireScanCodes");
            // ContentType, Method, headers and Proxy all have to be set before GetRequestStream,
            // because HttpWebRequest rejects header changes once the request stream has been
            // obtained.
            request.ContentType = "application/json";
            request.Method = "POST";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var writer = new StreamWriter(request.GetRequestStream()))
            {
                // Nothing is written, so the POST body is empty. Closing the writer closes the
                // request stream before GetResponse. The outer using later disposes the already
                // closed writer, which has no further effect.
                writer.Close();
                // GetResponse throws WebException on error status codes, so a server failure
                // surfaces as an exception here rather than as a dictionary.
                using (var reader = new StreamReader(request.GetResponse().GetResponseStream()))
                {
                    return Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, string>>(reader.ReadToEnd());
                }
            }
        }

        public static List<Lic> GetLicences(NetworkInfo networkInfo)
        {
            // This uses the same hand-built request and headers as ExpireScanCodes, but the reply
            // is parsed as a list of Lic.
            var request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "GetLicences");
            request.ContentType = "application/json";
            request.Method = "POST";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = Helpers.ConfigureProxy(networkInfo);

            // The writer exists only to open the request stream; no body content is written to it.
            using (new StreamWriter(request.GetRequestStream()))
            {
                using (var reader = new StreamReader(request.GetResponse().GetResponseStream()))
                {
                    return Newtonsoft.Json.JsonConvert.DeserializeObject<List<Lic>>(reader.ReadToEnd());
                }
            }
        }

        /// <summary>
        /// Sends the licence keys to the server for import and returns the server's reply text.
        /// </summary>
        public static string ImportLicences(NetworkInfo networkInfo, string LicString)
        {
            // This uses the same header and proxy setup as ExpireScanCodes, but a body is sent.
            HttpWebRequest request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "ImportLicences");
            request.ContentType = "application/json";
            request.Method = "POST";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var writer = new StreamWriter(request.GetRequestStream()))
            {
                // Serializing a string yields a JSON string literal, so the body is the text
                // wrapped in double quotes, with any inner quote escaped as \".
                string json = Newtonsoft.Json.JsonConvert.SerializeObject(LicString);
                writer.Write(json);
                writer.Flush();
                // Flushing and closing before GetResponse makes sure the whole body has been sent
                // when the reply is requested.
                writer.Close();

                using (var reader = new StreamReader(request.GetResponse().GetResponseStream()))
                {
                    // The reply is returned as raw text without JSON parsing, so a JSON-encoded
                    // reply keeps its quotes and escapes.
                    return reader.ReadToEnd();
                }
            }
        }

        public static Dictionary<string, string> AddPupilRecord(NetworkInfo networkInfo, PupilRecord pupil)
        {
            // This is hand-built like ImportLicences. Here the body is the PupilRecord serialized
            // as a JSON object, and the reply is parsed into a dictionary.
            var request = (HttpWebRequest)WebRequest.Create(networkInfo.baseUrl + "AddPupilRecord");
            request.ContentType = "application/json";
            request.Method = "POST";
            request.Headers.Add("Username", networkInfo.userName);
            request.Headers.Add("Password", networkInfo.userPassword);
            request.Headers.Add("PartnerId", networkInfo.partnerId);
            request.Headers.Add("SecurityToken", networkInfo.securityToken);
            request.Proxy = Helpers.ConfigureProxy(networkInfo);

            using (var writer = new StreamWriter(request.GetRequestStream()))
            {
                string json = Newtonsoft.Json.JsonConvert.SerializeObject(pupil);
                writer.Write(json);
                writer.Flush();
                writer.Close();

                using (var reader = new StreamReader(request.GetResponse().GetResponseStream()))
                {
                    return Newtonsoft.Json.JsonConvert.DeserializeObject<Dictionary<string, string>>(reader.ReadToEnd());
                }
            }
        }

        public static PupilRecord GetPupil(NetworkInfo networkInfo, string PupilID)
        {
            // This read goes through the shared helpers, unlike AddPupilRecord. PupilID is the
            // only route segment, and the reply is typed as PupilRecord.
            var client = Helpers.CreateWebRequest(networkInfo, "GET", "GetPupil/" + PupilID, true);
            return Helpers.RunWebRequest<PupilRecord>(client);
        }
    }
}
