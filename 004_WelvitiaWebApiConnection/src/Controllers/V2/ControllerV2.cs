using Welvitia.WebApi.Connection.Controllers.V2.Interfaces;
using Welvitia.WebApi.Connection.Models;

namespace Welvitia.WebApi.Connection.Controllers.V2
{
    /// <summary>
    /// Exposes the V2 area controllers; each property access builds a new, stateless instance over
    /// the shared settings.
    /// </summary>
    internal class ControllerV2 : IControllerV2
    {
        private readonly ConnectionSettings connectionSettings;

        public ControllerV2(ConnectionSettings connectionSettings)
        {
            this.connectionSettings = connectionSettings;
        }

        IConfiguration IControllerV2.Configuration => new Base.Configuration(connectionSettings);
    }
}
