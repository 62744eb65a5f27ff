/*
 * Flat data contract pairing a company with a group and a URI; with no Order set, members are
 * serialized alphabetically as CompanyID, CompanyName, GroupID, GroupName, URI.
 */
using System;
using System.Runtime.Serialization;
using Welvitia.Core.Access;

namespace Welvitia.Core.Models
{
    [Serializable]
    [DataContract]
    public class AccountAccess
    {
        [DataMember]
        public int CompanyID { get; set; }
        [DataMember]
        public string CompanyName { get; set; }
        [DataMember]
        public int GroupID { get; set; }
        [DataMember]
        public string GroupName { get; set; }
        [DataMember]
        public string URI { get; set; }
    }
}
