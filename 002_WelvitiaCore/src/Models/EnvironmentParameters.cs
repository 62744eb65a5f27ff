/*
 * Holds the company and user data of the working environment as a data contract. It derives from
 * BindableCore, yet every property here is a plain auto-property. Setting one therefore runs no
 * code of its own and raises no change notification from this class.
 */
using System;
using System.Runtime.Serialization;
using Welvitia.Core.Base;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Datos de la empresa y del usuario del entorno de trabajo.
    /// </summary>
    [Serializable]
    [DataContract]
    public class EnvironmentParameters : BindableCore
    {
        [DataMember] public string Company { get; set; }
        [DataMember] public string Group { get; set; }
        [DataMember] public string IdGroup { get; set; }
        [DataMember] public string User { get; set; }
        [DataMember] public string VATName { get; set; }
        [DataMember] public string VATNumber { get; set; }
        [DataMember] public string Address { get; set; }
        [DataMember] public string ZipCode { get; set; }
        [DataMember] public string City { get; set; }
        [DataMember] public string State { get; set; }
        /// <summary>
        /// CodeCountry and Country are separate strings, as are Group and IdGroup; nothing here
        /// keeps them consistent.
        /// </summary>
        [DataMember] public string CodeCountry { get; set; }
        [DataMember] public string Country { get; set; }
        [DataMember] public string Phone1 { get; set; }
        [DataMember] public string Phone2 { get; set; }
        [DataMember] public string Phone3 { get; set; }
        [DataMember] public string Fax { get; set; }
        [DataMember] public string Email { get; set; }
        [DataMember] public string Web { get; set; }
        [DataMember] public string LegalInfo { get; set; }
        [DataMember] public string OtherInfo { get; set; }
        [DataMember] public string Observations { get; set; }
    }
}
