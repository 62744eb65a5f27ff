using System;

namespace Welvitia.Core
{
    /// <summary>
    /// Representa los datos del evento PropertyChanging.
    /// </summary>
    public class PropertyChangingEventArgs : EventArgs
    {
        /// <summary>
        /// Obtiene el nombre de la propiedad que ha cambiado.
        /// </summary>
        public string PropertyName { get; }
        /// <summary>
        /// Obtiene el valor anterior de la propiedad.
        /// </summary>
        public object OldValue { get; }
        /// <summary>
        /// Obtiene el nuevo valor de la propiedad.
        /// </summary>
        public object NewValue { get; }
        /// <summary>
        /// Constructor de la clase.
        /// </summary>
        public PropertyChangingEventArgs(string propertyName, object oldValue, object newValue)
        {
            // The values are stored exactly as passed, and null is kept as null for any of the
            // three.
            PropertyName = propertyName;
            OldValue = oldValue;
            // Both values are held by reference, so a mutable object can still change after the
            // event has been raised.
            NewValue = newValue;
        }
    }
    /// <summary>
    /// Representa los datos en el evento TableUpdated.
    /// </summary>
    public class TableUpdatedEventArgs
    {
        /// <summary>
        /// Tabla del registro actualizado.
        /// </summary>
        public string Table { get; set; }
        /// <summary>
        /// Id del registro actualizado.
        /// </summary>
        public long? Id { get; set; }
        /// <summary>
        /// Acción realizada.
        /// </summary>
        public TableUpdateType Type { get; set; }
        /// <summary>
        /// Referencia (tag) del emisor del evento. Es posible enviar alguna información adicional personalizada como referencia.
        /// </summary>
        public string Reference { get; set; }
    }
}
