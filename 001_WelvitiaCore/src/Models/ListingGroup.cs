/*
 * Describes one grouping level of a listing: its label, grouping condition, sort order, and header
 * and footer kinds. Each property raises change notifications through the base class's
 * SetProperty. Text and the four report enums map to named database columns. Field and
 * IndexExpression are marked NotMapped, so they are serialized but not mapped to any column.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;

using Welvitia.Core.Base;
using Welvitia.Core.Configuration;

namespace Welvitia.Core.Models
{
    [Serializable, DataContract]
    public class ListingGroup : BindableCore
    {
        private string field;
        [DataMember(Order = 1), NotMapped]
        public string Field
        {
            get { return field; }
            set { SetProperty(ref field, value, "Field"); }
        }

        /// <summary>
        /// Nullable, so a group may have no expression index at all.
        /// </summary>
        private int? indextExpression;
        [DataMember(Order = 2), NotMapped]
        public int? IndexExpression
        {
            get { return indextExpression; }
            set { SetProperty(ref indextExpression, value, "IndexExpression"); }
        }

        private string text;
        [DataMember(Order = 3), Column("Etiqueta")]
        public string Text
        {
            get { return text; }
            set { SetProperty(ref text, value, "Text"); }
        }

        private ReportGroupType? groupType;
        [DataMember(Order = 4), Column("Condicion")]
        public ReportGroupType? GroupType
        {
            get { return groupType; }
            set { SetProperty(ref groupType, value, "GroupType"); }
        }

        /// <summary>
        /// Unlike GroupType, the order, header and footer kinds are non-nullable. They hold their
        /// enum's default value until they are set.
        /// </summary>
        private ReportOrderType orderType;
        [DataMember(Order = 5), Column("Orden")]
        public ReportOrderType OrderType
        {
            get { return orderType; }
            set { SetProperty(ref orderType, value, "OrderType"); }
        }

        private ReportGroupHeaderType headerType;
        [DataMember(Order = 6), Column("Encabezado")]
        public ReportGroupHeaderType HeaderType
        {
            get { return headerType; }
            set { SetProperty(ref headerType, value, "HeaderType"); }
        }

        private ReportGroupFooterType footerType;
        [DataMember(Order = 7), Column("Pie")]
        public ReportGroupFooterType FooterType
        {
            get { return footerType; }
            set { SetProperty(ref footerType, value, "FooterType"); }
        }
    }
}
