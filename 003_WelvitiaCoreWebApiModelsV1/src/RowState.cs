/*
 * Request body naming a row by Id and Code, both required.
 */
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class RowState
    {
        [JsonRequired]
        public long Id { get; set; }

        [JsonRequired]
        public string Code { get; set; }
    }
}
