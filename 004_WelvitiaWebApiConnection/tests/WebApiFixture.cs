/*
 * Locates the solution root, prepares a throwaway data folder holding a copy of the Core assembly,
 * reserves a free loopback port, and launches the server DLL through the dotnet host with port,
 * key and folder as arguments. The constructor blocks until the server answers or fails. Its
 * console output is gathered for the error message. Dispose undoes all of it, and Dispose is also
 * the constructor's cleanup path when startup fails.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace Welvitia.WebApi.Connection.Tests
{
    /// <summary>
    /// Starts the WebApi stand-in (stubs/WebApi) on a free 127.0.0.1 port with a new data folder, and
    /// stops it when the tests end. Welvitia.Core.dll goes to its assemblies folder for the remote Execute.
    /// </summary>
    public sealed class WebApiFixture : IDisposable
    {
        public const string ApiKey = "test-key";
        public string Address { get; }
        private readonly Process process;
        private readonly string dataFolder;
        private readonly StringBuilder output = new StringBuilder();

        public WebApiFixture()
        {
            var root = AppDomain.CurrentDomain.BaseDirectory;
            // Climbs one parent folder at a time from the test binaries; at the filesystem root
            // GetDirectoryName returns null and the search ends with an exception.
            while (!File.Exists(Path.Combine(root, "Welvitia.slnx"))) { root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar)) ?? throw new InvalidOperationException("Welvitia.slnx not found."); }
            var dll = Path.Combine(root, "stubs", "WebApi", "bin", "Debug", "net10.0", "WebApiStandIn.dll");
            // The Debug build wins when both exist; if neither exists, the Release path is kept
            // and the failure shows up when the launched process exits.
            if (!File.Exists(dll)) { dll = Path.Combine(root, "stubs", "WebApi", "bin", "Release", "net10.0", "WebApiStandIn.dll"); }

            dataFolder = Path.Combine(Path.GetTempPath(), "welvitia-webapi-tests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(dataFolder, "assemblies"));
            File.Copy(typeof(Welvitia.Core.Strings).Assembly.Location, Path.Combine(dataFolder, "assemblies", "Welvitia.Core.dll"));

            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            // Port 0 makes the OS choose a free port, and the listener is stopped at once so the
            // server can bind it.
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            Address = $"http://127.0.0.1:{port}";

            process = new Process
            {
                StartInfo = new ProcessStartInfo(Environment.GetEnvironmentVariable("DOTNET_HOST_PATH") ?? "dotnet",
                    $"\"{dll}\" --Port {port} --ApiKey {ApiKey} --DataFolder \"{dataFolder}\"")
                {
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true
                }
            };
            // Both handlers run on background threads and share one buffer, hence the lock; a null
            // Data at end of stream adds an empty line.
            process.OutputDataReceived += (s, e) => { lock (output) { output.AppendLine(e.Data); } };
            process.ErrorDataReceived += (s, e) => { lock (output) { output.AppendLine(e.Data); } };
            process.Start();
            process.BeginOutputReadLine();
            process.BeginErrorReadLine();

            // It answers when /updatetpv/ gives any HTTP status.
            using (var client = new HttpClient { Timeout = TimeSpan.FromSeconds(2) })
            {
                // Retries every 200 ms while the process is alive and under 60 s have passed; an
                // early exit or the timeout falls to the second catch, which cleans up and reports
                // the captured output.
                for (var start = DateTime.Now; ; Thread.Sleep(200))
                {
                    // Any response, even an error status, means the server is listening; only
                    // connection failures or timeouts throw.
                    try { client.GetAsync(Address + "/updatetpv/").Result.Dispose(); return; }
                    catch (Exception) when (!process.HasExited && DateTime.Now - start < TimeSpan.FromSeconds(60)) { }
                    catch (Exception) { Dispose(); throw new InvalidOperationException("The WebApi stand-in did not start: " + output); }
                }
            }
        }

        public void Dispose()
        {
            // Kill is skipped if the process already ended; an InvalidOperationException from a
            // race with its exit is ignored.
            try { if (!process.HasExited) { process.Kill(); process.WaitForExit(5000); } } catch (InvalidOperationException) { }
            process.Dispose();
            // Delete failures are ignored so teardown does not fail the test run.
            try { Directory.Delete(dataFolder, true); } catch (IOException) { } catch (UnauthorizedAccessException) { }
        }
    }
}
