/*
 * Request body carrying one parameter name; the property must be present.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class GetParameter
    {
        [JsonRequired]
        public string Parameter { get; set; }
    }
}
