/*
 * Hosts a WCF echo service on the loopback address over basic HTTP and calls it through client
 * channels. The test checks that CustomInspectorBehavior adds to each outgoing message the
 * CustomHeader held in the static ClientCustomHeaderContext.HeaderInformation. Because that
 * context is static and shared, the test restores it in its finally block.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using Welvitia.Core.Access;
using Xunit;

namespace Welvitia.Core.Tools.Tests
{
    [ServiceContract]
    public interface IHeaderEcho
    {
        [OperationContract]
        string Echo();
    }

    // Reads the session header the client behavior added to the incoming message.
    public class HeaderEcho : IHeaderEcho
    {
        public string Echo()
        {
            var headers = OperationContext.Current.IncomingMessageHeaders;
            // FindHeader returns −1 when the header is absent. Checking it first avoids GetHeader,
            // which throws for a missing header.
            if (headers.FindHeader(CustomInspectorBehavior.HeaderName, CustomInspectorBehavior.HeaderNamespace) < 0) return "none";
            CustomHeader header = headers.GetHeader<CustomHeader>(CustomInspectorBehavior.HeaderName, CustomInspectorBehavior.HeaderNamespace);
            // The fields are joined with '|', so a single string comparison covers all four
            // values.
            return $"{header.UserAccount}|{header.CompanyID}|{header.CompanyModules}|{header.MachineTimeZone}";
        }
    }

    public class WcfHeaderTests
    {
        [Fact]
        public void CustomInspectorBehaviorSendsSessionHeader()
        {
            // Port 0 lets the operating system pick a free port. The listener is stopped so the
            // service host can bind that port.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            var address = new Uri($"http://127.0.0.1:{port}/echo");

            var host = new ServiceHost(typeof(HeaderEcho));
            host.AddServiceEndpoint(typeof(IHeaderEcho), new BasicHttpBinding(), address);
            host.Open();
            try
            {
                var plain = new ChannelFactory<IHeaderEcho>(new BasicHttpBinding(), new EndpointAddress(address));
                // A factory without the behavior sends no header, so the service answers "none".
                Assert.Equal("none", plain.CreateChannel().Echo());
                plain.Close();

                var factory = new ChannelFactory<IHeaderEcho>(new BasicHttpBinding(), new EndpointAddress(address));
                factory.Endpoint.Behaviors.Add(new CustomInspectorBehavior());
                IHeaderEcho channel = factory.CreateChannel();
                // The header is set before the call that must carry it. A one-hour TimeSpan prints
                // as 01:00:00.
                ClientCustomHeaderContext.HeaderInformation = new CustomHeader { UserAccount = "ana", CompanyID = 3, CompanyModules = 257, MachineTimeZone = TimeSpan.FromHours(1) };
                Assert.Equal("ana|3|257|01:00:00", channel.Echo());
                // The header is read on each call, so a later session travels on the same channel.
                ClientCustomHeaderContext.HeaderInformation = new CustomHeader { UserAccount = "luis" };
                // Fields left unset travel with their default values, so CompanyID arrives as 0.
                Assert.StartsWith("luis|0|", channel.Echo());
                factory.Close();
            }
            finally
            {
                // Resetting the static context keeps this test's header from reaching later tests.
                // Abort shuts the host down without waiting for open calls.
                ClientCustomHeaderContext.HeaderInformation = new CustomHeader();
                host.Abort();
            }
        }
    }
}
