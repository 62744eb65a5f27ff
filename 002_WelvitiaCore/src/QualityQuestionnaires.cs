using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using Welvitia.Core.Models;

namespace Welvitia.Core
{
    /// <summary>
    /// Clase principal de cuestionarios de calidad dónde se realiza la
    /// gestión general de los cuestionarios.
    /// </summary>
    public class QualityQuestionnaires
    {
        /// <summary>
        /// Devuelve el descriptivo de un estado.
        /// "A" - Aceptado.
        /// "R" - Rechazado.
        /// Otro valor - Pendiente.
        /// </summary>
        /// <param name="status">Estado.</param>
        /// <returns>Cadena alfanumérica con el texto.</returns>
        public static string StatusName(object status)
        {
            // The comparison is case-insensitive, so "a" counts as accepted. Null, empty and
            // unknown values all map to Pending.
            switch (Convert.ValueToString(status).ToUpper())
            {
                case "A":
                    return Core.Properties.Resources.Accepted;
                case "R":
                    return Core.Properties.Resources.Rejected;
                default:
                    return Core.Properties.Resources.Pending;
            }
        }

        /// <summary>
        /// Devuelve el valor convertido a cadena.
        /// </summary>
        /// <param name="value">Valor a procesar.</param>
        /// <returns>Valor procesado.</returns>
        private string ValueToString(object value)
        {
            // Quotes and angle or pipe characters would break the wizard expression syntax. It
            // uses single quotes as delimiters, '<' and '>' around each item, and '|' between list
            // entries.
            string result = Convert.ValueToString(value);
            result = result.Replace("'", "\"");
            result = result.Replace("<", "-");
            result = result.Replace(">", "-");
            result = result.Replace("|", "-");
            return result;
        }

        /// <summary>
        /// Devuelve las listas de valores de un wizard a partir de un valor.
        /// </summary>
        /// <param name="value">Valor.</param>
        /// <returns>Lista de valores de wizard.</returns>
        private string ToExpressionList(object value)
        {
            StringBuilder sb = new StringBuilder();
            // The definition holds one option per line. Blank lines are skipped, so "A\n\nB" gives
            // LIST='A|B'.
            var resultado = ValueToString(value).Split(new[] { '\n' });
            foreach (var row in resultado)
            {
                if (!string.IsNullOrWhiteSpace(row))
                {
                    sb.AppendFormat("|{0}", row);
                }
            }
            if (sb.Length > 0)
            {
                // Substring(1) drops the leading '|' that the loop adds. Any stray "\r" from CRLF
                // input is kept.
                return string.Format("LIST='{0}' ", sb.ToString().Substring(1).Replace("\n", ""));
            }
            return string.Empty;
        }

        /// <summary>
        /// Devuelve los valores seleccionados para el wizard a partir de un valor e.e.: A;Valor - A - B.
        /// </summary>
        /// <param name="value">Valor.</param>
        /// <returns>Lista de valores de wizard.</returns>
        private string ToSelectedList(object value)
        {
            StringBuilder sb = new StringBuilder();
            var resultado = ValueToString(value).Split(new[] { '\n' });
            foreach (var row in resultado)
            {
                if (!string.IsNullOrWhiteSpace(row))
                {
                    // For each line, only the part the key/text split picks around ';' is used as
                    // the default selection.
                    string val = Strings.GetTextFromKeyText(row, ";");
                    sb.AppendFormat("|{0}", val);
                }
            }
            if (sb.Length > 0)
            {
                return string.Format("DEFAULT='{0}' ", sb.ToString().Substring(1).Replace("\n", ""));
            }
            return string.Empty;
        }

        /// <summary>
        /// Devuelve la expresión generada para el wizard dinámico a partir de lis de items disponibles.
        /// </summary>
        /// <param name="caption">Opcionalmente el título general.</param>
        /// <param name="groupColumn">Opcionalmente la columna de agrupación utilizada para los pasos del wizard.</param>
        /// <param name="dataItems">Datos a utilizar en la consilta de cuestionario.</param>
        /// <returns>Cuestionario de calidad.</returns>
        public string GetWizardExpression(DataTable dataItems, string caption = null, string groupColumn = null)
        {
            StringBuilder result = new StringBuilder();
            int step = 0;
            string actualGroup = null;
            // Each row becomes one "<? ... >" item. The "Id", "Texto", "Tipo" and
            // "RespuestaRequerida" columns must exist, and more are needed depending on the type.
            foreach (DataRow row in dataItems.Rows)
            {
                result.AppendFormat("<? NAME='{0}' ", row["Id"]);
                result.AppendFormat("TEXT='{0}' ", ValueToString(row["Texto"]));
                var typ = (QualityQuestionnaireItemType)Convert.ValueToInt32(row["Tipo"]);
                switch (typ)
                {
                    case QualityQuestionnaireItemType.Number:
                        if (Convert.ValueToBoolean(row["PermitirDecimales"]))
                        {
                            result.Append("TYPE='DECIMAL' ");
                        }
                        else
                        {
                            result.Append("TYPE='LONG' ");
                        }
                        if (!row.IsNull("Minimo"))
                        {
                            // Minimum and maximum are emitted as integers, even when decimals are
                            // allowed.
                            result.AppendFormat("MINVALUE='{0}' ", Convert.ValueToInt32(row["Minimo"]));
                        }
                        if (!row.IsNull("Maximo"))
                        {
                            result.AppendFormat("MAXVALUE='{0}' ", Convert.ValueToInt32(row["Maximo"]));
                        }
                        // The "Respuesta" column exists only when editing existing answers. In
                        // that case its value becomes the prefilled default.
                        if (dataItems.Columns.Contains("Respuesta"))
                        {
                            result.AppendFormat("DEFAULT='{0}' ", ValueToString(row["Respuesta"]));
                        }
                        break;
                    case QualityQuestionnaireItemType.List:
                        result.Append("TYPE='STRING' ");
                        if (Convert.ValueToBoolean(row["RespuestaMultiple"]))
                        {
                            // A multiple-answer list is shown as four rows with multiselect. A
                            // single answer is shown as one row.
                            result.Append("ROWS='4' LISTMULTISELECT='1' ");
                        }
                        else
                        {
                            result.Append("ROWS='1' ");
                        }
                        result.Append(ToExpressionList(row["DefinicionRespuesta"]));
                        if (dataItems.Columns.Contains("Respuesta"))
                        {
                            result.Append(ToSelectedList(row["Respuesta"]));
                        }
                        break;
                    case QualityQuestionnaireItemType.Boolean:
                        result.Append("TYPE='BOOLEAN' ");
                        if (dataItems.Columns.Contains("Respuesta"))
                        {
                            result.AppendFormat("DEFAULT='{0}' ", ValueToString(row["Respuesta"]));
                        }
                        break;
                    default:
                        result.Append("TYPE='STRING' ");
                        result.Append("STYLE=\"INVALIDCHARACTERS;'<>\" ");
                        // Free text uses Maximo as its length limit, or 2048 when Maximo is zero
                        // or missing. Limits above 100, or no limit, get a four-row box. For
                        // example, Maximo 50 gives LENGTH='50' on one row.
                        if (Convert.ValueToInt32(row["Maximo"]) > 0)
                        {
                            result.AppendFormat("LENGTH='{0}' ", Convert.ValueToInt32(row["Maximo"]));
                        }
                        else if (!(Convert.ValueToInt32(row["Maximo"]) > 0))
                        {
                            result.Append("LENGTH='2048' ");
                        }
                        if (Convert.ValueToInt32(row["Maximo"]) <= 0 || Convert.ValueToInt32(row["Maximo"]) > 100)
                        {
                            result.Append("ROWS='4' ");
                        }

                        if (dataItems.Columns.Contains("Respuesta"))
                        {
                            result.AppendFormat("DEFAULT='{0}' ", ValueToString(row["Respuesta"]));
                        }
                        break;
                }
                if (Convert.ValueToBoolean(row["RespuestaRequerida"]))
                {
                    result.Append("REQUIRED=1 ");
                }

                // A step begins whenever the group value changes, ignoring case. Rows must be
                // pre-sorted by group, or the same group will split into several steps.
                if (groupColumn != null && dataItems.Columns.Contains(groupColumn))
                {
                    // Without a matching group column, every item stays at STEP='0' with an empty
                    // step text.
                    if (actualGroup == null || !actualGroup.Equals(ValueToString(row[groupColumn]), StringComparison.OrdinalIgnoreCase))
                    {
                        step++;
                        actualGroup = ValueToString(row[groupColumn]);
                    }
                }
                result.AppendFormat("STEP='{0}' ", step);
                result.AppendFormat("STEPCAPTION='{0}' ", caption);
                result.AppendFormat("STEPTEXT='{0}' ", actualGroup);
                result.Append("> \n");
            }
            return result.ToString();
        }

        /// <summary>
        /// Devuelve la tabla de valores que se debe insertar o actualizar en cuestionarios de calidad.
        /// </summary>
        /// <param name="dataItems">Tabla de items del cuestionario.</param>
        /// <param name="updateItems">Indica si estamos actualizando el cuestionario o insertando.</param>
        /// <param name="wizardResult">Resultado que vuelve del wizard.</param>
        /// <returns>Tabla de equivalencia en valores.</returns>
        public DataTable GetDataResponse(DataTable dataItems, List<DataField> wizardResult, bool updateItems = false)
        {
            // The "Respuesta" column is added when it is missing, so the table passed in is
            // modified in place and returned.
            if (!dataItems.Columns.Contains("Respuesta"))
            {
                dataItems.Columns.Add("Respuesta", typeof(string));
            }
            foreach (DataField row in wizardResult)
            {
                // Each wizard field name is matched against the item "Id". The row is then used
                // without a null check.
                DataRow dri = Data.FindRow(dataItems, "Id", row.Field);
                QualityQuestionnaireItemType typ = (QualityQuestionnaireItemType)Convert.ValueToInt32(dri["Tipo"]);
                switch (typ)
                {
                    case QualityQuestionnaireItemType.List:
                        Data.SetValue(dri, "Respuesta", ToMultipleResponse(dri["DefinicionRespuesta"], row.Value));
                        break;
                    case QualityQuestionnaireItemType.Boolean:
                        // Booleans are stored as "1" or "0". An unparseable or null answer is
                        // stored as DBNull.
                        switch (Convert.ValueToBooleanNullable(row.Value))
                        {
                            case true:
                                dri["Respuesta"] = "1";
                                break;
                            case false:
                                dri["Respuesta"] = "0";
                                break;
                            default:
                                dri["Respuesta"] = DBNull.Value;
                                break;
                        }
                        break;
                    default:
                        Data.SetValue(dri, "Respuesta", Convert.ValueToStringNullable(row.Value));
                        break;
                }
            }
            // For an insert, Ids are cleared after the answers are matched by Id. Reversing this
            // order would break the lookup.
            if (!updateItems)
            {
                foreach (DataRow row in dataItems.Rows)
                {
                    Data.SetValue(row, "Id", null);
                }
            }
            return dataItems;
        }

        /// <summary>
        /// Devuelve la respuesta múltiple de un cuestionario a partir de una definición(excepción) y
        /// sus posible respuestas en base a la eecución del wizard.
        /// </summary>
        /// <param name="definition">Definición.</param>
        /// <param name="response">Lista de valores de respuesta del wizard.</param>
        /// <returns>Valor procesado.</returns>
        private string ToMultipleResponse(object definition, object response)
        {
            StringBuilder sb = new StringBuilder();
            // Only definition lines whose key/text part equals a selected value are kept, compared
            // with trimming and ignoring case. The original full line is stored, in definition
            // order.
            string[] lst = ValueToString(definition).Split(new[] { '\n' });
            string[] vals = ValueToString(response).Split(new[] { '\n' });
            foreach (string row in lst)
            {
                if (!string.IsNullOrWhiteSpace(row))
                {
                    string val = Strings.GetTextFromKeyText(row, ";").Trim();
                    foreach (string row2 in vals)
                    {
                        if (val.Equals(row2.Trim(), StringComparison.OrdinalIgnoreCase))
                        {
                            sb.AppendFormat("{0}\n", row);
                            break;
                        }
                    }
                }
            }
            // The trailing newline is removed from the joined lines.
            return Strings.SubstringEndsWith(sb.ToString(), "\n");
        }
    }
}
