/*
 * Holds a manufacturing order phase's machine and staff times as a DataContract. Every member is
 * non-nullable, so each is always serialized, with 0 or false when unset.
 */
using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Fase de una orden de fabricación: tiempos de máquina y de personal.
    /// </summary>
    [Serializable]
    [DataContract]
    public class ManufacturingOrderPhase
    {
        /// <summary>
        /// Members carry no Order, so DataContractSerializer writes them alphabetically.
        /// </summary>
        [DataMember]
        public decimal FactorCycle { get; set; }
        [DataMember]
        public decimal MachineCapacity { get; set; }
        [DataMember]
        public decimal MachineTimePreparation { get; set; }
        [DataMember]
        public decimal MachineTimeCycle { get; set; }
        [DataMember]
        public decimal StaffTimePreparation { get; set; }
        [DataMember]
        public decimal StaffTimeCycle { get; set; }
        [DataMember]
        public bool WithoutPreparation { get; set; }
    }
}
