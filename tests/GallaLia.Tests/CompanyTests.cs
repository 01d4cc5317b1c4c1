using System;
using System.Linq;
using System.Threading.Tasks;
using GallaLia.Company;
using SelvoNia.Structures;
using Xunit;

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
			var lifts = Guid.Parse(CompanyFunctions.AddCompany(info, new SelvoNia.Company { CompanyName = "Lift Services Ltd", Enabled = true, Contractor = true })["CompanyID"]);
			CompanyFunctions.AddCompany(info, new SelvoNia.Company { CompanyName = "Old Caterers", Enabled = false });
			Assert.Equal(new[] { "Lift Services Ltd" }, CompanyFunctions.GetCompanyList(info, false).Select(c => c.CompanyName));
			Assert.Equal(2, CompanyFunctions.GetCompanyList(info, true).Count());
			Assert.Contains("04812345", ClientFunctions.SearchCompaniesHouse(info, "lift services"));

			CompanyFunctions.AddDbsRecordToCompany(info, lifts, "S-2003");
			Assert.Equal(new[] { "Priya" }, (await CompanyFunctions.GetCompanyPersonnel(info, lifts)).Select(d => d.FirstName));

			ClientFunctions.AddTrust(info, new Trust { ID = "T-1", Name = "North Academies" });
			ClientFunctions.AddTrust(info, new Trust { ID = "T-2", Name = "South Academies" });
			ClientFunctions.DeleteTrust(info, "T-1");
			Assert.Equal(new[] { "South Academies" }, ClientFunctions.GetTrusts(info).Select(t => t.Name));
		}
	}
}
