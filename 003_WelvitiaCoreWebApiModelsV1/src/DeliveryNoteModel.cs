/*
 * Request body pairing a record Id with an optional delivery date.
 */
using System;
using System.Text.Json.Serialization;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class DeliveryNoteModel
    {
        [JsonRequired]
        public long Id { get; set; }
        /// <summary>
        /// Not required; when absent it stays default(DateTime), which is DateTime.MinValue.
        /// </summary>
        public DateTime DeliveryDate { get; set; }
    }
}
