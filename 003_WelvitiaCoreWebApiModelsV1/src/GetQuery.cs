/*
 * Request body carrying one query string as its only, required property.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class GetQuery
    {
        [JsonRequired]
        public string Query { get; set; }
    }
}
