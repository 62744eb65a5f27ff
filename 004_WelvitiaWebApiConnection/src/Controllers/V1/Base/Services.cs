using Welvitia.Core;
using Welvitia.Core.Models;
using Welvitia.Core.WebApi.Enums;
using Welvitia.WebApi.Connection.Controllers.V1.Interfaces;
using Welvitia.WebApi.Connection.Enums;
using Welvitia.WebApi.Connection.Helpers;
using Welvitia.WebApi.Connection.Models;
using System.Threading.Tasks;

namespace Welvitia.WebApi.Connection.Controllers.V1.Base
{
	/// <summary>
	/// Servicios
	/// <para>Clase que gestiona las peticiones de información relacionadas con Servicio técnico: partes de trabajo, preventivo, GPS, etc...</para>
	/// </summary>
	internal class Services : IServices
    {
        /// <summary>
        /// Set once in the constructor and read by every call for the base URL and the API key.
        /// </summary>
        internal readonly ConnectionSettings connectionSettings;

		/// <summary>
		/// Initialize a new instance of the <see cref="Services"/> class.
		/// </summary>
		/// <param name="connectionSettings"></param>
		public Services(ConnectionSettings connectionSettings)
        {
            // The settings are kept as given, so changes made to that object later show up in each
            // call.
            this.connectionSettings = connectionSettings;
        }

		/// <summary>
		/// Get a work order 
		/// </summary>
		/// <param name="id">Identifier of the WorkOrder</param>
		/// <returns>WorkOrder found</returns>
		public async Task<WorkOrder> GetWorkOrderAsync(int id)
        {
            // Builds the URL as "{ConnectionUrl}/WorkOrder?Id={id}", e.g. id 42 gives
            // ".../WorkOrder?Id=42".
            return await HttpServiceHelper.GetAsync<WorkOrder>(string.Format("{0}/WorkOrder?Id={1}", connectionSettings.ConnectionUrl, id),
                connectionSettings.Apikey, VersionController.V1);
        }

		/// <summary>
		/// Create Method for the workorder
		/// </summary>
		/// <param name="data">WorkOrder model</param>
		/// <returns>It returns the Id of new work order</returns>
		
		public async Task<int> CreateWorkOrderAsync(WorkOrder data)
        {
            // The create result comes back as plain text and is read as the new work order id.
            return await HttpServiceHelper.PostAsync<int>(connectionSettings.ConnectionUrl + "/WorkOrder",
                connectionSettings.Apikey, VersionController.V1, data.JsonSerializeObject(), ResponseFormat.TextPlain);
        }

		/// <summary>
		/// Update Method for the workorder
		/// </summary>
		/// <param name="data">WorkOrder model</param>
		/// <returns>It returns the Id of updated work order</returns>
		public async Task<int> UpdateWorkOrderAsync(WorkOrder data)
        {
            // Same endpoint, verb and body as CreateWorkOrderAsync, so create and update differ
            // only in the data sent.
            return await HttpServiceHelper.PostAsync<int>(connectionSettings.ConnectionUrl + "/WorkOrder",
                            connectionSettings.Apikey, VersionController.V1, data.JsonSerializeObject(), ResponseFormat.TextPlain);
        }

		/// <summary>
		/// Delete Method for the workorder
		/// </summary>
		/// <param name="id">Identifier of the WorkOrder</param>
		public async Task DeleteWorkOrderAsync(int id)
        {
            // The id travels in the query string; the body is only an empty string serialized to
            // JSON.
            await HttpServiceHelper.DeleteAsync(string.Format("{0}/WorkOrder?Id={1}", connectionSettings.ConnectionUrl, id),
                connectionSettings.Apikey, VersionController.V1, string.Empty.JsonSerializeObject());
        }
    }
}
