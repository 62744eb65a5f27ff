using System;

namespace Welvitia.Core
{
    /// <summary>
    /// Métodos para manejar el entorno de ejecución de aplicación
    /// </summary>
    public class Environment
    {

        /// <summary>
        /// Licencia heredadada de la implementación de welvitia
        /// </summary>
        /// <returns>Licencia para syncfusion</returns>
        public static string GetLicencySF()
        {
            // Returns a fixed string; nothing here reads it from configuration.
            return "SYNCFUSION_LICENSE_KEY";
        }

        /// <summary>
        /// Separador de línea
        /// </summary>
        public static string NewLine
        {
            // Forwards to System.Environment because this class shares its simple name within
            // Welvitia.Core.
            get
            {
                return System.Environment.NewLine;
            }
        }
    }
}
