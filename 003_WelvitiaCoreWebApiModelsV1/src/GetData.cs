/*
 * Query request with table, fields and condition required; order, group, record limit and settings
 * flag are optional.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class GetData
    {
        [JsonRequired]
        public string Table { get; set; }
        [JsonRequired]
        public string Fields { get; set; }
        [JsonRequired]
        public string Condition { get; set; }
        public string Order { get; set; }
        public string Group { get; set; }
        /// <summary>
        /// Defaults to 0 when absent.
        /// </summary>
        public int MaxRecords { get; set; }
        public bool UseSettings { get; set; }
    }
}
