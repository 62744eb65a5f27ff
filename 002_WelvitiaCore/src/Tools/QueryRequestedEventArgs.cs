/*
 * Carries a block's sentence to the QueryRequested handler, which returns its results by setting
 * Data.
 */
using System;
using System.Data;

namespace Welvitia.Core.Tools
{
    public class QueryRequestedEventArgs : EventArgs
    {
        public string Sentence { get; }
        public DataTable Data { get; set; }

        public QueryRequestedEventArgs(string sentence)
        {
            Sentence = sentence;
        }
    }
}
