/*
 * Performs every HTTP call of the connection library. Each GET, POST, PUT or DELETE opens its own
 * HttpClient, adds the API version and API key headers, and sends the request. It then passes the
 * response to ResponseToException, which throws on any non-success status. Generic variants turn
 * the body into the requested type in ResponseToResultAsync, while non-generic variants ignore the
 * body. WriteLog records requests and responses to a file only when a registry setting enables it,
 * and each call builds and disposes its own client and response.
 */
using Welvitia.Core;
using Welvitia.Core.Exceptions;
using Welvitia.Core.WebApi.Enums;
using Welvitia.WebApi.Connection.Enums;
using Welvitia.WebApi.Connection.Models;
using System;
using System.Data;
using System.IO;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace Welvitia.WebApi.Connection.Helpers
{
    internal static class HttpServiceHelper
    {
        #region Common
        /// <summary>
        /// Every request gets a new client, which is why headers can be added to
        /// DefaultRequestHeaders on each call without piling up across requests. The JsonConverter
        /// header is added to all of them.
        /// </summary>
        internal static HttpClient CreateHttpClient()
        {
            HttpClient httpClient = new HttpClient();

            httpClient.DefaultRequestHeaders
                .Add("JsonConverter", "true");

            return httpClient;
        }
        /// <summary>
        /// Turns a failed response into an exception and returns silently on success, so callers
        /// must await it before reading the body.
        /// </summary>
        internal static async Task ResponseToException(HttpResponseMessage response)
        {
            if (response.IsSuccessStatusCode) { return; }

            // The error body is parsed as a ConnectionException; if parsing throws, the result is
            // null and the HTTP status of the response is used instead.
            ConnectionException connectionException = TryJsonDeserializeObject<ConnectionException>(await response.Content.ReadAsStringAsync());

            // Values from a parsed body win over the response, so a parsed body with StatusCode 0
            // yields 0. For an unparsable 404 reply, statusCode is 404 and the message is "404 : "
            // followed by the status text from ValueToString.
            var statusCode = connectionException?.StatusCode ?? response.StatusCode.ValueToInt32();
            var message = connectionException?.Message ?? $"{statusCode} : {response.StatusCode.ValueToString()}";

            WriteLog($"ResponseToException", message, $"(StatusCode: {statusCode}) / TraceId: {connectionException?.TraceId}");

            // A HandledException is thrown only when the body was parsed and its code is a defined
            // HandledExceptionCodes value. Otherwise a plain Exception is raised, carrying the
            // parsed error (or null) as its inner exception.
            if (connectionException != null && Enum.IsDefined(typeof(HandledExceptionCodes), statusCode))
            {
                throw new HandledException((HandledExceptionCodes)statusCode, message);
            }
            else
            {
                throw new Exception(message, connectionException);
            }

        }
        /// <summary>
        /// Logging is off unless the registry value read by ReadWelvitiaValue("LogEngine") converts
        /// to 1. When it is on, each call appends a timestamped line, optional detail and a blank
        /// line to WebApiConnection.log in the application base directory. All errors, including
        /// registry and file failures, are swallowed, so logging cannot break a request.
        /// </summary>
        private static void WriteLog(string method, string url, string content = null)
        {
            try
            {
                var logEngineVersion = WindowsRegister.ReadWelvitiaValue("LogEngine").ValueToInt64();
                if (logEngineVersion != 1) { return; }

                using (StreamWriter sw = new StreamWriter(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WebApiConnection.log"), true))
                {
                    sw.WriteLine($"{DateTime.Now} - {method} - {url}");
                    if (!string.IsNullOrWhiteSpace(content)) { sw.WriteLine($"{content}"); }
                    sw.WriteLine();
                    sw.Close();
                }
            }
            catch (Exception)
            {
            }
        }
        #endregion Common

        #region Get
        /// <summary>
        /// Sends a GET and only checks the status; any body in a successful reply is discarded.
        /// </summary>
        internal static async Task GetAsync(string url, string apiKey, VersionController version)
        {
            try
            {
                using (var client = CreateHttpClient())
                {
                    WriteLog("Get", url);

                    // The version enum is sent as its numeric value converted to text, not as its
                    // member name.
                    client.DefaultRequestHeaders.Add(Connection.HeaderApiVersion, ((int)version).ValueToString());
                    client.DefaultRequestHeaders.Add(Connection.HeaderApikey, apiKey);

                    using (var response = await client.GetAsync(url))
                    {
                        await ResponseToException(response);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// The status check runs before deserialisation, so an error body is never parsed as
        /// TResult.
        /// </summary>
        internal static async Task<TResult> GetAsync<TResult>(string url, string apiKey, VersionController version)
        {
            try
            {
                using (var client = CreateHttpClient())
                {
                    WriteLog("Get", url);

                    client.DefaultRequestHeaders.Add(Connection.HeaderApiVersion, ((int)version).ValueToString());
                    client.DefaultRequestHeaders.Add(Connection.HeaderApikey, apiKey);

                    using (var response = await client.GetAsync(url))
                    {
                        await ResponseToException(response);

                        return await ResponseToResultAsync<TResult>(response);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion Get

        #region Post
        /// <summary>
        /// Posts a JSON string and only checks the status. jsonContent is sent as given, so callers
        /// serialise beforehand, and a null value makes StringContent throw.
        /// </summary>
        internal static async Task PostAsync(string url, string apiKey, VersionController version, string jsonContent)
        {
            try
            {
                using (var client = CreateHttpClient())
                {
                    WriteLog("Post", url);

                    client.DefaultRequestHeaders.Add(Connection.HeaderApiVersion, ((int)version).ValueToString());
                    client.DefaultRequestHeaders.Add(Connection.HeaderApikey, apiKey);

                    var httpContext = new StringContent(jsonContent, Encoding.UTF8, "application/json");

                    using (var response = await client.PostAsync(url, httpContext))
                    {
                        await ResponseToException(response);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        internal static async Task<TResult> PostAsync<TResult>(
            string url,
            string apiKey,
            VersionController version,
            string jsonContent,
            ResponseFormat responseFormat = ResponseFormat.Json
            )
        {
            try
            {
                using (var client = CreateHttpClient())
                {
                    WriteLog("Post", url);

                    // Only Xml adds an Accept header; with Json no Accept header is set. The
                    // request body stays typed as application/json either way.
                    if (responseFormat == ResponseFormat.Xml)
                    {
                        client.DefaultRequestHeaders.Add("Accept", "application/xml");
                    }
                    client.DefaultRequestHeaders.Add(Connection.HeaderApiVersion, ((int)version).ValueToString());
                    client.DefaultRequestHeaders.Add(Connection.HeaderApikey, apiKey);

                    var httpContext = new StringContent(jsonContent, Encoding.UTF8, "application/json");

                    using (var response = await client.PostAsync(url, httpContext))
                    {
                        await ResponseToException(response);

                        return await ResponseToResultAsync<TResult>(response);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion Post

        #region Put
        /// <summary>
        /// Same flow as the non-generic POST but with the PUT verb; the body of a successful reply
        /// is ignored.
        /// </summary>
        internal static async Task PutAsync(string url, string apiKey, VersionController version, string jsonContent)
        {
            try
            {
                using (var client = CreateHttpClient())
                {
                    WriteLog("Put", url);

                    client.DefaultRequestHeaders.Add(Connection.HeaderApiVersion, ((int)version).ValueToString());
                    client.DefaultRequestHeaders.Add(Connection.HeaderApikey, apiKey);

                    var httpContext = new StringContent(jsonContent, Encoding.UTF8, "application/json");

                    using (var response = await client.PutAsync(url, httpContext))
                    {
                        await ResponseToException(response);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        internal static async Task<TResult> PutAsync<TResult>(string url, string apiKey, VersionController version, string jsonContent)
        {
            try
            {
                using (var client = CreateHttpClient())
                {
                    WriteLog("Put", url);

                    client.DefaultRequestHeaders.Add(Connection.HeaderApiVersion, ((int)version).ValueToString());
                    client.DefaultRequestHeaders.Add(Connection.HeaderApikey, apiKey);

                    var httpContext = new StringContent(jsonContent, Encoding.UTF8, "application/json");

                    using (var response = await client.PutAsync(url, httpContext))
                    {
                        await ResponseToException(response);

                        return await ResponseToResultAsync<TResult>(response);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion Put

        #region Delete
        /// <summary>
        /// HttpClient.DeleteAsync takes no content, so the request is built by hand to send a JSON
        /// body with the DELETE verb. new Uri(url) throws UriFormatException for a relative or
        /// malformed address before any request is sent.
        /// </summary>
        internal static async Task DeleteAsync(string url, string apiKey, VersionController version, string jsonContent)
        {
            try
            {
                using (var client = CreateHttpClient())
                {
                    WriteLog("Delete", url);

                    client.DefaultRequestHeaders.Add(Connection.HeaderApiVersion, ((int)version).ValueToString());
                    client.DefaultRequestHeaders.Add(Connection.HeaderApikey, apiKey);

                    var httpContext = new StringContent(jsonContent, Encoding.UTF8, "application/json");
                    var requestMessage = new HttpRequestMessage { Method = HttpMethod.Delete, RequestUri = new Uri(url), Content = httpContext };

                    using (var response = await client.SendAsync(requestMessage))
                    {
                        await ResponseToException(response);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Like the non-generic DELETE, except that the body of a successful reply is converted to
        /// TResult.
        /// </summary>
        internal static async Task<TResult> DeleteAsync<TResult>(string url, string apiKey, VersionController version, string jsonContent)
        {
            try
            {
                using (var client = CreateHttpClient())
                {
                    WriteLog("Delete", url);

                    client.DefaultRequestHeaders.Add(Connection.HeaderApiVersion, ((int)version).ValueToString());
                    client.DefaultRequestHeaders.Add(Connection.HeaderApikey, apiKey);

                    var httpContext = new StringContent(jsonContent, Encoding.UTF8, "application/json");
                    var requestMessage = new HttpRequestMessage { Method = HttpMethod.Delete, RequestUri = new Uri(url), Content = httpContext };

                    using (var response = await client.SendAsync(requestMessage))
                    {
                        await ResponseToException(response);

                        return await ResponseToResultAsync<TResult>(response);
                    }
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        #endregion Delete

        #region Response
        /// <summary>
        /// Chooses how to read the body from the TypeCode of TResult. Object types are checked for
        /// Stream, FileStream and DataTable first. Everything else, including string and numeric
        /// types, goes through Serialization.JsonDeserializeObject rather than being read as raw
        /// text.
        /// </summary>
        private static async Task<TResult> ResponseToResultAsync<TResult>(HttpResponseMessage response)
        {
            // The log entry uses the URI of the request attached to the response, so it matches
            // the URL logged when the call started.
            WriteLog("Response", response.RequestMessage.RequestUri.ToString(), $"{(int)response.StatusCode} {response.StatusCode}");

            switch (Type.GetTypeCode(typeof(TResult)))
            {
                case TypeCode.Object:

                    if (typeof(TResult) == typeof(Stream) || typeof(TResult) == typeof(FileStream))
                    {
                        var r = await response.Content.ReadAsStreamAsync();

                        // The body is copied into memory so the returned stream stays usable after
                        // the response is disposed by the caller's using block.
                        // A FileStream result is copied into a temporary file instead, deleted when closed.
                        Stream memoryStream = typeof(TResult) == typeof(FileStream) ? new FileStream(Path.GetTempFileName(), FileMode.Create, FileAccess.ReadWrite, FileShare.None, 4096, FileOptions.DeleteOnClose) : new MemoryStream();
                        await r.CopyToAsync(memoryStream);
                        // Rewinding after the copy lets the caller read from the first byte;
                        // without it, the returned stream would appear empty.
                        memoryStream.Position = 0;

                        return (TResult)(object)memoryStream;
                    }

                    if (typeof(TResult) == typeof(DataTable))
                    {
                        // DataTable replies use a dedicated parser instead of generic JSON
                        // deserialisation.
                        return (TResult)(object)Serialization.DeserializeDataTable(await response.Content.ReadAsStringAsync());
                    }

                    return Serialization.JsonDeserializeObject<TResult>(await response.Content.ReadAsStringAsync());

                default:
                    return Serialization.JsonDeserializeObject<TResult>(await response.Content.ReadAsStringAsync());
            }
        }
        /// <summary>
        /// Any parse failure yields default(T), which is null for reference types, and
        /// ResponseToException reads that as having no structured error body.
        /// </summary>
        private static T TryJsonDeserializeObject<T>(string jsonString)
        {
            try
            {
                return Serialization.JsonDeserializeObject<T>(jsonString);
            }
            catch (Exception)
            {
                return default;
            }

        }
        #endregion Response
    }
}
