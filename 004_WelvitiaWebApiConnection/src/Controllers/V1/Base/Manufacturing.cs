/*
 * Sends manufacturing logistics changes for orders and components to the V1 web API. Each method
 * wraps an id and its LineLogistic list in a LineLogisticModel and serializes it to JSON. It sends
 * that JSON, with the API key, to a URL built from the shared settings. Adding uses POST and
 * updating uses PUT on the same endpoint, and the int each call returns is discarded.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Welvitia.Core;
using Welvitia.Core.Models;
using Welvitia.Core.WebApi.Models.V1;
using Welvitia.WebApi.Connection.Controllers.V1.Interfaces;
using Welvitia.WebApi.Connection.Enums;
using Welvitia.WebApi.Connection.Helpers;
using Welvitia.WebApi.Connection.Models;

namespace Welvitia.WebApi.Connection.Controllers.V1.Base
{
    internal class Manufacturing : IManufacturing
    {
        internal readonly ConnectionSettings connectionSettings;

        public Manufacturing(ConnectionSettings connectionSettings)
        {
            this.connectionSettings = connectionSettings;
        }

        /// <summary>
        /// The body shape is the same as the document line logistics call, and only the
        /// /LogisticInOrder path sets order logistics apart from line logistics.
        /// </summary>
        public async Task AddLogisticInOrderAsync(long id, List<LineLogistic> logistic)
        {
            await HttpServiceHelper.PostAsync<int>(connectionSettings.ConnectionUrl + "/LogisticInOrder", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new LineLogisticModel() { Id = id, LinesLogistic = logistic }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task UpdateLogisticInOrderAsync(long id, List<LineLogistic> logistic)
        {
            await HttpServiceHelper.PutAsync<int>(connectionSettings.ConnectionUrl + "/LogisticInOrder", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new LineLogisticModel() { Id = id, LinesLogistic = logistic }));
        }

        /// <summary>
        /// Components have their own /LogisticInComponent path. The id given here is sent unchanged
        /// as the model's Id.
        /// </summary>
        public async Task AddLogisticInComponentAsync(long id, List<LineLogistic> logistic)
        {
            await HttpServiceHelper.PostAsync<int>(connectionSettings.ConnectionUrl + "/LogisticInComponent", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new LineLogisticModel() { Id = id, LinesLogistic = logistic }), Core.WebApi.Enums.ResponseFormat.Json);
        }

        public async Task UpdateLogisticInComponentAsync(long id, List<LineLogistic> logistic)
        {
            await HttpServiceHelper.PutAsync<int>(connectionSettings.ConnectionUrl + "/LogisticInComponent", connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(new LineLogisticModel() { Id = id, LinesLogistic = logistic }));
        }
    }
}
