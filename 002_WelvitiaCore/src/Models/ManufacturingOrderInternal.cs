/*
 * Describes a manufacturing order for internal calculation: the quantity to make, whether the
 * product is indivisible, and its components and phases. Components hold a base quantity, an
 * optional factor and loss percent, then a loss quantity and a quantity to consume. Phases extend
 * ManufacturingOrderPhase with a sequence and the next one, machine, staff, estimated times, and
 * staggering towards the next phase.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Orden de fabricación con sus componentes y fases, para el cálculo interno.
    /// </summary>
    [Serializable]
    [DataContract]
    public class ManufacturingOrderInternal
    {
        [DataMember] public decimal Quantity { get; set; }
        [DataMember] public bool ProductIndivisible { get; set; }
        /// <summary>
        /// Components and Phases are auto-properties that start null until assigned.
        /// </summary>
        [DataMember] public List<ManufacturingOrderComponentInternal> Components { get; set; }
        [DataMember] public List<ManufacturingOrderPhaseInternal> Phases { get; set; }
    }

    /// <summary>
    /// Componente de una orden de fabricación.
    /// </summary>
    [Serializable]
    [DataContract]
    public class ManufacturingOrderComponentInternal
    {
        [DataMember] public int Position { get; set; }
        [DataMember] public decimal Quantity { get; set; }
        [DataMember] public decimal? FactorQuantity { get; set; }
        [DataMember] public decimal? PercentLoss { get; set; }
        [DataMember] public decimal QuantityLoss { get; set; }
        [DataMember] public decimal QuantityToConsume { get; set; }
        [DataMember] public bool Indivisible { get; set; }
        [DataMember] public bool CalculateManufactured { get; set; }
    }

    /// <summary>
    /// Fase de una orden de fabricación, con máquina, personal, secuencia y escalonamiento.
    /// </summary>
    [Serializable]
    [DataContract]
    public class ManufacturingOrderPhaseInternal : ManufacturingOrderPhase
    {
        [DataMember] public string Code { get; set; }
        [DataMember] public int Sequence { get; set; }
        [DataMember] public int? SequenceNext { get; set; }
        [DataMember] public string MachineCode { get; set; }
        [DataMember] public decimal StaffQuantity { get; set; }
        [DataMember] public decimal MachineTimeEstimated { get; set; }
        [DataMember] public decimal StaffTimeEstimated { get; set; }
        /// <summary>
        /// StaggeringType defaults to None, its zero value. StaggeringValue is a separate nullable
        /// number beside it, for the Minutes, Piece or Percent types.
        /// </summary>
        [DataMember] public ManufacturingStaggeringType StaggeringType { get; set; }
        [DataMember] public decimal? StaggeringValue { get; set; }
    }
}
