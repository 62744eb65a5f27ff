/*
 * Request body pairing a record Id with its list of LineLogistic entries; both must be present.
 */
using Welvitia.Core.Models;
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class LineLogisticModel
    {
        [JsonRequired]
        public long Id { get; set; }

        [JsonRequired]
        public List<LineLogistic> LinesLogistic { get; set; }
    }
}
