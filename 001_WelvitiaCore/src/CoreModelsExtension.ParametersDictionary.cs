using System.Collections.Generic;
using Welvitia.Core;
using Welvitia.Core.Models;
using Welvitia.Core.Properties;

namespace Welvitia.Core
{
    /// <summary>
    /// Metodos de extension de la clase ParametersDictionary.
    /// </summary>
    public static class ParametersDictionaryExtension
    {
        /// <summary>
        /// Devuelve un List de <see cref="DataField"/> con los parámetros asignados, usando la clave como nombre del campo.
        /// </summary>
        /// <param name="value">Diccionario que es necesario convertir.</param>
        public static List<DataField> ToDataFieldList(this ParametersDictionary value)
        {
            // An empty list is always returned, never null, even when the dictionary is null.
            var fields = new List<DataField>();
            if (value != null)
            {
                foreach (var par in value)
                {
                    // The keys are already unique ignoring case, so the list cannot hold two
                    // fields whose names differ only by case.
                    fields.Add(new DataField() { Field = par.Key, Value = par.Value });
                }
            }
            return fields;
        }
    }
}
