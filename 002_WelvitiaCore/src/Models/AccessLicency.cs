/*
 * Bundles one server-wide licence, a per-company licence list and a per-user access list into a
 * single data contract, serialized in that order, with every assignment routed through the
 * inherited SetProperty.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{   
    using Welvitia.Core.Base;

    [Serializable]
    [DataContract]
    public class AccessLicency : BindableCore
    {
        private BaseLicency serverLicency;
        [DataMember(Order = 1)]
        public BaseLicency ServerLicency { get => serverLicency; set => SetProperty(ref serverLicency, value); }
        /// <summary>
        /// Both lists start null because none is created here, and adding or removing items changes
        /// the list in place without passing through SetProperty.
        /// </summary>
        private List<CompanyLicency> companyLicency;
        [DataMember(Order = 2)]
        public List<CompanyLicency> CompanyLicency { get => companyLicency; set => SetProperty(ref companyLicency, value); }
        private List<UserAccess> usersAccess;
        [DataMember(Order = 3)]
        public List<UserAccess> UsersAccess { get => usersAccess; set => SetProperty(ref usersAccess, value); }        
    }
}
