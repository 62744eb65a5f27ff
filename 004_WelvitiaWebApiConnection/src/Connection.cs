/*
 * Keeps the server address and API key in one settings object and exposes them through
 * version-specific controllers. Every read of V1 or V2 builds a new controller around that same
 * settings instance, so all calls share one address and one key.
 */
using Welvitia.WebApi.Connection.Controllers.V1;
using Welvitia.WebApi.Connection.Controllers.V1.Interfaces;
using Welvitia.WebApi.Connection.Controllers.V2;
using Welvitia.WebApi.Connection.Interfaces;
using Welvitia.WebApi.Connection.Models;

namespace Welvitia.WebApi.Connection
{
    public class Connection : IConnection
    {
        internal readonly ConnectionSettings ConnectionSettings;
        internal const string HeaderApikey = "X-ApiKey";
        internal const string HeaderApiVersion = "X-ApiVersion";

        public IControllerV1 V1 => new ControllerV1(ConnectionSettings);
        public IControllerV2 V2 => new ControllerV2(ConnectionSettings);

        public Connection(string address, string apikey)
        {
            ConnectionSettings = new ConnectionSettings()
            {
                ConnectionAddress = address,
                Apikey = apikey
            };
        }
    }
}
