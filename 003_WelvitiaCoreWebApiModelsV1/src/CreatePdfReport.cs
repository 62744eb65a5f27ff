/*
 * Request body for a PDF of report IdReport, saved as FileName.
 */
using Welvitia.Core.Models;
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class CreatePdfReport
    {
        [JsonRequired]
        public int IdReport { get; set; }
        [JsonRequired]
        public string FileName { get; set; }
        /// <summary>
        /// The property must be present in the JSON, but an empty array still passes.
        /// </summary>
        [JsonRequired]
        public List<DataField> Parameters { get; set; }
    }
}
