/*
 * Holds the address and API key; ConnectionUrl runs the address through FormatConnectionUrl again
 * on every read.
 */
using Welvitia.WebApi.Connection.Helpers;

namespace Welvitia.WebApi.Connection.Models
{
    internal class ConnectionSettings
    {
        public string ConnectionUrl => FormatterHelper.FormatConnectionUrl(ConnectionAddress);
        public string ConnectionAddress { get; set; }
        public string Apikey { get; set; }
    }
}
