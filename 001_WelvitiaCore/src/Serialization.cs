using Newtonsoft.Json;
using System.Collections.Generic;
using System.Data;
using System.IO;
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
        /// Lee una tabla recibida en el formato por defecto del servidor: JSON, la lista de filas (cada columna
        /// toma el tipo de sus valores: número, texto...).
        /// </summary>
        public static DataTable DeserializeDataTable(string text)
        {
            return JsonConvert.DeserializeObject<DataTable>(text);
        }
    }
}
