/*
 * Captures an HTTP response for logging as JSON. The JsonProperty Order values fix the serialized
 * field sequence, from the status code through the headers to the content.
 */
using Newtonsoft.Json;

using System.Collections.Generic;

namespace Welvitia.Core.Models
{
    public class LogResponse
    {
        [JsonProperty(Order = 1)]
        public int StatusCode { get; set; }
        [JsonProperty(Order = 2)]
        public string ReasonPhrase { get; set; }
        [JsonProperty(Order = 3)]
        public string HttpVersion { get; set; }
        [JsonProperty(Order = 4)]
        public Dictionary<string, string> Headers { get; set; }
        [JsonProperty(Order = 5)]
        public string Content { get; set; }
    }
}
