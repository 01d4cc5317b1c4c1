// Stand-in for the NorletraCore API: the routes that GallaLia's tests call (Access group), one handler each, sharing the store.
// Door access beside SiteRoutes' DoorAccess routes (door users, visitor cards, Salto staging), questionnaire templates,
// registration and company member questionnaires, extended companies, the master machine and the stand-in's
// addresses, QuickScan devices, permanent events and the order of custom questions.
// Paths with a fixed prefix (DoorAccess/..., NorleTraQuickScan/..., events/..., System/...) are handed on by SiteRoutes.Sub.
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace NorletraCore
{
	public static class AccessRoutes
	{
		public static readonly List<Route> All = new List<Route>
		{
			// Door users (DoorAccessControl.User by DoorUserId: RecordType Personnel or Pupil, made from the records;
			// visitor accounts, RecordType Visitor, from seed.json), visitor cards (door access user associations),
			// replaced cards (lost ones recorded in LostDoorCards) and the Salto staging table
			new Route("GET", "DoorAccess", 2, SiteRoutes.Sub(("GetUsers", c => c.Store.All("DoorUsers").Where(u => !c.Bool(1) || Store.Flag(u, "ActiveAccount"))))),
			new Route("POST", "DoorAccess", 1, SiteRoutes.Sub(("DisableDoorAccessUsers", DisableDoorUsers))),
			new Route("PUT", "DoorAccess", 2, SiteRoutes.Sub(("AssignVisitorCard", AssignVisitorCard))),
			new Route("PUT", "DoorAccess", 3, SiteRoutes.Sub(("UnassignVisitorCard", UnassignVisitorCard))),
			new Route("PUT", "DoorAccess", 4, SiteRoutes.Sub(("UpdateCard", UpdateCard))),
			new Route("GET", "DoorAccess", 4, SiteRoutes.Sub(("Salto", SaltoUserTableSync))),

			// Questionnaire templates, registration questionnaires ({Id, TemplateId, TemplateName, CompanyId}) and company
			// member templates ({Id, QuestionnaireTemplateId, CompanyId}); surveys and questionnaire questions from seed.json
			new Route("PUT", "AddQuestionnaireTemplate", 0, c => SiteRoutes.Put(c, "QuestionnaireTemplates", "Id")),
			new Route("GET", "GetQuestionnaireTemplates", 0, c => c.Store.All("QuestionnaireTemplates")),
			new Route("GET", "GetQuestionnaireTemplates", 1, c => c.Store.Where("QuestionnaireTemplates", "Id", c.Arg(0))),
			new Route("DELETE", "DeleteQuestionnaireTemplate", 1, c => SiteRoutes.Delete(c, "QuestionnaireTemplates", "Id")),
			new Route("GET", "GetQuestionnaires", 0, c => c.Store.All("Questionnaires")),
			new Route("GET", "GetUnauthorisedQuestionnaires", 0, c => c.Store.All("Questionnaires").Where(Unauthorised)),
			new Route("GET", "CheckForOutstandingQuestionnaireAgainstCompany", 1, c => c.Store.Where("Questionnaires", "LinkId", c.Arg(0)).Any(SiteRoutes.Outstanding)),
			// The files whose UsedBy is the questionnaire, as FileID: Filename
			new Route("GET", "GetQuestionnaireFiles", 1, c =>
			{
				c.Store.Get("Questionnaires", "Id", c.Arg(0));
				return c.Store.Where("Files", "UsedBy", c.Arg(0)).ToDictionary(f => (string)f["FileID"], f => (string)f["Filename"]);
			}),
			new Route("GET", "ResendQuestionnaire", 1, c =>
			{
				Send(c, c.Store.Get("Questionnaires", "Id", c.Arg(0)));
				return SiteRoutes.Ok();
			}),
			new Route("GET", "GetAvailableSurveys", 0, c => c.Store.All("Surveys")),
			new Route("GET", "GetQuestionnaireQuestions", 0, c => c.Store.All("QuestionnaireQuestions")),
			new Route("PUT", "AddRegistrationQuestionnaire", 0, c => SiteRoutes.Put(c, "RegistrationQuestionnaires", "Id")),
			new Route("GET", "GetRegistrationQuestionnaires", 1, c => c.Store.Where("RegistrationQuestionnaires", "CompanyId", c.Arg(0))),
			new Route("DELETE", "DeleteRegistrationQuestionnaire", 1, c => SiteRoutes.Delete(c, "RegistrationQuestionnaires", "Id")),
			new Route("GET", "AssignMemberQuestionnaireTemplateToCompany", 3, AssignMemberTemplate),
			new Route("DELETE", "RemoveMemberQuestionnaireTemplateFromCompany", 2, c =>
			{
				c.Store.Table("CompanyMemberTemplates").Remove(MemberTemplate(c) ?? throw new StandInException($"Template {c.Arg(1)} is not assigned to company {c.Arg(0)}"));
				c.Store.Stamp("CompanyMemberTemplates");
				return SiteRoutes.Ok();
			}),
			new Route("GET", "GetCompanyMemberQuestionnaireTemplates", 1, c => c.Store.Where("CompanyMemberTemplates", "CompanyId", c.Arg(0))
				.Select(m => c.Store.Find("QuestionnaireTemplates", "Id", (string)m["QuestionnaireTemplateId"])?.Data).Where(t => t != null)),
			new Route("GET", "GetUnauthorisedCompanyMemberQuestionnaires", 1, c => MemberQuestionnaires(c).Where(Unauthorised)),
			new Route("GET", "GetCompletedCompanyMemberQuestionnaires", 1, c => MemberQuestionnaires(c).Where(q => Store.Flag(q, "Completed"))),
			new Route("GET", "GetMemberQuestionnaires", 0, c => c.Store.All("CompanyMemberTemplates")),

			// Extended companies: BasicCompanyInfo in Companies, the rest in ExtendedCompanies by CompanyID;
			// OutstandingOrExpiredQuestionnaires from the company's questionnaires
			new Route("PUT", "AddExtendedCompany", 0, AddExtendedCompany),
			new Route("GET", "GetExtendedCompany", 1, c => new[] { ExtendedCompany(c) }),

			// Cores and addresses: the stand-in's address is the one the request came in on, its URL the one the
			// request named; the master machine is the one with that address. A store login token is a security token.
			new Route("GET", "ConfigureCorePermissionSet", 0, c =>
			{
				c.Store.Add("CorePermissionSets", new JObject { ["ConfiguredAt"] = DateTime.Now });
				return true;
			}),
			new Route("POST", "IsMasterMachine", 0, c => (c.Body as JArray ?? throw new StandInException("IsMasterMachine needs a list of addresses"))
				.Any(ip => (string)ip == OwnAddress(c))),
			new Route("GET", "GetExternalAddress", 0, OwnAddress),
			new Route("GET", "DatastoreAddress", 0, c => new Dictionary<string, List<string>>
			{
				["Addresses"] = new List<string> { OwnAddress(c) },
				["Urls"] = new List<string> { Program.BaseUrl },
			}),
			new Route("GET", "System", 1, SiteRoutes.Sub(("GetStoreLoginToken", c => new Dictionary<string, string> { ["response"] = "OK", ["Token"] = Program.IssueToken() }))),

			// QuickScan devices: all of them, and whether one asks its questions
			new Route("GET", "NorleTraQuickScan", 1, SiteRoutes.Sub(("QuickScanInfo", c => c.Store.All("QuickScans")))),
			new Route("GET", "NorleTraQuickScan", 3, SiteRoutes.Sub(("SetQuestionsEnabled", c =>
				ManagementRoutes.Mark(c.Store, "QuickScans", "HardwareId", c.Arg(1), "QuestionsEnabled", c.Bool(2))))),

			// events/IsPermanentEvent/{eventId}: an event with no end date
			new Route("GET", "events", 2, SiteRoutes.Sub(("IsPermanentEvent", c =>
				(Store.DateOf(c.Store.Get("Events", "EventID", c.Arg(1)).Data, "EndDate")?.Year ?? 1) == 1))),

			// Custom questions' order: {questionId: index} pairs kept as QuestionIndex records ({QuestionID, Index})
			new Route("PUT", "UpdateQuestionIndex", 0, c =>
			{
				foreach (var pair in c.Json.Properties())
					ManagementRoutes.Save(c.Store, "QuestionIndex", "QuestionID", new JObject { ["QuestionID"] = int.Parse(pair.Name), ["Index"] = pair.Value }, null);
				return SiteRoutes.Ok();
			}),
		};

		static string OwnAddress(Call c) => c.Request.LocalEndPoint.Address.ToString();

		/// <summary>Gives each enabled staff record and pupil without a door user one (the next DoorUserId, no card yet).</summary>
		internal static object CreateDoorUsers(Call c)
		{
			var made = c.Store.All("DBS").Where(d => (bool?)d["EnableRecord"] != false).Select(d => new JObject
			{
				["NorletraUserId"] = d["ID"], ["NorletraMemberOfStaff"] = d["MemberOfStaff"], ["FirstName"] = d["FirstName"], ["Surname"] = d["Surname"],
				["Email"] = d["EmailAddress"], ["StaffPosition"] = d["StaffPosition"], ["RecordType"] = "Personnel",
			}).Concat(c.Store.All("Pupils").Where(p => (bool?)p["RecordEnabled"] != false).Select(p => new JObject
			{
				["NorletraUserId"] = p["PupilID"], ["NorletraMemberOfStaff"] = false, ["FirstName"] = p["FirstName"], ["Surname"] = p["Surname"],
				["PreferredFirstname"] = p["PreferredFirstname"], ["PreferredSurname"] = p["PreferredSurname"], ["RecordType"] = "Pupil",
			})).Where(u => c.Store.Find("DoorUsers", "NorletraUserId", (string)u["NorletraUserId"]) == null).ToList();
			foreach (var user in made)
			{
				user["DoorUserId"] = (string)ManagementRoutes.NextNumber(c.Store, "DoorUsers", "DoorUserId");
				user["ActiveAccount"] = true;
				c.Store.Add("DoorUsers", user);
			}
			return new Dictionary<string, string> { ["response"] = "OK", ["Created"] = made.Count.ToString() };
		}

		/// <summary>Switches off each door user of the body's list (all of them known, or none).</summary>
		static object DisableDoorUsers(Call c)
		{
			var users = new List<Row>();
			SiteRoutes.Each(c, u => users.Add(c.Store.Get("DoorUsers", "DoorUserId", (string)u["DoorUserId"])));
			foreach (var user in users)
			{
				user.Data["ActiveAccount"] = false;
				user.Updated = DateTime.Now;
			}
			c.Store.Stamp("DoorUsers");
			return new Dictionary<string, string> { ["response"] = "OK", ["Disabled"] = users.Count.ToString() };
		}

		static Row VisitorAccount(Call c, string doorUserId)
		{
			var account = c.Store.Get("DoorUsers", "DoorUserId", doorUserId);
			return (string)account.Data["RecordType"] == "Visitor" ? account : throw new StandInException($"Door user {doorUserId} is not a visitor account");
		}

		/// <summary>DoorAccess/AssignVisitorCard/{expiry}: the association's visitor account (DoorAccessID) goes to its visitor (UserID) until then.</summary>
		static object AssignVisitorCard(Call c)
		{
			var expiry = c.Date(1);
			var account = VisitorAccount(c, (string)c.Json["DoorAccessID"]);
			account.Data["NorletraUserId"] = c.Json["UserID"];
			account.Data["ActiveAccount"] = true;
			account.Data["EndDate"] = expiry;
			PeopleRoutes.Touch(c, account, "DoorUsers");
			return SiteRoutes.Put(c, "DoorAccessUserAssociations", "ID");
		}

		/// <summary>DoorAccess/UnassignVisitorCard/{doorAccessId}/{associationId}: the association goes and the account is free again.</summary>
		static object UnassignVisitorCard(Call c)
		{
			var account = VisitorAccount(c, c.Arg(1));
			SiteRoutes.Delete(c, "DoorAccessUserAssociations", "ID", 2);
			account.Data["NorletraUserId"] = null;
			account.Data["ActiveAccount"] = false;
			PeopleRoutes.Touch(c, account, "DoorUsers");
			return SiteRoutes.Ok();
		}

		/// <summary>DoorAccess/UpdateCard/{doorUserId}/{tokenId}/{isCardLost}</summary>
		static object UpdateCard(Call c)
		{
			var user = c.Store.Get("DoorUsers", "DoorUserId", c.Arg(1));
			var token = int.TryParse(c.Arg(2), out var number) ? number : throw new StandInException($"'{c.Arg(2)}' is not a card number");
			if (c.Bool(3))
				c.Store.Add("LostDoorCards", new JObject { ["DoorUserId"] = c.Arg(1), ["TokenId"] = user.Data["TokenId"], ["ReportedAt"] = DateTime.Now });
			user.Data["TokenId"] = token;
			PeopleRoutes.Touch(c, user, "DoorUsers");
			return SiteRoutes.Ok();
		}

		/// <summary>DoorAccess/Salto/UserTableSync/{syncPupils}/{syncPersonnel}: the door users of those kinds are put in the
		/// Salto staging table (SaltoStaging) and answered as {NorletraID, SaltoExternalID (their DoorUserId), RecordType};
		/// only those whose record id is a GUID, as GallaLia reads NorletraID as a Guid.</summary>
		static object SaltoUserTableSync(Call c)
		{
			if (!c.Arg(1).Equals("UserTableSync", StringComparison.OrdinalIgnoreCase))
				throw new StandInException("No route " + string.Join("/", c.Args));
			bool pupils = c.Bool(2), personnel = c.Bool(3);
			var sync = c.Store.All("DoorUsers").Where(u => (string)u["RecordType"] == "Pupil" ? pupils : (string)u["RecordType"] == "Personnel" && personnel)
				.Where(u => Guid.TryParse((string)u["NorletraUserId"], out _))
				.Select(u => new JObject { ["NorletraID"] = u["NorletraUserId"], ["SaltoExternalID"] = u["DoorUserId"], ["RecordType"] = u["RecordType"] }).ToList();
			foreach (var user in sync)
			{
				var staged = (JObject)user.DeepClone();
				staged["ToBeProcessedBySalto"] = 1;
				staged["DatePushedToExternalTable"] = DateTime.Now;
				ManagementRoutes.Save(c.Store, "SaltoStaging", "NorletraID", staged, null);
			}
			return new JObject { ["SaltoIdSync"] = new JArray(sync) };
		}

		/// <summary>Completed, needing authorisation, and neither authorised nor rejected yet.</summary>
		static bool Unauthorised(JObject q) =>
			Store.Flag(q, "RequiresAuthorisation") && Store.Flag(q, "Completed") && !Store.Flag(q, "Authorised") && !Store.Flag(q, "Rejected");

		/// <summary>Sending a questionnaire marks it sent and records the email, to its staff record's or company's address.</summary>
		static void Send(Call c, Row questionnaire)
		{
			var link = (string)questionnaire.Data["LinkId"];
			questionnaire.Data["SurveySent"] = true;
			questionnaire.Data["DateSent"] = DateTime.Now;
			PeopleRoutes.Touch(c, questionnaire, "Questionnaires");
			ClientRoutes.Email(c.Store, (string)(c.Store.Find("DBS", "ID", link)?.Data["EmailAddress"] ?? c.Store.Find("Companies", "CompanyID", link)?.Data["CompanyEMail"]),
				"Questionnaire", $"Please complete the questionnaire {questionnaire.Data["Id"]}", "Questionnaire");
		}

		/// <summary>The company's (Arg 0) link to the member template (Arg 1), if any.</summary>
		static Row MemberTemplate(Call c) => c.Store.Table("CompanyMemberTemplates")
			.FirstOrDefault(r => string.Equals((string)r.Data["CompanyId"], c.Arg(0), StringComparison.OrdinalIgnoreCase) && string.Equals((string)r.Data["QuestionnaireTemplateId"], c.Arg(1), StringComparison.OrdinalIgnoreCase));

		/// <summary>AssignMemberQuestionnaireTemplateToCompany/{companyId}/{templateId}/{sendToExistingMembers}: links the template to the
		/// company once; when asked, each of the company's personnel is sent a questionnaire made from it.</summary>
		static object AssignMemberTemplate(Call c)
		{
			var send = c.Bool(2);
			c.Store.Get("Companies", "CompanyID", c.Arg(0));
			var template = c.Store.Get("QuestionnaireTemplates", "Id", c.Arg(1)).Data;
			var link = MemberTemplate(c)?.Data ?? new JObject { ["Id"] = Guid.NewGuid().ToString(), ["QuestionnaireTemplateId"] = c.Arg(1), ["CompanyId"] = c.Arg(0) };
			SiteRoutes.Upsert(c.Store, "CompanyMemberTemplates", "Id", link);
			foreach (var member in send ? c.Store.Where("CompanyPersonnel", "CompanyID", c.Arg(0)).ToList() : new List<JObject>())
			{
				var questionnaire = new JObject
				{
					["Id"] = Guid.NewGuid().ToString(), ["TemplateId"] = template["Id"], ["TemplateName"] = template["Name"], ["SurveyId"] = template["SurveyId"],
					["LinkId"] = member["DBSID"], ["LinkType"] = "CompanyMember", ["TimeToComplete"] = template["TimeToComplete"], ["Type"] = template["Type"],
					["RequiresAuthorisation"] = template["RequiresAuthorisation"], ["RequiredForSiteAccess"] = template["RequiredForSiteAccess"],
					["QuestionnaireOwner"] = template["DefaultQuestionnaireOwner"], ["CreationDate"] = DateTime.Now,
				};
				c.Store.Add("Questionnaires", questionnaire);
				Send(c, c.Store.Get("Questionnaires", "Id", (string)questionnaire["Id"]));
			}
			return new Dictionary<string, string> { ["response"] = "OK", ["Id"] = (string)link["Id"] };
		}

		/// <summary>The questionnaires of the company's (Arg 0) personnel that were made from its member templates.</summary>
		static IEnumerable<JObject> MemberQuestionnaires(Call c)
		{
			c.Store.Get("Companies", "CompanyID", c.Arg(0));
			var members = c.Store.Where("CompanyPersonnel", "CompanyID", c.Arg(0)).Select(m => ((string)m["DBSID"]).ToLowerInvariant()).ToList();
			var templates = c.Store.Where("CompanyMemberTemplates", "CompanyId", c.Arg(0)).Select(t => ((string)t["QuestionnaireTemplateId"]).ToLowerInvariant()).ToList();
			return c.Store.All("Questionnaires").Where(q => members.Contains(((string)q["LinkId"])?.ToLowerInvariant()) && templates.Contains(((string)q["TemplateId"])?.ToLowerInvariant())).ToList();
		}

		static object AddExtendedCompany(Call c)
		{
			var extended = c.Json;
			var id = SiteRoutes.Upsert(c.Store, "Companies", "CompanyID", extended["BasicCompanyInfo"] as JObject ?? throw new StandInException("AddExtendedCompany needs BasicCompanyInfo"));
			extended.Remove("BasicCompanyInfo");
			extended["CompanyID"] = id;
			return ManagementRoutes.Save(c.Store, "ExtendedCompanies", "CompanyID", extended, null);
		}

		static JObject ExtendedCompany(Call c)
		{
			var company = c.Store.Get("Companies", "CompanyID", c.Arg(0)).Data;
			var extended = (JObject)c.Store.Find("ExtendedCompanies", "CompanyID", c.Arg(0))?.Data.DeepClone() ?? new JObject();
			extended.Remove("CompanyID");
			extended["BasicCompanyInfo"] = company.DeepClone();
			extended["OutstandingOrExpiredQuestionnaires"] = c.Store.Where("Questionnaires", "LinkId", c.Arg(0)).Any(SiteRoutes.Outstanding);
			return extended;
		}
	}
}
