using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{

    /// <summary>
    /// Modelo que representa la información de configuración regional
    /// </summary>
    [Serializable]
    [DataContract]
    public class Culture
    {
        /// <summary>
        /// Propiedad que contiene el identificador de la configuración regional
        /// </summary>
        [DataMember]
        public string Name { get; private set; }

        /// <summary>
        /// Propiedad que especifica la cadena de representación del nombre.
        /// </summary>
        [DataMember]
        public string DisplayName { get; private set; }

        /// <summary>
        /// Propiedad que especifica el nombre de la referencia del objeto.
        /// </summary>
        [DataMember]
        public string EnglishName { get; private set; }

        /// <summary>
        /// Propiedad que calcula la cadena de representación de la cadena.
        /// </summary>
        [DataMember]
        public string NativeName { get; private set; }

        /// <summary>
        /// Método constructor que inicializa los valores para el objeto
        /// </summary>
        /// <param name="name">Nombre de la referencia</param>
        /// <param name="displayName">Cadena de representación</param>
        /// <param name="englishName">Propiedad que especifica el nombre de la referencia del objeto</param>
        /// <param name="nativeName">Propiedad que calcula la cadena de representación de la cadena</param>
        public Culture(string name, string displayName, string englishName, string nativeName)
        {
            this.Name = name;
            this.DisplayName = displayName;
            this.EnglishName = englishName;
            this.NativeName = nativeName;
        }
    }
}
