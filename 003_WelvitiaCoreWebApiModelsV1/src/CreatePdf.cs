/*
 * Request body for a PDF built with form IdForm from the records listed in Id, saved as FileName.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class CreatePdf
    {
        [JsonRequired]
        public List<long> Id { get; set; }
        [JsonRequired]
        public int IdForm { get; set; }
        [JsonRequired]
        public string FileName { get; set; }
    }
}
