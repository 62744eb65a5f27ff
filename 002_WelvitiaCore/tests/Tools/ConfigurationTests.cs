/*
 * Tests the configuration helpers in Utils and the WizardParameters template engine. Each test
 * first switches to the invariant culture, so numbers and dates in the expected strings do not
 * depend on the machine. The Utils tests cover company database names, parsing field and table
 * aliases, escaping LIKE patterns, renaming table prefixes, permission strings, the
 * modified-properties flag string, reading link fields from a condition, and date and email
 * checks. The wizard tests parse parameter definitions into DataSet tables, then feed those tables
 * and a company parameters table to GetParameters to fill an SQL sentence and report values. They
 * also check the GenerarFechas and GenerarValores data generators.
 */
using System;
using System.Data;
using System.Globalization;
using System.Linq;
using Welvitia.Core.Configuration;
using Xunit;
using R = Welvitia.Core.Properties.Resources;

namespace Welvitia.Core.Tools.Tests
{
    public class ConfigurationTests
    {
        /// <summary>
        /// xUnit builds a new instance for every test, so this runs before each one.
        /// </summary>
        public ConfigurationTests()
        {
            CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
        }

        [Fact]
        public void UtilsNamesCompaniesTablesAndAliases()
        {
            // The id is padded to four digits after "Emp".
            Assert.Equal("Emp0007", Utils.GetCompanyDatabase(7));
            // Parsing ignores case, and a name without a number gives 0.
            Assert.Equal(12, Utils.GetCompanyId("EMP0012"));
            Assert.Equal(0, Utils.GetCompanyId("Master"));

            // The dbo schema part is dropped and the brackets come off the alias.
            var field = Utils.GetDataFieldAlias("Emp0001.dbo.Clientes.Nombre AS [N]");
            Assert.Equal(new[] { "Emp0001", "Clientes", "Nombre", "N" }, new[] { field.Database, field.Table, field.Field, field.Alias });
            // The fully bracketed form parses to the same parts.
            Assert.Equal("Emp0001", Utils.GetDataFieldAlias("[Emp0001].[dbo].[Clientes].[Nombre]").Database);
            // With true, each remaining part is bracketed and the alias is kept. Only the
            // dot-separated parts the input named are written back.
            Assert.Equal("[Emp0001].[Clientes].[Nombre] AS [N]", Utils.GetFieldAlias("Emp0001.Clientes.Nombre AS N", true));
            // An expression keeps only its alias; without one it stays as written.
            Assert.Equal("Total", Utils.GetFieldAlias("SUM(Importe) AS Total"));
            Assert.Equal("SUM(Importe)", Utils.GetFieldAlias("SUM(Importe)"));
            // The table parser skips dbo in the same way.
            var table = Utils.GetDataTableAlias("[Emp0001].[dbo].[Notas] AS [n]");
            Assert.Equal(new[] { "Notas", "n" }, new[] { table.Table, table.Alias });

            // The LIKE wildcards %, _ and [ are each wrapped in brackets so they match literally,
            // while ] is left alone, giving "10%_[a]" → "10[%][_][[]a]".
            Assert.Equal("10[%][_][[]a]", Utils.GetLikeWithoutPattern("10%_[a]"));
            // Only the table used as a column prefix, bracketed or not, is replaced and bracketed.
            // NotasX and the bare "FROM Notas" stay as written.
            Assert.Equal("SELECT [N2].Id, [N2].Fecha, NotasX.Id FROM Notas", Utils.ReplaceTable("SELECT Notas.Id, [Notas].Fecha, NotasX.Id FROM Notas", "Notas", "N2"));
            // With true, the scheme is changed to https.
            Assert.Equal("https://host.local/", Utils.FormatURI("http://host.local/", true));
        }

        [Fact]
        public void UtilsLocksTablesByPermissionsAndName()
        {
            // Permission flags by position: Read(0) Add(1) Modify(2).
            Assert.True(Utils.AllowImportDataInTable("Clientes", "1010000"));
            // Read alone is not enough to import.
            Assert.False(Utils.AllowImportDataInTable("Clientes", "1000000"));
            // CFG_Tablas is refused even with every flag set, so the table name alone blocks the
            // import here.
            Assert.False(Utils.AllowImportDataInTable("CFG_Tablas", "1111111"));
            // Lineas is refused despite full rights, while Articulos passes with only Modify set.
            Assert.False(Utils.AllowAutoModificationsInTable("Lineas", "1111111"));
            Assert.True(Utils.AllowAutoModificationsInTable("Articulos", "0010000"));

            var data = new DataTable();
            data.Columns.Add("PropiedadesModificadas", typeof(string));
            // The row starts as DBNull, so the first set must build the flag string from nothing.
            var row = data.Rows.Add(DBNull.Value);
            // Each property is one character, counted from the right. Setting Visible gives "001".
            // Setting Required then gives "101", and clearing Visible leaves "100".
            Utils.SetModifiedPropertyField(PredefinedFieldEditableProperties.Visible, true, row);
            Assert.Equal("001", row["PropiedadesModificadas"]);
            Utils.SetModifiedPropertyField(PredefinedFieldEditableProperties.Required, true, row);
            Utils.SetModifiedPropertyField(PredefinedFieldEditableProperties.Visible, false, row);
            Assert.Equal("100", row["PropiedadesModificadas"]);
            Assert.True(Utils.IsModifiedPropertyField(PredefinedFieldEditableProperties.Required, row));
            // None never counts as modified.
            Assert.False(Utils.IsModifiedPropertyField(PredefinedFieldEditableProperties.None, row));
        }

        [Fact]
        public void UtilsReadsLinkFieldsFromCondition()
        {
            // The expected results show how conditions are read. Only comparisons on the given
            // table are collected, bare or bracketed, on either side of "=". Quoted values become
            // strings, numbers become decimals and #…# becomes a DateTime.
            var fields = Utils.GetLinkFieldsFromCondition("Clientes", "Clientes.Codigo = '0001' AND [Clientes].[Activo]=1 AND 5 = Clientes.Grupo AND Otros.X = 2 AND Clientes.Alta = #2024-01-31#");
            Assert.Equal(new[] { "Codigo", "Activo", "Grupo", "Alta" }, fields.Select(f => f.Field).ToArray());
            Assert.Equal(new object[] { "0001", 1m, 5m, new DateTime(2024, 1, 31) }, fields.Select(f => f.Value).ToArray());
            // When no field of the table appears, the result is null, not an empty list.
            Assert.Null(Utils.GetLinkFieldsFromCondition("Clientes", "Otros.X = 2"));
        }

        [Fact]
        public void UtilsValidatesDatesAndEmails()
        {
            DateTime d1 = new DateTime(2024, 1, 1), d10 = new DateTime(2024, 1, 10);
            // A valid range gives null; otherwise the localized message is returned.
            Assert.Null(Utils.ValidateRangeDates(d1, d10));
            Assert.Equal(string.Format(R.ValidateDates_EndEqualOrLaterThanStart, R.ValidateDates_DateEnd, R.ValidateDates_DateStart), Utils.ValidateRangeDates(d10, d1));
            // A start time without an end time is an error.
            Assert.Equal(string.Format(R.ValidateDates_Date2RequiredWithDate1, R.ValidateDates_TimeStart, R.ValidateDates_TimeEnd), Utils.ValidateRangeDates(d1, d1, d1.AddHours(9)));
            // On the same day, an end time before the start time is refused.
            Assert.Equal(string.Format(R.ValidateDates_EndLaterThanStartOfDay, R.ValidateDates_TimeEnd, R.ValidateDates_TimeStart), Utils.ValidateRangeDates(d1, d1, d1.AddHours(10), d1.AddHours(9)));

            // The first pair must lie inside the second pair. Days 3–4 fit in 1–10; 1–11 does not.
            Assert.Null(Utils.ValidateIntervalDates(d1.AddDays(2), d1.AddDays(3), d1, d10));
            Assert.Equal(string.Format(R.ValidateDates_DatesMustBeInInterval, R.ValidateDates_DatesOfContent, R.ValidateDates_DatesOfInterval),
                Utils.ValidateIntervalDates(d1, d10.AddDays(1), d1, d10));

            // Whole days that share a day overlap; time ranges that only touch do not.
            Assert.True(Utils.ValidateOverlapDates(d1, d10, d10, d10.AddDays(10)));
            // Days 1–9 against 10–20 share no day.
            Assert.False(Utils.ValidateOverlapDates(d1, d10.AddDays(-1), d10, d10.AddDays(10)));
            // 8–12 and 12–14 only touch, so they do not overlap. Moving the start to 11, as in the
            // next case, makes them overlap.
            Assert.False(Utils.ValidateOverlapDates(d1, d1, d1.AddHours(8), d1.AddHours(12), d1, d1, d1.AddHours(12), d1.AddHours(14)));
            Assert.True(Utils.ValidateOverlapDates(d1, d1, d1.AddHours(8), d1.AddHours(12), d1, d1, d1.AddHours(11), d1.AddHours(14)));

            // Several addresses separated by ";" are accepted when each one is valid.
            Assert.True(Utils.ValidateEmail("ana@correo.es;b.c@d.com"));
            // A domain without a dot, a "<" in the address and a blank string are each refused.
            Assert.False(Utils.ValidateEmail("ana@correo"));
            Assert.False(Utils.ValidateEmail("a<b@correo.es"));
            Assert.False(Utils.ValidateEmail(" "));
        }

        /// <summary>
        /// "&lt;?" tags define named parameters with text, type, required flag, default and a LIST
        /// of "text;key" items separated by "|". A tag without "?" gives a label row with an empty
        /// name.
        /// </summary>
        private const string Wizard = "<? NAME='Desde' TEXT='Desde fecha' TYPE='System.DateTime' REQUIRED=true DEFAULT='2024-01-01'>"
            + "< TEXT='Filtros'><? NAME='Serie' TYPE='System.String' LIST='Serie A;A|Serie B;B'>";

        [Fact]
        public void WizardParametersFillReportSentence()
        {
            var wizardParameters = new WizardParameters();
            // Definitions become rows in the order written, label included.
            DataSet wizard = wizardParameters.GetParametersWizard(Wizard);
            DataTable rows = wizard.Tables[WizardParameters.TABLE_PARAMETERS_WIZARD];
            Assert.Equal(new[] { "Desde", "", "Serie" }, rows.Rows.Cast<DataRow>().Select(r => Convert.ValueToString(r["Name"])).ToArray());
            Assert.True(WizardParameters.IsLabelStyleParameter(rows.Rows[1]));
            Assert.Equal(true, rows.Rows[0]["Required"]);

            var company = new DataSet();
            // "<@" tags define the company columns, filled here with one row. The sentence names
            // it "PAIS", so names are matched regardless of case.
            company.Tables.Add(wizardParameters.CreateSchemaParametersCompany("<@ NAME='Pais' TYPE='System.String' LENGTH=3>"));
            company.Tables[0].Rows.Add("ES");
            // Each "<? NAME>…</?>" or "<@ NAME>…</@>" section has its {0} replaced by the value.
            // The whole section is dropped when the value is empty.
            const string sentence = "SELECT * FROM Notas WHERE Tipo = 'C' <? NAME='Desde'>AND Fecha >= '{0}'</?> <? NAME='Serie'>AND Serie = '{0}'</?> <@ NAME='PAIS'>AND Pais = '{0}'</@> ORDER BY Fecha";

            // The empty optional Serie drops its condition; the required Desde takes its default.
            DataSet result = wizardParameters.GetParameters(sentence, wizard, company);
            DataRow sql = result.Tables[WizardParameters.TABLE_PARAMETERS_SQL].Rows[0];
            Assert.Equal("Datos", sql["Name"]);
            // The expected text has single spaces where the Serie section was removed.
            Assert.Equal("SELECT * FROM Notas WHERE Tipo = 'C' AND Fecha >= '2024-01-01' AND Pais = 'ES' ORDER BY Fecha", sql["Value"]);

            // The user picks "Serie B": its key goes to the SQL and its text to the report parameters.
            rows.Rows[2]["Value"] = "Serie B";
            // The true argument adds the report parameters table to the result.
            result = wizardParameters.GetParameters(sentence, wizard, company, true);
            Assert.Equal("SELECT * FROM Notas WHERE Tipo = 'C' AND Fecha >= '2024-01-01' AND Serie = 'B' AND Pais = 'ES' ORDER BY Fecha",
                result.Tables[WizardParameters.TABLE_PARAMETERS_SQL].Rows[0]["Value"]);
            DataRow report = result.Tables[WizardParameters.TABLE_PARAMETERS_REPORT].Rows[0];
            // The report keeps the typed DateTime, and a list parameter's text goes under its name
            // plus "_Texto".
            Assert.Equal(new DateTime(2024, 1, 1), report["Desde"]);
            Assert.Equal("Serie B", report["Serie_Texto"]);
        }

        [Fact]
        public void WizardParametersGenerateDotNetDatesAndValues()
        {
            var wizardParameters = new WizardParameters();
            // The SQL row is still named "Datos" although the block says 'Prm_x'.
            // "M,1,2,2023,2024" reads as month interval, months 1 to 2, years 2023 to 2024.
            DataSet query = wizardParameters.GetParameters("<SQL name='Prm_x'>SELECT 1 FROM T</SQL><DOTNET name='GenerarFechas' param='M,1,2,2023,2024'></DOTNET>", null);
            Assert.Equal("Datos", query.Tables[WizardParameters.TABLE_PARAMETERS_SQL].Rows[0]["Name"]);
            var data = new DataSet();
            wizardParameters.GenerateDataDotNet(null, query.Tables[WizardParameters.TABLE_PARAMETERS_DOTNET], null, data);
            // Months 1..2 of each year, unless "T" asks for the continuous run.
            Assert.Equal(new[] { "2023-01", "2023-02", "2024-01", "2024-02" },
                data.Tables["Fechas"].Rows.Cast<DataRow>().Select(r => ((DateTime)r["Fecha"]).ToString("yyyy-MM")).ToArray());

            var dotNet = query.Tables[WizardParameters.TABLE_PARAMETERS_DOTNET];
            dotNet.Rows[0]["Param"] = "M,1,2,2023,2024,T";
            data = new DataSet();
            wizardParameters.GenerateDataDotNet(null, dotNet, null, data);
            // The continuous run goes from January 2023 to February 2024: 12 + 2 = 14 months.
            Assert.Equal(14, data.Tables["Fechas"].Rows.Count);

            dotNet.Rows[0]["Name"] = "GenerarValores";
            // Each "name,from,to" group separated by "|" makes a column. The rows are every
            // combination, A 1..2 × B 0..1 = 4, with A changing slowest.
            dotNet.Rows[0]["Param"] = "A,1,2|B,0,1";
            data = new DataSet();
            wizardParameters.GenerateDataDotNet(null, dotNet, null, data);
            Assert.Equal(new[] { "1-0", "1-1", "2-0", "2-1" }, data.Tables["Valores"].Rows.Cast<DataRow>().Select(r => $"{r["A"]}-{r["B"]}").ToArray());

            dotNet.Rows[0]["Name"] = "GenerarFechas";
            // An unknown interval letter is refused with the localized message.
            dotNet.Rows[0]["Param"] = "X,1,2";
            Assert.Equal(R.GenerateDates_InvalidIntervalDate, Assert.ThrowsAny<Exception>(() => wizardParameters.GenerateDataDotNet(null, dotNet, null, new DataSet())).Message);
        }
    }
}
