/*
 * Request body pairing a user id with the Notification to add for that user.
 */
using Welvitia.Core.Models;
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class AddNotification
    {
        [JsonRequired]
        public short UserId { get; set; }
        [JsonRequired]
        public Notification Notification { get; set; }
    }
}
