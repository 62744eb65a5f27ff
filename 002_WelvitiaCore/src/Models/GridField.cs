/*
 * Describes one grid column: its display text, the underlying field's name, text, type and format,
 * a width, a sort direction and sort position, a filter and a summary kind. Each property stores
 * through SetProperty, as in the other models. None carries a Column attribute, so no column name
 * is overridden. GridSettings holds a list of these.
 */
using Welvitia.Core.Base;
using Welvitia.Core.Configuration;
using System;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    [Serializable]
    [DataContract]
    public class GridField : BindableCore
    {
        #region Fields

        private string text;
        private string fieldName;
        private string fieldText;
        private string fieldType;
        private string fieldFormat;
        /// <summary>
        /// Width is a short, so it ranges from -32768 to 32767. Nothing here rejects zero or
        /// negative widths.
        /// </summary>
        private short width;
        private GridFieldSort sortDirection;
        /// <summary>
        /// SortOrder is independent of SortDirection. Nothing here checks it for uniqueness, so two
        /// fields in the same GridSettings list can share a position.
        /// </summary>
        private short sortOrder;
        /// <summary>
        /// Filter is stored as a free string; nothing here parses or validates it.
        /// </summary>
        private string filter;
        private GridFieldSummaryType summaryType;

        #endregion

        #region Properties

        /// <summary>
        /// The DataMember orders 1 to 10 follow the order of the field declarations above. A new
        /// member appended at the end would take 11.
        /// </summary>
        [DataMember(Order = 1)]
        public string Text
        {
            get
            {
                return text;
            }
            set
            {
                SetProperty(ref text, value, nameof(Text));
            }
        }

        [DataMember(Order = 2)]
        public string FieldName
        {
            get
            {
                return fieldName;
            }
            set
            {
                SetProperty(ref fieldName, value, nameof(FieldName));
            }
        }

        [DataMember(Order = 3)]
        public string FieldText
        {
            get
            {
                return fieldText;
            }
            set
            {
                SetProperty(ref fieldText, value, nameof(FieldText));
            }
        }

        /// <summary>
        /// FieldType and FieldFormat are independent strings. Nothing here checks that a format
        /// suits the type.
        /// </summary>
        [DataMember(Order = 4)]
        public string FieldType
        {
            get
            {
                return fieldType;
            }
            set
            {
                SetProperty(ref fieldType, value, nameof(FieldType));
            }
        }

        [DataMember(Order = 5)]
        public string FieldFormat
        {
            get
            {
                return fieldFormat;
            }
            set
            {
                SetProperty(ref fieldFormat, value, nameof(FieldFormat));
            }
        }

        [DataMember(Order = 6)]
        public short Width
        {
            get
            {
                return width;
            }
            set
            {
                SetProperty(ref width, value, nameof(Width));
            }
        }

        [DataMember(Order = 7)]
        public GridFieldSort SortDirection
        {
            get
            {
                return sortDirection;
            }
            set
            {
                SetProperty(ref sortDirection, value, nameof(SortDirection));
            }
        }

        [DataMember(Order = 8)]
        public short SortOrder
        {
            get
            {
                return sortOrder;
            }
            set
            {
                SetProperty(ref sortOrder, value, nameof(SortOrder));
            }
        }

        [DataMember(Order = 9)]
        public string Filter
        {
            get
            {
                return filter;
            }
            set
            {
                SetProperty(ref filter, value, nameof(Filter));
            }
        }

        [DataMember(Order = 10)]
        public GridFieldSummaryType SummaryType
        {
            get
            {
                return summaryType;
            }
            set
            {
                SetProperty(ref summaryType, value, nameof(SummaryType));
            }
        }

        #endregion

    }
}
