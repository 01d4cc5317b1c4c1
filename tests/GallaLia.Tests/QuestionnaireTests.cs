/*
 * Tests questionnaire storage through QuestionnaireFunctions on a connection taken from the shared
 * core fixture. One test follows a single person's questionnaires from adding through resending to
 * deleting. The other links templates to a company and checks that assigning a member template
 * puts a questionnaire on that company's personnel record. People are created with fresh Guids, so
 * queries by person see only this test's rows, while the template and unauthorised lists are read
 * across the whole store. Both tests parse the Id entry of the dictionary an Add call returns as a
 * Guid.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using GallaLia.Company;
using GallaLia.Questionnaire;
using SelvoNia.Questionnaire;
using SelvoNia.Structures;
using Xunit;
using QuestionnaireRecord = SelvoNia.Questionnaire.Questionnaire;

namespace GallaLia.Tests
{
	/// <summary>
	/// Every class in the Core collection receives the same fixture instance from xUnit and runs
	/// one after another, so rows written by one test are still there for later tests.
	/// </summary>
	[Collection("Core")]
	public class QuestionnaireTests
	{
		readonly CoreStandIn _core;
		public QuestionnaireTests(CoreStandIn core) => _core = core;

		[Fact]
		public async Task PersonnelQuestionnairesAreListedAndOutstandingUntilDone()
		{
			var info = _core.Connect();
			var person = Guid.NewGuid();
			// The completed questionnaire is added first, so the person has one completed and one
			// pending item, and only the pending one should keep the outstanding check true.
			QuestionnaireFunctions.AddQuestionnaire(info, new QuestionnaireRecord { TemplateName = "Site induction", LinkId = person, LinkType = "Personnel", Completed = true });
			// AddQuestionnaire returns a dictionary whose Id value is the new row's identifier;
			// the resend and delete calls below take it as a Guid.
			var pending = Guid.Parse(QuestionnaireFunctions.AddQuestionnaire(info, new QuestionnaireRecord { TemplateName = "Asbestos awareness", LinkId = person, LinkType = "Personnel" })["Id"]);

			// The names are ordered before comparing, so the assertion does not depend on the
			// order the store returns rows in.
			Assert.Equal(new[] { "Asbestos awareness", "Site induction" }, QuestionnaireFunctions.GetQuestionnaires(info, person.ToString()).Select(q => q.TemplateName).OrderBy(n => n));
			Assert.True(await QuestionnaireFunctions.CheckForOutstandingQuestionnairesAgainstPersonnel(info, person.ToString()));

			QuestionnaireFunctions.ResendQuestionnaire(info, pending);
			// The resend is checked on a freshly read record through its SurveySent flag, not on a
			// local object.
			Assert.True(QuestionnaireFunctions.GetQuestionnaires(info, person.ToString()).Single(q => q.Id == pending).SurveySent);
			QuestionnaireFunctions.DeleteQuestionnaire(info, pending);
			// With the pending item deleted, only the completed one is left, so nothing should be
			// outstanding for this person.
			Assert.False(await QuestionnaireFunctions.CheckForOutstandingQuestionnairesAgainstPersonnel(info, person.ToString()));
		}

		[Fact]
		public void MemberTemplatesSendQuestionnairesToACompanysPersonnel()
		{
			var info = _core.Connect();
			var induction = Guid.Parse(QuestionnaireFunctions.AddQuestionnaireTemplate(info, new QuestionnaireTemplate { Name = "Contractor induction", RequiresAuthorisation = true })["Id"]);
			var asbestos = Guid.Parse(QuestionnaireFunctions.AddQuestionnaireTemplate(info, new QuestionnaireTemplate { Name = "Asbestos awareness" })["Id"]);
			var company = Guid.Parse(CompanyFunctions.AddCompany(info, new SelvoNia.Company { CompanyName = "Roof Repairs Ltd" })["CompanyID"]);
			var roofer = ClientFunctions.AddDBSRecord(info, new DBSExtendedRecord { BasicDetails = new DBSRecord { FirstName = "Rob", Surname = "Slate" } })["ID"];
			CompanyFunctions.AddDbsRecordToCompany(info, company, roofer);

			// The two assignments differ only in their last argument; the asbestos one is removed
			// straight after, so the roofer is expected to hold exactly one questionnaire, the
			// induction one.
			QuestionnaireFunctions.AssignMemberQuestionnaireTemplateToCompany(info, company, induction, true);
			QuestionnaireFunctions.AssignMemberQuestionnaireTemplateToCompany(info, company, asbestos, false);
			QuestionnaireFunctions.RemoveMemberQuestionnaireTemplateFromCompany(info, company, asbestos);
			Assert.Equal(new[] { "Contractor induction" }, QuestionnaireFunctions.GetCompanyMemberQuestionnaireTemplates(info, company).Select(t => t.Name));
			// Single throws if the roofer has no questionnaire or more than one, which makes this
			// line a check on its own.
			var sent = QuestionnaireFunctions.GetQuestionnaires(info, roofer).Single();
			Assert.Equal(("Contractor induction", true, false), (sent.TemplateName, sent.SurveySent, sent.Completed));
			// The fetched record is marked completed and passed back to AddQuestionnaire; the
			// unauthorised lists then report that same Id, so the stored row keeps its identity.
			sent.Completed = true;
			QuestionnaireFunctions.AddQuestionnaire(info, sent);
			Assert.Equal(new[] { sent.Id }, QuestionnaireFunctions.GetUnauthorisedCompanyMemberQuestionnaires(info, company).Select(q => q.Id));
			// This uses Contains because the store-wide unauthorised list can also hold
			// questionnaires from other tests in the collection.
			Assert.Contains(sent.Id, QuestionnaireFunctions.GetUnauthorisedQuestionnaires(info).Select(q => q.Id));

			// Two registration questionnaires are added and the first is deleted by its Id, which
			// leaves only the induction template registered for the company; TemplateId is
			// nullable, hence the Guid? array.
			var extra = Guid.Parse(QuestionnaireFunctions.AddRegistrationQuestionnaire(info, new RegistrationQuestionnaire { TemplateId = asbestos, CompanyId = company })["Id"]);
			QuestionnaireFunctions.AddRegistrationQuestionnaire(info, new RegistrationQuestionnaire { TemplateId = induction, CompanyId = company });
			QuestionnaireFunctions.DeleteRegistrationQuestionnaire(info, extra);
			Assert.Equal(new Guid?[] { induction }, QuestionnaireFunctions.GetRegistrationQuestionnaires(info, company.ToString()).Select(r => r.TemplateId));
			QuestionnaireFunctions.DeleteQuestionnaireTemplate(info, asbestos);
			// Exact equality on the store-wide template list holds only while no other test in the
			// shared collection leaves templates behind.
			Assert.Equal(new[] { "Contractor induction" }, QuestionnaireFunctions.GetQuestionnaireTemplates(info).Select(t => t.Name));
		}
	}
}
