/*
 * Holds module flags plus a global-user flag for a session, all false until set. As a data
 * contract base class, its seven members are serialized before any member declared by a subclass
 * such as MachineSessions.
 */
using System;
using System.Runtime.Serialization;
using Welvitia.Core.Access;

namespace Welvitia.Core.Models
{
    [Serializable]
    [DataContract]
    public class BaseSessionUser
    {
        [DataMember(Order = 1)]
        public bool ModuleStores { get; set; } = false;
        [DataMember(Order = 2)]
        public bool ModuleServices { get; set; } = false;
        [DataMember(Order = 3)]
        public bool ModuleManufacturing { get; set; } = false;
        [DataMember(Order = 4)]
        public bool ModuleFinance { get; set; } = false;
        [DataMember(Order = 5)]
        public bool ModuleMRP { get; set; } = false;
        [DataMember(Order = 6)]
        public bool ModuleCDP { get; set; } = false;
        [DataMember(Order = 7)]
        public bool UserGlobal { get; set; } = false;
    }
}
