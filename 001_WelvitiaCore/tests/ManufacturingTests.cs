/*
 * Checks the manufacturing arithmetic for one phase. A quantity becomes whole machine loads and
 * then cycles, and preparation and cycle times combine into a duration and into machine and staff
 * estimates. It also checks how quantities are rounded and how per-weekday pause lists are taken
 * out of a working span.
 */
using System;
using Welvitia.Core.Models;
using Xunit;

namespace Welvitia.Core.Tests
{
    public class ManufacturingTests
    {
        /// <summary>
        /// Staff times exceed machine times in both preparation and cycle, so the duration checks
        /// show that the larger of the two is used.
        /// </summary>
        private static ManufacturingOrderPhase Phase(bool withoutPreparation = false)
        {
            return new ManufacturingOrderPhase { MachineTimePreparation = 10, StaffTimePreparation = 15, MachineTimeCycle = 2, StaffTimeCycle = 3, MachineCapacity = 10, FactorCycle = 2, WithoutPreparation = withoutPreparation };
        }

        [Fact]
        public void PhaseTimesComeFromWholeMachineLoads()
        {
            // 25 units in loads of 10 -> 3 loads, 2 loads per cycle -> 1.5 cycles.
            Assert.Equal(1.5m, Manufacturings.CalculatePhaseCycles(25, Phase()));
            // A negative quantity gives the same 1.5 cycles, so its sign is ignored.
            Assert.Equal(1.5m, Manufacturings.CalculatePhaseCycles(-25, Phase()));
            // Longer preparation (staff 15) plus longer cycle time (staff 3 x 1.5).
            Assert.Equal(19.5m, Manufacturings.CalculatePhaseDuration(25, Phase()));
            // Without preparation only the cycle part is left: 3 × 1.5 = 4.5.
            Assert.Equal(4.5m, Manufacturings.CalculatePhaseDuration(25, Phase(true)));
            // Machine time keeps machine values: 10 + 2 × 1.5 = 13. Staff time equals the duration
            // because the staff values are the larger ones.
            Assert.Equal(13m, Manufacturings.CalculateMachineTimeEstimated(25, Phase()));
            Assert.Equal(19.5m, Manufacturings.CalculateStaffTimeEstimated(25, Phase()));
            Assert.Equal(4.5m, Manufacturings.CalculateStaffTimeEstimated(25, Phase(true)));
            // A phase with no capacity or factor set gives one cycle per unit.
            Assert.Equal(7m, Manufacturings.CalculatePhaseCycles(7, new ManufacturingOrderPhase()));
        }

        [Fact]
        public void QuantitiesRoundAwayFromZeroOrTruncate()
        {
            // Rounding goes away from zero, so 2.1 gives 3 and -2.1 gives -3. Passing true
            // truncates instead, so 2.9 gives 2.
            Assert.Equal(3m, Manufacturings.CalculateQuantityIndivisible(2.1m));
            Assert.Equal(-3m, Manufacturings.CalculateQuantityIndivisible(-2.1m));
            Assert.Equal(2m, Manufacturings.CalculateQuantityIndivisible(2.9m, true));
            Assert.Equal(4m, Manufacturings.CalculateQuantityIndivisible(4m));
            Assert.True(Manufacturings.IsOrderStatusBeforeStarting(ManufacturingOrderStatus.ScheduledNext));
            Assert.False(Manufacturings.IsOrderStatusBeforeStarting((ManufacturingOrderStatus)99));
        }

        [Fact]
        public void ActivityTimeLeavesOutThePausesOfEachWeekday()
        {
            // Monday pauses; Tuesday pause; other days none.
            const string pauses = "10:00-10:30,13:00-14:00,23:00-00:00;01:00-01:15";
            var monday = new DateTime(2024, 3, 11);
            // 08:00 to 17:00 is 9 h, less the 30-minute and one-hour pauses, giving 7 h 30.
            Assert.Equal(new TimeSpan(7, 30, 0), Manufacturings.CalculateTimeActivity(monday.AddHours(8), monday.AddHours(17), pauses));
            // 22:00 to 02:00: the pause until midnight (1 h) and Tuesday's 15 minutes.
            Assert.Equal(new TimeSpan(2, 45, 0), Manufacturings.CalculateTimeActivity(monday.AddHours(22), monday.AddHours(26), pauses));
            // Wednesday has no pause segment, so all 9 hours count.
            Assert.Equal(TimeSpan.FromHours(9), Manufacturings.CalculateTimeActivity(monday.AddDays(2).AddHours(8), monday.AddDays(2).AddHours(17), pauses));
        }
    }
}
