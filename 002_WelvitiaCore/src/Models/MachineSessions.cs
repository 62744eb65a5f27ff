/*
 * Records one machine's session: company, machine identity, terminal type and version, user
 * account, and first and last access times, on top of the inherited module flags. The base flags
 * are serialized first, then these members in Order 1 to 9.
 */
using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    using Welvitia.Core.Access;

    [Serializable]
    [DataContract]
    public class MachineSessions : BaseSessionUser
    {
        [DataMember(Order = 1)]
        public short CompanyID { get; set; }
        [DataMember(Order = 2)]
        public string CompanyName { get; set; }
        [DataMember(Order = 3)]
        public string MachineID { get; set; }
        [DataMember(Order = 4)]
        public TerminalType TerminalType { get; set; }
        [DataMember(Order = 5)]
        public string MachineName { get; set; }
        [DataMember(Order = 6)]
        public string UserAccount { get; set; }
        [DataMember(Order = 7)]
        public DateTime UserFirstAccess { get; set; }
        [DataMember(Order = 8)]
        public DateTime UserLastAccess { get; set; }
        [DataMember(Order = 9)]
        public string TerminalVersion { get; set; }
    }
}
