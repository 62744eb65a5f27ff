/*
 * Tests for ManufacturingsInternal. They cover component consumption and phase times on an order,
 * recomputing the order quantity from a flagged component, clamping pending quantities, and
 * validating phase sequences and single phases. Calculations work in place on the order, component
 * and phase objects, and the results here come out at two decimals. Tests that expect a failure
 * check the exact HandledException message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Models;
using Welvitia.Core.Properties;
using Xunit;
using static Welvitia.Core.ManufacturingsInternal;

namespace Welvitia.Core.Documents.Tests
{
	public class ManufacturingTests
	{
		[Fact]
		public void CalculateOrder_ComponentsAndPhaseTimes()
		{
			// Consumes 3 for each 2 units made, with 25% lost.
			var perTwo = new ManufacturingOrderComponentInternal { Quantity = 3m, FactorQuantity = 2m, PercentLoss = 25m };
			// Has no FactorQuantity, so its quantity is not scaled by the order.
			var fixedQty = new ManufacturingOrderComponentInternal { Quantity = 4m };
			// Is consumed only in whole units.
			var indivisible = new ManufacturingOrderComponentInternal { Quantity = 1m, FactorQuantity = 3m, Indivisible = true };
			var phase = new ManufacturingOrderPhaseInternal { MachineCapacity = 4m, MachineTimePreparation = 10m, MachineTimeCycle = 1.5m, StaffTimeCycle = 0.125m };
			var order = new ManufacturingOrderInternal { Quantity = 10m, Components = new List<ManufacturingOrderComponentInternal> { perTwo, fixedQty, indivisible }, Phases = new List<ManufacturingOrderPhaseInternal> { phase } };

			new ManufacturingsInternal(2, 2).CalculateOrder(order);

			// 3 per 2 units for 10 units = 15 net, grossed up for 25% loss = 20.
			Assert.Equal(new[] { 20m, 5m }, new[] { perTwo.QuantityToConsume, perTwo.QuantityLoss });
			// The fixed component consumes its 4 whatever the order quantity, with no loss.
			Assert.Equal(new[] { 4m, 0m }, new[] { fixedQty.QuantityToConsume, fixedQty.QuantityLoss });
			// 10 / 3 = 3.33 goes up to 4 whole units.
			Assert.Equal(new[] { 4m, 0.67m }, new[] { indivisible.QuantityToConsume, indivisible.QuantityLoss });
			// 10 units / capacity 4 = 3 whole cycles: machine 10 + 3 * 1.5; staff 3 * 0.125 = 0.375 -> 0.38.
			Assert.Equal(14.5m, phase.MachineTimeEstimated);
			Assert.Equal(0.38m, phase.StaffTimeEstimated);
		}

		[Fact]
		public void CalculateComponents_QuantityManufacturedFromFlaggedComponent()
		{
			// Its yield decides the order quantity: 12.5 consumed at a factor of 2 with 20% lost.
			var flagged = new ManufacturingOrderComponentInternal { Quantity = 12.5m, FactorQuantity = 2m, PercentLoss = 20m, CalculateManufactured = true };
			var other = new ManufacturingOrderComponentInternal { Quantity = 2m, FactorQuantity = 1m };
			var order = new ManufacturingOrderInternal { Quantity = 10m, Components = new List<ManufacturingOrderComponentInternal> { flagged, other } };
			var calculator = new ManufacturingsInternal(2, 2);
			// True because at least one component is flagged.
			Assert.True(HasCalculateManufactured(order.Components));

			// (12.5 consumed - 2.5 loss) / factor 2 = 5 units made; the other component follows the header.
			calculator.CalculateComponents(order);
			Assert.Equal(5m, order.Quantity);
			// 20% of 12.5 = 2.5 lost.
			Assert.Equal(2.5m, flagged.QuantityLoss);
			// The new header of 5 units at 2 per unit gives 10.
			Assert.Equal(10m, other.QuantityToConsume);

			// Header kept at 10: the flagged component is scaled instead, 10 * 2 = 20 net, 25 with 20% loss.
			order.Quantity = 10m;
			// false keeps the header and recomputes the flagged component instead.
			calculator.CalculateComponents(order, false);
			Assert.Equal(10m, order.Quantity);
			// The flagged component's own Quantity is rewritten to 25.
			Assert.Equal(new[] { 25m, 25m, 5m }, new[] { flagged.Quantity, flagged.QuantityToConsume, flagged.QuantityLoss });

			// A flagged component lost in full yields nothing and is scaled to 0, as an unflagged one.
			var lost = new ManufacturingOrderComponentInternal { Quantity = 12.5m, FactorQuantity = 2m, PercentLoss = 100m, CalculateManufactured = true };
			calculator.CalculateComponents(new ManufacturingOrderInternal { Quantity = 10m, Components = new List<ManufacturingOrderComponentInternal> { lost } }, false);
			Assert.Equal(0m, lost.Quantity);
		}

		[Fact]
		public void CheckQuantityPending_ClampsBetweenZeroAndTarget()
		{
			// 10 - 8 = 2 is still pending.
			Assert.Equal(2m, CheckQuantityPending(5m, 10m, 8m));
			// 12 done is more than the 10 wanted, so 0.
			Assert.Equal(0m, CheckQuantityPending(5m, 10m, 12m));
			Assert.Equal(-3m, CheckQuantityPending(-5m, 10m, 3m));
			// With a negative target, -10 - (-8) = -2, between -10 and 0.
			Assert.Equal(-2m, CheckQuantityPending(-5m, -10m, -8m));
			// Without the third argument the first value comes back unchanged.
			Assert.Equal(5m, CheckQuantityPending(5m, 10m));
		}

		[Fact]
		public void ValidatePhasesSequence_Links()
		{
			ManufacturingOrderPhaseInternal P(int sequence, int? next) => new ManufacturingOrderPhaseInternal { Sequence = sequence, SequenceNext = next };
			// 10 leads to 20, 20 to 30, and 30 ends the chain.
			ValidatePhasesSequence(new List<ManufacturingOrderPhaseInternal> { P(10, 20), P(20, 30), P(30, null) });
			void Fails(string message, params ManufacturingOrderPhaseInternal[] phases) =>
				Assert.Equal(message + " (" + Resources.Sequence + " 10)", Assert.Throws<HandledException>(() => ValidatePhasesSequence(phases.ToList())).Message);
			Fails(Resources.Manufacturing_PhaseSequenceDuplicated, P(10, null), P(10, null));
			// A next sequence must be greater than its own: 5 is not.
			Fails(Resources.Manufacturing_PhaseSequenceNextGreaterThan, P(10, 5), P(5, null));
			// 40 names no phase in the list.
			Fails(Resources.Manufacturing_PhaseSequenceNextNotExist, P(10, 40), P(20, null));
		}

		[Fact]
		public void ValidatePhase_RulesAndStaggering()
		{
			// Has a staggering type and value but no next phase.
			var phase = new ManufacturingOrderPhaseInternal { Sequence = 10, Code = "CORTE", MachineCode = "M1", MachineTimeCycle = 2m, StaggeringType = ManufacturingStaggeringType.Percent, StaggeringValue = 50m };
			ValidatePhase(phase);
			// Without a next phase, the staggering is reset to None with no value.
			Assert.Equal(ManufacturingStaggeringType.None, phase.StaggeringType);
			Assert.Null(phase.StaggeringValue);

			void Fails(string message, Action<ManufacturingOrderPhaseInternal> change)
			{
				// A phase that passes, changed one field at a time by each case below.
				var p = new ManufacturingOrderPhaseInternal { Sequence = 10, Code = "CORTE", MachineCode = "M1", MachineTimeCycle = 2m, StaffQuantity = 1m };
				change(p);
				Assert.Equal(message, Assert.Throws<HandledException>(() => ValidatePhase(p)).Message);
			}
			Fails(Resources.Manufacturing_PhaseSequenceRequired, p => p.Sequence = 0);
			Fails(Resources.Manufacturing_PhaseRequired, p => p.Code = "");
			// The machine is required here, since a machine cycle time is set.
			Fails(Resources.Manufacturing_PhaseMachineRequired, p => p.MachineCode = null);
			// A staff cycle time with zero staff is rejected.
			Fails(Resources.Manufacturing_PhaseStaffQuantityNotValid, p => { p.StaffTimeCycle = 1m; p.StaffQuantity = 0m; });
			// The next phase may not equal the phase itself.
			Fails(Resources.Manufacturing_PhaseSequenceNextGreaterThan, p => p.SequenceNext = 10);
			// Minutes staggering toward a next phase needs a value.
			Fails(Resources.Manufacturing_PhaseStaggeringValueNotValid, p => { p.SequenceNext = 20; p.StaggeringType = ManufacturingStaggeringType.Minutes; });

			var withNext = new ManufacturingOrderPhaseInternal { Sequence = 10, SequenceNext = 20, Code = "CORTE", StaggeringValue = 3m };
			ValidatePhase(withNext);
			// Without a staggering type, the value 3 is dropped.
			Assert.Null(withNext.StaggeringValue);
		}
	}
}
