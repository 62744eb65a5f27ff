/*
 * Event subscription data with a name, event type, table, reference, target Url, Headers and a
 * list of Fields; no property is JsonRequired, so absent ones keep their defaults.
 */
using System.Collections.Generic;

namespace Welvitia.Core.WebApi.Models.V1
{
    public class EventSubscriptionModel
    {
        public long Id { get; set; }
        public string Name { get; set; }
        public EventType Type { get; set; }
        public string Table { get; set; }
        public string Reference { get; set; }
        public string Url { get; set; }
        public string Headers { get; set; }
        public List<string> Fields { get; set; }
    }
}
