using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Exceptions
{
    /// <summary>
    /// Excepción producida cuando un modelo no está bien definido (anotaciones o columnas).
    /// </summary>
    [Serializable]
    public class ModelException : Exception
    {
        public ModelException(string message)
            : base(message)
        {
        }

        protected ModelException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }
}
