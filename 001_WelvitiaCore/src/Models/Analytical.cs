/*
 * Carries an analytical split as a DataContract: a nullable Id and eight dimension codes, each a
 * plain string member serialized under its property name.
 */
using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Reparto analítico: códigos de las ocho dimensiones.
    /// </summary>
    [Serializable]
    [DataContract]
    public class Analytical
    {
        /// <summary>
        /// Nullable, so a split can travel without an Id.
        /// </summary>
        [DataMember] public long? Id { get; set; }
        [DataMember] public string Dimension1Code { get; set; }
        [DataMember] public string Dimension2Code { get; set; }
        [DataMember] public string Dimension3Code { get; set; }
        [DataMember] public string Dimension4Code { get; set; }
        [DataMember] public string Dimension5Code { get; set; }
        [DataMember] public string Dimension6Code { get; set; }
        [DataMember] public string Dimension7Code { get; set; }
        [DataMember] public string Dimension8Code { get; set; }
    }
}
