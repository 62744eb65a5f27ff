/*
 * Request body naming a note by Id, with the reason code and description for closing it.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class CloseNote
    {
        [JsonRequired]
        public long Id { get; set; }

        [JsonRequired]
        public short ReasonCode { get; set; }

        [JsonRequired]
        public string ReasonDescription { get; set; }
    }
}
