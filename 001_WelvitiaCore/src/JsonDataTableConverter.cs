/*
 * Converts a DataTable to and from a JSON object for Json.NET. WriteJson emits the name, one
 * schema entry per column with its type's full name, then each non-deleted row keyed by column
 * name. ReadJson rebuilds the columns from that schema first and only then fills the rows by those
 * names, so row properties outside the schema are ignored.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Data;

namespace Welvitia.Core
{
    /// <summary>
    /// Shape is {"TableName": ..., "Columns": [{"ColumnName": ..., "DataType": "System.Int32"}], "Rows": [{column: value}]},
    /// so the column types survive the round trip; DBNull is written as null.
    /// </summary>
    public class JsonDataTableConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return typeof(DataTable).IsAssignableFrom(objectType);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // A JSON null gives null before JObject.Load, which needs an object token.
            if (reader.TokenType == JsonToken.Null) return null;

            return ReadJson(JObject.Load(reader), existingValue, serializer);
        }

        /// <summary>
        /// Builds the table from its JSON object; a null object gives null. A column whose type
        /// cannot be resolved is read as string.
        /// </summary>
        public object ReadJson(JObject jObject, object existingValue, JsonSerializer serializer)
        {
            if (jObject == null) return null;

            DataTable table = new DataTable(jObject["TableName"]?.ToString());
            // Missing Columns or Rows count as empty arrays, so {} yields an empty table.
            foreach (JToken column in jObject["Columns"] ?? new JArray())
            {
                // Type.GetType returns null for a name it cannot resolve, and the column then
                // holds string. One such case is a FullName written without its assembly, from an
                // assembly other than the core library or this one.
                Type type = Type.GetType(column["DataType"]?.ToString() ?? string.Empty, false) ?? typeof(string);
                table.Columns.Add(column["ColumnName"].ToString(), type);
            }

            foreach (JToken rowToken in jObject["Rows"] ?? new JArray())
            {
                DataRow row = table.NewRow();
                foreach (DataColumn column in table.Columns)
                {
                    JToken value = rowToken[column.ColumnName];
                    // Absent or null tokens become DBNull. Other tokens go through the serializer
                    // into the column's type: 5 in a System.Int32 column becomes int 5.
                    row[column] = value == null || value.Type == JTokenType.Null ? DBNull.Value : value.ToObject(column.DataType, serializer);
                }
                table.Rows.Add(row);
            }
            // Marks every added row Unchanged, so the rebuilt table reports no pending changes.
            table.AcceptChanges();

            return table;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            DataTable table = value as DataTable;

            // Property names must stay in step with those ReadJson looks up.
            writer.WriteStartObject();
            writer.WritePropertyName("TableName");
            writer.WriteValue(table.TableName);

            writer.WritePropertyName("Columns");
            writer.WriteStartArray();
            foreach (DataColumn column in table.Columns)
            {
                writer.WriteStartObject();
                writer.WritePropertyName("ColumnName");
                writer.WriteValue(column.ColumnName);
                writer.WritePropertyName("DataType");
                writer.WriteValue(column.DataType.FullName);
                writer.WriteEndObject();
            }
            writer.WriteEndArray();

            writer.WritePropertyName("Rows");
            writer.WriteStartArray();
            foreach (DataRow row in table.Rows)
            {
                // Reading a deleted row's values throws, so such rows are left out.
                if (row.RowState == DataRowState.Deleted) continue;

                writer.WriteStartObject();
                foreach (DataColumn column in table.Columns)
                {
                    writer.WritePropertyName(column.ColumnName);
                    // DBNull is written as null, which ReadJson turns back into DBNull.
                    serializer.Serialize(writer, Convert.ValueIsDBNull(row[column]) ? null : row[column]);
                }
                writer.WriteEndObject();
            }
            writer.WriteEndArray();

            writer.WriteEndObject();
        }
    }
}
