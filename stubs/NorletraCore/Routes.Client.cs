// Stand-in for the NorletraCore API: the routes of GallaLia's ClientFunctions.cs, People/, Visitors/,
// PassportFunctions.cs and Health/ (Client group), one handler each, sharing the store.
// Work the datastore would hand elsewhere gets the plainest answer from the request and the store:
// emails are recorded in Emails ({ToAddress, Subject, Body, Kind, Sent}), a backup writes the store as
// JSON below the working directory (recorded in Backups), fingerprints match by equal data, and NHS
// COVID passes are looked up in the seed's NhsCovidPasses.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class ClientRoutes
	{
		static readonly Dictionary<string, string> Ok = new Dictionary<string, string> { ["response"] = "OK" };
		static readonly Random Codes = new Random();

		public static readonly List<Route> All = new List<Route>
		{
			// The store and the token's user (a directory sign-in's token is that directory user's)
			new Route("GET", "status", 0, c => new Dictionary<string, object> { ["Status"] = "Running", ["LastUpdate"] = c.Store.Updates.Values.Max() }, Auth.None),
			new Route("GET", "GetCurrentDatabaseName", 0, c => Program.DatabaseName),
			new Route("GET", "GetUserNameFromToken", 0, c => Program.TokenUser(c.Token)),
			new Route("GET", "GetUser", 0, c => c.Store.Get("Users", "UserName", Program.TokenUser(c.Token)).Data),
			// CheckAuthentication with {baseUrl}: true when it is this datastore's URL
			new Route("POST", "CheckAuthentication", 0, c => string.Equals(((string)c.Json["baseUrl"])?.TrimEnd('/'), Program.BaseUrl.TrimEnd('/'), StringComparison.OrdinalIgnoreCase), Auth.None),
			// The organisational units that hold directory users (each user's DN from its first OU)
			new Route("GET", "GetOrganisationalUnits", 0, c => c.Store.All("ADUsers").Select(u => (string)u["DistinguishedName"])
				.Where(dn => dn.IndexOf("OU=", StringComparison.OrdinalIgnoreCase) >= 0).Select(dn => dn.Substring(dn.IndexOf("OU=", StringComparison.OrdinalIgnoreCase))).Distinct()),
			// A toggle setting is on when its value is 1 or True
			new Route("GET", "GetToggleSettingAsync", 1, c => new Dictionary<string, string>
			{
				["SettingValue"] = (c.Store.Settings.TryGetValue(c.Arg(0), out var value) && (value == "1" || value.Equals("True", StringComparison.OrdinalIgnoreCase))).ToString(),
			}),

			// Users (by DBSID, or UserName for the token's user and password resets); a reset's code is the key
			// SendPasswordReset was given, kept in PasswordResets until ResetPassword uses it
			new Route("POST", "DeleteUser", 1, c => PeopleRoutes.Remove(c, "Users", "DBSID")),
			new Route("POST", "setUserDetails", 0, c =>
			{
				var user = c.Store.Get("Users", "DBSID", (string)c.Json["DBSID"]);
				user.Data.Merge(c.Json);
				PeopleRoutes.Touch(c, user, "Users");
				return Ok;
			}),
			new Route("POST", "UpdateReleaseNotes", 2, c => ManagementRoutes.Mark(c.Store, "Users", "DBSID", c.Arg(0), "ReleaseNotesUrl", c.Arg(1))),
			new Route("POST", "SetUserPassword", 2, SetUserPassword),
			new Route("POST", "SendPasswordReset", 2, SendPasswordReset),
			new Route("GET", "CheckPasswordReset", 2, c => PasswordReset(c, c.Arg(1)) != null),
			new Route("POST", "ResetPassword", 3, ResetPassword),

			// Emails, backups ({folder as Base64}/{sendEmail}; the store as JSON in that folder below the
			// working directory, or in Backups/) and syncs asked for (recorded in Syncs)
			new Route("POST", "SendEmailRequest", 0, c => Email(c.Store, (string)c.Json["ToAddress"], (string)c.Json["Subject"], (string)c.Json["Body"], "Email")),
			new Route("GET", "BackupDatabase", 2, c => Backup(c.Store, Encoding.UTF8.GetString(Convert.FromBase64String(c.Arg(0))), c.Bool(1))),
			new Route("GET", "BackupDatabase", 0, c => Backup(c.Store, "Backups", false)),
			new Route("GET", "IsDatabaseBackupRunning", 0, c => c.Store.All("Backups").Any(b => Store.DateOf(b, "Completed") == null), Auth.None),
			new Route("GET", "StartSync", 0, c => { Sync(c, "Cores"); return true; }),
			new Route("POST", "SyncExtendedPupilData", 0, c => Sync(c, "ExtendedPupilData")),
			// A staff event passed between master and slave cores is stored as AddDBSEvent stores it
			new Route("POST", "MasterEventFromSlave", 0, c => { Routes.AddDBSEvent(c); return true; }),
			new Route("POST", "SlaveEventFromMaster", 0, c => { Routes.AddDBSEvent(c); return true; }),

			// Cores check out while registered and unlocked; evacuations (Evacs) and engineers' access codes are made here
			new Route("GET", "CheckCore", 1, c => c.Store.Find("RegisteredCores", "ID", c.Arg(0)) is Row core && !Store.Flag(core.Data, "Locked")),
			new Route("GET", "CreateEvacID", 0, c => Made(c.Store, "Evacs", "EvacID", Guid.NewGuid().ToString())),
			new Route("GET", "GetEvacReports", 0, c => c.Store.All("Evacs").Select(e => (string)e["EvacID"])),
			new Route("GET", "GetNewEngineersAccessCode", 0, c => Made(c.Store, "EngineerAccessCodes", "Code", Codes.Next(100000, 1000000).ToString())),
			// CreateNewClub/{name}: a club of that name; answers its ID
			new Route("GET", "CreateNewClub", 1, c => SiteRoutes.Upsert(c.Store, "Clubs", "ID", new JObject { ["Name"] = c.Arg(0) })),

			// Visitors: by name, by activity time ({from}/{to}/{events}/{answers}/{newestFirst}/{site}: the visitor
			// shape holds no site), photos, signing back in (answers the id), comments on a prebook
			new Route("GET", "VisitorsNamed", 1, c => c.Store.All("Visitors").Select(v => v["BasicDetails"])
				.Where(d => ((string)d["VisitorName"] ?? "").IndexOf(c.Arg(0), StringComparison.OrdinalIgnoreCase) >= 0)),
			new Route("GET", "getVisitorDetailsByDate", 6, c => VisitorsByDate(c, false)),
			new Route("GET", "getVisitorDetailsByDateImg", 6, c => VisitorsByDate(c, true)),
			new Route("POST", "addVisitorPhoto", 0, c =>
			{
				c.Store.Get("Visitors", "BasicDetails.VisitorID", (string)c.Json["VisitorID"]);
				return ManagementRoutes.Save(c.Store, "VisitorPhotos", "VisitorID", new JObject { ["VisitorID"] = c.Json["VisitorID"], ["ImageData"] = c.Json["Image"] }, null);
			}),
			new Route("POST", "GetVisitorPhotos", 0, c => ((JArray)c.Json["VisitorIDs"]).Select(id => c.Store.Find("VisitorPhotos", "VisitorID", (string)id))
				.Where(p => p != null).Select(p => new JObject { ["VisitorID"] = p.Data["VisitorID"], ["Image"] = p.Data["ImageData"] })),
			new Route("GET", "SignVisitorBackIn", 1, c => SignBackIn(c, null)),
			new Route("POST", "SignVisitorInAgain", 3, c => new Dictionary<string, string> { ["response"] = "OK", ["VisitorID"] = SignBackIn(c, c.Arg(1)) }),
			// A visitor's activity is its last sign-in or out: deleting it clears that
			new Route("POST", "DeleteVisitorActivity", 1, c =>
			{
				var visitor = c.Store.Get("Visitors", "BasicDetails.VisitorID", c.Arg(0));
				visitor.Data["BasicDetails"]["LastActivity"] = "";
				visitor.Data["BasicDetails"]["LastLocation"] = "";
				PeopleRoutes.Touch(c, visitor, "Visitors");
				return Ok;
			}),
			new Route("POST", "DeleteVisitor", 1, c => ManagementRoutes.DeleteWith(c, "Visitors", "BasicDetails.VisitorID", "VisitorPhotos", "VisitorID")),
			new Route("POST", "UpdateComments", 2, c => ManagementRoutes.Mark(c.Store, "Prebooked", "PreBookedID", c.Arg(0), "Comments", c.Arg(1))),
			// Custom questions listed by {activeForVisitors}/{retired} in their QuestionIndex order (those without one after);
			// an answer to a prebook goes to PrebookAnswers, to a visitor to VisitorAnswers
			new Route("GET", "GetQuestions", 2, c => c.Store.All("CustomQuestions").Where(q => (c.Bool(0) || !Store.Flag(q, "ActiveForVisitors")) && (c.Bool(1) || !Store.Flag(q, "Retired")))
				.OrderBy(q => (int?)c.Store.Find("QuestionIndex", "QuestionID", (string)q["QuestionID"])?.Data["Index"] ?? int.MaxValue)),
			new Route("POST", "AddAnswer", 0, AddAnswer),
			// PrebookedVisitor/{id}/HasPreviousSignIns: whether the prebook's activity holds an IN
			new Route("GET", "PrebookedVisitor", 2, c => c.Arg(1) == "HasPreviousSignIns" && c.Store.Get("Prebooked", "PreBookedID", c.Arg(0)) != null
				? c.Store.Where("PrebookActivity", "PreBookedID", c.Arg(0)).Any(a => (string)a["Action"] == "IN")
				: throw new StandInException($"No route PrebookedVisitor/{c.Arg(0)}/{c.Arg(1)}")),

			// Scan codes: a holder's codes replaced by one; several deleted at once (a JSON array of ScanIDs)
			new Route("POST", "ChangeScanCode", 2, c =>
			{
				c.Store.Table("ScanCodes").RemoveAll(r => (string)r.Data["SystemID"] == c.Arg(0) || (string)r.Data["ScanID"] == c.Arg(1));
				c.Store.Add("ScanCodes", new JObject { ["ScanID"] = c.Arg(1), ["SystemID"] = c.Arg(0) });
				return Ok;
			}),
			new Route("DELETE", "DeleteScancodes", 0, c =>
			{
				foreach (var id in c.Array)
					ManagementRoutes.Delete(c.Store, "ScanCodes", "ScanID", (string)id);
				return true;
			}),

			// Staff (DBS) records by kind ({staff}/{nonStaff}/{disabled}[/{images}]) or changed since a day; Personnel/AutoPicture|
			// AutoCode|Active/{dbsId}/{True|False} sets that flag of the record (Active is EnableRecord)
			new Route("GET", "GetBasicDBSDetails", 4, c => Routes.StaffOfKind(c.Store.All("DBS"), c.Bool(0), c.Bool(1), c.Bool(2)).Select(d => c.Bool(3) ? d : Store.WithoutImages(d))),
			new Route("GET", "GetExtendedDBSRecordsImg", 3, Routes.ExtendedDBSRecords),
			new Route("GET", "ObtainExtendedDBSRecordsByDateLastModified", 3, c => Routes.StaffOfKind(c.Store.Table("DBS").Where(r => r.Updated >= c.Date(2)).Select(r => r.Data), c.Bool(0), c.Bool(1), true)
				.Select(d => Routes.ExtendedDBS(c.Store, d))),
			new Route("PUT", "Personnel", 3, SiteRoutes.Sub(
				("AutoPicture", c => ManagementRoutes.Mark(c.Store, "DBS", "ID", c.Arg(1), "AutoPicture", c.Bool(2))),
				("AutoCode", c => ManagementRoutes.Mark(c.Store, "DBS", "ID", c.Arg(1), "AutoCode", c.Bool(2))),
				("Active", c => ManagementRoutes.Mark(c.Store, "DBS", "ID", c.Arg(1), "EnableRecord", c.Bool(2))))),
			// Person/FromEmailAddress with the address as a JSON string: the staff record, prebook or pupil contact holding it
			new Route("POST", "Person", 1, SiteRoutes.Sub(("FromEmailAddress", PersonFromEmail))),
			// Fingerprints ({UserID, FPData}), identified by equal data
			new Route("POST", "AddFingerPrint", 0, c => { c.Store.Add("Fingerprints", c.Json); return Ok; }),
			new Route("DELETE", "DeleteFingerPrint", 1, c => ManagementRoutes.RemoveAll(c.Store, "Fingerprints", f => (string)f["UserID"] == c.Arg(0), "user " + c.Arg(0))),
			new Route("GET", "ListFingerprints", 1, c => c.Store.Where("Fingerprints", "UserID", c.Arg(0))),
			new Route("POST", "IdentifyUserBasedOnFingerPrint", 0, c =>
			{
				var match = c.Store.All("Fingerprints").FirstOrDefault(f => (string)f["FPData"] == (string)c.Body);
				return new JObject { ["UserID"] = match?["UserID"], ["Identified"] = match != null };
			}),

			// A pupil's extended data, by its PersonID: dietary requirements (DietaryID), medical conditions (MisID) and
			// emergency contacts (ContactID, given here); deleted by {id}/{personId}
			new Route("PUT", "AddDietaryRequirement", 0, c => AddPersonRow(c, "DietaryRequirements", "DietaryID")),
			new Route("DELETE", "DeleteDietaryRequirement", 2, c => DeletePersonRow(c, "DietaryRequirements", "DietaryID")),
			new Route("PUT", "AddMedicalCondition", 0, c => AddPersonRow(c, "MedicalConditions", "MisID")),
			new Route("DELETE", "DeleteMedicalCondition", 2, c => DeletePersonRow(c, "MedicalConditions", "MisID")),
			new Route("PUT", "AddEmergencyContact", 0, c => AddPersonRow(c, "EmergencyContacts", "ContactID")),
			new Route("DELETE", "DeleteEmergencyContact", 2, c => DeletePersonRow(c, "EmergencyContacts", "ContactID")),
			// Lesson marks (Pupils.LessonMark, by LessonMarkId); Pupils/LessonMark/{from}/{to}[?pupilId=&status=] answers id: mark
			new Route("PUT", "Pupils", 1, c => ManagementRoutes.Save(c.Store, ManagementRoutes.Part(c, "LessonMark", "LessonMarks"), "LessonMarkId", c.Json, ManagementRoutes.NewGuid)),
			new Route("GET", "Pupils", 3, c => c.Store.All(ManagementRoutes.Part(c, "LessonMark", "LessonMarks"))
				.Where(m => Store.InRange(Store.DateOf(m, "MarkDateTime"), c.Date(1), c.Date(2)))
				.Where(m => c.Query["pupilId"] == null || string.Equals((string)m["PupilId"], c.Query["pupilId"], StringComparison.OrdinalIgnoreCase))
				.Where(m => c.Query["status"] == null || (string)m["Status"] == c.Query["status"])
				.ToDictionary(m => (string)m["LessonMarkId"], m => (string)m["Mark"])),
			new Route("DELETE", "Pupils", 2, c => ManagementRoutes.Delete(c.Store, ManagementRoutes.Part(c, "LessonMark", "LessonMarks"), "LessonMarkId", c.Arg(1))),
			new Route("PUT", "HealthDeclaration", 3, ManagementRoutes.HealthDecline),

			// Passport invitations (emails of Kind PassportInvitation to pupil contacts) and their status; NHS COVID passes
			// (each check recorded in CovidPassChecks); a prebook's COVID approval emailed to its address
			new Route("GET", "Visitors", 1, SiteRoutes.Sub(("PupilContactsInvitationStatus", InvitationStatus))),
			new Route("POST", "Visitors", 3, SiteRoutes.Sub(("SendPassportInvitationEmail", c => Email(c.Store,
				(string)c.Store.Get("PupilContacts", "EmailAddress", c.Arg(2)).Data["EmailAddress"], "Passport invitation", $"Your invitation to the passport ({c.Arg(1)})", "PassportInvitation")))),
			new Route("POST", "Visitors", 1, SiteRoutes.Sub(("ValidateNhsCovidPass", ValidateNhsCovidPass))),
			new Route("POST", "Visitors", 2, SiteRoutes.Sub(("SendPrebookCovidApprovalNotification", c =>
			{
				var prebook = c.Store.Get("Prebooked", "PreBookedID", c.Arg(1)).Data;
				return Email(c.Store, (string)prebook["EMailAddress"], "COVID approval", $"{prebook["FirstName"]} {prebook["Surname"]}: your visit is approved", "PrebookCovidApproval");
			}))),
		};

		internal static Dictionary<string, string> Email(Store store, string to, string subject, string body, string kind)
		{
			store.Add("Emails", new JObject { ["ToAddress"] = to, ["Subject"] = subject, ["Body"] = body, ["Kind"] = kind, ["Sent"] = DateTime.Now });
			return Ok;
		}

		/// <summary>Records a new value in the table and answers it.</summary>
		static string Made(Store store, string table, string field, string value)
		{
			store.Add(table, new JObject { [field] = value, ["Created"] = DateTime.Now });
			return value;
		}

		static Dictionary<string, string> Sync(Call c, string kind)
		{
			var requested = DateTime.Now;
			c.Store.Add("Syncs", new JObject { ["Kind"] = kind, ["Requested"] = requested });
			return new Dictionary<string, string> { ["response"] = "OK", ["Requested"] = requested.ToString("o") };
		}

		/// <summary>Writes the store as JSON in the folder (a Windows or relative path) below the working directory.</summary>
		static bool Backup(Store store, string folder, bool sendEmail)
		{
			var dir = AdminRoutes.BelowHere(folder);
			var backup = new JObject { ["Path"] = Path.Combine(dir, $"NorletraCore-{DateTime.Now:yyyyMMdd-HHmmss-fff}.json"), ["SendEmail"] = sendEmail, ["Started"] = DateTime.Now, ["Completed"] = null };
			store.Add("Backups", backup);
			Directory.CreateDirectory(dir);
			File.WriteAllText((string)backup["Path"], store.ToJson().ToString());
			backup["Completed"] = DateTime.Now;
			return true;
		}

		/// <summary>The user's recorded reset, when its code is the one given.</summary>
		static Row PasswordReset(Call c, string code) => c.Store.Table("PasswordResets")
			.FirstOrDefault(r => string.Equals((string)r.Data["UserName"], c.Arg(0), StringComparison.OrdinalIgnoreCase) && (string)r.Data["Code"] == code);

		/// <summary>SendPasswordReset/{userName}/{key}: emails the key to the user as the code that resets the password.</summary>
		static object SendPasswordReset(Call c)
		{
			var user = c.Store.Get("Users", "UserName", c.Arg(0)).Data;
			c.Store.Table("PasswordResets").RemoveAll(r => string.Equals((string)r.Data["UserName"], c.Arg(0), StringComparison.OrdinalIgnoreCase));
			c.Store.Add("PasswordResets", new JObject { ["UserName"] = user["UserName"], ["Code"] = c.Arg(1), ["Sent"] = DateTime.Now });
			Email(c.Store, (string)user["Email"], "Password reset", "Your password reset code is " + c.Arg(1), "PasswordReset");
			return true;
		}

		/// <summary>ResetPassword/{userName}/{password}/{code}: false unless the code is the one sent.</summary>
		static object ResetPassword(Call c)
		{
			var reset = PasswordReset(c, c.Arg(2));
			if (reset == null)
				return false;
			var user = c.Store.Get("Users", "UserName", c.Arg(0));
			user.Data["Password"] = c.Arg(1);
			PeopleRoutes.Touch(c, user, "Users");
			c.Store.Table("PasswordResets").Remove(reset);
			c.Store.Stamp("PasswordResets");
			Email(c.Store, (string)user.Data["Email"], "Password changed", "The password of " + c.Arg(0) + " was reset", "PasswordReset");
			return true;
		}

		/// <summary>SetUserPassword/{current}/{new}, for the token's user.</summary>
		static object SetUserPassword(Call c)
		{
			var user = c.Store.Get("Users", "UserName", Program.TokenUser(c.Token));
			if (((string)user.Data["Password"] ?? "") != c.Arg(0))
				return new Dictionary<string, string> { ["response"] = "The current password is wrong" };
			user.Data["Password"] = c.Arg(1);
			PeopleRoutes.Touch(c, user, "Users");
			return Ok;
		}

		/// <summary>Visitors whose last activity is in the range, oldest first (newest first when asked), with answers and image when asked.</summary>
		static IEnumerable<JObject> VisitorsByDate(Call c, bool images)
		{
			var visitors = c.Store.All("Visitors").Where(v => Store.InRange(Store.DateOf(v, "BasicDetails.LastActivityTime"), c.Date(0), c.Date(1)));
			visitors = c.Bool(4) ? visitors.OrderByDescending(v => Store.DateOf(v, "BasicDetails.LastActivityTime")) : visitors.OrderBy(v => Store.DateOf(v, "BasicDetails.LastActivityTime"));
			return visitors.Select(v =>
			{
				var id = (string)v.SelectToken("BasicDetails.VisitorID");
				var result = (JObject)v.DeepClone();
				if (c.Bool(3))
					result["Answers"] = new JArray(c.Store.Where("VisitorAnswers", "LinkID", id).Select(a => a.DeepClone()));
				if (images)
					result["Image"] = c.Store.Find("VisitorPhotos", "VisitorID", id)?.Data["ImageData"];
				return result;
			}).ToList();
		}

		/// <summary>Signs the visitor in again now (at the location, when one is given); answers its id.</summary>
		static string SignBackIn(Call c, string location)
		{
			var visitor = c.Store.Get("Visitors", "BasicDetails.VisitorID", c.Arg(0));
			var details = (JObject)visitor.Data["BasicDetails"];
			details["LastActivity"] = "IN";
			details["LastActivityTime"] = DateTime.Now;
			if (location != null)
				details["LastLocation"] = location;
			PeopleRoutes.Touch(c, visitor, "Visitors");
			return c.Arg(0);
		}

		static object AddAnswer(Call c)
		{
			var answer = c.Json;
			c.Store.Get("CustomQuestions", "QuestionID", (string)answer["QuestionID"]);
			var link = (string)answer["LinkID"];
			if (c.Store.Find("Prebooked", "PreBookedID", link) != null)
			{
				answer["PreBookedID"] = link;
				c.Store.Add("PrebookAnswers", answer, "Prebooked");
			}
			else
			{
				c.Store.Get("Visitors", "BasicDetails.VisitorID", link);
				c.Store.Add("VisitorAnswers", answer, "Visitors");
			}
			return Ok;
		}

		static object PersonFromEmail(Call c)
		{
			var email = (string)c.Body;
			foreach (var (table, field, type, id) in new[] { ("DBS", "EmailAddress", "Personnel", "ID"), ("Prebooked", "EMailAddress", "PrebookedVisitor", "PreBookedID"), ("PupilContacts", "EmailAddress", "PupilContact", "PupilID") })
			{
				var person = c.Store.Find(table, field, email)?.Data;
				if (person != null)
					return new Dictionary<string, string> { ["RecordType"] = type, ["ID"] = (string)person[id], ["FirstName"] = (string)person["FirstName"], ["Surname"] = (string)person["Surname"], ["EmailAddress"] = email };
			}
			throw new StandInException($"No person with email address '{email}'");
		}

		/// <summary>A row of a known pupil's extended data; a blank id is given one.</summary>
		static object AddPersonRow(Call c, string table, string idField)
		{
			c.Store.Get("Pupils", "PersonID", (string)c.Json["PersonID"]);
			return ManagementRoutes.Save(c.Store, table, idField, c.Json, ManagementRoutes.NewGuid);
		}

		static object DeletePersonRow(Call c, string table, string idField) => ManagementRoutes.RemoveAll(c.Store, table,
			r => (string)r[idField] == c.Arg(0) && (string)r["PersonID"] == c.Arg(1), $"{idField} '{c.Arg(0)}' of person '{c.Arg(1)}'");

		/// <summary>Each pupil contact with the pupil's name and the last passport invitation sent to it.</summary>
		static object InvitationStatus(Call c) => c.Store.All("PupilContacts").Select(contact =>
		{
			var email = (string)contact["EmailAddress"];
			var sent = c.Store.All("Emails").LastOrDefault(e => (string)e["Kind"] == "PassportInvitation" && string.Equals((string)e["ToAddress"], email, StringComparison.OrdinalIgnoreCase));
			var pupil = c.Store.Find("Pupils", "PupilID", (string)contact["PupilID"])?.Data;
			return new JObject
			{
				["Id"] = email, ["Type"] = 0, ["Sent"] = sent != null, ["SentDate"] = sent?["Sent"], ["Email"] = email,
				["PupilName"] = pupil == null ? null : $"{pupil["FirstName"]} {pupil["Surname"]}",
			};
		}).ToList();

		/// <summary>A pass held in NhsCovidPasses ({Pass, Name, ExpiryDate}) is valid until it expires.</summary>
		static object ValidateNhsCovidPass(Call c)
		{
			var pass = c.Store.Find("NhsCovidPasses", "Pass", (string)c.Body)?.Data;
			var valid = pass != null && Store.DateOf(pass, "ExpiryDate") > DateTime.Now;
			c.Store.Add("CovidPassChecks", new JObject { ["Pass"] = c.Body.DeepClone(), ["Valid"] = valid, ["Checked"] = DateTime.Now });
			return new Dictionary<string, string> { ["Valid"] = valid.ToString(), ["Name"] = (string)pass?["Name"] };
		}
	}
}
