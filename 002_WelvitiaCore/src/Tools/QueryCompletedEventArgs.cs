/*
 * Event arguments that carry a DataSet to handlers of a completed query.
 */
using System;
using System.Data;

namespace Welvitia.Core.Tools
{
    public class QueryCompletedEventArgs : EventArgs
    {
        public DataSet Data { get; set; }
    }
}
