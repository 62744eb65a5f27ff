/*
 * Converts DataSet objects, including subclasses, to and from a JSON object that holds DataSetName
 * and a Tables array. JsonDataTableConverter handles each table in both directions. Reading
 * creates the set first, applies its name, then adds the tables in array order.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Data;

namespace Welvitia.Core
{
    public class JsonDataSetConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType)
        {
            return typeof(DataSet).IsAssignableFrom(objectType);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            JObject jObject = JObject.Load(reader);
            // Creating the instance from objectType rather than with new DataSet keeps a requested
            // DataSet subclass as its own type. The type needs a public parameterless constructor.
            DataSet dataSet = (DataSet)Activator.CreateInstance(objectType);

            if (jObject["DataSetName"] != null)
            {
                dataSet.DataSetName = jObject["DataSetName"].ToString();
            }

            // A missing Tables property yields an empty set, with only the name applied.
            if (jObject["Tables"] == null)
                return dataSet;

            JsonDataTableConverter converter = new JsonDataTableConverter();

            foreach (JObject tableJObject in jObject["Tables"])
            {
                DataTable table = (DataTable)converter.ReadJson(tableJObject, existingValue, serializer);
                // Tables that the table converter returns as null are skipped rather than added.
                if (table != null)
                    dataSet.Tables.Add(table);
            }

            return dataSet;
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            DataSet dataSet = value as DataSet;

            writer.WriteStartObject();
            writer.WritePropertyName("DataSetName");
            writer.WriteValue(dataSet.DataSetName);
            writer.WritePropertyName("Tables");

            writer.WriteStartArray();
            JsonDataTableConverter converter = new JsonDataTableConverter();

            // Tables are written in the order of the set's collection, which ReadJson restores
            // when it adds them back.
            foreach (DataTable table in dataSet.Tables)
            {
                converter.WriteJson(writer, table, serializer);
            }

            writer.WriteEndArray();
            writer.WriteEndObject();
        }
    }
}
