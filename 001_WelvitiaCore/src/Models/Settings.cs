/*
 * Plain record of a stored setting. Each property maps to a named database column and is
 * serialized in a fixed data contract order. Id and UserId are nullable, so either may be absent.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    [Serializable, DataContract]
    public class Settings
    {
        [DataMember(Order = 1), Column("Id")]
        public int? Id { get; set; }
        [DataMember(Order = 2), Column("Codigo")]
        public string Code { get; set; }
        [DataMember(Order = 3), Column("Nombre")]
        public string Name { get; set; }
        [DataMember(Order = 4), Column("Referencia")]
        public string Reference { get; set; }
        [DataMember(Order = 5), Column("Expresion")]
        public string Expression { get; set; }
        /// <summary>
        /// Held as a 16-bit short, so user ids outside that type's range cannot be stored here.
        /// </summary>
        [DataMember(Order = 6), Column("IdUsuario")]
        public short? UserId { get; set; }
    }
}
