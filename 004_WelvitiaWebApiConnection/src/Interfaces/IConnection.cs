/*
 * Exposes only the version 1 controllers from a connection.
 */
using Welvitia.WebApi.Connection.Controllers;
using Welvitia.WebApi.Connection.Controllers.V1;

namespace Welvitia.WebApi.Connection.Interfaces
{
    public interface IConnection
    {
        IControllerV1 V1 { get; }
    }
}
