/*
 * Pairs a user account with a user name, serialized in that order.
 */
using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    [Serializable]
    [DataContract]
    public class UserLicency
    {
        [DataMember(Order = 1)]
        public string UserAccount { get; set; }
        [DataMember(Order = 2)]
        public string UserName { get; set; }
    }
}
