/*
 * Stores the connection settings given at construction and exposes no operations of its own.
 */
using Welvitia.WebApi.Connection.Controllers.V1.Interfaces;
using Welvitia.WebApi.Connection.Models;

namespace Welvitia.WebApi.Connection.Controllers.V1.Base
{
    internal class Enviroment : IEnviroment
    {
        private readonly ConnectionSettings connectionSettings;

        public Enviroment(ConnectionSettings connectionSettings)
        {
            this.connectionSettings = connectionSettings;
        }
    }
}
