/*
 * Tests of SendEmail against a fake SMTP server on the loopback address. Listening on port 0 takes
 * a free port, and Listen runs one session on a worker task that records each line the client
 * sends. The tests then check the login, envelope and header lines that arrived. The configuration
 * text is split on semicolons into the sender address, a second field, user, password, host, port
 * and further fields. The second test checks the defaults for missing fields and the error
 * returned when nothing is listening.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Welvitia.Core.Tools;
using Xunit;

namespace Welvitia.Core.Tests
{
    public class EmailTests
    {
        // Minimal SMTP listener on 127.0.0.1 for one session: records every line the client sends.
        private static Task<List<string>> Listen(TcpListener listener)
        {
            // Task.Run keeps the blocking accept and reads off the test thread, so SendEmail can
            // connect while the session waits.
            return Task.Run(() =>
            {
                var lines = new List<string>();
                using (var client = listener.AcceptTcpClient())
                using (var reader = new StreamReader(client.GetStream(), Encoding.ASCII))
                using (var writer = new StreamWriter(client.GetStream(), Encoding.ASCII) { NewLine = "\r\n", AutoFlush = true })
                {
                    // Makes a stalled read throw instead of blocking the task forever.
                    client.ReceiveTimeout = 10000;
                    writer.WriteLine("220 localhost ESMTP");
                    var inData = false;
                    string line;
                    while ((line = reader.ReadLine()) != null)
                    {
                        lines.Add(line);
                        // Inside DATA, lines are only recorded until the lone "." that ends the
                        // message. The multi-line EHLO reply advertises AUTH LOGIN so the client
                        // logs in. After AUTH LOGIN, each of the two 334 prompts reads one line,
                        // first the user and then the password, which is why both appear in lines.
                        if (inData) { if (line == ".") { inData = false; writer.WriteLine("250 queued"); } }
                        else if (line.StartsWith("EHLO")) writer.WriteLine("250-localhost\r\n250 AUTH LOGIN");
                        else if (line == "AUTH LOGIN") { writer.WriteLine("334 VXNlcm5hbWU6"); lines.Add(reader.ReadLine()); writer.WriteLine("334 UGFzc3dvcmQ6"); lines.Add(reader.ReadLine()); writer.WriteLine("235 ok"); }
                        else if (line == "DATA") { inData = true; writer.WriteLine("354 end with ."); }
                        else if (line == "QUIT") { writer.WriteLine("221 bye"); break; }
                        else writer.WriteLine("250 ok");
                    }
                }
                return lines;
            });
        }

        [Fact]
        public async Task MailIsSentThroughTheConfiguredServer()
        {
            // Port 0 lets the system choose a free port, which is read back from LocalEndpoint.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            try
            {
                var port = ((IPEndPoint)listener.LocalEndpoint).Port;
                var session = Listen(listener);
                using (var mail = new SendEmail($"ventas@welvitia.test;Ventas;usuario;secreto;127.0.0.1;{port};0;1"))
                {
                    mail.ToAdd("Ana@Cliente.test, luis@cliente.test", "Clientes");
                    mail.ToCC((object)"jefe@welvitia.test");
                    mail.ToBcc((object)null);
                    mail.Subject = "Pedido 15";
                    mail.Body = "Adjunto el pedido.";
                    Exception error = null;
                    // Send reports failure through its return value and the ref exception instead
                    // of throwing.
                    Assert.True(mail.Send(ref error), error?.Message);
                    Assert.Null(error);
                }
                // Racing the session against a ten-second delay bounds the wait: if the session
                // never ends, the assertion fails instead of the test hanging.
                Assert.Same(session, await Task.WhenAny(session, Task.Delay(10000)));
                var lines = await session;
                // The stored password could not be decrypted, so it is used as written.
                Assert.Contains(System.Convert.ToBase64String(Encoding.ASCII.GetBytes("usuario")), lines);
                Assert.Contains(System.Convert.ToBase64String(Encoding.ASCII.GetBytes("secreto")), lines);
                Assert.Contains("MAIL FROM:<ventas@welvitia.test>", lines);
                Assert.Contains("RCPT TO:<ana@cliente.test>", lines);
                Assert.Contains("RCPT TO:<luis@cliente.test>", lines);
                Assert.Contains("RCPT TO:<jefe@welvitia.test>", lines);
                Assert.Contains("To: \"Clientes\" <ana@cliente.test>, \"Clientes\" <luis@cliente.test>", lines);
                Assert.Contains("Subject: Pedido 15", lines);
                // The sender is asked for a read receipt through this header.
                Assert.Contains("Disposition-Notification-To: ventas@welvitia.test", lines);
            }
            finally
            {
                listener.Stop();
            }
        }

        [Fact]
        public void ConfigurationDefaultsAndSendFailure()
        {
            // Starting and stopping a listener yields a port that was just free and is now closed,
            // so the send has nothing to connect to.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var closedPort = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            // With an empty password field and no port, the port defaults to 25.
            using (var mail = new SendEmail("a@b.test;A;u;;127.0.0.1"))
            {
                Assert.Equal(25, mail.SMTPServerPort);
                Assert.Equal("a@b.test", mail.From.Address);
                mail.SMTPServerPort = closedPort;
                mail.ToAdd("x@y.test");
                Exception error = null;
                // The failure message starts with "SendEmail: " and keeps the connection error as
                // InnerException.
                Assert.False(mail.Send(ref error));
                Assert.StartsWith("SendEmail: ", error.Message);
                Assert.NotNull(error.InnerException);
            }
            // With only two fields the host defaults to localhost; three fields throw, while five
            // are accepted.
            using (var mail = new SendEmail("a@b.test;A"))
                Assert.Equal("localhost", mail.SMTPServerHost);
            Assert.Throws<IndexOutOfRangeException>(() => new SendEmail("a@b.test;A;u"));
        }
    }
}
