/*
 * Turns tag-marked report expressions into ADO.NET tables for a parameter wizard and its queries.
 * GetParametersWizard reads <? ...> tags, and < ...> tags as labels, into Parametros rows whose
 * Default, Value and ValueText are filled afterwards, and CreateSchemaParametersCompany derives
 * PRM_Empresa columns from <@ ...> tags. GetParameters then splits the expression into SQL and
 * DOTNET blocks, resolves the conditional fragments of each query from those values, and can add a
 * one-row PRM_Informe table. GenerateDataDotNet runs the DOTNET rows against that row to build
 * date, value and calendar tables. Resolving a value writes defaults and list texts back into the
 * wizard rows.
 */
#region Imports

using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Welvitia.Core.Models;

#endregion

namespace Welvitia.Core.Configuration
{
    public class WizardParameters
    {
        #region Constants
        /// <summary>
        /// Name of the table that GetParametersWizard fills with one row per parsed wizard tag. Its
        /// columns are set in CreateSchemaParametersWizard, and they decide which attributes a tag
        /// can carry.
        /// </summary>
        public const string TABLE_PARAMETERS_WIZARD = "Parametros";
        /// <summary>
        /// Name of the company table. EvaluateParametersCompany and GetSentenceSQL read only its
        /// first row, and CreateSchemaParametersCompany derives its columns from &lt;@ ...&gt;
        /// tags.
        /// </summary>
        public const string TABLE_PARAMETERS_COMPANY = "PRM_Empresa";
        public const string TABLE_PARAMETERS_ENVIRONMENT = "PRM_Entorno";
        /// <summary>
        /// Name of the single-row table GetTableParameters builds, with one column per non-label
        /// wizard parameter. GenerateDataDotNet looks parameter names up in this row.
        /// </summary>
        public const string TABLE_PARAMETERS_REPORT = "PRM_Informe";
        /// <summary>
        /// Names of the two tables GetParameters fills: one row per SQL block and one row per
        /// DOTNET block of the expression.
        /// </summary>
        public const string TABLE_PARAMETERS_SQL = "PRM_SQL";
        public const string TABLE_PARAMETERS_DOTNET = "PRM_DotNet";

        /// <summary>
        /// Style value that marks a wizard row as a plain label. GetParametersWizard sets it for
        /// &lt; ...&gt; tags, and Properties_Parameter gives such rows no data column.
        /// </summary>
        private const string WIZARD_LABEL_STYLE = "label";
        #endregion

        #region Public data

        /// <summary>
        /// Compares the row's Style with the label style, ignoring case, so 'Label' and 'LABEL'
        /// also count. The row's table must have a Style column, or the DataRow indexer throws.
        /// </summary>
        public static bool IsLabelStyleParameter(DataRow rowParameter)
        {
            string style = Convert.ValueToString(rowParameter["Style"]);
            return style.Equals(WIZARD_LABEL_STYLE, StringComparison.OrdinalIgnoreCase);
        }

        #endregion

        #region Public functions

        /// <summary>
        /// Builds the empty wizard schema. GetParametersWizard walks these columns and reads, for
        /// each one, the tag attribute of the same name, so adding a column here is what makes a
        /// new attribute parseable. The column's type decides how SetValueAttribute converts the
        /// attribute text.
        /// </summary>
        private DataSet CreateSchemaParametersWizard()
        {
            try
            {
                DataSet schemaParameters = new DataSet();

                DataTable TablePrametros = schemaParameters.Tables.Add(TABLE_PARAMETERS_WIZARD);

                TablePrametros.Columns.Add("Name", typeof(string));
                TablePrametros.Columns.Add("Text", typeof(string));
                // Numeric and boolean columns receive the attribute text after Data.ValueToType
                // converts it to the column type. A value such as WIDTH=120 is therefore stored in
                // an int column, not as text.
                TablePrametros.Columns.Add("TextWidth", typeof(int));
                TablePrametros.Columns.Add("Type", typeof(string));
                TablePrametros.Columns.Add("Style", typeof(string));
                TablePrametros.Columns.Add("Margin", typeof(int));
                TablePrametros.Columns.Add("Width", typeof(int));
                TablePrametros.Columns.Add("Round", typeof(int));
                TablePrametros.Columns.Add("Length", typeof(int));
                TablePrametros.Columns.Add("Default", typeof(string));
                TablePrametros.Columns.Add("MinValue", typeof(int));
                TablePrametros.Columns.Add("MaxValue", typeof(int));
                TablePrametros.Columns.Add("Required", typeof(Boolean));
                TablePrametros.Columns.Add("Enabled", typeof(Boolean));
                TablePrametros.Columns.Add("ReadOnly", typeof(Boolean));
                TablePrametros.Columns.Add("Bindings", typeof(string));
                TablePrametros.Columns.Add("Tag", typeof(string));
                TablePrametros.Columns.Add("Table", typeof(string));
                TablePrametros.Columns.Add("Fields", typeof(string));
                TablePrametros.Columns.Add("Subprocess", typeof(string));
                TablePrametros.Columns.Add("Filter", typeof(string));
                TablePrametros.Columns.Add("Order", typeof(string));
                TablePrametros.Columns.Add("Field", typeof(string));
                TablePrametros.Columns.Add("FieldText", typeof(string));
                TablePrametros.Columns.Add("Rows", typeof(int));
                TablePrametros.Columns.Add("List", typeof(string));
                TablePrametros.Columns.Add("ListMultiSelect", typeof(Boolean));
                TablePrametros.Columns.Add("Step", typeof(int));
                TablePrametros.Columns.Add("StepText", typeof(string));
                TablePrametros.Columns.Add("StepCaption", typeof(string));
                // Value and ValueText are never read from the tag. SetValuesInParameterWizard
                // fills them later, and GetValueParameterWizard also writes resolved defaults and
                // list texts here.
                TablePrametros.Columns.Add("Value", typeof(string));
                TablePrametros.Columns.Add("ValueText", typeof(string));

                return schemaParameters;
            }
            catch (Exception exception)
            {
                throw exception;
            }
        }

        /// <summary>
        /// Creates the set that GetParameters returns. Each PRM_SQL row holds one named query with
        /// its Visible and UserConditions flags, and each PRM_DotNet row holds the name, method,
        /// parameter text and body of one DOTNET block.
        /// </summary>
        private DataSet CreateSchemaParametersSQL()
        {
            try
            {
                DataSet schemaParameters = new DataSet();

                DataTable tableParametersSQL = schemaParameters.Tables.Add(TABLE_PARAMETERS_SQL);
                tableParametersSQL.Columns.Add("Name", typeof(string));
                tableParametersSQL.Columns.Add("Value", typeof(string));
                tableParametersSQL.Columns.Add("Visible", typeof(Boolean));
                tableParametersSQL.Columns.Add("UserConditions", typeof(Boolean));

                DataTable tableParametersDotNet = schemaParameters.Tables.Add(TABLE_PARAMETERS_DOTNET);
                tableParametersDotNet.Columns.Add("Name", typeof(string));
                tableParametersDotNet.Columns.Add("Method", typeof(string));
                tableParametersDotNet.Columns.Add("Param", typeof(string));
                tableParametersDotNet.Columns.Add("Value", typeof(string));

                return schemaParameters;
            }
            catch (Exception exception)
            {
                throw exception;
            }
        }

        /// <summary>
        /// Builds an empty table named after table, with one column per non-label wizard row, using
        /// the naming rules of Properties_Parameter. Rows with FieldText or List also get a string
        /// companion column. Example: a row Desde with Type System.DateTime and a row Status with
        /// List 'A;1|B;2' yield the columns Desde, Status and Status_Texto. When the wizard table
        /// is missing, the result has no columns.
        /// </summary>
        private DataTable CreateSchemaParameters(DataSet dataParameters, string table)
        {
            try
            {
                DataTable dataParametersWizard = new DataTable(table);
                if (Data.ExistTable(dataParameters, TABLE_PARAMETERS_WIZARD))
                {
                    for (int i = 0; i <= dataParameters.Tables[TABLE_PARAMETERS_WIZARD].Rows.Count - 1; i++)
                    {
                        string field;
                        string type;
                        int width;
                        string fieldText;
                        bool forceText;
                        // The row index is passed so that an unusable name becomes Campo_ plus
                        // index + 1. GetTableParameters passes the same index, which keeps the
                        // generated names matching between the two loops.
                        Properties_Parameter(dataParameters.Tables[TABLE_PARAMETERS_WIZARD].Rows[i], i, out field, out type, out width, out fieldText, out forceText);
                        if (!string.IsNullOrEmpty(field))
                        {
                            // A repeated name keeps only its first column, and later rows with the
                            // same name map onto that column.
                            if (!dataParametersWizard.Columns.Contains(field)) dataParametersWizard.Columns.Add(CreateDataColumn(field, type, width));
                            if (!string.IsNullOrEmpty(fieldText))
                            {
                                // Text columns are always strings with width 0, so
                                // CreateDataColumn sets no MaxLength on them.
                                if (!dataParametersWizard.Columns.Contains(fieldText)) dataParametersWizard.Columns.Add(CreateDataColumn(fieldText, typeof(string).ToString(), 0));
                            }
                        }
                    }
                }

                return dataParametersWizard;
            }
            catch (Exception exception)
            {
                throw exception;
            }
        }

        /// <summary>
        /// Produces an opening company tag in the form that CreateSchemaParametersCompany reads
        /// back. Example: name 'RATE' with typeof(decimal) and Length 0 gives &lt;@ NAME='RATE'
        /// TYPE='System.Decimal'&gt;. With Length 10, the tag ends with LENGTH=10&gt;.
        /// </summary>
        public string CreateExpressionParameterCompany(string name, Type type, int Length = 0)
        {
            string expression = string.Format("<@ NAME='{0}' TYPE='{1}'", name, type.ToString());
            // LENGTH is written without quotes, and GetValueAttribute accepts that form by reading
            // up to the next space or '>'. A zero or negative length is left out.
            if (Length > 0) expression += " LENGTH=" + Length.ToString();
            expression += ">";

            return expression;
        }

        /// <summary>
        /// Derives the company table's columns from &lt;@ ...&gt; tags. Each tag with a NAME
        /// becomes a column, typed from TYPE (default 'string') and sized from LENGTH. No rows are
        /// added here. The whole text is upper-cased first, so names and type texts arrive in upper
        /// case. CreateDataColumn falls back to a category type, or to string, when Convert.ToType
        /// cannot resolve the type text.
        /// </summary>
        public DataTable CreateSchemaParametersCompany(string expression)
        {
            try
            {
                DataTable dataParameters = new DataTable(TABLE_PARAMETERS_COMPANY);
                // A null expression stays null through the null-conditional chain. Like a blank
                // one, it returns the table with no columns.
                expression = expression?.Replace(Environment.NewLine, " ").Trim().ToUpper();
                if (string.IsNullOrWhiteSpace(expression)) return dataParameters;

                // Matches '<@ ' followed by quoted strings or by runs of characters other than
                // quotes and '>'. A '>' inside a quoted value therefore does not end the tag, and
                // closing </@> tags never match.
                string patern = @"(?<tag><\@ (?:"".*?""|'.*?'|[^'"">]+)*>)";

                Regex regEx = new Regex(patern, RegexOptions.IgnoreCase | RegexOptions.Multiline);
                for (Match match = regEx.Match(expression); match.Success; match = match.NextMatch())
                {
                    string tag = match.Value;
                    // Tags without a NAME attribute add no column.
                    string name = GetValueAttribute("name", tag);
                    if (!string.IsNullOrEmpty(name))
                    {
                        // A missing LENGTH gives an empty string, which is passed through
                        // Convert.ValueToInt32. CreateDataColumn applies a width only when it is
                        // positive and the type is text.
                        string type = GetValueAttribute("type", tag, "string");
                        string width = GetValueAttribute("length", tag);
                        // The first tag with a given name decides the column. Later tags with the
                        // same name are ignored, even if their TYPE differs.
                        if (!dataParameters.Columns.Contains(name)) dataParameters.Columns.Add(CreateDataColumn(name, type, Convert.ValueToInt32(width)));
                    }
                }

                return dataParameters;
            }
            catch (ArgumentException argumentException)
            {
                throw argumentException;
            }
        }

        /// <summary>
        /// Expands two packed style columns of the first company row into one string column per
        /// item name. The item at list position i (counting from 0) receives
        /// Parameters.ValuePart(packed, i + 1, ';'). For ESTILOS_INFORMES, TITULO_COLOR_FONDO gets
        /// part 1, TITULO_COLOR_TEXTO part 2, and COLOR_TEXTO3 part 12.
        /// </summary>
        public void EvaluateParametersCompany(DataTable dataParameters)
        {
            if (!Data.ExistRows(dataParameters)) return;

            // Each expansion runs only when its packed column exists, so a company schema without
            // that column gains no derived columns.
            if (dataParameters.Columns.Contains("ESTILOS_FORMULARIOS"))
            {
                EvaluateParametersCompany_Values(dataParameters, "ESTILOS_FORMULARIOS", new List<string>() { "POSICIONFISCAL", "COLOR_FONDO1", "COLOR_TEXTO1", "COLOR_FONDO2", "COLOR_TEXTO2", "COLOR_FONDO3", "COLOR_TEXTO3", "CAPITULOS_COLOR_FONDO", "CAPITULOS_COLOR_TEXTO", "PARTIDAS_COLOR_FONDO", "PARTIDAS_COLOR_TEXTO", "COMENTARIOS_COLOR_FONDO", "COMENTARIOS_COLOR_TEXTO", "ARTICULOS_COLOR_FONDO", "ARTICULOS_COLOR_TEXTO" });
            }
            if (dataParameters.Columns.Contains("ESTILOS_INFORMES"))
            {
                EvaluateParametersCompany_Values(dataParameters, "ESTILOS_INFORMES", new List<string>() { "TITULO_COLOR_FONDO", "TITULO_COLOR_TEXTO", "SUBTITULO_COLOR_FONDO", "SUBTITULO_COLOR_TEXTO", "TOTALES_COLOR_FONDO", "TOTALES_COLOR_TEXTO", "COLOR_FONDO1", "COLOR_TEXTO1", "COLOR_FONDO2", "COLOR_TEXTO2", "COLOR_FONDO3", "COLOR_TEXTO3" });
            }
        }
        /// <summary>
        /// Each derived column is named from the packed column name, an underscore and the item
        /// name, for example ESTILOS_FORMULARIOS_COLOR_FONDO1.
        /// </summary>
        private void EvaluateParametersCompany_Values(DataTable dataParameters, string parameter, List<string> values)
        {
            string valuesParameter = Convert.ValueToString(dataParameters.Rows[0][parameter]);
            for (int i = 0; i < values.Count; i++)
            {
                string column = string.Format("{0}_{1}", parameter, values[i]);
                // Existing derived columns are reused, so a second call to
                // EvaluateParametersCompany only overwrites their values.
                if (!dataParameters.Columns.Contains(column)) dataParameters.Columns.Add(column, typeof(string));
                dataParameters.Rows[0][column] = Parameters.ValuePart(valuesParameter, i + 1, ';');
            }
        }

        /// <summary>
        /// Base environment columns shared by every report type. Logotipo holds bytes, IdUsuario
        /// and IdGrupo are short, and Divisas.NumDecimales is a byte, so values assigned to these
        /// columns must convert to those types.
        /// </summary>
        private static DataTable CreateSchemaParametersEnvironment()
        {
            DataTable dataParameters = new DataTable(TABLE_PARAMETERS_ENVIRONMENT);

            dataParameters.Columns.Add("Empresa", typeof(string));
            dataParameters.Columns.Add("Direccion", typeof(string));
            dataParameters.Columns.Add("CodigoPostal", typeof(string));
            dataParameters.Columns.Add("Poblacion", typeof(string));
            dataParameters.Columns.Add("Provincia", typeof(string));
            dataParameters.Columns.Add("CodPais", typeof(string));
            // Dotted names such as Paises.Nombre are plain column names, and DataTable treats the
            // dot as part of the name.
            dataParameters.Columns.Add("Paises.Nombre", typeof(string));
            dataParameters.Columns.Add("CIF", typeof(string));
            dataParameters.Columns.Add("Telefono1", typeof(string));
            dataParameters.Columns.Add("Telefono2", typeof(string));
            dataParameters.Columns.Add("Telefono3", typeof(string));
            dataParameters.Columns.Add("Fax", typeof(string));
            dataParameters.Columns.Add("Email", typeof(string));
            dataParameters.Columns.Add("Web", typeof(string));
            dataParameters.Columns.Add("NombreFiscal", typeof(string));
            dataParameters.Columns.Add("InformacionLegal", typeof(string));
            dataParameters.Columns.Add("OtraInformacion", typeof(string));
            dataParameters.Columns.Add("Observaciones", typeof(string));
            dataParameters.Columns.Add("NombreDimension1", typeof(string));
            dataParameters.Columns.Add("NombreDimension2", typeof(string));
            dataParameters.Columns.Add("NombreDimension3", typeof(string));
            dataParameters.Columns.Add("NombreDimension4", typeof(string));
            dataParameters.Columns.Add("NombreDimension5", typeof(string));
            dataParameters.Columns.Add("NombreDimension6", typeof(string));
            dataParameters.Columns.Add("NombreDimension7", typeof(string));
            dataParameters.Columns.Add("NombreDimension8", typeof(string));
            dataParameters.Columns.Add("CulturaEmpresa", typeof(string));
            dataParameters.Columns.Add("Logotipo", typeof(byte[]));

            dataParameters.Columns.Add("IdUsuario", typeof(short));
            dataParameters.Columns.Add("Cuenta", typeof(string));
            dataParameters.Columns.Add("Usuario", typeof(string));
            dataParameters.Columns.Add("IdiomaUsuario", typeof(string));

            dataParameters.Columns.Add("IdGrupo", typeof(short));
            dataParameters.Columns.Add("Grupo", typeof(string));

            dataParameters.Columns.Add("CodDivisa", typeof(string));
            dataParameters.Columns.Add("Divisas.NumDecimales", typeof(byte));
            dataParameters.Columns.Add("Divisas.Simbolo", typeof(string));

            return dataParameters;
        }

        /// <summary>
        /// Adds the columns for a report type on top of the base set. Only ReportType.Information
        /// adds any (Titulo, Proceso, VerFiltros). The other listed types, and any unlisted value,
        /// keep the base set.
        /// </summary>
        public static DataTable CreateSchemaParametersEnvironment(ReportType reportType)
        {
            DataTable dataParameters = CreateSchemaParametersEnvironment();

            switch (reportType)
            {
                case ReportType.Unknown:
                    break;
                case ReportType.Information:
                    dataParameters.Columns.Add("Titulo", typeof(string));
                    dataParameters.Columns.Add("Proceso", typeof(string));
                    dataParameters.Columns.Add("VerFiltros", typeof(bool));
                    break;
                case ReportType.Listing:
                    break;
            }
            return dataParameters;
        }

        /// <summary>
        /// Replaces all rows of an environment table with one row filled from environment, and
        /// returns that row. The table must already have the columns written here, normally from
        /// CreateSchemaParametersEnvironment, or the DataRow indexer throws. Columns not assigned
        /// here, such as the currency, culture, logo and dimension names, keep the new row's
        /// defaults.
        /// </summary>
        public static DataRow LoadParametersEnvironment(DataTable dataParameters, Models.EnvironmentParametersInternal environment, short userID = 0, string userAccount = null)
        {
            // Clearing first keeps the table at exactly one row, even when it is loaded again.
            dataParameters.Clear();
            DataRow row = dataParameters.NewRow();
            row["Empresa"] = environment.Company;
            row["Direccion"] = environment.Address;
            row["CodigoPostal"] = environment.ZipCode;
            row["Poblacion"] = environment.City;
            row["Provincia"] = environment.State;
            row["CodPais"] = environment.CodeCountry;
            row["Paises.Nombre"] = environment.Country;
            row["CIF"] = environment.VATNumber;
            row["Telefono1"] = environment.Phone1;
            row["Telefono2"] = environment.Phone2;
            row["Telefono3"] = environment.Phone3;
            row["Fax"] = environment.Fax;
            row["Email"] = environment.Email;
            row["Web"] = environment.Web;
            row["NombreFiscal"] = environment.VATName;
            row["InformacionLegal"] = environment.LegalInfo;
            row["OtraInformacion"] = environment.OtherInfo;
            row["Observaciones"] = environment.Observations;

            row["Usuario"] = environment.User;

            row["IdGrupo"] = environment.IdGroup;
            row["Grupo"] = environment.Group;

            // The user id and account come from the arguments, not from environment. With the
            // default arguments, the id is 0.
            row["IdUsuario"] = userID;
            row["Cuenta"] = userAccount;

            dataParameters.Rows.Add(row);

            return row;

        }

        /// <summary>
        /// tagStart is inserted into the pattern without escaping, so the caller must escape regex
        /// metacharacters, as GetParametersWizard does with \?. The pattern also requires a space
        /// right after tagStart.
        /// </summary>
        public static Match GetMatchTag(string expression, string tagStart)
        {
            string patern = GetExpressionMatchTag("tag", tagStart);
            return Regex.Match(expression, patern, RegexOptions.IgnoreCase | RegexOptions.Multiline);
        }
        /// <summary>
        /// Joins one named group per start text into a single alternation: tag1 for the first, tag2
        /// for the second, and so on. A caller iterates the result with NextMatch and checks which
        /// tagN group succeeded. Example: { "\?", "" } matches both &lt;? ...&gt; and &lt; ...&gt;
        /// tags, as tag1 and tag2.
        /// </summary>
        public static Match GetMatchTags(string expression, string[] tagsStart)
        {
            StringBuilder patern = new StringBuilder();
            for (int i = 0; i < tagsStart.Length; i++)
            {
                patern.Append("|");
                patern.Append(GetExpressionMatchTag(string.Format("tag{0}", i + 1), tagsStart[i]));
            }

            // Substring(1) drops the '|' added before the first alternative. An empty tagsStart
            // array leaves an empty pattern text, and Substring(1) then throws.
            return Regex.Match(expression, patern.ToString().Substring(1), RegexOptions.IgnoreCase | RegexOptions.Multiline);
        }
        private static string GetExpressionMatchTag(string tagName, string tagStart)
        {
            // The tag body accepts double- or single-quoted strings, matched lazily, and runs of
            // characters other than quotes and '>', repeated until the closing '>'. The callers
            // pass RegexOptions.Multiline, which only affects ^ and $, and the pattern uses
            // neither.
            return string.Format(@"(?<{0}><{1} (?:"".*?""|'.*?'|[^'"">]+)*>)", tagName, tagStart);
        }

        /// <summary>
        /// Parses every &lt;? ...&gt; tag, and every &lt; ...&gt; tag as a label, into a row of the
        /// wizard schema. A blank expression returns null. Any exception also returns null, after
        /// being written to the console. Closing &lt;/?&gt; tags and &lt;@ ...&gt; company tags
        /// match neither alternative, so they add no rows.
        /// </summary>
        public DataSet GetParametersWizard(string expression)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(expression)) return null;

                DataSet dataParameters = CreateSchemaParametersWizard();
                // Attributes may span lines. Joining the lines keeps GetValueAttribute's
                // space-delimited search working.
                expression = expression.Replace(Environment.NewLine, " ");

                for (Match match = GetMatchTags(expression, new string[] { @"\?", "" }); match.Success; match = match.NextMatch())
                {
                    DataRow newRow = dataParameters.Tables[TABLE_PARAMETERS_WIZARD].NewRow();
                    string tag = match.Value;

                    foreach (DataColumn column in dataParameters.Tables[TABLE_PARAMETERS_WIZARD].Columns)
                    {
                        switch (column.ColumnName.ToLower())
                        {
                            // Value and ValueText are left DBNull here; the wizard's later steps
                            // fill them.
                            case "value":
                            case "valuetext":
                                break;
                            case "style":
                                // Any < ...> tag becomes a label, whatever its STYLE attribute
                                // says. A <? ...> tag takes STYLE from the tag, and the column
                                // stays DBNull when the tag has none.
                                if (match.Groups["tag2"].Success)
                                {
                                    newRow["style"] = WIZARD_LABEL_STYLE;
                                }
                                else
                                {
                                    SetValueAttribute(newRow, column.ColumnName, tag);
                                }
                                break;
                            case "type":
                                // Type is the only attribute with a default, so every parsed row
                                // has a type text even when the tag omits TYPE.
                                SetValueAttribute(newRow, column.ColumnName, tag, "string");
                                break;
                            default:
                                // An attribute missing from the tag leaves its column DBNull.
                                // GetValueAttribute returns the null default, and
                                // SetValueAttribute then writes nothing.
                                SetValueAttribute(newRow, column.ColumnName, tag);
                                break;
                        }
                    }

                    dataParameters.Tables[TABLE_PARAMETERS_WIZARD].Rows.Add(newRow);
                }

                return dataParameters;
            }

            catch (Exception exception)
            {
                System.Console.WriteLine("GetParametersWizard: " + exception.ToString());
                return null;
            }
        }

        /// <summary>
        /// Copies each DataField's value, as text, into the Default column of the matching wizard
        /// row. Fields without a matching row are skipped, and only the row that FindRow returns is
        /// changed. A null argument makes the call do nothing.
        /// </summary>
        public void SetDefaultsInParameterWizard(DataTable dataParametersWizard, List<DataField> parameters)
        {
            if (dataParametersWizard == null || parameters == null) return;

            foreach (DataField parameter in parameters)
            {
                // Data.ToDataViewString turns the name into a literal that can be embedded in the
                // DataView filter expression.
                string filter = "Name = " + Data.ToDataViewString(parameter.Field);

                // A dotted field can also match a row through its Table and Field attributes,
                // using the parts that Utils.GetDataFieldAlias splits from the field. A default
                // addressed as table plus field can therefore reach a parameter whose Name
                // differs.
                if (parameter.Field.Contains("."))
                {
                    DataFieldAlias filterAlias = Utils.GetDataFieldAlias(parameter.Field);
                    filter += " OR (Table = " + Data.ToDataViewString(filterAlias.Table) + " AND Field = " + Data.ToDataViewString(filterAlias.Field) + ")";
                }

                DataRow rowParametersWizard = Data.FindRow(dataParametersWizard, null, null, filter);
                if (rowParametersWizard != null)
                {
                    rowParametersWizard["Default"] = Data.ValueToString(parameter.Value, true, true, 0, true);
                }
            }
        }

        /// <summary>
        /// Stores each DataField value into the Value column of the wizard row with the same Name.
        /// When the field name ends in '.TEXT', in any case, the value goes into ValueText instead.
        /// Example: 'Status.Text' targets ValueText of the row found for the name returned by
        /// Strings.SubstringEndsWith, while 'Status' targets Value. Unlike
        /// SetDefaultsInParameterWizard, there is no Table/Field fallback here.
        /// </summary>
        public void SetValuesInParameterWizard(DataTable dataParametersWizard, List<DataField> parameters)
        {
            if (dataParametersWizard == null || parameters == null) return;

            foreach (DataField parameter in parameters)
            {
                string fieldName = parameter.Field;
                bool text = false;
                if(fieldName.EndsWith(".TEXT", StringComparison.OrdinalIgnoreCase))
                {
                    fieldName = Strings.SubstringEndsWith(fieldName, ".TEXT");
                    text = true;
                }

                DataRow rowParametersWizard = Data.FindRow(dataParametersWizard, "Name", fieldName, null);
                if (rowParametersWizard != null)
                {
                    if (text)
                    {
                        rowParametersWizard["ValueText"] = Data.ValueToString(parameter.Value, true, true, 0, true);
                    }
                    else
                    {
                        rowParametersWizard["Value"] = Data.ValueToString(parameter.Value, true, true, 0, true);
                    }
                }
            }
        }

        /// <summary>
        /// Overload without a default: an attribute missing from the tag leaves the column
        /// unchanged.
        /// </summary>
        private void SetValueAttribute(DataRow row, string attribute, string tag)
        {
            SetValueAttribute(row, attribute, tag, null);
        }
        /// <summary>
        /// Reads the attribute named after the column and stores it converted to that column's
        /// DataType. A null result writes nothing. That happens when the attribute is missing and
        /// there is no default, or when GetValueAttribute hits an exception.
        /// </summary>
        private void SetValueAttribute(DataRow row, string attribute, string tag, string defaultValue)
        {
            string value = GetValueAttribute(attribute, tag, defaultValue);
            if (value != null)
            {
                row[attribute] = Data.ValueToType(value, row.Table.Columns[attribute].DataType, false, false);
            }
        }

        /// <summary>
        /// Builds the single-row report table. Each non-label wizard parameter gets one typed
        /// column holding its effective value from GetValueParameterWizard, and list or FieldText
        /// parameters also get a _Texto column holding ValueText. Returns null when the set has no
        /// wizard table. Reading values this way writes resolved defaults and list texts back into
        /// the wizard rows.
        /// </summary>
        private DataTable GetTableParameters(DataSet dataParametersWizard, string table)
        {
            try
            {

                DataTable dataParametersReport = CreateSchemaParameters(dataParametersWizard, table);
                if (Data.ExistTable(dataParametersWizard, TABLE_PARAMETERS_WIZARD))
                {
                    DataTable tableParametersWizard = dataParametersWizard.Tables[TABLE_PARAMETERS_WIZARD];

                    // Every parameter goes into this one row, which is added only after the loop.
                    DataRow rowParametersReport = dataParametersReport.NewRow();
                    for (int i = 0; i <= tableParametersWizard.Rows.Count - 1; i++)
                    {
                        string field;
                        string type;
                        int width;
                        string fieldText;
                        bool forceText;
                        Properties_Parameter(tableParametersWizard.Rows[i], i, out field, out type, out width, out fieldText, out forceText);
                        // Label rows give a null field and are skipped. The Contains check holds
                        // for the other rows because CreateSchemaParameters built the columns with
                        // the same rules and indexes.
                        if (!string.IsNullOrEmpty(field) && dataParametersReport.Columns.Contains(field))
                        {
                            // specialType is not set here. The value therefore keeps the
                            // parameter's own type, not the string form used for SQL substitution.
                            object value = GetValueParameterWizard(tableParametersWizard.Rows[i]);
                            // A null value leaves the typed column DBNull instead of being
                            // converted.
                            if (!Data.ValueIsDBNull(value))
                            {
                                value = Data.ValueToType(value, dataParametersReport.Columns[field].DataType, true, true);
                                rowParametersReport[field] = value;
                            }
                            // List parameters (forceText) always copy ValueText, even when their
                            // value is null. Other parameters copy it only when they have a value.
                            // Rows with an empty fieldText are skipped, because no column has an
                            // empty name.
                            if (dataParametersReport.Columns.Contains(fieldText) && (forceText || !Data.ValueIsDBNull(value))) rowParametersReport[fieldText] = tableParametersWizard.Rows[i]["ValueText"];
                        }
                    }
                    dataParametersReport.Rows.Add(rowParametersReport);

                    return dataParametersReport;
                }

                return null;
            }
            catch (Exception exception)
            {
                throw exception;
            }
        }

        /// <summary>
        /// Splits a report expression into SQL and DOTNET blocks and returns them as PRM_SQL and
        /// PRM_DotNet rows. The result also carries any company tables and, when
        /// includeParametersReport is true, the PRM_Informe row. Each SQL body has its conditional
        /// parameter fragments resolved against the wizard and company sets before it is stored.
        /// expression must not be null, since it is trimmed first.
        /// </summary>
        public DataSet GetParameters(string expression, DataSet dataParametersWizard, DataSet dataParametersCompany = null, bool includeParametersReport = false)
        {
            try
            {
                DataSet dataParametersQuery = CreateSchemaParametersSQL();
                // Merging copies the company tables into the returned set, so later steps find
                // them next to the queries.
                if (dataParametersCompany != null) dataParametersQuery.Merge(dataParametersCompany);

                // The block pattern uses '.' without RegexOptions.Singleline, and '.' then does
                // not cross line breaks. Newlines are therefore swapped for a marker before
                // matching and restored in each captured part.
                expression = NewLineToMarker(expression.Trim());

                // Each alternative captures the whole block, its attribute text as tag and its
                // body as expresion. The body is matched lazily up to the first closing tag, so
                // blocks of the same kind cannot be nested.
                string pattern = @"(?<sql><SQL(?<tag>:>| (?:"".*?""|'.*?'|[^'"">]+)*)*>(?<expresion>.*?)</SQL>)";
                pattern += @"|(?<dotnet><DOTNET(?<tag>:>| (?:"".*?""|'.*?'|[^'"">]+)*)*>(?<expresion>.*?)</DOTNET>)";
                Regex regEx = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Multiline);
                //Si no se encuentran <sql>, se crea para el SQL principal
                Match match = regEx.Match(expression);
                // Text with no SQL or DOTNET block is wrapped as a single SQL block. Example:
                // 'SELECT * FROM T' becomes one PRM_SQL row named 'Datos'.
                if (!match.Success)
                {
                    expression = "<SQL>" + expression + "</SQL>";
                    match = regEx.Match(expression);
                }
                for (; match.Success; match = match.NextMatch())
                {
                    //Obtengo el value de <sql > y </sql > 
                    string tag = string.Empty;
                    if (match.Groups["tag"].Success) tag = NewLineFromMarker(match.Groups["tag"].Value);
                    string value = string.Empty;
                    if (match.Groups["expresion"].Success) value = NewLineFromMarker(match.Groups["expresion"].Value);

                    if (match.Groups["sql"].Success)
                    {
                        if (!string.IsNullOrEmpty(value))
                        {
                            // The substituted statement then goes through ValidateSELECT. An empty
                            // body skips both steps and is stored empty.
                            value = GetSentenceSQL(value, dataParametersWizard, dataParametersCompany);
                            value = ValidateSELECT(value);
                        }

                        string name = GetValueAttribute("name", tag);
                        // A block with no name, or with a name starting with 'prm_', is renamed
                        // 'Datos' followed by the number of query rows already stored. Tables[0]
                        // is PRM_SQL, because CreateSchemaParametersSQL adds it first. Example:
                        // after a block named 'Lines', an unnamed block becomes 'Datos1'.
                        if ((string.IsNullOrEmpty(name) || name.ToLower().StartsWith("prm_")) | string.IsNullOrEmpty(name))
                        {
                            name = "Datos";
                            if (dataParametersQuery.Tables[0].Rows.Count > 0) name += dataParametersQuery.Tables[0].Rows.Count.ToString();
                        }
                        DataRow newRow = dataParametersQuery.Tables[TABLE_PARAMETERS_SQL].NewRow();
                        newRow["Name"] = name;
                        newRow["Value"] = value;
                        // Both flags default to true and change only when the tag carries the
                        // matching attribute.
                        newRow["Visible"] = true;
                        newRow["UserConditions"] = true;
                        dataParametersQuery.Tables[TABLE_PARAMETERS_SQL].Rows.Add(newRow);

                        name = GetValueAttribute("visible", tag);
                        // The visible attribute is a condition on wizard values, evaluated by
                        // ValueAttributeIsVisible, so a query's visibility follows the user's
                        // choices. The variable name is reused here for each attribute text.
                        if (!string.IsNullOrEmpty(name)) newRow["Visible"] = ValueAttributeIsVisible(name, dataParametersWizard);
                        name = GetValueAttribute("userconditions", tag);
                        // Data.ValueToBoolean converts userconditions, with true passed as its
                        // second argument.
                        if (!string.IsNullOrEmpty(name)) newRow["UserConditions"] = Data.ValueToBoolean(name, true);

                    }
                    else if (match.Groups["dotnet"].Success)
                    {
                        // DOTNET bodies are stored as written, without parameter substitution.
                        // GenerateDataDotNet dispatches on the Name column and passes Param to the
                        // generator.
                        DataRow newRow = dataParametersQuery.Tables[TABLE_PARAMETERS_DOTNET].NewRow();
                        newRow["Name"] = GetValueAttribute("name", tag);
                        newRow["Method"] = GetValueAttribute("method", tag);
                        newRow["Param"] = GetValueAttribute("param", tag);
                        newRow["Value"] = value;
                        dataParametersQuery.Tables[TABLE_PARAMETERS_DOTNET].Rows.Add(newRow);
                    }
                }

                // The report row is built after the SQL pass, so it reflects the defaults that
                // pass wrote back into the wizard rows.
                if (includeParametersReport) dataParametersQuery.Merge(GetTableParameters(dataParametersWizard, TABLE_PARAMETERS_REPORT));

                return dataParametersQuery;
            }
            catch (Exception exception)
            {
                throw exception;
            }
        }


        #endregion

        #region Private functions


        /// <summary>
        /// Marker that carries newlines through the block regex. Input that already contains the
        /// marker text comes back as a newline.
        /// </summary>
        private static string NewLineToMarker(string value)
        {
            return value.Replace(Environment.NewLine, "{#Line#}");
        }

        private static string NewLineFromMarker(string value)
        {
            return value.Replace("{#Line#}", Environment.NewLine);
        }

        /// <summary>
        /// Evaluates a visible attribute against the wizard values. The text is split on '|' into
        /// conditions, and Strings.GetValuesFromKeyText splits each one on ';' into a parameter
        /// name and an optional value. Every condition must hold. Without a value, the parameter's
        /// value must convert to true; with one, it must equal that text, ignoring case. Example:
        /// 'ShowDetail|Mode;2' is visible only when ShowDetail is true and Mode is '2'. Names with
        /// no wizard row impose nothing.
        /// </summary>
        private bool ValueAttributeIsVisible(string attribute, DataSet dataParameters)
        {

            bool visible = true;

            string[] parameters = attribute.Split(System.Convert.ToChar("|"));
            if (parameters != null)
            {
                foreach (string parameter in parameters)
                {
                    string name = string.Empty;
                    string value = string.Empty;
                    Strings.GetValuesFromKeyText(parameter, out name, out value, ";", false);

                    foreach (DataRow row in dataParameters.Tables[TABLE_PARAMETERS_WIZARD].Rows)
                    {
                        if (name.Equals(Convert.ValueToString(row["Name"]), StringComparison.OrdinalIgnoreCase))
                        {
                            // GetValueParameterWizard applies Required defaults and may write them
                            // back into the row.
                            object valueParameter = GetValueParameterWizard(row);

                            if (string.IsNullOrEmpty(value))
                            {
                                if (!Convert.ValueToBoolean(valueParameter)) visible = false;
                            }
                            else
                            {
                                if (!Convert.ValueToString(valueParameter).Equals(value, StringComparison.OrdinalIgnoreCase)) visible = false;
                            }
                            // Only the first row with that name is checked.
                            break;
                        }
                    }
                }
            }

            return visible;
        }

        /// <summary>
        /// Resolves the conditional fragments in one SQL text. Three kinds are matched: &lt;?
        /// NAME=...&gt;body&lt;/?&gt; bound to wizard parameters, &lt;@ NAME=...&gt;body&lt;/@&gt;
        /// bound to the first company row, and &lt;!-- ... --&gt; comments. A fragment is replaced
        /// by its body with {0}, {1}, ... filled in, or by nothing when a named parameter is null
        /// or fails its VALUE check. Comments are always removed. After each replacement, AppendSQL
        /// rejoins the text and the scan starts again from the beginning.
        /// </summary>
        private string GetSentenceSQL(string sentence, DataSet dataParametersWizard, DataSet dataParametersCompany)
        {
            // Both parameter alternatives name their body group expresion, which .NET allows, so
            // one lookup serves either kind.
            string pattern = @"(?<PrmInf><\? (?:"".*?""|'.*?'|[^'"">]+)*>(?<expresion>.*?)</\?>)|(?<PrmEmp><@ (?:"".*?""|'.*?'|[^'"">]+)*>(?<expresion>.*?)</@>)|(?<Comentarios><!--.*?-->)";
            // Line breaks become spaces because '.' in the pattern does not match them. CRLF, CR
            // and LF are all covered.
            sentence = sentence.Replace("\r\n", " ").Replace('\r', ' ').Replace('\n', ' ');

            Match match = Regex.Match(sentence, pattern, RegexOptions.IgnoreCase | RegexOptions.Multiline);
            while (match.Success)
            {
                bool existExpression = false;
                bool isParameterWorker = false;
                string tag = match.Value;
                string name = null;
                string value = null;
                string expression = null;

                // A comment leaves expression null, so existExpression stays false and the match
                // is replaced by nothing.
                if (match.Groups["Comentarios"].Success)
                {

                }
                else
                {
                    // The <@ alternative takes its values from the company row; the <? alternative
                    // takes them from the wizard rows.
                    if (match.Groups["PrmEmp"].Success) isParameterWorker = true; else isParameterWorker = false;


                    if (match.Groups["expresion"].Success)
                    {
                        expression = match.Groups["expresion"].Value;
                        name = GetValueAttribute("name", tag);
                        // VALUE is optional. When present, it is a comma list compared item by
                        // item with each parameter's SQL-formatted value.
                        value = GetValueAttribute("value", tag, null);
                        existExpression = true;
                    }
                }

                // A fragment with a body but no NAME is kept word for word, since existExpression
                // is already true. An empty body gives an empty replacement either way.
                if (!string.IsNullOrEmpty(expression) && !string.IsNullOrEmpty(name))
                {
                    // NAME may list several parameters, and the parameter at position i fills
                    // placeholder {i}. Example: <? NAME='From,To'>D BETWEEN {0} AND {1}</?> needs
                    // both From and To to have values; otherwise the whole fragment is dropped.
                    string[] names = Strings.Split(name, ",");
                    string[] values = value == null ? null : Strings.Split(value, ",");

                    existExpression = true;
                    for (int i = 0; i <= names.Length - 1; i++)
                    {
                        name = names[i].Trim();
                        value = null;
                        // Values pair with names by position. Names beyond the end of the VALUE
                        // list get no comparison.
                        if (values != null && values.Length > i) value = values[i].Trim();

                        object valueParameter = DBNull.Value;
                        string typeWidget = string.Empty;
                        string format = string.Empty;
                        if (isParameterWorker)
                        {
                            // A company parameter needs at least one row and a column of that
                            // name. The column's DataType supplies the type, and the value is read
                            // from Rows[0], with an empty string treated as null.
                            if (Data.ExistRows(dataParametersCompany, TABLE_PARAMETERS_COMPANY) && dataParametersCompany.Tables[TABLE_PARAMETERS_COMPANY].Columns.Contains(name))
                            {
                                typeWidget = dataParametersCompany.Tables[TABLE_PARAMETERS_COMPANY].Columns[name].DataType.ToString();
                                valueParameter = ConvertValue(dataParametersCompany.Tables[TABLE_PARAMETERS_COMPANY].Rows[0][name], typeWidget, true);
                            }
                        }
                        else
                        {
                            // The first wizard row whose Name matches, ignoring case, supplies the
                            // value. specialType asks for list and boolean values in the form used
                            // for SQL. The returned type and the row's style then decide the
                            // formatting. A name with no row stays DBNull and drops the fragment.
                            foreach (DataRow row in dataParametersWizard.Tables[TABLE_PARAMETERS_WIZARD].Rows)
                            {
                                if (name.Equals(Convert.ValueToString(row["Name"]), StringComparison.OrdinalIgnoreCase))
                                {
                                    valueParameter = GetValueParameterWizard(row, out typeWidget, true);
                                    valueParameter = ConvertValue(valueParameter, typeWidget);
                                    format = GetFormatParameterWizard(row);
                                    break;
                                }
                            }
                        }

                        // The break leaves the name loop, so one missing value discards the
                        // fragment even when earlier placeholders were already filled.
                        if (Convert.ValueIsDBNull(valueParameter))
                        {
                            existExpression = false;
                            break;
                        }
                        else
                        {
                            // The Data helpers render dates, numbers and booleans as SQL literals.
                            // Other categories pass through as their plain value.
                            switch (Convert.ToCategoryData(typeWidget))
                            {
                                case CategoryData.Date:
                                    // Company parameters never get a format from a style, so their
                                    // dates always use the full date and time pattern. Wizard
                                    // dates use the pattern chosen by GetFormatParameterWizard.
                                    if (string.IsNullOrEmpty(format))
                                        valueParameter = Data.ToSQLDateTime(valueParameter, "yyyy-MM-dd HH:mm:ss", "", true);
                                    else
                                        valueParameter = Data.ToSQLDateTime(valueParameter, format, "", true);
                                    break;
                                case CategoryData.Decimal:
                                case CategoryData.Number:
                                    valueParameter = Data.ToSQLNumber(valueParameter);
                                    break;
                                case CategoryData.Boolean:
                                    valueParameter = Data.ToSQLBoolean(valueParameter);
                                    break;
                            }

                            // The comparison uses the rendered SQL literal, so a VALUE attribute
                            // must be written in that form.
                            if (value != null && !String.Equals(Convert.ValueToStringNullable(valueParameter, false), value, StringComparison.OrdinalIgnoreCase))
                            {
                                existExpression = false;
                                break;
                            }

                            string textParameter = Convert.ValueToString(valueParameter);
                            // Only text values get their single quotes doubled, so it's becomes
                            // it''s. The body must supply the surrounding quotes.
                            if (Convert.ToCategoryData(typeWidget) == CategoryData.Text) textParameter = textParameter.Replace("'", "''");

                            // Every occurrence of {i} is replaced, so a placeholder may appear
                            // more than once in the body.
                            expression = expression.Replace("{" + i.ToString() + "}", textParameter);
                        }
                    }
                }

                if (!existExpression) expression = string.Empty;

                string substring = string.Empty;
                // Splices the replacement between the text before and after the match. Example:
                // with B null, 'WHERE A=1 AND <? NAME='B'>B={0}</?> AND C=2' splits into 'WHERE
                // A=1 AND' and 'AND C=2'. AppendSQL drops the second AND, giving 'WHERE A=1 AND
                // C=2'.
                if (match.Index > 0) substring = sentence.Substring(0, match.Index);
                substring = AppendSQL(substring, expression);
                substring = AppendSQL(substring, sentence.Substring(match.Index + match.Length));
                sentence = substring;

                // The scan restarts from the beginning after each change, so text inserted by a
                // substitution is scanned again as well.
                match = Regex.Match(sentence, pattern, RegexOptions.IgnoreCase | RegexOptions.Multiline);
            }


            return sentence;
        }

        /// <summary>
        /// Genera datos de tipo .Net 
        /// </summary>
        public void GenerateDataDotNet(Data.GetDataTableDelegate methodGetDataTable, DataTable dataParametersDotNet, DataSet dataParametersWizard, DataSet data)
        {
            // Runs each PRM_DotNet row according to its Name, ignoring case. 'generarfechas' and
            // 'generarvalores' merge a generated table into data, and 'calendario' merges calendar
            // details; any other name is ignored. Parameter names in Param are looked up in the
            // PRM_Informe row of dataParametersWizard. That set is normally the one GetParameters
            // returned with includeParametersReport true.
            if (data == null) data = new DataSet();

            if (dataParametersDotNet != null)
            {
                //Obtengo los parámetros del informe
                DataRow rowParametersWizard = null;
                // Without a report row, every parameter text is used literally.
                if (Data.ExistRows(dataParametersWizard, TABLE_PARAMETERS_REPORT)) rowParametersWizard = dataParametersWizard.Tables[TABLE_PARAMETERS_REPORT].Rows[0];

                //Recorro las expresiones .NET solicitadas
                foreach (DataRow row in dataParametersDotNet.Rows)
                {
                    string parameter = Convert.ValueToString(row["Param"]);

                    switch (Convert.ValueToString(row["Name"]).ToLower())
                    {
                        case "generarfechas":
                            data.Merge(DotNet_GenerateDates(parameter, rowParametersWizard));
                            break;
                        case "generarvalores":
                            data.Merge(DotNet_GenerateValues(parameter, rowParametersWizard));
                            break;
                        case "calendario":
                            // The calendar step reads tables already present in data, whether the
                            // caller supplied them or an earlier row merged them. The order of the
                            // PRM_DotNet rows therefore matters.
                            DotNet_GenerateCalendar(methodGetDataTable, parameter, rowParametersWizard, data);
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Builds a 'Fechas' table with one 'Fecha' row per day, month or year in a range. Param is
        /// a comma list: first the interval D, M or Y, then start and end values that
        /// DotNet_DatesRange applies in pairs. For M, the sixth item is a suffix. Example:
        /// 'Y,2020,2022' gives 2020-01-01, 2021-01-01 and 2022-01-01.
        /// </summary>
        private DataTable DotNet_GenerateDates(string parameters, DataRow rowParametersWizard)
        {
            try
            {
                // Both ends start at 1900-01-01, so any part the parameters do not set keeps that
                // year, month or day.
                DateTime dateStart = new DateTime(1900, 1, 1);
                DateTime dateEnd = new DateTime(1900, 1, 1);
                string interval = "D";
                string suffix = string.Empty;

                string[] dateParameters = Strings.Split(parameters, ",");
                for (int i = 0; i <= dateParameters.Length - 1; i++)
                {
                    string parameter = dateParameters[i].Trim().ToUpper();
                    // Position 0 must be D, M or Y, or the method throws with the resource
                    // message. Later positions are read according to the interval already set.
                    switch (i)
                    {
                        case 0:
                            switch (parameter)
                            {
                                case "D":
                                case "M":
                                case "Y":
                                    interval = parameter;
                                    break;
                                default:
                                    throw new Exception(Welvitia.Core.Properties.Resources.GenerateDates_InvalidIntervalDate);
                            }
                            break;
                        default:
                            switch (interval)
                            {
                                case "M":
                                    // With interval M, position 5 is the suffix, not a date part.
                                    if (i == 5)
                                    {
                                        suffix = parameter;
                                    }
                                    else
                                    {
                                        DotNet_DatesRange(rowParametersWizard, parameter, interval, i, dateParameters.Length - 1, ref dateStart, ref dateEnd);
                                    }
                                    break;
                                default:
                                    DotNet_DatesRange(rowParametersWizard, parameter, interval, i, dateParameters.Length - 1, ref dateStart, ref dateEnd);
                                    break;
                            }
                            break;
                    }
                }

                // Validation also swaps reversed ends, so the loop below always runs forward.
                DotNet_DatesValidate(ref dateStart, ref dateEnd);

                DataTable table = new DataTable("Fechas");
                table.Columns.Add("Fecha", typeof(System.DateTime));
                DateTime row = dateStart;
                // The end date is included.
                while (!(dateEnd < row))
                {
                    switch (interval)
                    {
                        case "Y":
                            table.Rows.Add(new object[] { new DateTime(row.Year, 1, 1) });
                            row = row.AddYears(1);
                            break;
                        case "M":
                            table.Rows.Add(new object[] { new DateTime(row.Year, row.Month, 1) });
                            switch (suffix)
                            {
                                case "T":
                                    row = row.AddMonths(1);
                                    break;
                                default:
                                    // Without suffix T, the months wrap: after the end month, the
                                    // walk jumps to the start month of the next year. Example:
                                    // 'M,1,3,2023,2024' gives January to March of 2023 and of
                                    // 2024, six rows. With ',T' appended, it gives every month
                                    // from January 2023 to March 2024, fifteen rows.
                                    if (row.Month == dateEnd.Month)
                                        row = new DateTime(row.Year + 1, dateStart.Month, 1);
                                    else
                                        row = row.AddMonths(1);
                                    break;
                            }
                            break;
                        default:
                            table.Rows.Add(new object[] { row });
                            row = row.AddDays(1);
                            break;
                    }
                }

                return table;
            }
            catch (Exception exception)
            {
                throw exception;
            }
        }

        /// <summary>
        /// Applies one date parameter to one end of a range. Odd indexes set the start and even
        /// ones the end. The index also selects the part: for D, 1-2 are a year or full date, 3-4
        /// the month and 5-6 the day; for M, 1-2 are the month and 3-4 the year; for Y, 1-2 are the
        /// year. A signed number is an offset from the start's matching part; any other value is
        /// absolute. Other indexes change nothing.
        /// </summary>
        private void DotNet_DatesRange(DataRow rowParametersWizard, string parameter, string interval, int index, int maxIndex, ref DateTime dateStart, ref DateTime dateEnd)
        {
            bool isDateEnd = index % 2 == 0;
            DateTime date;
            if (isDateEnd)
                date = dateEnd;
            else
                date = dateStart;

            object valueParameterWizard = null;
            // A parameter that names a column of the report row takes that column's value;
            // otherwise the text itself is the value. Offsets are always read from the text.
            if (rowParametersWizard != null && rowParametersWizard.Table.Columns.Contains(parameter)) valueParameterWizard = rowParametersWizard[parameter]; else valueParameterWizard = parameter;

            switch (interval)
            {
                case "D":
                    switch (index)
                    {
                        case 1://Comienzo YY
                        case 2://Final YY
                            // For D, the first pair may be full dates, checked with Visual Basic's
                            // IsDate.
                            if (Microsoft.VisualBasic.Information.IsDate(valueParameterWizard))
                                date = Convert.ValueToDate(valueParameterWizard);
                            else if (DotNet_IsParameterIncreased(parameter))
                            {
                                //Parámetro incrementado
                                date = new DateTime(dateStart.Year, date.Month, date.Day);
                                // maxIndex is the number of parameters after the interval. Above
                                // 2, the first pair is a year. Otherwise, a signed or plain number
                                // is a count of days to add.
                                if (maxIndex > 2)
                                    date = date.AddYears(Convert.ValueToInt32(parameter));
                                else
                                    date = date.AddDays(Convert.ValueToInt32(parameter));
                            }
                            else if (Convert.ValueToInt32(valueParameterWizard) > 0)
                            {
                                if (maxIndex > 2)
                                {
                                    // The day is kept, limited by the length of the date's month.
                                    if (date.Day > DateTime.DaysInMonth(date.Year, date.Month))
                                        date = new DateTime(Convert.ValueToInt32(valueParameterWizard), date.Month, DateTime.DaysInMonth(date.Year, date.Month));
                                    else
                                        date = new DateTime(Convert.ValueToInt32(valueParameterWizard), date.Month, date.Day);
                                }
                                else
                                    date = date.AddDays(Convert.ValueToInt32(valueParameterWizard));
                            }
                            break;
                        case 3://Comienzo MM
                        case 4://Final MM
                            // Month offsets start from the start's month. Plain values outside
                            // 1-12 leave the date unchanged.
                            if (DotNet_IsParameterIncreased(parameter))
                            {
                                //Parámetro incrementado
                                date = new DateTime(date.Year, dateStart.Month, date.Day);
                                date = date.AddMonths(Convert.ValueToInt32(parameter));
                            }
                            else if (Convert.ValueToInt32(valueParameterWizard) > 0 && Convert.ValueToInt32(valueParameterWizard) <= 12)
                                if (date.Day > DateTime.DaysInMonth(date.Year, date.Month))
                                    date = new DateTime(date.Year, Convert.ValueToInt32(valueParameterWizard), DateTime.DaysInMonth(date.Year, date.Month));
                                else
                                    date = new DateTime(date.Year, Convert.ValueToInt32(valueParameterWizard), date.Day);

                            break;
                        case 5://Comienzo DD
                        case 6://Final DD
                            // Day offsets start from the start's month and day. A plain day past
                            // the month's end is limited to it, so 31 in April 2023 gives the
                            // 30th.
                            if (DotNet_IsParameterIncreased(parameter))
                            {
                                //Parámetro incrementado
                                date = new DateTime(date.Year, dateStart.Month, dateStart.Day);
                                date = date.AddDays(Convert.ValueToInt32(parameter));
                            }
                            else if (Convert.ValueToInt32(valueParameterWizard) > 0 && Convert.ValueToInt32(valueParameterWizard) <= 31)
                                if (Convert.ValueToInt32(valueParameterWizard) > DateTime.DaysInMonth(date.Year, date.Month))
                                    date = new DateTime(date.Year, date.Month, DateTime.DaysInMonth(date.Year, date.Month));
                                else
                                    date = new DateTime(date.Year, date.Month, Convert.ValueToInt32(valueParameterWizard));

                            break;
                    }
                    break;
                case "M":
                    switch (index)
                    {
                        case 1://Comienzo MM
                        case 2://Final MM
                            // For M, an end month that is neither an offset nor in 1-12 sets
                            // December and keeps the day.
                            if (DotNet_IsParameterIncreased(parameter))
                            {
                                //Parámetro incrementado
                                date = new DateTime(date.Year, dateStart.Month, 1);
                                date = date.AddMonths(Convert.ValueToInt32(parameter));
                            }
                            else if (Convert.ValueToInt32(valueParameterWizard) > 0 && Convert.ValueToInt32(valueParameterWizard) <= 12)
                                date = new DateTime(date.Year, Convert.ValueToInt32(valueParameterWizard), 1);
                            else if (index == 2)
                                date = new DateTime(date.Year, 12, date.Day);

                            break;
                        case 3://Comienzo YY
                        case 4://Final YY
                            if (DotNet_IsParameterIncreased(parameter))
                            {
                                //Parámetro incrementado
                                date = new DateTime(dateStart.Year, date.Month, 1);
                                date = date.AddYears(Convert.ValueToInt32(parameter));
                            }
                            else if (Convert.ValueToInt32(valueParameterWizard) > 0)
                                date = new DateTime(Convert.ValueToInt32(valueParameterWizard), date.Month, 1);
                            break;
                    }
                    break;
                case "Y":
                    switch (index)
                    {
                        case 1://Comienzo YY
                        case 2://Final YY
                            // Example: if Convert.ValueIsNumeric accepts '+2', then 'Y,2020,+2'
                            // sets the end year to 2020 + 2 = 2022.
                            if (DotNet_IsParameterIncreased(parameter))
                            {
                                //Parámetro incrementado
                                date = new DateTime(dateStart.Year, 1, 1);
                                date = date.AddYears(Convert.ValueToInt32(parameter));
                            }
                            else if (Convert.ValueToInt32(valueParameterWizard) > 0)
                                date = new DateTime(Convert.ValueToInt32(valueParameterWizard), 1, 1);
                            break;
                    }
                    break;
            }

            if (isDateEnd)
                dateEnd = date;
            else
                dateStart = date;


        }

        /// <summary>
        /// True only for text that Convert.ValueIsNumeric accepts and that starts with an explicit
        /// '+' or '-', which marks a relative offset. So '5' is absolute, while '+5' and '-5' are
        /// offsets.
        /// </summary>
        private bool DotNet_IsParameterIncreased(string parameter)
        {
            if (Convert.ValueIsNumeric(parameter))
                if (parameter.StartsWith("+"))
                    return true;
                else if (parameter.StartsWith("-"))
                    return true;
                else
                    return false;
            else
                return false;
        }

        /// <summary>
        /// Drops the time of day from both ends and swaps them when the start is later, so callers
        /// always get an ordered range.
        /// </summary>
        private void DotNet_DatesValidate(ref DateTime dateStart, ref DateTime dateEnd)
        {
            dateStart = dateStart.Date;
            dateEnd = dateEnd.Date;
            if (dateStart > dateEnd)
            {
                DateTime date = dateStart;
                dateStart = dateEnd;
                dateEnd = date;
            }
        }

        /// <summary>
        /// Builds a 'Valores' table with one decimal column per '|'-separated interval and one row
        /// for every combination of values. Each interval is 'column,start,end', and start or end
        /// may name a report-row column. Example: 'A,1,2|B,5,6' gives the rows (1,5), (1,6), (2,5),
        /// (2,6).
        /// </summary>
        private DataTable DotNet_GenerateValues(string parameters, DataRow rowParametersWizard)
        {
            try
            {

                string[] intervals = Strings.Split(parameters, "|");
                DataTable table = new DataTable("Valores");

                if (intervals.Length > 0)
                {
                    decimal[] arrayStart = new decimal[(intervals.Length) + 1];
                    decimal[] arrayEnd = new decimal[(intervals.Length) + 1];
                    decimal[] arrayValues = new decimal[(intervals.Length) + 1];

                    for (int index = 0; index <= intervals.Length - 1; index++)
                    {
                        string[] interval = Strings.Split(intervals[index], ",");

                        // An interval with fewer than three parts throws with the resource
                        // message. Extra parts are ignored.
                        if (interval.Length < 3) throw new Exception(Welvitia.Core.Properties.Resources.GenerateValues_InvalidParameters);

                        // A repeated column name makes DataTable.Columns.Add throw.
                        table.Columns.Add(interval[0].Trim(), typeof(decimal));

                        string parameter = interval[1].Trim();
                        if (rowParametersWizard != null && rowParametersWizard.Table.Columns.Contains(parameter)) arrayStart[index] = Convert.ValueToDecimal(rowParametersWizard[parameter]); else arrayStart[index] = Convert.ValueToDecimal(parameter);

                        parameter = interval[2].Trim();
                        if (rowParametersWizard != null && rowParametersWizard.Table.Columns.Contains(parameter)) arrayEnd[index] = Convert.ValueToDecimal(rowParametersWizard[parameter]); else arrayEnd[index] = Convert.ValueToDecimal(parameter);

                    }

                    // Starts the recursion at the first column. The arrays are indexed by column
                    // position.
                    DotNet_GenerateValues(0, arrayStart, arrayEnd, arrayValues, table);
                }

                return table;
            }
            catch (Exception exception)
            {
                throw exception;
            }
        }

        /// <summary>
        /// Fills the column at index with every value from its start to its end in steps of 1,
        /// recursing into the next column for each value. At the last column, where index equals
        /// the column count minus one, it adds a row from the values chosen so far. A start above
        /// its end yields no rows for that branch. A fractional start keeps its fraction, so 0.5 to
        /// 2 gives 0.5 and 1.5.
        /// </summary>
        private void DotNet_GenerateValues(int index, decimal[] arrayStart, decimal[] arrayEnd, decimal[] arrayValues, DataTable dataValues)
        {
            for (decimal i = Convert.ValueToDecimal(arrayStart[index]); i <= Convert.ValueToDecimal(arrayEnd[index]); i++)
            {
                arrayValues[index] = i;
                if (index == dataValues.Columns.Count - 1)
                {
                    DataRow row = dataValues.NewRow();
                    for (int j = 0; j <= index; j++) row[j] = arrayValues[j];
                    dataValues.Rows.Add(row);
                }
                else
                {
                    DotNet_GenerateValues(index + 1, arrayStart, arrayEnd, arrayValues, dataValues);
                }
            }
        }

        /// <summary>
        /// Reads the calendar parameters in order: kind E, T, P or M; the source table in data; the
        /// type field; the code field; the interval D, M or Y; then the date parameters for
        /// DotNet_DatesRange. Every part is trimmed and upper-cased first. The table and fields are
        /// checked only for the kinds that read them, and each failed check throws with its
        /// resource message.
        /// </summary>
        private void DotNet_GenerateCalendar(Data.GetDataTableDelegate methodGetDataTable, string parameters, DataRow rowParametersWizard, DataSet data)
        {
            try
            {
                DateTime dateStart = new DateTime(1900, 1, 1);
                DateTime dateEnd = new DateTime(1900, 1, 1);
                string intervalDate = "D";

                string[] calendarParameters = Strings.Split(parameters, ",");
                CalendarKind kind = CalendarKind.Exercise;
                string tableParameter = string.Empty;
                string fieldType = string.Empty;
                string fieldCode = string.Empty;
                for (int i = 0; i <= calendarParameters.Length - 1; i++)
                {
                    string parameter = calendarParameters[i].Trim().ToUpper();
                    switch (i)
                    {
                        case 0:
                            switch (parameter)
                            {
                                case "E":
                                    kind = CalendarKind.Exercise;
                                    break;
                                case "T":
                                    kind = CalendarKind.Type;
                                    break;
                                case "P":
                                    kind = CalendarKind.Period;
                                    break;
                                case "M":
                                    kind = CalendarKind.Month;
                                    break;
                                default:
                                    throw new Exception(Welvitia.Core.Properties.Resources.GenerateCalendar_InvalidKindCalendar);
                            }
                            break;
                        // Kind E reads no source table, so this position may be empty.
                        case 1:
                            tableParameter = parameter;
                            if (kind != CalendarKind.Exercise && !data.Tables.Contains(tableParameter)) throw new Exception(Welvitia.Core.Properties.Resources.GenerateCalendar_InvalidDataTable);
                            break;
                        case 2:
                            if (kind != CalendarKind.Exercise)
                            {
                                fieldType = parameter;
                                if (!data.Tables[tableParameter].Columns.Contains(fieldType)) throw new Exception(Welvitia.Core.Properties.Resources.GenerateCalendar_InvalidFieldTypeCalendar);
                            }
                            break;
                        case 3:
                            if (kind == CalendarKind.Period || kind == CalendarKind.Month)
                            {
                                fieldCode = parameter;
                                if (!data.Tables[tableParameter].Columns.Contains(fieldCode)) throw new Exception(Welvitia.Core.Properties.Resources.GenerateCalendar_InvalidFieldCode);
                            }
                            break;
                        case 4:
                            switch (parameter)
                            {
                                case "D":
                                case "M":
                                case "Y":
                                    intervalDate = parameter;
                                    break;
                                default:
                                    throw new Exception(Welvitia.Core.Properties.Resources.GenerateCalendar_InvalidIntervalDate);
                            }
                            break;
                        default:
                            // Date parameters start at position 5 and are shifted by four, so the
                            // first one has index 1. The count after the interval is passed as
                            // maxIndex. Example: 'E,,,,Y,2023,2024' gives start 2023-01-01 and end
                            // 2024-01-01.
                            DotNet_DatesRange(rowParametersWizard, parameter, intervalDate, i - 4, calendarParameters.Length - 5, ref dateStart, ref dateEnd);
                            break;
                    }
                }

                DotNet_DatesValidate(ref dateStart, ref dateEnd);

                // M and Y ranges are stretched to the last day of the end's month or year. The
                // example above therefore ends on 2024-12-31.
                switch (intervalDate)
                {
                    case "M":
                        dateEnd = dateEnd.AddMonths(1);
                        dateEnd = dateEnd.AddDays(-1);
                        break;
                    case "Y":
                        dateEnd = dateEnd.AddYears(1);
                        dateEnd = dateEnd.AddDays(-1);
                        break;
                }

                DotNet_GenerateCalendar(methodGetDataTable, kind, dateStart, dateEnd, tableParameter, fieldType, fieldCode, data);
            }
            catch (Exception exception)
            {
                throw exception;
            }
        }

        /// <summary>
        /// Fetches calendar data through CalendarsInternal and merges the generated details into
        /// data. Kind E requests one calendar for the whole range. The other kinds collect one code
        /// per source row, the type field for T and the code field for P and M, and request them in
        /// batches. The details are generated once for E, or once per source row for the other
        /// kinds.
        /// </summary>
        private void DotNet_GenerateCalendar(Data.GetDataTableDelegate methodGetDataTable, CalendarKind kind, DateTime dateStart, DateTime dateEnd, string table, string fieldType, string fieldCode, DataSet data)
        {
            DataTable dataCalendar = new DataTable();
            CalendarsInternal calendarsInternal = new CalendarsInternal();

            switch (kind)
            {
                case CalendarKind.Exercise:
                    dataCalendar.Merge(calendarsInternal.GetTableCalendar(methodGetDataTable, kind, dateStart, dateEnd));
                    break;
                default:
                    //Limito en lotes de 2000
                    List<string> arrayCodes = new List<string>();
                    foreach (DataRow row in data.Tables[table].Rows)
                    {
                        if (kind == CalendarKind.Type)
                        {
                            arrayCodes.Add(Convert.ValueToString(row[fieldType]));
                        }
                        else
                        {
                            arrayCodes.Add(Convert.ValueToString(row[fieldCode]));
                        }
                        // The check follows the Add, so a batch is sent when it reaches 2001
                        // codes. For example, 4500 rows give batches of 2001, 2001 and 498.
                        // Duplicate codes are not removed.
                        if (arrayCodes.Count > 2000)
                        {
                            dataCalendar.Merge(calendarsInternal.GetTableCalendar(methodGetDataTable, kind, dateStart, dateEnd, arrayCodes, false));
                            arrayCodes.Clear();
                        }
                    }
                    if (arrayCodes.Count > 0)
                    {
                        dataCalendar.Merge(calendarsInternal.GetTableCalendar(methodGetDataTable, kind, dateStart, dateEnd, arrayCodes, false));
                    }
                    break;
            }

            //Si no encuentro datos, obtengo el calendario de Ejercicio por defecto
            if (dataCalendar.Columns.Count == 0)
            {
                // When no calendar request produced any columns, an Exercise calendar is requested
                // instead, with the fixed dates shown here in place of the requested range.
                dataCalendar.Merge(calendarsInternal.GetTableCalendar(methodGetDataTable, CalendarKind.Exercise, new DateTime(2000, 1, 1), new DateTime(1900, 1, 1)));
            }

            //Si no encuentro datos de la tabla, creo uno con las fechas generadas
            if (!Data.ExistRows(dataCalendar))
            {
                // With no calendar rows, the details are built from the requested range alone,
                // always as kind E.
                data.Merge(calendarsInternal.GenerateTableDetails(CalendarKind.Exercise, dateStart, dateEnd, string.Empty, string.Empty, dataCalendar, false, false));
            }
            else
            {
                //Genero las fechas según los datos en la tabla y los datos del calendario
                switch (kind)
                {
                    case CalendarKind.Exercise:
                        data.Merge(calendarsInternal.GenerateTableDetails(kind, dateStart, dateEnd, string.Empty, string.Empty, dataCalendar, false, false));
                        break;
                    case CalendarKind.Type:
                        // Each source row adds its own details, so a type that appears in several
                        // rows is generated once per row.
                        foreach (DataRow row in data.Tables[table].Rows)
                        {
                            data.Merge(calendarsInternal.GenerateTableDetails(kind, dateStart, dateEnd, Convert.ValueToString(row[fieldType]), string.Empty, dataCalendar, false, false));
                        }
                        break;
                    case CalendarKind.Period:
                    case CalendarKind.Month:
                        foreach (DataRow row in data.Tables[table].Rows)
                        {
                            // Period and Month pass both the type and the code of each row.
                            data.Merge(calendarsInternal.GenerateTableDetails(kind, dateStart, dateEnd, Convert.ValueToString(row[fieldType]), Convert.ValueToString(row[fieldCode]), dataCalendar, false, false));
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Derives the report column for a wizard row. Label rows get null field and text names.
        /// For other rows the Name is used, unless it is empty or equals a wizard schema column;
        /// then it becomes Campo_ plus the row's 1-based position. Example: a third row named
        /// 'Filter' becomes Campo_3.
        /// </summary>
        private void Properties_Parameter(DataRow row, int index, out string field, out string type, out int width, out string fieldText, out bool forceText)
        {

            if (IsLabelStyleParameter(row))
            {
                field = null;
                fieldText = null;
            }
            else
            {
                field = Convert.ValueToString(row["Name"]);
                if (string.IsNullOrEmpty(field) || row.Table.Columns.Contains(field))
                {
                    field = "Campo_" + (index + 1).ToString();
                }

                fieldText = string.Empty;

                // Rows with FieldText or List get a companion column, named field plus '_Texto',
                // for the displayed text.
                if (!string.IsNullOrEmpty(Convert.ValueToString(row["FieldText"])) || !string.IsNullOrEmpty(Convert.ValueToString(row["List"]))) fieldText = field + "_Texto";
            }

            type = Convert.ValueToString(row["Type"]).Trim();
            width = Convert.ValueToInt32(row["Length"]);

            forceText = false;

            // Any List forces the text column to be copied. A multi-select list also stores its
            // value as a string.
            if (!string.IsNullOrEmpty(Convert.ValueToString(row["List"])))
            {
                if (Convert.ValueToBoolean(row["ListMultiSelect"])) type = typeof(string).ToString();
                forceText = true;
            }
        }

        /// <summary>
        /// Overload for callers that do not need the resolved type.
        /// </summary>
        private object GetValueParameterWizard(DataRow rowParameter, bool specialType = false)
        {
            string type;
            return GetValueParameterWizard(rowParameter, out type, specialType);
        }

        /// <summary>
        /// Returns a wizard parameter's effective value and its type text, writing resolved values
        /// back to the row. A required parameter without a Value takes its Default; with a List,
        /// the Default is matched in the list and both Value and ValueText are stored. An optional
        /// parameter with an empty value becomes DBNull. Next, a null ValueText of a list parameter
        /// is filled once. With specialType, multi-select lists report a string type, and boolean
        /// lists return their ValueText as a string.
        /// </summary>
        private object GetValueParameterWizard(DataRow rowParameter, out string type, bool specialType = false)
        {
            string[] defaultValues = null;

            object value = rowParameter["Value"];
            type = Convert.ValueToString(rowParameter["Type"]);

            // For boolean parameters, list entries without a key of their own get '1' and '0' by
            // position.
            if (Convert.ToCategoryData(type) == CategoryData.Boolean) defaultValues = Strings.Split("1,0", ",");

            if (Convert.ValueToBoolean(rowParameter["Required"]))
            {
                if (Convert.ValueIsDBNull(value))
                {
                    // Example: List 'Red;R|Green;G', Type string, Required, Default '2' and no
                    // Value. The numeric default is read as a 1-based position, so Value becomes
                    // 'G' and ValueText 'Green'.
                    if (string.IsNullOrEmpty(Convert.ValueToString(rowParameter["Default"])))
                    {
                        // With no Default, the DBNull value goes through Data.ValueToType for the
                        // parameter's type, but only when specialType is set.
                        if (specialType) value = Data.ValueToType(value, Convert.ToType(type), false, true);
                    }
                    else if (string.IsNullOrEmpty(Convert.ValueToString(rowParameter["List"]))) value = rowParameter["Default"]; else
                    {
                        value = rowParameter["Default"];
                        rowParameter["ValueText"] = FindValueTextInList(rowParameter, defaultValues, false, ref value);
                    }
                    rowParameter["Value"] = value;
                }
            }
            else if (string.IsNullOrEmpty(Convert.ValueToString(value))) value = DBNull.Value;

            // Explicit values are matched against the keys first, then against the texts. Example:
            // Value 'G' with the list above sets ValueText to 'Green'. A value found in neither
            // makes the returned value DBNull, because FindValueTextInList resets it before
            // searching.
            if (!string.IsNullOrEmpty(Convert.ValueToString(rowParameter["List"])) && rowParameter.IsNull("ValueText")) rowParameter["ValueText"] = FindValueTextInList(rowParameter, defaultValues, true, ref value);

            if (specialType)
            {
                if (!string.IsNullOrEmpty(Convert.ValueToString(rowParameter["List"])))
                {
                    if (Convert.ValueToBoolean(rowParameter["ListMultiSelect"]))
                        type = typeof(string).ToString();
                    else if (Convert.ToCategoryData(type) == CategoryData.Boolean)
                    {
                        // Boolean list values are returned as their displayed text.
                        value = rowParameter["ValueText"];
                        type = typeof(string).ToString();
                    }
                }
            }

            return value;
        }

        /// <summary>
        /// Picks the date format for a wizard date parameter from its Style. Non-date types return
        /// null, and unknown styles get the date-only pattern.
        /// </summary>
        private string GetFormatParameterWizard(DataRow rowParameter)
        {
            string type = Convert.ValueToString(rowParameter["Type"]);
            string style = Convert.ValueToString(rowParameter["Style"]);

            switch (Convert.ToCategoryData(type))
            {
                case CategoryData.Date:
                    switch (style.ToLower())
                    {
                        case "timeshort":
                        case "hourhhmm":
                            return "HH:mm";
                        case "time":
                        case "hourhhmmss":
                            return "HH:mm:ss";
                        case "datetime":
                        case "datehour":
                            return "yyyy-MM-dd HH:mm:ss";
                        default:
                            return "yyyy-MM-dd";
                    }
            }

            return null;
        }

        /// <summary>
        /// Looks up a value in a List of '|'-separated entries, each written 'text;key'. It returns
        /// the matching text and replaces value with the key, turning empty strings into DBNull.
        /// With no match, it returns DBNull and leaves value DBNull. Parameters with a Table
        /// attribute are not looked up at all. When valueIsKey is false and the value is numeric,
        /// the value is a 1-based position; otherwise keys are tried before texts, ignoring case.
        /// </summary>
        private object FindValueTextInList(DataRow rowParameter, string[] defaultValues, bool valueIsKey, ref object value)
        {
            try
            {
                if (!Convert.StringIsEmpty(rowParameter["Table"])) return DBNull.Value;

                string list = Convert.ValueToString(rowParameter["List"]);
                string type = Convert.ValueToString(rowParameter["Type"]);

                // Numeric and boolean types always match by key, so their values are never read as
                // positions. Booleans are first rendered as '1' or '0'.
                switch (Convert.ToCategoryData(type))
                {
                    case CategoryData.Decimal:
                    case CategoryData.Number:
                        valueIsKey = true;
                        break;
                    case CategoryData.Boolean:
                        valueIsKey = true;
                        // Example: a boolean list 'Yes|No' with value true matches the first
                        // entry, whose key '1' comes from defaultValues, and returns 'Yes'.
                        if (Convert.ValueToBooleanNullable(value) == true)
                            value = "1";
                        else if (Convert.ValueToBooleanNullable(value) == false)
                            value = "0";
                        break;
                }

                string parameterValue = Convert.ValueToString(value);
                value = DBNull.Value;

                string[] tags = list.Split("|".ToCharArray());
                for (int i = 0; i <= tags.Length - 1; i++)
                {
                    string userValue = string.Empty;
                    string internalValue = string.Empty;

                    string[] values = tags[i].Split(";".ToCharArray());
                    if (values.Length > 0) userValue = values[0].Trim();
                    // Key precedence: an explicit key after ';', then the default key for that
                    // position, then the text itself.
                    if (values.Length > 1)
                        internalValue = values[1].Trim();
                    else if (defaultValues != null && i < defaultValues.Length)
                        internalValue = defaultValues[i];
                    else
                        internalValue = userValue.Trim();

                    // Entries with empty text are skipped, but they still count as positions.
                    if (!string.IsNullOrEmpty(userValue))
                    {
                        bool exit = false;

                        if (!valueIsKey && Convert.ValueIsNumeric(parameterValue)) //Comparo por Index
                        {
                            if ((i + 1) == Convert.ValueToInt32(parameterValue)) exit = true;
                        }
                        else if (internalValue.Equals(parameterValue, StringComparison.OrdinalIgnoreCase)) //Comparo por Valor interno (clave)
                        {
                            exit = true;
                        }
                        else if (userValue.Equals(parameterValue, StringComparison.OrdinalIgnoreCase)) //Comparo por Texto
                        {
                            exit = true;
                        }

                        if (exit)
                        {
                            value = ConvertValue(internalValue, typeof(string).ToString(), true);
                            return ConvertValue(userValue, typeof(string).ToString(), true);
                        }
                    }
                }

                return DBNull.Value;
            }
            catch (Exception exception)
            {
                throw exception;
            }
        }

        /// <summary>
        /// DBNull stays DBNull. With stringEmptyIsNull, an empty string also becomes DBNull. Any
        /// other value is converted by Convert.ValueToType.
        /// </summary>
        private object ConvertValue(object value, string type, bool stringEmptyIsNull = false)
        {
            if (Convert.ValueIsDBNull(value))
                return DBNull.Value;
            else if (stringEmptyIsNull && string.IsNullOrEmpty(Convert.ValueToString(value)))
                return DBNull.Value;
            else
                return Convert.ValueToType(value, type, true);
        }

        /// <summary>
        /// Creates a column typed from a type text. It tries Convert.ToType first, then a standard
        /// name for the text's category. Text columns get MaxLength when width is positive. Any
        /// failure left after the fallback gives a string column. Example: 'SYSTEM.DECIMAL' from an
        /// upper-cased company tag falls back to 'decimal' if Convert.ToType rejects it.
        /// </summary>
        private DataColumn CreateDataColumn(string name, string type, int width)
        {
            DataColumn newColumn = new DataColumn(name);
            try
            {
                try
                {
                    try
                    {
                        newColumn.DataType = Convert.ToType(type);
                    }
                    catch
                    {
                        switch (Convert.ToCategoryData(type))
                        {
                            case CategoryData.Boolean:
                                type = "boolean";
                                break;
                            case CategoryData.Decimal:
                                type = "decimal";
                                break;
                            case CategoryData.Number:
                                type = "int64";
                                break;
                            case CategoryData.Date:
                                type = "datetime";
                                break;
                            default:
                                type = "string";
                                break;
                        }
                        newColumn.DataType = Convert.ToType(type);
                    }
                }
                finally
                {
                    // The finally block runs whether or not the fallback succeeded, and it uses
                    // the type text as possibly replaced there. An exception raised here is also
                    // caught below.
                    if (width > 0 && Convert.ToCategoryData(type) == CategoryData.Text) newColumn.MaxLength = width;
                }
            }
            catch
            {
                newColumn.DataType = Type.GetType("System.String");
            }

            return newColumn;
        }

        /// <summary>
        /// Two-argument form: a missing attribute gives an empty string. The three-argument form
        /// with a null default gives null instead, which SetValueAttribute relies on to skip the
        /// write.
        /// </summary>
        public static string GetValueAttribute(string attribute, string parameter)
        {
            return GetValueAttribute(attribute, parameter, string.Empty);
        }
        /// <summary>
        /// Finds ' attribute=' anywhere in the tag text, ignoring case, so the attribute needs a
        /// space before it and no spaces around '='. A quoted value runs to the next matching
        /// quote; an unquoted value runs to the next space or '&gt;'. Example: in &lt;? NAME='From'
        /// TYPE=System.DateTime&gt;, 'type' gives 'System.DateTime'. Any exception returns null,
        /// for example a missing closing quote or an attribute with nothing after '='.
        /// </summary>
        public static string GetValueAttribute(string attribute, string parameter, string defaultValue)
        {
            string value = defaultValue;
            try
            {
                parameter = parameter.Replace(Environment.NewLine, " ");

                attribute = " " + attribute.ToLower() + "=";
                int index = parameter.IndexOf(attribute, StringComparison.OrdinalIgnoreCase);
                if (index > -1)
                {
                    value = parameter.Substring(index + attribute.Length).Trim();
                    if (value.Substring(0, 1) == "'" | value.Substring(0, 1) == "\"")
                    {
                        value = value.Substring(0, value.IndexOf(value.Substring(0, 1), 1));
                        value = value.Substring(1);
                    }
                    else
                    {
                        // The added space gives IndexOfAny a terminator when the value runs to the
                        // end of the text.
                        value = value + " ";
                        value = value.Substring(0, value.IndexOfAny(" >".ToCharArray(), 0));
                    }
                }

                return value?.Trim();
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Joins two SQL pieces after trimming both. If the first already ends with a connector,
        /// the second loses its leading one: WHERE after WHERE, AND after AND or OR, OR after OR or
        /// AND. A space is added between the pieces only when both are non-empty. Example: 'A=1
        /// AND' and 'AND B=2' give 'A=1 AND  B=2'.
        /// </summary>
        private string AppendSQL(string substring1, string substring2)
        {
            substring1 = substring1.Trim();
            substring2 = substring2.Trim();

            if (!string.IsNullOrEmpty(substring1) & !string.IsNullOrEmpty(substring2))
            {
                string value = "WHERE";
                if (substring2.StartsWith(value, StringComparison.OrdinalIgnoreCase))
                {
                    if (substring1.EndsWith(value, StringComparison.OrdinalIgnoreCase)) substring2 = substring2.Substring(value.Length);
                }

                value = "AND";
                if (substring2.StartsWith(value, StringComparison.OrdinalIgnoreCase))
                {
                    if (substring1.EndsWith(value, StringComparison.OrdinalIgnoreCase) || substring1.EndsWith("OR", StringComparison.OrdinalIgnoreCase)) substring2 = substring2.Substring(value.Length);
                }

                value = "OR";
                if (substring2.StartsWith(value, StringComparison.OrdinalIgnoreCase))
                {
                    if (substring1.EndsWith(value, StringComparison.OrdinalIgnoreCase) || substring1.EndsWith("AND", StringComparison.OrdinalIgnoreCase)) substring2 = substring2.Substring(value.Length);
                }

                substring1 += " ";
            }

            return substring1 + substring2;
        }


        /// <summary>
        /// Splits the statement with SQL.DecomposeSelect and rebuilds it with SQL.ComposeSelect. A
        /// statement that cannot be split is returned unchanged.
        /// </summary>
        private static string ValidateSELECT(string expression)
        {
            string select;
            string from;
            string where;
            string groupBy;
            string orderBy;
            if (SQL.DecomposeSelect(expression, out select, out from, out where, out groupBy, out orderBy))
                return SQL.ComposeSelect(select, from, where, groupBy, orderBy);
            else
                return expression;
        }


        #endregion
    }
}
