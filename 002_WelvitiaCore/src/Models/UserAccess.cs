/*
 * Holds one user's access entry for a company: identity fields, an active flag, per-module
 * permission flags, a global flag and an AccessType value. Each property stores into its backing
 * field through the inherited SetProperty, and the Order values fix the serialized sequence from
 * CompanyId to AccessType.
 */
using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    using Welvitia.Core.Base;
    using Welvitia.Core.Access;

    [Serializable]
    [DataContract]
    public class UserAccess : BindableCore
    {
        private short companyId;
        [DataMember(Order = 1)]
        public short CompanyId { get => companyId; set => SetProperty(ref companyId, value); }
        private string companyName;
        [DataMember(Order = 2)]
        public string CompanyName { get => companyName; set => SetProperty(ref companyName, value); }
        /// <summary>
        /// UserAccessId is nullable while CompanyId and GroupId are plain shorts, so an entry can
        /// lack an access id yet always carries a company and group, which default to 0.
        /// </summary>
        private Nullable<short> userAccessId;
        [DataMember(Order = 3)]
        public Nullable<short> UserAccessId { get => userAccessId; set => SetProperty(ref userAccessId, value); }
        private short groupId;
        [DataMember(Order = 4)]
        public short GroupId { get => groupId; set => SetProperty(ref groupId, value); }
        private string userAccount;
        [DataMember(Order = 5)]
        public string UserAccount { get => userAccount; set => SetProperty(ref userAccount, value); }
        private string userName;
        [DataMember(Order = 6)]
        public string UserName { get => userName; set => SetProperty(ref userName, value); }
        private bool active;
        [DataMember(Order = 7)]
        public bool Active { get => active; set => SetProperty(ref active, value); }
        /// <summary>
        /// Every permission flag defaults to false, so a newly created entry grants no module until
        /// each flag is set explicitly.
        /// </summary>
        private bool allowStores;
        [DataMember(Order = 8)]
        public bool AllowStores { get => allowStores; set => SetProperty(ref allowStores, value); }
        private bool allowServices;
        [DataMember(Order = 9)]
        public bool AllowServices { get => allowServices; set => SetProperty(ref allowServices, value); }
        private bool allowManufacturing;
        [DataMember(Order = 10)]
        public bool AllowManufacturing { get => allowManufacturing; set => SetProperty(ref allowManufacturing, value); }
        private bool allowFinance;
        [DataMember(Order = 11)]
        public bool AllowFinance { get => allowFinance; set => SetProperty(ref allowFinance, value); }
        private bool allowMRP;
        [DataMember(Order = 12)]
        public bool AllowMRP { get => allowMRP; set => SetProperty(ref allowMRP, value); }
        private bool global;
        [DataMember(Order = 13)]
        public bool Global { get => global; set => SetProperty(ref global, value); }
        /// <summary>
        /// Left unset, this field holds the default value of AccessType.
        /// </summary>
        private AccessType accessType;
        [DataMember(Order = 14)]
        public AccessType AccessType { get => accessType; set => SetProperty(ref accessType, value); }
    }
}
