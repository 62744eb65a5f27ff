/*
 * Describes live session usage: a server licence snapshot, machine and session counts per terminal
 * kind, and a list of per-machine session records. The two alias classes are plain holders with no
 * contract attributes, so they fix no member order.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;


namespace Welvitia.Core.Models
{
    public class DataTableAlias
    {
        public string Database { get; set; }
        public string Table { get; set; }
        public string Alias { get; set; }
        
    }

    public class DataFieldAlias
    {
        public string Database { get; set; }
        public string Table { get; set; }
        public string Field { get; set; }
        public string Alias { get; set; }
    }

    [Serializable]
    [DataContract]
    public class CurrentSessions
    {
        [DataMember(Order = 1)]
        public BaseLicency ServerLicency { get; set; }
        /// <summary>
        /// Traced through the Order values, the written sequence is ServerLicency,
        /// MachineWelvitiaCount, MachineAPICount, SessionsWelvitiaCount, SessionsAPICount,
        /// MachineCDPCount, SessionsCDPCount, Machine.
        /// </summary>
        [DataMember(Order = 2)]
        public int MachineWelvitiaCount { get; set; }
        [DataMember(Order = 3)]
        public int SessionsWelvitiaCount { get; set; }
        /// <summary>
        /// Carries the same Order value as SessionsWelvitiaCount; members that share an Order are
        /// serialized in alphabetical order among themselves.
        /// </summary>
        [DataMember(Order = 3)]
        public int MachineAPICount { get; set; }
        [DataMember(Order = 4)]
        public int SessionsAPICount { get; set; }
        [DataMember(Order = 5)]
        public int MachineCDPCount { get; set; }
        [DataMember(Order = 6)]
        public int SessionsCDPCount { get; set; }
        [DataMember(Order = 7)]
        public List<MachineSessions> Machine { get; set; }        
    }
}
