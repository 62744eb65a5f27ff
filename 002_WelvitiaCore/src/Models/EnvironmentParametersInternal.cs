/*
 * Extends EnvironmentParameters with a certificate's name, VAT value and expiry, and can copy
 * itself into a new plain EnvironmentParameters through ToExternal.
 */
using Welvitia.Core.Base;
using System;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;
using System.Reflection;
using System.ComponentModel.DataAnnotations;

namespace Welvitia.Core.Models
{
    [Serializable]
    [DataContract]
    public class EnvironmentParametersInternal : EnvironmentParameters
    {
        #region Fields

        private string nameCertificate;
        private string vatCertificate;
        private DateTime expirationDateCertificate;

        #endregion

        #region Properties
        /// <summary>
        /// In a data contract hierarchy, base-type members are written first and Order applies
        /// within each level. That is why the numbering restarts at 1 here without clashing with
        /// the base class.
        /// </summary>
        [DataMember(Order = 1)]
        [Column("CertificadoNombre")]
        public string NameCertificate
        {
            get
            {
                return nameCertificate;
            }
            set
            {
                SetProperty(ref nameCertificate, value, nameof(NameCertificate));
            }
        }

        [DataMember(Order = 2)]
        [Column("CertificadoNIF")]
        public string VATCertificate
        {
            get
            {
                return vatCertificate;
            }
            set
            {
                SetProperty(ref vatCertificate, value, nameof(VATCertificate));
            }
        }

        /// <summary>
        /// As a DateTime, the expiry holds DateTime.MinValue until set, never null.
        /// </summary>
        [DataMember(Order = 3)]
        [Column("CertificadoCaducidad")]
        public DateTime ExpirationCertificate
        {
            get
            {
                return expirationDateCertificate;
            }
            set
            {
                SetProperty(ref expirationDateCertificate, value, nameof(ExpirationCertificate));
            }
        }

        #endregion
        #region Methods

        /// <summary>
        /// Creates a fresh base-type instance and hands this object as source, and that instance as
        /// target, to Reflection.SetPropertiesValues. The third argument is null, and the binding
        /// flags include non-public instance members. The returned object is a plain
        /// EnvironmentParameters, not this subclass.
        /// </summary>
        public EnvironmentParameters ToExternal()
        {
            EnvironmentParameters environmentParameters = new EnvironmentParameters();

            Welvitia.Core.Reflection.SetPropertiesValues(this, environmentParameters, null, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);

            return environmentParameters;
        }

        #endregion
    }
}
