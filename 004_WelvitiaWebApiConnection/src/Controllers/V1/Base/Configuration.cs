/*
 * Wraps the V1 configuration endpoints of the web API. Each method builds a URL from the shared
 * settings, optionally serialises a request model to JSON, and hands both to HttpServiceHelper
 * with the V1 version and the stored API key. The helper raises exceptions for non-success
 * responses and converts successful bodies to the declared result type, so these methods only
 * shape requests.
 */
using Welvitia.Core;
using Welvitia.Core.Models;
using Welvitia.Core.WebApi.Enums;
using Welvitia.Core.WebApi.Models.V1;
using Welvitia.WebApi.Connection.Controllers.V1.Interfaces;
using Welvitia.WebApi.Connection.Enums;
using Welvitia.WebApi.Connection.Helpers;
using Welvitia.WebApi.Connection.Models;
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;

namespace Welvitia.WebApi.Connection.Controllers.V1.Base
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
            return await HttpServiceHelper.GetAsync<EnvironmentParameters>
                (
                    $"{connectionSettings.ConnectionUrl}/EnvironmentParameters",
                    connectionSettings.Apikey, VersionController.V1
                );
        }

        /// <summary>
        /// The parameter name travels in the JSON body of a POST rather than in the query string,
        /// and the reply is deserialised from JSON into a string.
        /// </summary>
        public async Task<string> GetParameterAsync(string parameter)
        {
            var model = new GetParameter()
            {
                Parameter = parameter
            };

            return await HttpServiceHelper.PostAsync<string>
                (
                    $"{connectionSettings.ConnectionUrl}/GetParameter",
                    connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(model),
                    ResponseFormat.Json
                );
        }
        /// <summary>
        /// Account, password and group id go in the POST body, while the existing API key from the
        /// settings is still sent as the header, so a key is already needed to request a user key.
        /// </summary>
        public async Task<string> GetUserAPIKeyAsync(string account, string password, short groupId)
        {
            var model = new UserAPIKeyModel()
            {
                Account = account,
                Password = password,
                GroupId = groupId
            };

            return await HttpServiceHelper.PostAsync<string>
                (
                    $"{connectionSettings.ConnectionUrl}/GetUserAPIKey",
                    connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(model),
                    ResponseFormat.Json
                );
        }
        public async Task<string> AccountPasswordRegenerateAsync(string account)
        {
            // A null account is sent as an empty value, giving "account=" in the query. Other
            // values are percent-escaped, so characters such as & or spaces cannot split the query
            // string. The PUT body is an empty string.
            return await HttpServiceHelper.PutAsync<string>
                (
                    $"{connectionSettings.ConnectionUrl}/AccountPasswordRegenerate?account={Uri.EscapeDataString(account ?? string.Empty)}",
                    connectionSettings.Apikey, VersionController.V1, string.Empty
                );
        }
        /// <summary>
        /// The integer id goes straight into the query; for example, idKpi 7 requests
        /// ".../KpiControl?Id=7".
        /// </summary>
        public async Task<string> GetKpiControlAsync(int idKpi)
        {
            return await HttpServiceHelper.GetAsync<string>
                (
                    $"{connectionSettings.ConnectionUrl}/KpiControl?Id={idKpi}",
                    connectionSettings.Apikey, VersionController.V1
                );
        }
        public async Task<DataTable> GetKpiListAsync()
        {
            // A DataTable result is not read as an ordinary JSON object; the helper routes it
            // through Serialization.DeserializeDataTable.
            return await HttpServiceHelper.GetAsync<DataTable>
                (
                    $"{connectionSettings.ConnectionUrl}/KpiList",
                    connectionSettings.Apikey, VersionController.V1
                );
        }

        public async Task<List<EventSubscription>> GetWebhookSubscriptionAsync()
        {
            return await HttpServiceHelper.GetAsync<List<EventSubscription>>
                (
                    $"{connectionSettings.ConnectionUrl}/WebhookSubscription",
                    connectionSettings.Apikey, VersionController.V1
                );
        }
        public async Task<string> CreateWebhookSubscriptionAsync(EventSubscription eventSubscription)
        {
            var url = $"{connectionSettings.ConnectionUrl}/WebhookSubscription";

            // A new EventSubscriptionModel is passed to SetPropertiesValues on the given
            // subscription. That model, not the subscription itself, is what gets serialised and
            // posted.
            var eventSubscriptionModel = new EventSubscriptionModel();
            eventSubscription.SetPropertiesValues(eventSubscriptionModel);

            return await HttpServiceHelper.PostAsync<string>
                (
                    url, connectionSettings.Apikey, VersionController.V1,
                    Serialization.JsonSerializeObject(eventSubscriptionModel),
                    ResponseFormat.Json
                );
        }
        public async Task<string> ChangeStatusWebhookSubscriptionAsync(long id, bool lockedStatus)
        {
            var model = new ChangeStatusSubscription
            {
                Id = id,
                LockedStatus = lockedStatus
            };

            // Id and locked status travel in the JSON body of a PUT to a route with no query
            // parameters.
            return await HttpServiceHelper.PutAsync<string>
                (
                    $"{connectionSettings.ConnectionUrl}/ChangeStatusWebhookSubscription",
                    connectionSettings.Apikey, VersionController.V1, Serialization.JsonSerializeObject(model)
                );
        }
    }
}
