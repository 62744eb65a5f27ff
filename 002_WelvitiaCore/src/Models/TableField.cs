using System;
using System.Runtime.Serialization;
using Welvitia.Core.Configuration;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Definición de un campo de tabla: tipo, decimales, formato y estilo.
    /// </summary>
    [Serializable]
    [DataContract]
    public class TableField
    {
        [DataMember] public string DataType { get; set; }
        [DataMember] public byte? Decimals { get; set; }
        [DataMember] public string Format { get; set; }
        [DataMember] public TableFieldStyle StyleType { get; set; }
    }
}
