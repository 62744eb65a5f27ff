using Newtonsoft.Json;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Text;
using System.Xml.Serialization;

namespace Welvitia.Core
{
    /// <summary>
    /// Serialización de objetos a JSON (Newtonsoft.Json, con <see cref="JsonDataSetConverter"/> y <see cref="JsonDataTableConverter"/>) y a XML.
    /// </summary>
    public static class Serialization
    {
        private static JsonSerializerSettings JsonSettings(TypeNameHandling typeNameHandling)
        {
            return new JsonSerializerSettings
            {
                TypeNameHandling = typeNameHandling,
                Converters = new List<JsonConverter> { new JsonDataSetConverter(), new JsonDataTableConverter() }
            };
        }

        public static string JsonSerializeObject(this object value)
        {
            return JsonConvert.SerializeObject(value, JsonSettings(TypeNameHandling.None));
        }

        public static T JsonDeserializeObject<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json, JsonSettings(TypeNameHandling.None));
        }

        /// <summary>
        /// Incluye el tipo ($type) de los valores cuyo tipo no es el declarado (p. ej. propiedades de tipo interfaz), para poder deserializarlos.
        /// </summary>
        public static string JsonSerializeObjectHandlingTypeNames(object value, bool indented)
        {
            return JsonConvert.SerializeObject(value, indented ? Formatting.Indented : Formatting.None, JsonSettings(TypeNameHandling.Auto));
        }

        public static T JsonDeserializeObjectHandlingTypeNames<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json, JsonSettings(TypeNameHandling.Auto));
        }

        /// <summary>
        /// Serializa el objeto a XML (XmlSerializer).
        /// </summary>
        public static string SerializeObject(object value)
        {
            XmlSerializer serializer = new XmlSerializer(value.GetType());
            using (StringWriter writer = new StringWriter())
            {
                serializer.Serialize(writer, value);
                return writer.ToString();
            }
        }

        /// <summary>
        /// Lee una tabla recibida como CSV (RFC 4180: la primera línea son los nombres de las columnas, todas de texto;
        /// un campo vacío sin comillas es DBNull), como JSON (objeto de <see cref="JsonDataTableConverter"/> o lista de filas)
        /// o como XML con esquema (DataTable.WriteXml). Un texto vacío da null.
        /// </summary>
        public static DataTable DeserializeDataTable(string text)
        {
            if (string.IsNullOrWhiteSpace(text)) return null;

            string start = text.TrimStart();
            if (start.StartsWith("{")) return JsonDeserializeObject<DataTable>(text);
            if (start.StartsWith("[")) return JsonConvert.DeserializeObject<DataTable>(text);
            if (start.StartsWith("<"))
            {
                DataSet data = new DataSet();
                data.ReadXml(new StringReader(text), XmlReadMode.ReadSchema);
                if (data.Tables.Count == 0) return new DataTable();
                DataTable result = data.Tables[0];
                data.Tables.Remove(result);
                return result;
            }

            List<List<string>> records = ReadCsv(text);
            DataTable table = new DataTable();
            foreach (string name in records[0]) table.Columns.Add(name, typeof(string));
            for (int i = 1; i < records.Count; i++)
            {
                DataRow row = table.NewRow();
                for (int column = 0; column < table.Columns.Count && column < records[i].Count; column++)
                    row[column] = (object)records[i][column] ?? System.DBNull.Value;
                table.Rows.Add(row);
            }
            table.AcceptChanges();

            return table;
        }

        private static List<List<string>> ReadCsv(string text)
        {
            List<List<string>> records = new List<List<string>>();
            List<string> record = new List<string>();
            StringBuilder field = new StringBuilder();
            bool quoted = false;
            bool wasQuoted = false;

            void EndField()
            {
                record.Add(field.Length == 0 && !wasQuoted ? null : field.ToString());
                field.Clear();
                wasQuoted = false;
            }

            for (int i = 0; i < text.Length; i++)
            {
                char c = text[i];
                if (quoted)
                {
                    // A doubled quote inside a quoted field is one quote character.
                    if (c == '"' && i + 1 < text.Length && text[i + 1] == '"') { field.Append(c); i++; }
                    else if (c == '"') quoted = false;
                    else field.Append(c);
                }
                else if (c == '"')
                {
                    quoted = true;
                    wasQuoted = true;
                }
                else if (c == ',')
                {
                    EndField();
                }
                else if (c == '\r' || c == '\n')
                {
                    if (c == '\r' && i + 1 < text.Length && text[i + 1] == '\n') i++;
                    EndField();
                    records.Add(record);
                    record = new List<string>();
                }
                else
                {
                    field.Append(c);
                }
            }
            if (field.Length > 0 || wasQuoted || record.Count > 0)
            {
                EndField();
                records.Add(record);
            }

            return records;
        }
    }
}
