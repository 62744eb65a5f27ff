using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;

namespace Welvitia.Core.Access
{
    /// <summary>
    /// Comportamiento de cliente WCF que añade la cabecera de la sesión (<see cref="ClientCustomHeaderContext.HeaderInformation"/>)
    /// a cada mensaje saliente.
    /// </summary>
    public class CustomInspectorBehavior : IEndpointBehavior, IClientMessageInspector
    {
        /// <summary>
        /// Nombre y espacio de nombres con los que viaja la cabecera.
        /// </summary>
        public const string HeaderName = "CustomHeader";
        public const string HeaderNamespace = "Welvitia.Core.Access";

        #region IClientMessageInspector

        public object BeforeSendRequest(ref Message request, IClientChannel channel)
        {
            // The header is read when each message is sent, so a session started after the
            // channel was opened still travels with the next call.
            var header = new MessageHeader<CustomHeader>(ClientCustomHeaderContext.HeaderInformation);
            request.Headers.Add(header.GetUntypedHeader(HeaderName, HeaderNamespace));
            return null;
        }

        public void AfterReceiveReply(ref Message reply, object correlationState)
        {
        }

        #endregion

        #region IEndpointBehavior

        public void AddBindingParameters(ServiceEndpoint endpoint, BindingParameterCollection bindingParameters)
        {
        }

        public void ApplyClientBehavior(ServiceEndpoint endpoint, ClientRuntime clientRuntime)
        {
            clientRuntime.MessageInspectors.Add(this);
        }

        public void ApplyDispatchBehavior(ServiceEndpoint endpoint, EndpointDispatcher endpointDispatcher)
        {
        }

        public void Validate(ServiceEndpoint endpoint)
        {
        }

        #endregion
    }
}
