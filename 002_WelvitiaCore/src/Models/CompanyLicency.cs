/*
 * Extends the base session limits with company identity. Its Order numbers restart at 1 without
 * clashing, since inherited members go first, so the wire order is the nine BaseLicency counts,
 * then CompanyGroupId, CompanyId, CompanyName.
 */
using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    using Welvitia.Core.Base;

    [Serializable]
    [DataContract]
    public class CompanyLicency : BaseLicency
    {
        private Nullable<short> companyGroupId;
        [DataMember(Order = 1)]
        public Nullable<short> CompanyGroupId { get => companyGroupId; set => SetProperty(ref companyGroupId, value); }
        private short companyId;
        [DataMember(Order = 2)]
        public short CompanyId { get => companyId; set => SetProperty(ref companyId, value); }
        private string companyName;
        [DataMember(Order = 3)]
        public string CompanyName { get => companyName; set => SetProperty(ref companyName, value); }
    }
}
