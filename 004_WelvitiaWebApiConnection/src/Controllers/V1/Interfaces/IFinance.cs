namespace Welvitia.WebApi.Connection.Controllers.V1.Interfaces
{
    /// <summary>
    /// Finanzas
    /// <para>Clase que gestiona las peticiones de información relacionadas con Finanzas.</para>
    /// </summary>
    public interface IFinance
    {
    }
}
