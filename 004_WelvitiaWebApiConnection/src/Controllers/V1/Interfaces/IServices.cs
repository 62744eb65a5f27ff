using Welvitia.Core.Models;
using System.Threading.Tasks;

namespace Welvitia.WebApi.Connection.Controllers.V1.Interfaces
{
	/// <summary>
	/// Servicios
	/// <para>Clase que gestiona las peticiones de información relacionadas con Servicio técnico: partes de trabajo, preventivo, GPS, etc...</para>
	/// </summary>
	public interface IServices
    {
		/// <summary>
		/// Get a work order by identifier	
		/// </summary>
		/// <param name="id">Identificador of work order</param>
		/// <returns>Work order found</returns>
		Task<WorkOrder> GetWorkOrderAsync(int id);

		/// <summary>
		/// Create Method for the workorder
		/// </summary>
		/// <param name="data">WorkOrderModelComplete</param>
		/// <returns>It returns the Id of new work order</returns>
		Task<int> CreateWorkOrderAsync(WorkOrder data);

		/// <summary>
		/// Update Method for the workorder
		/// </summary>
		/// <param name="data">WorkOrderModelComplete</param>
		/// <returns>It returns the Id of updated work order</returns>
		Task<int> UpdateWorkOrderAsync(WorkOrder data);

		/// <summary>
		/// Delete Method for the workorder
		/// </summary>
		/// <param name="id">Id of the work order</param>
		Task DeleteWorkOrderAsync(int id);

	}
}
