/*
 * Plain data holder that pairs the original text of a dependency expression with a table name, a
 * field name, a parsed marker result and an operator.
 */
using Welvitia.Core.Exceptions;
using Welvitia.Core.Tools;
using static Welvitia.Core.Tools.MarkerExpression;

namespace Welvitia.Core.Tools
{
    #region Dependencies

    class ExpressionDependencyModel
    {
        public string OriginalDependencyExpression { get; set; }
        public string TableName { get; set; }
        public string FieldName { get; set; }
        public ResultMarkerExpression dataExpression { get; set; }
        public string Operator { get; set; }
    }

    #endregion Dependencies
}
