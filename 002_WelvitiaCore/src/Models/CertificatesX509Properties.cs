/*
 * Carries the readable properties of an X.509 certificate as a serializable data contract. These
 * are the subject, issuer, serial number and thumbprint, the version, the NotBefore–NotAfter
 * validity window, plus company name and VAT number. It only holds values; nothing here reads or
 * checks a certificate.
 */
using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Datos de un certificado X.509.
    /// </summary>
    [Serializable]
    [DataContract]
    public class CertificatesX509Properties
    {
        [DataMember] public string Subject { get; set; }
        [DataMember] public string Issuer { get; set; }
        [DataMember] public string FriendlyName { get; set; }
        [DataMember] public string SerialNumber { get; set; }
        [DataMember] public string Thumbprint { get; set; }
        [DataMember] public int Version { get; set; }
        [DataMember] public DateTime NotBefore { get; set; }
        [DataMember] public DateTime NotAfter { get; set; }
        [DataMember] public string CompanyName { get; set; }
        [DataMember] public string VATNumber { get; set; }
    }
}
