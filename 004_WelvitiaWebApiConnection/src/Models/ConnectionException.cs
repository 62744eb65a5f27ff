/*
 * Defines the shape that a failed reply's error body is parsed into: status code, message and
 * trace id.
 */
using System;

namespace Welvitia.WebApi.Connection.Models
{
    internal class ConnectionException : Exception
    {
        public ConnectionException() { }

        public int StatusCode { get; set; }
        public new string Message { get; set; }
        public string TraceId { get; set; }
    }
}
