/*
 * Request body with a cache key and the data as an int array, both required.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class UploadFile
    {
        [JsonRequired]
        public string KeyCache { get; set; }

        [JsonRequired]
        public int[] Bytes { get; set; }

    }
}
