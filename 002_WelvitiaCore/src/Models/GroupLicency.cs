/*
 * Identifies a group within a company by id and name, serialized as CompanyId, GroupId, GroupName.
 */
using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    [Serializable]
    [DataContract]
    public class GroupLicency
    {
        [DataMember(Order = 1)]
        public short CompanyId { get; set; }
        [DataMember(Order = 2)]
        public short GroupId { get; set; }
        [DataMember(Order = 3)]
        public string GroupName { get; set; }
    }
}
