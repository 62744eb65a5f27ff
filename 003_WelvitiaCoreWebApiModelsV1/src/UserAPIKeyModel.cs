/*
 * Request body with a required account and password and an optional GroupId, which is 0 when
 * absent.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class UserAPIKeyModel
    {
        [JsonRequired]
        public string Account { get; set; }
        [JsonRequired]
        public string Password { get; set; }
        public short GroupId { get; set; }
    }
}
