namespace Welvitia.WebApi.Connection.Controllers.V1.Interfaces
{
    /// <summary>
    /// Entorno
    /// <para>Clase que gestiona las peticiones de información relacionadas con el entorno.</para>
    /// </summary>
    public interface IEnviroment
    {
    }
}
