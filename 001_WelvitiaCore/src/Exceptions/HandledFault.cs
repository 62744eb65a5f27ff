using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Exceptions
{
    /// <summary>
    /// Detalle del FaultException con el que una HandledException cruza el límite de WCF.
    /// </summary>
    [DataContract]
    public class HandledFault
    {
        [DataMember]
        public string Message { get; set; }

        [DataMember]
        public HandledExceptionCodes? Code { get; set; }

        public HandledFault()
        {
        }

        public HandledFault(HandledException exception)
        {
            Message = exception.Message;
            Code = exception.Code;
        }
    }
}
