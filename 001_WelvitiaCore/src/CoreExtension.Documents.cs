using System;
using Welvitia.Core;

namespace Welvitia.Core
{
    /// <summary>
    /// Metodos de extension de la clase Documento.
    /// </summary>
    public class Documents
    {
        /// <summary>
        /// Indica si un tipo de sistema de almacenaje es válido.
        /// </summary>
        /// <param name="currentStorageSystem">Código del tipo de sistema de almacenaje usado actualmente en los artículos. En caso de que dependa del cliente pasar Nothing o DBFunctions.CurrentStorageSystem()</param>
        public static bool IsStorageSystem(object currentStorageSystem)
        {
            // The code is upper-cased first, so "mfifo" and "MFIFO" give the same result. Any code
            // outside the six listed returns false.
            switch (Convert.ValueToString(currentStorageSystem).ToUpper())
            {
                case "MLIFO":
                case "ALIFO":
                    return true;
                case "MFEFO":
                case "AFEFO":
                    return true;
                case "MFIFO":
                case "AFIFO":
                    return true;
                default:
                    return false;
            }
        }
        /// <summary>
        /// Indica si el sistema de almacenaje se basa en la fecha de entrada.
        /// </summary>
        /// <param name="currentStorageSystem">Código del tipo de sistema de almacenaje usado actualmente en los artículos. En caso de que dependa del cliente pasar Nothing o DBFunctions.CurrentStorageSystem()</param>
        public static bool IsStorageSystemByInputDate(object currentStorageSystem)
        {
            // FEFO goes by expiry date rather than entry date, so MFEFO and AFEFO fall to default
            // and return false here.
            switch (Convert.ValueToString(currentStorageSystem).ToUpper())
            {
                case "MLIFO":
                case "ALIFO":
                    return true;
                case "MFIFO":
                case "AFIFO":
                    return true;
                default:
                    return false;
            }
        }
    }
}
