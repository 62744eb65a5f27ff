/*
 * Carries an HTTP request's method, URI, version, headers and body as plain settable properties
 * that Json.NET serializes in a fixed order.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Welvitia.Core.Models
{
    public class LogRequest

    {
        /// <summary>
        /// Order values make Json.NET write these five properties in the listed sequence, from
        /// Method to Content.
        /// </summary>
        [JsonProperty(Order = 1)]
        public string Method { get; set; }

        [JsonProperty(Order = 2)]
        public string URI { get; set; }

        [JsonProperty(Order = 3)]
        public string HttpVersion { get; set; }

        /// <summary>
        /// Each header name maps to a single string value.
        /// </summary>
        [JsonProperty(Order = 4)]
        public Dictionary<string, string> Headers { get; set; }

        [JsonProperty(Order = 5)]
        public string Content { get; set; }
        


    }
}
