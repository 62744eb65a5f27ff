/*
 * Request body naming a row by Id and Code, plus the Process string; all three are required.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class RowLock
    {
        [JsonRequired]
        public long Id { get; set; }

        [JsonRequired]
        public string Code { get; set; }

        [JsonRequired]
        public string Process { get; set; }
    }
}
