/*
 * Request body linking a potential record by IdPotential to the customer code it becomes.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class ConvertPotentialToCustomer
    {
        [JsonRequired]
        public long IdPotential { get; set; }

        [JsonRequired]
        public string CodeCustomer { get; set; }
    }
}
