/*
 * Groups the V1 API areas behind one object that holds only the shared connection settings.
 */
using Welvitia.WebApi.Connection.Controllers.V1.Interfaces;
using Welvitia.WebApi.Connection.Models;

namespace Welvitia.WebApi.Connection.Controllers.V1
{
    internal class ControllerV1 : IControllerV1
    {
        private readonly ConnectionSettings connectionSettings;

        public ControllerV1(ConnectionSettings connectionSettings)
        {
            this.connectionSettings = connectionSettings;
        }

        /// <summary>
        /// These are explicit interface implementations, so they can be reached only through an
        /// IControllerV1 reference. Each read constructs a new area object, and all of them reuse
        /// the same settings instance.
        /// </summary>
        IConfiguration IControllerV1.Configuration => new Base.Configuration(connectionSettings);
        IDocuments IControllerV1.Documents => new Base.Documents(connectionSettings);
        IEnviroment IControllerV1.Enviroment => new Base.Enviroment(connectionSettings);
        IFinance IControllerV1.Finance => new Base.Finance(connectionSettings);
        IManagement IControllerV1.Management => new Base.Management(connectionSettings);
        IManufacturing IControllerV1.Manufacturing => new Base.Manufacturing(connectionSettings);
        IServices IControllerV1.Services => new Base.Services(connectionSettings);
    }
}
