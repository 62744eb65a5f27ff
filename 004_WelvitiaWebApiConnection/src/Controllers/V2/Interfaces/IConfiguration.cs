using Welvitia.Core.Models;
using System.Threading.Tasks;

namespace Welvitia.WebApi.Connection.Controllers.V2.Interfaces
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
    }
}
