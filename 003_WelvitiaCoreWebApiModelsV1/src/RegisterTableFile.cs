/*
 * Request body pairing a cache key with TableFileProperties; both must be present in the JSON.
 */
using Welvitia.Core.Models;
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class RegisterTableFile
    {
        [JsonRequired]
        public string KeyCache { get; set; }

        [JsonRequired]
        public TableFileProperties FileProperties { get; set; }
    }
}
