using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Registro genérico de una tabla: nombre de la tabla y lista de campos con sus valores.
    /// </summary>
    [Serializable]
    [DataContract]
    public class Data
    {
        [DataMember(Order = 1)]
        public string Table { get; set; }

        [DataMember(Order = 2)]
        public List<DataField> Fields { get; set; }

        /// <summary>
        /// Campo del registro por su nombre; null si el registro no lo contiene.
        /// </summary>
        public DataField this[string field]
        {
            get { return Welvitia.Core.Data.FindField(Fields, field); }
        }

        /// <summary>
        /// Indica si el registro contiene el campo.
        /// </summary>
        public bool Contains(string field)
        {
            return Welvitia.Core.Data.ContainsField(Fields, field);
        }
    }

    /// <summary>
    /// Campo de un registro genérico.
    /// </summary>
    [Serializable]
    [DataContract]
    public class DataField
    {
        [DataMember(Order = 1)]
        public string Field { get; set; }

        [DataMember(Order = 2)]
        public object Value { get; set; }

        [DataMember(Order = 3)]
        public bool IsKey { get; set; }

        public DataField()
        {
        }

        public DataField(string field, object value, bool isKey)
        {
            Field = field;
            Value = value;
            IsKey = isKey;
        }
    }
}
