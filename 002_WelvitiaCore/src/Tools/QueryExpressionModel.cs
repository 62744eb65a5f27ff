/*
 * Holds one parsed <SQL> block: its name, body, markers, by-row and optional flags, and the table
 * loaded for it.
 */
using System.Collections.Generic;
using System.Data;

namespace Welvitia.Core.Tools
{
    class QueryExpressionModel
    {
        public string TableName { get; set; }
        public string Sentence { get; set; }
        public List<ExpressionDependencyModel> Dependencies { get; set; }

        public bool ByRow { get; set; }
        public bool Optional { get; set; }
        public DataTable Data { get; set; }
    }
}
