/*
 * Request body that sets the locked status of the subscription with the given Id.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class ChangeStatusSubscription
    {
        [JsonRequired]
        public long Id { get; set; }

        [JsonRequired]
        public bool LockedStatus { get; set; }
    }
}
