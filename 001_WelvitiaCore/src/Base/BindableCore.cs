using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;

namespace Welvitia.Core.Base
{
    /// <summary>
    /// Base de los modelos enlazables: notifica los cambios de sus propiedades.
    /// </summary>
    [Serializable]
    [DataContract]
    public abstract class BindableCore : INotifyPropertyChanged
    {
        /// <summary>
        /// Se produce cuando cambia el valor de una propiedad.
        /// </summary>
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Asigna el valor al campo y notifica el cambio, solo cuando el valor es distinto del actual.
        /// </summary>
        /// <param name="storage">Campo que guarda el valor de la propiedad</param>
        /// <param name="value">Nuevo valor</param>
        /// <param name="propertyName">Nombre de la propiedad que se notifica</param>
        /// <returns>Verdadero si el valor ha cambiado</returns>
        protected bool SetProperty<T>(ref T storage, T value, [CallerMemberName] string propertyName = null)
        {
            if (EqualityComparer<T>.Default.Equals(storage, value))
                return false;

            storage = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
            return true;
        }
    }
}
