/*
 * Describes one listing expression and its type name. Both properties raise change notifications
 * through the base class's SetProperty, and each maps to a named database column.
 */
using Welvitia.Core.Base;
using Welvitia.Core.Properties;

using System;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    [Serializable, DataContract]
    public class ListingExpression : BindableCore
    {
        private string expression;
        [DataMember(Order = 1), Column("Expresion")]
        public string Expression
        {
            get { return expression; }
            set { SetProperty(ref expression, value, "Expression"); }
        }

        private string typeNme;
        [DataMember(Order = 2), Column("TipoCampo")]
        public string TypeName
        {
            get { return typeNme; }
            set { SetProperty(ref typeNme, value, "TypeName"); }
        }

        public static string GetAlias(int index)
        {
            // The index is zero-based and padded to at least two digits: index 0 gives "01", 9
            // gives "10" and 99 gives "100". The padded number is inserted into the
            // Resources.Alias_Expression format string.
            return string.Format(Resources.Alias_Expression, (index + 1).ToString("00"));
        }
    }
}
