/*
 * Request body naming an assembly and a method, with the arguments as an object array.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class Execute
    {
        [JsonRequired]
        public string AssemblyName { get; set; }

        [JsonRequired]
        public string MethodName { get; set; }

        /// <summary>
        /// System.Text.Json fills object elements with JsonElement values, not typed values.
        /// </summary>
        [JsonRequired]
        public object[] Params { get; set; }
    }
}
