using Welvitia.WebApi.Connection.Controllers.V2.Interfaces;

namespace Welvitia.WebApi.Connection.Controllers.V2
{
    /// <summary>
    /// Controladores de la versión 2 de la API
    /// </summary>
    public interface IControllerV2
    {
        /// <summary>
        /// Version 2 so far declares only the environment configuration call.
        /// </summary>
        IConfiguration Configuration { get; }
    }
}
