/*
 * Computes component consumption, loss and phase times for a manufacturing order, and checks phase
 * data. CalculateOrder runs the component pass before the phase pass. The component pass can
 * overwrite order.Quantity, and the phase times are estimated from that quantity. Components
 * flagged CalculateManufactured work backwards: their consumed quantities are summed into a
 * manufactured quantity, which can become the order quantity, and the unflagged components are
 * then recalculated from it. Every quantity and time rounding uses the decimal counts given to the
 * constructor. The static helpers for sorting, clamping pending quantities and validating phases
 * keep no state.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Models;
using Welvitia.Core.Properties;

namespace Welvitia.Core {
    /// <summary>
    /// Instances hold only the two rounding precisions. The calculating methods change the passed
    /// order, components and phases in place rather than returning new objects.
    /// </summary>
    public class ManufacturingsInternal {

        /// <summary>
        /// Decimal places for component quantities and the derived order quantity. Rounding goes
        /// away from zero at the midpoint, so 12.345 with 2 decimals gives 12.35.
        /// </summary>
        private int DecimalsQuantity { get; set; }
        /// <summary>
        /// Decimal places for the estimated machine and staff times written by CalculatePhase.
        /// </summary>
        private int DecimalsTime { get; set; }

        public ManufacturingsInternal(int decimalsQuantity, int decimalsTime) {
            this.DecimalsQuantity = decimalsQuantity;
            this.DecimalsTime = decimalsTime;
        }

        /// <summary>
        /// True when at least one component is flagged; an empty list gives false.
        /// </summary>
        public static bool HasCalculateManufactured(List<ManufacturingOrderComponentInternal> components) {
            return components.Exists(component => component.CalculateManufactured);
        }

        /// <summary>
        /// Clamps a quantity against a pending amount when nothing has been consumed yet, so the
        /// result stays between zero and quantityPending. With pending 10, a quantity of 15 gives
        /// 10 and a quantity of -3 gives 0.
        /// </summary>
        public static decimal CheckQuantityPending(decimal quantity, decimal quantityPending) {
            return CheckQuantityPending(quantity, quantityPending, decimal.Zero);
        }

        /// <summary>
        /// Limits a quantity so that the consumed total neither passes quantityToConsume nor drops
        /// below zero. Example with 10 to consume: consumed 8 and quantity 5 gives 2, consumed 12
        /// gives 0, and consumed 3 with quantity -5 gives -3, which brings the total back to zero.
        /// </summary>
        public static decimal CheckQuantityPending(decimal quantity, decimal quantityToConsume, decimal quantityConsumed) {
            bool negative = false;
            // A negative target flips the sign of all three values, so the checks below only
            // handle the positive case. The sign is restored on return.
            if (quantityToConsume < decimal.Zero) {
                negative = true;
                quantity = quantity * decimal.MinusOne;
                quantityToConsume = quantityToConsume * decimal.MinusOne;
                quantityConsumed = quantityConsumed * decimal.MinusOne;
            }
            // The consumed total if the whole quantity were applied.
            decimal quantityToConsumeMax = quantityConsumed + quantity;
            if (quantityToConsumeMax > quantityToConsume) {
                // Only a positive quantity can push the total past the target. When the target is
                // already met or passed, nothing more is allowed.
                if (quantityToConsumeMax > quantityConsumed) {
                    if (quantityConsumed < quantityToConsume) {
                        quantity = quantityToConsume - quantityConsumed;
                    }
                    else {
                        quantity = 0;
                    }
                }
            }
            else if (quantityToConsumeMax < decimal.Zero) {
                // This handles a reduction that would take the total below zero. If the consumed
                // total is already negative, the adjustment equals the whole quantity and the
                // result is 0. Otherwise the result is minus the consumed total, which brings the
                // total to exactly zero.
                if (quantityToConsumeMax < quantityConsumed) {                    
                    if (quantityConsumed < decimal.Zero) {
                        quantity = quantity - (quantityToConsumeMax - quantityConsumed); ;
                    }
                    else {
                        quantity = quantity - quantityToConsumeMax;
                    }
                }
            }
            if (negative) {
                return -quantity;
            }
            else {
                return quantity;
            }
        }

        /// <summary>
        /// Sorts components ascending by Position in place. List.Sort is not stable, so components
        /// with equal positions may change their relative order.
        /// </summary>
        public static void SortComponentsByPosition(List<ManufacturingOrderComponentInternal> components) {
            components.Sort(delegate (ManufacturingOrderComponentInternal a, ManufacturingOrderComponentInternal b) {
                if (a.Position > b.Position) return 1;
                else if (a.Position < b.Position) return -1;
                else return 0;
            });
        }

        /// <summary>
        /// Same ordering for phases by Sequence, with the same instability when sequences are
        /// equal.
        /// </summary>
        public static void SortPhasesBySequence(List<ManufacturingOrderPhaseInternal> phases) {
            phases.Sort(delegate (ManufacturingOrderPhaseInternal a, ManufacturingOrderPhaseInternal b) {
                if (a.Sequence > b.Sequence) return 1;
                else if (a.Sequence < b.Sequence) return -1;
                else return 0;
            });
        }

        //calculos que requieren datos de la orden completa
        public void CalculateOrder(ManufacturingOrderInternal order, bool allowCalculateManufactured = true) {
            // With no components, only the phases are calculated.
            if (order.Components != null) {
                CalculateComponents(order, allowCalculateManufactured);
            }
            CalculatePhases(order);
        }

        public void CalculateComponents(ManufacturingOrderInternal order, bool allowCalculateManufactured = true) {
            CalculateComponents(order, order.Components, allowCalculateManufactured);
        }

        /// <summary>
        /// Converts the array so the list overload does the work; a null array becomes null and is
        /// ignored there.
        /// </summary>
        public void CalculateComponents(ManufacturingOrderInternal order, ManufacturingOrderComponentInternal[] components, bool allowCalculateManufactured = true) {
            CalculateComponents(order, components?.ToList(), allowCalculateManufactured);
        }

        public void CalculateComponents(ManufacturingOrderInternal order, List<ManufacturingOrderComponentInternal> components, bool allowCalculateManufactured = true) {
            if (components == null) return;

            // Stays null unless some component is flagged. This keeps a zero sum from flagged
            // components distinct from having no flagged components at all.
            decimal? quantityComponentPreCalculation = null;
            //primero se calculan la cantidad a consumir y las perdidas cuando no se calcula la fabricacion
            foreach (ManufacturingOrderComponentInternal component in components) {
                // Each component is first calculated from the current order quantity. Flagged ones
                // get their rounded Quantity and loss here, and the sum below reads those values.
                CalculateComponent(order.Quantity, component);
                if (component.CalculateManufactured) {
                    quantityComponentPreCalculation = (quantityComponentPreCalculation ?? 0) + CalculateQuantityManufactured(component);
                }
            }

            if (quantityComponentPreCalculation.HasValue) {
                decimal quantityManufacture = quantityComponentPreCalculation.Value;

                //si hay componentes marcados CalculateManufactured entonces obtenemos su cantidad y se la pasamos a la cabecera y a los otros componentes
                if (order.ProductIndivisible) {
                    // For an indivisible product, the sum passes through
                    // CalculateQuantityIndivisible before the usual rounding.
                    quantityManufacture = Manufacturings.CalculateQuantityIndivisible(quantityManufacture);
                }
                quantityManufacture = Convert.ValueToRoundDecimal(quantityManufacture, DecimalsQuantity, MidpointRounding.AwayFromZero);

                // When allowed, the derived quantity replaces the order quantity. The unflagged
                // components keep Quantity as a ratio, so they are recalculated against the new
                // value. Flagged ones keep their values from the first pass.
                if (allowCalculateManufactured) {
                    //asigna la cantidad fabricada a la cabecera
                    order.Quantity = quantityManufacture;
                    //calcula los otros componentes que no hayan sido marcados CalculateManufactured, por si se han cambiado aux y corresponde recalcular
                    foreach (ManufacturingOrderComponentInternal component in components) {
                        if (!component.CalculateManufactured) {
                            CalculateComponent(order.Quantity, component);
                        }
                    }
                }
                else if (order.Quantity != quantityComponentPreCalculation && order.Quantity != quantityManufacture) {
                    // When the order quantity is kept and matches neither the raw nor the rounded
                    // sum, each flagged component is rescaled to its share of the order quantity.
                    // Example: A contributes 5 with factor 2 and B contributes 6 with factor 1,
                    // giving a sum of 11. With an order quantity of 22, A becomes 5/11*22*2 = 20
                    // and B becomes 6/11*22 = 12.
                    foreach (ManufacturingOrderComponentInternal component in components) {
                        if (component.CalculateManufactured) {
                            decimal quantityManufactured = CalculateQuantityManufactured(component);
                            // A missing or zero factor leaves the contribution unscaled, and it
                            // then gets only the loss gross-up.
                            if (quantityComponentPreCalculation.HasValue && component.FactorQuantity != null && component.FactorQuantity != 0) {
                                if (quantityComponentPreCalculation.Value == 0) {
                                    quantityManufactured = 0;
                                }
                                else {
                                    quantityManufactured = ((quantityManufactured / quantityComponentPreCalculation.Value) * order.Quantity) * component.FactorQuantity.Value;
                                }
                            }
                            // Grosses up for loss. Example: 10 at 20% loss gives 12.5. A
                            // PercentLoss of 100 gives 0, as in the unflagged path.
                            component.Quantity = (component.PercentLoss ?? 0) == 100 ? 0 : quantityManufactured / (Decimal.One - ((component.PercentLoss ?? 0) / 100));
                            if (component.Indivisible) {
                                component.Quantity = Manufacturings.CalculateQuantityIndivisible(component.Quantity);
                            }
                            else {
                                component.Quantity = Convert.ValueToRoundDecimal(component.Quantity, DecimalsQuantity, MidpointRounding.AwayFromZero);
                            }
                            // Quantity and QuantityToConsume end up equal, and the loss is a share
                            // of that grossed-up amount: 12.5 at 20% gives a loss of 2.5.
                            component.QuantityToConsume = component.Quantity;
                            component.QuantityLoss = component.Quantity * ((component.PercentLoss ?? 0) / 100);
                            component.QuantityLoss = Convert.ValueToRoundDecimal(component.QuantityLoss, DecimalsQuantity, MidpointRounding.AwayFromZero);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Turns a flagged component's consumption back into product quantity as (QuantityToConsume
        /// - QuantityLoss) / FactorQuantity, so (12 - 2) / 2 = 5. A missing or zero factor skips
        /// the division, and an unflagged component gives 0.
        /// </summary>
        public decimal CalculateQuantityManufactured(ManufacturingOrderComponentInternal component) {
            decimal quantityManufactured = 0;
            if (component.CalculateManufactured) {
                quantityManufactured = component.QuantityToConsume - component.QuantityLoss;
                if (component.FactorQuantity != null && component.FactorQuantity != 0) {
                    quantityManufactured = quantityManufactured / component.FactorQuantity.Value;
                }
            }
            return quantityManufactured;
        }

        /// <summary>
        /// For a flagged component, Quantity is the entered consumption; it is rounded and written
        /// back, and the loss is taken as a share of it. For an unflagged component, Quantity is a
        /// ratio per FactorQuantity units of product and is left unchanged, so the method can run
        /// again after the order quantity changes.
        /// </summary>
        public void CalculateComponent(decimal quantityToManufacture, ManufacturingOrderComponentInternal component) {
            decimal quantityToConsume = component.Quantity;
            decimal quantityLoss;
            if (component.CalculateManufactured) {
                if (component.Indivisible) {
                    quantityToConsume = Manufacturings.CalculateQuantityIndivisible(quantityToConsume);
                }
                else {
                    quantityToConsume = Convert.ValueToRoundDecimal(quantityToConsume, DecimalsQuantity, MidpointRounding.AwayFromZero);
                }
                component.Quantity = quantityToConsume;
                component.QuantityToConsume = component.Quantity;
                // Here the loss sits inside the consumed amount: 12.35 at 10% gives a loss of
                // 1.235, rounded to 1.24.
                quantityLoss = quantityToConsume * ((component.PercentLoss ?? 0) / 100);
                component.QuantityLoss = Convert.ValueToRoundDecimal(quantityLoss, DecimalsQuantity, MidpointRounding.AwayFromZero);

            }
            else {
                // Scales the per-factor quantity by the product quantity: 2 per 1 unit for 5 units
                // gives 10. Without a factor, Quantity is a fixed amount that does not depend on
                // the order quantity.
                if (component.FactorQuantity != null && component.FactorQuantity != 0) {
                    quantityToConsume = quantityToConsume * quantityToManufacture;
                    quantityToConsume = quantityToConsume / component.FactorQuantity.Value;
                }
                // quantityLoss holds the grossed-up consumption, not the loss. For example, 10 at
                // 20% gives 12.5, and a loss of 100% gives 0.
                quantityLoss = quantityToConsume;
                if ((component.PercentLoss ?? 0) == 100) {
                    quantityLoss = 0;
                }
                else {
                    quantityLoss = quantityToConsume / (Decimal.One - ((component.PercentLoss ?? 0) / 100));
                }
                if (component.Indivisible) {
                    quantityLoss = Manufacturings.CalculateQuantityIndivisible(quantityLoss);
                }
                else {
                    quantityLoss = Convert.ValueToRoundDecimal(quantityLoss, DecimalsQuantity, MidpointRounding.AwayFromZero);
                }

                component.QuantityToConsume = quantityLoss;
                // The loss is the grossed-up amount minus the rounded net amount, so 12.5 - 10 =
                // 2.5 in the example above.
                component.QuantityLoss = component.QuantityToConsume - Convert.ValueToRoundDecimal(quantityToConsume, DecimalsQuantity, MidpointRounding.AwayFromZero);
            }

        }

        public void CalculatePhases(ManufacturingOrderInternal order) {
            CalculatePhases(order, order.Phases);
        }

        public void CalculatePhases(ManufacturingOrderInternal order, ManufacturingOrderPhaseInternal[] phases) {
            CalculatePhases(order, phases?.ToList());
        }

        /// <summary>
        /// Every phase is estimated from the same order quantity; a null list does nothing.
        /// </summary>
        public void CalculatePhases(ManufacturingOrderInternal order, List<ManufacturingOrderPhaseInternal> phases) {
            if (phases == null) return;
            foreach (ManufacturingOrderPhaseInternal phase in phases) {
                CalculatePhase(order.Quantity, phase);
            }
        }

        /// <summary>
        /// Both estimates come from Manufacturings and are rounded to DecimalsTime.
        /// </summary>
        public void CalculatePhase(decimal quantityToManufacture, ManufacturingOrderPhaseInternal phase) {
            phase.MachineTimeEstimated = Convert.ValueToRoundDecimal(Manufacturings.CalculateMachineTimeEstimated(quantityToManufacture, phase), DecimalsTime);
            phase.StaffTimeEstimated = Convert.ValueToRoundDecimal(Manufacturings.CalculateStaffTimeEstimated(quantityToManufacture, phase), DecimalsTime);
        }

        /// <summary>
        /// Works in two passes. The first checks for unique sequences and for SequenceNext targets
        /// that exist and have a higher number. The second follows the chains to find cycles. The
        /// first failing phase stops the check, and the second pass runs only if every phase passed
        /// the first.
        /// </summary>
        public static void ValidatePhasesSequence(List<ManufacturingOrderPhaseInternal> phases) {
            foreach (ManufacturingOrderPhaseInternal phase in phases) {
                try {
                    //verifica que la secuencia este duplicada
                    if (phases.LongCount(p => p.Sequence == phase.Sequence) > 1) {
                        throw new HandledException(Resources.Manufacturing_PhaseSequenceDuplicated);
                    }
                    //verifica la referencia
                    if (phase.SequenceNext != null) {
                        if (phase.SequenceNext.Value <= phase.Sequence) {
                            throw new HandledException(Resources.Manufacturing_PhaseSequenceNextGreaterThan);
                        }
                        if (phases.LongCount(p => p.Sequence == phase.SequenceNext.Value) == 0) {
                            throw new HandledException(Resources.Manufacturing_PhaseSequenceNextNotExist);
                        }
                    }
                }
                catch (HandledException ex) {
                    // For a positive sequence, that sequence is appended to the message, with the
                    // original kept as the inner exception. Otherwise the exception is rethrown
                    // unchanged.
                    if (phase.Sequence > 0) {
                        throw new HandledException($"{ex.Message} ({Resources.Sequence} {phase.Sequence})", ex);
                    }
                    else {
                        throw;
                    }
                }
                catch {
                    throw;
                }
            }
            foreach (ManufacturingOrderPhaseInternal phase in phases) {
                try {
                    //verifica referencia circular
                    CheckCircularReferencePhases(phase, phases, null);
                }
                catch (HandledException ex) {
                    if (phase.Sequence > 0) {
                        throw new HandledException($"{ex.Message} ({Resources.Sequence} {phase.Sequence})", ex);
                    }
                    else {
                        throw;
                    }
                }
                catch {
                    throw;
                }
            }
        }

        /// <summary>
        /// Follows SequenceNext links depth first, with the stack holding the phases on the current
        /// path; meeting one of them again means a cycle. A link to a sequence that no phase has
        /// ends the chain without error. The recursion depth equals the length of the chain.
        /// </summary>
        private static void CheckCircularReferencePhases(ManufacturingOrderPhaseInternal phase, List<ManufacturingOrderPhaseInternal> phases, Stack<ManufacturingOrderPhaseInternal> stackPhase) {
            if (stackPhase == null) {
                stackPhase = new Stack<ManufacturingOrderPhaseInternal>();
            }
            if (stackPhase.Contains(phase)) {
                throw new HandledException(Resources.Manufacturing_PhaseSequenceCircularReference);
            }
            if (phase.SequenceNext != null) {
                ManufacturingOrderPhaseInternal phaseNext = phases.FirstOrDefault(p => p.Sequence == phase.SequenceNext);
                if (phaseNext != null) {
                    // Pushing before the descent and popping after it keeps only the current path
                    // on the stack.
                    stackPhase.Push(phase);
                    CheckCircularReferencePhases(phaseNext, phases, stackPhase);
                    stackPhase.Pop();
                }
            }
        }

        /// <summary>
        /// The checks run in order and the first failure throws. The method also normalizes the
        /// phase: staggering is cleared when there is no next phase, and the value is cleared for
        /// any staggering type other than the three that need one.
        /// </summary>
        public static void ValidatePhase(ManufacturingOrderPhaseInternal phase) {

            if (phase.Sequence <= 0) {
                throw new HandledException(Resources.Manufacturing_PhaseSequenceRequired);
            }
            if (string.IsNullOrEmpty(phase.Code)) {
                throw new HandledException(Resources.Manufacturing_PhaseRequired);
            }
            // A negative cycle factor is rejected only when a machine or staff cycle time is set.
            if ((phase.FactorCycle < 0) && ((phase.MachineTimeCycle != 0) || (phase.StaffTimeCycle != 0))) {
                throw new HandledException(Resources.Manufacturing_PhaseFactorCycleNotValid);
            }
            if (phase.MachineCapacity < 0) {
                throw new HandledException(Resources.Manufacturing_PhaseMachineCapacityNotValid);
            }
            // When any machine time is set, both machine times must be non-negative and a machine
            // code is required.
            if (phase.MachineTimePreparation != 0 || phase.MachineTimeCycle != 0) {
                if (phase.MachineTimePreparation < 0 || phase.MachineTimeCycle < 0) {
                    throw new HandledException(Resources.Manufacturing_PhaseMachineTimeNotValid);
                }
                if (string.IsNullOrEmpty(phase.MachineCode)) {
                    throw new HandledException(Resources.Manufacturing_PhaseMachineRequired);
                }
            }
            // When any staff time is set, the staff count must be positive and both staff times
            // non-negative.
            if (phase.StaffTimePreparation != 0 || phase.StaffTimeCycle != 0) {
                if (phase.StaffQuantity <= 0) {
                    throw new HandledException(Resources.Manufacturing_PhaseStaffQuantityNotValid);
                }
                if (phase.StaffTimePreparation < 0 || phase.StaffTimeCycle < 0) {
                    throw new HandledException(Resources.Manufacturing_PhaseStaffTimeNotValid);
                }
            }
            if (phase.SequenceNext == null) {
                phase.StaggeringType = ManufacturingStaggeringType.None;
                phase.StaggeringValue = null;
            }
            else {
                if (phase.SequenceNext.Value <= phase.Sequence) {
                    throw new HandledException(Resources.Manufacturing_PhaseSequenceNextGreaterThan);
                }
                switch (phase.StaggeringType) {
                    case ManufacturingStaggeringType.Minutes:
                    case ManufacturingStaggeringType.Piece:
                    case ManufacturingStaggeringType.Percent: {
                        // These types need a value, and zero is accepted.
                        if (phase.StaggeringValue == null || phase.StaggeringValue.Value < 0) {
                            throw new HandledException(Resources.Manufacturing_PhaseStaggeringValueNotValid);
                        }
                        break;
                    }
                    default: {
                        phase.StaggeringValue = null;
                        break;
                    }
                }
            }
        }
    }
}
