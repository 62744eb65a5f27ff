/*
 * Groups the version 1 API areas into one read-only object, one interface per business area.
 */
using Welvitia.WebApi.Connection.Controllers.V1.Interfaces;

namespace Welvitia.WebApi.Connection.Controllers.V1
{
    /// <summary>
    /// Controladores de la versión 1 de la API
    /// </summary>
    public interface IControllerV1
    {
        IDocuments Documents { get; }
        IEnviroment Enviroment { get; }
        IFinance Finance { get; }
        IManagement Management { get; }
        IManufacturing Manufacturing { get; }
        IConfiguration Configuration { get; }
        /// <summary>
        /// Work order requests, sent under version 1 with the connection's API key.
        /// </summary>
        IServices Services { get; }
    }
}
