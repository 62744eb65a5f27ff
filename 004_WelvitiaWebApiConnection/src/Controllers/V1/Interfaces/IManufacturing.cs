using Welvitia.Core.Models;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Welvitia.WebApi.Connection.Controllers.V1.Interfaces
{
    /// <summary>
    /// Fabricación
    /// <para>Clase que gestiona las peticiones de información relacionadas con Fabricación.</para>
    /// </summary>
    public interface IManufacturing
    {
        /// <summary>
        /// Añadir logistica en pedido.
        /// </summary>        
        /// <param name="id">It is the identifier of the order.</param>
        /// <param name="logistic">It is LineLogistic request.</param>
        Task AddLogisticInOrderAsync(long id, List<LineLogistic> logistic);

        /// <summary>
        /// Update logistica en pedido.
        /// </summary>        
        /// <param name="id">It is the identifier of the order.</param>
        /// <param name="logistic">It is LineLogistic request.</param>
        Task UpdateLogisticInOrderAsync(long id, List<LineLogistic> logistic);

        /// <summary>
        /// Add logistics per component
        /// </summary>        
        /// <param name="id">It is the identifier of the order.</param>
        /// <param name="logistic">It is LineLogistic request.</param>
        Task AddLogisticInComponentAsync(long id, List<LineLogistic> logistic);

        /// <summary>
        /// Update logistics per component
        /// </summary>        
        /// <param name="id">It is the identifier of the note.</param>
        /// <param name="logistic">It is LineLogistic request.</param>
        Task UpdateLogisticInComponentAsync(long id, List<LineLogistic> logistic);
    }
}
