/*
 * Request body pairing a record Id with a list of Line entries; both are required.
 */
using Welvitia.Core.Models;
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class LineModel
    {
        [JsonRequired]
        public long Id { get; set; }

        [JsonRequired]
        public List<Line> Lines { get; set; }
    }
}
