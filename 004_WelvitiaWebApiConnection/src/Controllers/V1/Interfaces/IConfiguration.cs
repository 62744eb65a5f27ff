using Welvitia.Core.Models;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;

namespace Welvitia.WebApi.Connection.Controllers.V1.Interfaces
{
    /// <summary>
    /// Configuracion
    /// <para>Clase que gestiona las peticiones de información relacionadas con la configuración del entorno de Welvitia.</para>
    /// </summary>
    public interface IConfiguration
    {
        /// <summary>
        /// It returns the environment configuration model
        /// </summary>
        /// <returns>It returns the environment configuration model</returns>
        Task<EnvironmentParameters> GetEnvironmentParametersAsync();

        /// <summary>
        /// Gets the value of any settings or parameter. 
        /// </summary>
        /// <param name="parameter">Parameter code can have any values. Examples: PRINT.EDIT_REFERENCE, EXPORT.LINE_DELIMITER.</param>
        /// <returns>It returns the value of the settings or parameter.</returns>
        Task<string> GetParameterAsync(string parameter);

        /// <summary>
        /// It returns the api key of the account.
        /// </summary>
        /// <param name="account">Login of user.</param>
        /// <param name="password">Passwod of user</param>
        /// <param name="groupId">Group id</param>
        /// <returns>It returns the apikey of user with credentials</returns>
        Task<string> GetUserAPIKeyAsync(string account, string password, short groupId);

        /// <summary>
        /// It regenerates a new password for the account passed.
        /// </summary>
        /// <param name="account">Login of user.</param>
        /// <returns>It returns the apikey of user</returns>
        Task<string> AccountPasswordRegenerateAsync(string account);

        /// <summary>
        /// It returns json of kpi control.
        /// </summary>
        /// <param name="idKpi">Id of kpi</param>
        /// <returns>Json with kpi control.</returns>
        Task<string> GetKpiControlAsync(int idKpi);
        
        /// <summary>
        /// It returns a datatable of kpis.
        /// </summary>
        /// <returns>Datatable of kpis.</returns>
        Task<DataTable> GetKpiListAsync();

        /// <summary>
        /// It returns a list of subscriptions.
        /// </summary>
        /// <returns>It returns a list of subscriptions.</returns>
        Task<List<EventSubscription>> GetWebhookSubscriptionAsync();

        /// <summary>
        /// Create one Webhook subscription
        /// </summary>
        /// <param name="eventSubscription">EventSuscription object to register the Webhook subscription</param>
        /// <returns>It returns success message (result = 1)</returns>
        Task<string> CreateWebhookSubscriptionAsync(EventSubscription eventSubscription);

        /// <summary>
        /// Switch a webhook status to active or locked
        /// </summary>
        /// <param name="id">The identifier of Webhook</param>
        /// <param name="lockedStatus">lockedStatus true: locked, 
        ///                            lockedStatus false: actived</param>
        /// <returns>It returns one message with result and id</returns>
        Task<string> ChangeStatusWebhookSubscriptionAsync(long id, bool lockedStatus);
    }
}
