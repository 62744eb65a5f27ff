/*
 * Calls the environment parameters endpoint with the same URL and API key as the V1 variant; only
 * the version value passed to HttpServiceHelper differs.
 */
using Welvitia.Core.Models;
using Welvitia.WebApi.Connection.Controllers.V2.Interfaces;
using Welvitia.WebApi.Connection.Enums;
using Welvitia.WebApi.Connection.Helpers;
using Welvitia.WebApi.Connection.Models;
using System.Threading.Tasks;

namespace Welvitia.WebApi.Connection.Controllers.V2.Base
{
    internal class Configuration : IConfiguration
    {
        private readonly ConnectionSettings connectionSettings;

        public Configuration(ConnectionSettings connectionSettings)
        {
            this.connectionSettings = connectionSettings;
        }

        public async Task<EnvironmentParameters> GetEnvironmentParametersAsync()
        {
            // After the status check passes, the helper deserialises the JSON body into
            // EnvironmentParameters.
            return await HttpServiceHelper.GetAsync<EnvironmentParameters>
                (
                    $"{connectionSettings.ConnectionUrl}/EnvironmentParameters",
                    connectionSettings.Apikey, VersionController.V2
                );
        }
    }
}
