/*
 * Holds a grid's layout: how many leading columns are fixed, and the list of GridField column
 * definitions.
 */
using Welvitia.Core.Base;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    [Serializable]
    [DataContract]
    public class GridSettings : BindableCore
    {
        #region Fields

        /// <summary>
        /// A byte caps the fixed-column count at 255. Nothing here compares it with the number of
        /// entries in Fields.
        /// </summary>
        private byte fixedColumns;
        private List<GridField> fields;

        #endregion

        #region Properties

        [DataMember(Order = 1)]
        [Column("ColumnasFijas")]
        public byte FixedColumns
        {
            get
            {
                return fixedColumns;
            }
            set
            {
                SetProperty(ref fixedColumns, value, nameof(FixedColumns));
            }
        }

        /// <summary>
        /// NotMapped keeps the list out of table mapping, while DataMember still serializes it. The
        /// field is null until assigned. The getter returns the live list, so Add or Remove calls
        /// skip SetProperty, which runs only when the whole list is replaced.
        /// </summary>
        [DataMember(Order = 2)]
        [NotMapped]
        public List<GridField> Fields
        {
            get
            {
                return fields;
            }
            set
            {
                SetProperty(ref fields, value, nameof(Fields));
            }
        }

        #endregion
    }
}
