using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Exceptions
{
    /// <summary>
    /// Excepción controlada: su mensaje se muestra al usuario tal cual.
    /// </summary>
    [Serializable]
    public class HandledException : Exception
    {
        /// <summary>
        /// Código del error controlado, cuando lo ha indicado el servidor.
        /// </summary>
        public HandledExceptionCodes? Code { get; private set; }

        public HandledException(string message)
            : base(message)
        {
        }

        public HandledException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        public HandledException(HandledExceptionCodes code, string message)
            : base(message)
        {
            Code = code;
        }

        /// <summary>
        /// Rebuilds the exception on the client from the fault detail received through WCF.
        /// </summary>
        public HandledException(HandledFault fault)
            : base(fault?.Message)
        {
            Code = fault?.Code;
        }

        protected HandledException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
    }
}
