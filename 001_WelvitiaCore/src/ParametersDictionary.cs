using System;
using System.Collections.Generic;

namespace Welvitia.Core
{
    /// <summary>
    /// Representa un diccionario de parámetros usados en las consultas.
    /// </summary>
    public class ParametersDictionary : Dictionary<string, object>
    {
        /// <summary>
        /// El constructor de la clase.
        /// </summary>
        public ParametersDictionary() : base(StringComparer.OrdinalIgnoreCase) { }
    }
}
