/*
 * Same shape as RowState: a required row Id and Code.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class RowUnlock
    {
        [JsonRequired]
        public long Id { get; set; }

        [JsonRequired]
        public string Code { get; set; }
    }
}
