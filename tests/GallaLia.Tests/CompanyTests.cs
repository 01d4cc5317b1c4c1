using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using GallaLia.Company;
using GallaLia.Questionnaire;
using SelvoNia.Structures;
using Xunit;
using QuestionnaireRecord = SelvoNia.Questionnaire.Questionnaire;

namespace GallaLia.Tests
{
	[Collection("Core")]
	public class CompanyTests
	{
		readonly CoreStandIn _core;
		public CompanyTests(CoreStandIn core) => _core = core;

		[Fact]
		public async Task CompaniesTheirPersonnelAndTrustsAreKept()
		{
			var info = _core.Connect();
			// AddCompany answers with the new CompanyID, which is parsed as a Guid for the calls
			// that take one.
			var lifts = Guid.Parse(CompanyFunctions.AddCompany(info, new SelvoNia.Company { CompanyName = "Lift Services Ltd", Enabled = true, Contractor = true })["CompanyID"]);
			CompanyFunctions.AddCompany(info, new SelvoNia.Company { CompanyName = "Old Caterers", Enabled = false });
			// With false, disabled companies are left out; with true, they are included.
			Assert.Equal(new[] { "Lift Services Ltd" }, CompanyFunctions.GetCompanyList(info, false).Select(c => c.CompanyName));
			Assert.Contains("Old Caterers", CompanyFunctions.GetCompanyList(info, true).Select(c => c.CompanyName));
			Assert.Contains("04812345", ClientFunctions.SearchCompaniesHouse(info, "lift services"));
			// A search text containing a slash is still found.
			Assert.Contains("07123456", ClientFunctions.SearchCompaniesHouse(info, "a/v systems"));

			CompanyFunctions.AddDbsRecordToCompany(info, lifts, "S-2003");
			// S-2003 is a seeded staff record whose first name is Priya, so once linked it is the
			// company's only listed person.
			Assert.Equal(new[] { "Priya" }, (await CompanyFunctions.GetCompanyPersonnel(info, lifts)).Select(d => d.FirstName));

			ClientFunctions.AddTrust(info, new Trust { ID = "T-1", Name = "North Academies" });
			ClientFunctions.AddTrust(info, new Trust { ID = "T-2", Name = "South Academies" });
			ClientFunctions.DeleteTrust(info, "T-1");
			Assert.Equal(new[] { "South Academies" }, ClientFunctions.GetTrusts(info).Select(t => t.Name));

			var roofs = CompanyFunctions.AddExtendedCompany(info, new SelvoNia.ExtendedCompany { BasicCompanyInfo = new SelvoNia.Company { CompanyName = "Slate Roofs" }, Checks = new List<DBSChecks> { new DBSChecks { CheckID = "Insurance" } } })["CompanyID"];
			// Links an outstanding questionnaire to the new company through LinkType "Company" and
			// its CompanyID.
			QuestionnaireFunctions.AddQuestionnaire(info, new QuestionnaireRecord { TemplateName = "Method statement", LinkId = Guid.Parse(roofs), LinkType = "Company" });
			var extended = CompanyFunctions.GetExtendedCompany(info, roofs).Single();
			Assert.Equal(("Slate Roofs", "Insurance", true), (extended.BasicCompanyInfo.CompanyName, extended.Checks.Single().CheckID, extended.OutstandingOrExpiredQuestionnaires));
			Assert.True(await QuestionnaireFunctions.CheckForOutstandingQuestionnaireAgainstCompany(info, roofs));
			// The first company has no linked questionnaire, so its flag is false.
			Assert.False(CompanyFunctions.GetExtendedCompany(info, lifts.ToString()).Single().OutstandingOrExpiredQuestionnaires);
		}

		[Fact]
		public void CheckNamesAndTheCustomFieldsOfEnabledOrAllCompaniesAreListed()
		{
			var info = _core.Connect();
			CompanyFunctions.AddExtendedCompany(info, new SelvoNia.ExtendedCompany
			{
				BasicCompanyInfo = new SelvoNia.Company { CompanyName = "Closed Vans", Enabled = false },
				CustomFields = new List<DBSCustomField> { new DBSCustomField { FieldName = "Van reg", FieldValue = "AB12 CDE" }, new DBSCustomField { FieldName = "Insurer", FieldValue = "Acme" } },
			});
			var all = ClientFunctions.GetAllUniqueCustomFields(info);
			// The all-companies list includes fields held only by the disabled company, and lists
			// Insurer before Van reg.
			Assert.Equal(new[] { "Insurer", "Van reg" }, all.Where(f => f == "Insurer" || f == "Van reg"));
			// The plain list leaves out the fields of disabled companies.
			Assert.DoesNotContain("Van reg", ClientFunctions.GetUniqueCustomFields(info));
			// The unique checks equal the distinct check names from ListChecks, sorted.
			Assert.Equal(ClientFunctions.ListChecks(info).Select(c => c.CheckName).Distinct().OrderBy(n => n), ClientFunctions.GetUniqueChecks(info));
		}
	}
}
