using System;
using System.Linq;
using System.Threading.Tasks;
using GallaLia.Questionnaire;
using Xunit;
using QuestionnaireRecord = SelvoNia.Questionnaire.Questionnaire;

namespace GallaLia.Tests
{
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
			QuestionnaireFunctions.AddQuestionnaire(info, new QuestionnaireRecord { TemplateName = "Site induction", LinkId = person, LinkType = "Personnel", Completed = true });
			var pending = Guid.Parse(QuestionnaireFunctions.AddQuestionnaire(info, new QuestionnaireRecord { TemplateName = "Asbestos awareness", LinkId = person, LinkType = "Personnel" })["Id"]);

			Assert.Equal(new[] { "Asbestos awareness", "Site induction" }, QuestionnaireFunctions.GetQuestionnaires(info, person.ToString()).Select(q => q.TemplateName).OrderBy(n => n));
			Assert.True(await QuestionnaireFunctions.CheckForOutstandingQuestionnairesAgainstPersonnel(info, person.ToString()));

			QuestionnaireFunctions.DeleteQuestionnaire(info, pending);
			Assert.False(await QuestionnaireFunctions.CheckForOutstandingQuestionnairesAgainstPersonnel(info, person.ToString()));
		}
	}
}
