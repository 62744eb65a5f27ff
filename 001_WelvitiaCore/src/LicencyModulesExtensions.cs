using System;
using System.Collections.Generic;

namespace Welvitia.Core
{
    /// <summary>
    /// Métodos de extensión de la clase LicencyModules.
    /// </summary>
    public static class LicencyModulesExtensions
    {
        /// <summary>
        /// Devuelve una cadena con las descripciones de los Modulos seleccionados.
        /// </summary>
        /// <param name="modules">Enumerado en el que iterar.</param>
        /// <param name="exclude">Modulos que queremos que se omitan del listado.</param>
        /// <param name="separator">Separador de la cadena.</param>
        public static string ToDescriptionString(this LicencyModules modules, LicencyModules? exclude = LicencyModules.Basic, string separator = "; ")
        {
            // A null exclude skips nothing, so every flag that is set, Basic included, is listed.
            var list = new List<string>();
            foreach (var item in Enum.GetValues(typeof(LicencyModules)))
            {
                var m = (LicencyModules)item;
                // HasFlag is true for a zero-valued member against any mask, so a None-style value
                // is always skipped whenever exclude is not null.
                if (exclude != null && ((LicencyModules)exclude).HasFlag(m)) continue;
                // The same applies here: a zero-valued member passes for any modules value unless
                // the exclusion above skipped it.
                if (modules.HasFlag(m))
                    list.Add(EnumExtension.Translate(m));
            }

            return Strings.FromListOfString(list, separator);
        }
    }
}
