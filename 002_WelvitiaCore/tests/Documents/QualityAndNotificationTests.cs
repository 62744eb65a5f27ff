/*
 * Tests the quality questionnaire wizard and notification tasks. GetWizardExpression turns a
 * four-row questionnaire definition into one prompt per row, grouped into steps by a column.
 * GetDataResponse writes wizard answers back into a table, and the answers stored there become
 * defaults in a later expression. The last test converts notification tasks and their attachments
 * between internal and shared types, and checks the extension lists for each attachment type.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;
using Welvitia.Core.Models;
using Welvitia.Core.Properties;
using Xunit;

namespace Welvitia.Core.Documents.Tests
{
	public class QualityAndNotificationTests
	{
		/// <summary>
		/// Four item kinds by Tipo, as the expected expressions show: 1 decimal, 2 list, 0 free
		/// text, 3 boolean. The first two groups differ only in case yet share step 1, and the list
		/// definition contains a blank line.
		/// </summary>
		static DataTable Items()
		{
			var table = new DataTable();
			table.Columns.Add("Id", typeof(int));
			table.Columns.Add("Texto", typeof(string));
			table.Columns.Add("Tipo", typeof(int));
			table.Columns.Add("RespuestaRequerida", typeof(bool));
			table.Columns.Add("PermitirDecimales", typeof(bool));
			table.Columns.Add("Minimo", typeof(decimal));
			table.Columns.Add("Maximo", typeof(decimal));
			table.Columns.Add("RespuestaMultiple", typeof(bool));
			table.Columns.Add("DefinicionRespuesta", typeof(string));
			table.Columns.Add("Grupo", typeof(string));
			table.Rows.Add(1, "Temperatura <ºC>", 1, true, true, 0m, 90m, false, null, "Horno");
			table.Rows.Add(2, "Defectos", 2, false, false, null, null, true, "A;Arañazo\n\nG;Golpe", "horno");
			table.Rows.Add(3, "Observaciones", 0, false, false, null, 50m, false, null, "Final");
			table.Rows.Add(4, "Conforme", 3, true, false, null, null, false, null, "Final");
			return table;
		}

		[Fact]
		public void GetWizardExpression_OneItemPerRowAndStepPerGroup()
		{
			string expression = new QualityQuestionnaires().GetWizardExpression(Items(), "Control", "Grupo");
			// Prompts are separated by a space and a newline, so the split leaves one entry per
			// item.
			string[] items = expression.Split(new[] { " \n" }, StringSplitOptions.RemoveEmptyEntries);
			Assert.Equal(4, items.Length);
			// The angle brackets in the item text are expected to become hyphens in the prompt.
			Assert.Equal("<? NAME='1' TEXT='Temperatura -ºC-' TYPE='DECIMAL' MINVALUE='0' MAXVALUE='90' REQUIRED=1 STEP='1' STEPCAPTION='Control' STEPTEXT='Horno' >", items[0]);
			// The blank line in DefinicionRespuesta is dropped and the options are joined with |;
			// a multiple-answer list gets LISTMULTISELECT and four rows.
			Assert.Equal("<? NAME='2' TEXT='Defectos' TYPE='STRING' ROWS='4' LISTMULTISELECT='1' LIST='A;Arañazo|G;Golpe' STEP='1' STEPCAPTION='Control' STEPTEXT='Horno' >", items[1]);
			// Maximo on free text becomes LENGTH, together with a style forbidding the quote and
			// angle-bracket characters.
			Assert.Equal("<? NAME='3' TEXT='Observaciones' TYPE='STRING' STYLE=\"INVALIDCHARACTERS;'<>\" LENGTH='50' STEP='2' STEPCAPTION='Control' STEPTEXT='Final' >", items[2]);
			Assert.Equal("<? NAME='4' TEXT='Conforme' TYPE='BOOLEAN' REQUIRED=1 STEP='2' STEPCAPTION='Control' STEPTEXT='Final' >", items[3]);
			// Free text without a limit gets 2048 characters on 4 rows.
			var noLimit = Items(); noLimit.Rows[2]["Maximo"] = DBNull.Value;
			// A null caption gives an empty STEPCAPTION.
			Assert.Contains("LENGTH='2048' ROWS='4' STEP='2' STEPCAPTION='' STEPTEXT='Final'", new QualityQuestionnaires().GetWizardExpression(noLimit, null, "Grupo"));
			// Without a group column every item stays on step 0.
			Assert.Equal(4, Regex.Matches(new QualityQuestionnaires().GetWizardExpression(Items()), "STEP='0' STEPCAPTION='' STEPTEXT='' ").Count);
		}

		[Fact]
		public void GetDataResponse_MapsWizardAnswers()
		{
			var questionnaire = new QualityQuestionnaires();
			// Answers can come in any order and are matched by Field against each row's Id.
			var answers = new List<DataField>
			{
				new DataField { Field = "2", Value = "golpe\nOtro" },
				new DataField { Field = "3", Value = "Sin novedad" },
				new DataField { Field = "4", Value = true },
				new DataField { Field = "1", Value = 36.6m },
			};
			// Passing true keeps the row Ids, while the insert call below leaves every Id null.
			// List answers match options by description ignoring case, unknown ones such as Otro
			// are dropped, and the whole code;description option is stored. Decimal 36.6 is stored
			// as text, and true as 1.
			DataTable updated = questionnaire.GetDataResponse(Items(), answers, true);
			Assert.Equal(new object[] { "36.6", "G;Golpe", "Sin novedad", "1" }, updated.Rows.Cast<DataRow>().Select(r => r["Respuesta"]).ToArray());
			Assert.Equal(2, updated.Rows[1]["Id"]);
			// Editing: the stored answers become the wizard defaults.
			Assert.Contains("LIST='A;Arañazo|G;Golpe' DEFAULT='Golpe' ", questionnaire.GetWizardExpression(updated, null, "Grupo"));
			Assert.Contains("TYPE='BOOLEAN' DEFAULT='1' ", questionnaire.GetWizardExpression(updated, null, "Grupo"));

			// A null answer leaves DBNull in Respuesta.
			DataTable inserted = questionnaire.GetDataResponse(Items(), new List<DataField> { new DataField { Field = "4", Value = null } });
			Assert.Equal(DBNull.Value, inserted.Rows[3]["Respuesta"]);
			Assert.All(inserted.Rows.Cast<DataRow>(), r => Assert.True(r.IsNull("Id")));

			// StatusName ignores case and maps null to Pending.
			Assert.Equal(Resources.Accepted, QualityQuestionnaires.StatusName("a"));
			Assert.Equal(Resources.Rejected, QualityQuestionnaires.StatusName("R"));
			Assert.Equal(Resources.Pending, QualityQuestionnaires.StatusName(null));
		}

		[Fact]
		public void NotificationTask_ConvertsAttachmentsBothWays()
		{
			// Two attachments show that each element is converted, not just the list.
			var task = new NotificationTaskInternal { AttachmentsList = new List<NotificationAttachmentInternal> { new NotificationAttachmentInternal(), new NotificationAttachmentInternal() } };
			NotificationTask shared = task.ToNotificationTask();
			Assert.IsNotType<NotificationTaskInternal>(shared);
			Assert.Equal(2, shared.AttachmentsList.Count);
			Assert.All(shared.AttachmentsList, a => Assert.IsType<NotificationAttachment>(a));

			NotificationTaskInternal back = shared.ToNotificationTaskInternal();
			Assert.Equal(2, back.AttachmentsList.Count);
			Assert.All(back.AttachmentsList, a => Assert.IsType<NotificationAttachmentInternal>(a));
			// A null attachments list stays null instead of becoming empty.
			Assert.Null(new NotificationTaskInternal().ToNotificationTask().AttachmentsList);

			// Report content allows only pdf and fixed content has an empty list; on the server,
			// dynamic content also admits xls.
			Assert.Equal("xlsx", NotificationAttachmentType.DynamicContent.AllowedExtension());
			Assert.Equal("pdf", NotificationAttachmentType.ReportContent.AllowedExtension());
			Assert.Equal("", NotificationAttachmentType.FixedContent.AllowedExtension());
			Assert.Equal("xls,xlsx", NotificationAttachmentType.DynamicContent.AllowedServerExtension());
			Assert.Equal("", NotificationAttachmentType.ReportContent.AllowedServerExtension());
		}
	}
}
