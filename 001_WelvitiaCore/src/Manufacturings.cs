/*
 * Computes manufacturing phase figures from a single cycle count: how many machine cycles a
 * quantity needs, the estimated machine and staff times, and the phase duration. It also measures
 * the working time between two timestamps by removing the daily pauses described in a parameter
 * string. It classifies the order statuses that come before production starts. All methods are
 * static and keep no state.
 */
using Welvitia.Core.Models;
using System;

namespace Welvitia.Core
{
    public class Manufacturings
    {
        /// <summary>
        /// Projected and the two scheduled statuses count as not yet started. Every other status
        /// returns false.
        /// </summary>
        public static bool IsOrderStatusBeforeStarting(ManufacturingOrderStatus status)
        {
            switch (status)
            {
                case ManufacturingOrderStatus.Projected:
                case ManufacturingOrderStatus.ScheduledNext:
                case ManufacturingOrderStatus.ScheduledPrevious:
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Machine and staff are treated as working in parallel, so the duration is the larger
        /// preparation time plus the larger cycle time. Example: 10 units with capacity 4 and no
        /// factor give 3 cycles. Cycle times of 2 and 1 give 6, preparations of 5 and 8 give 8, and
        /// the duration is 14.
        /// </summary>
        public static decimal CalculatePhaseDuration(decimal quantityToManufacture, ManufacturingOrderPhase phase)
        {
            var cycles = CalculatePhaseCycles(quantityToManufacture, phase);
            decimal duration = 0;

            if (!phase.WithoutPreparation)
            {
                if (phase.MachineTimePreparation > phase.StaffTimePreparation)
                {
                    duration = phase.MachineTimePreparation;
                }
                else
                {
                    duration = phase.StaffTimePreparation;
                }
            }

            var machineTime = phase.MachineTimeCycle * cycles;
            var staffTime = phase.StaffTimeCycle * cycles;

            if (machineTime > staffTime)
            {
                duration += machineTime;
            }
            else
            {
                duration += staffTime;
            }

            return duration;
        }

        /// <summary>
        /// The sign of the quantity is dropped. Dividing by capacity is rounded up to whole cycles,
        /// while the cycle factor divides without rounding. Example: 10 with capacity 4 gives 2.5,
        /// rounded to 3, and a factor of 2 then gives 1.5. A zero capacity or factor is skipped.
        /// </summary>
        public static decimal CalculatePhaseCycles(decimal quantityToManufacture, ManufacturingOrderPhase phase)
        {
            var cycles = Math.Abs(quantityToManufacture);

            if (phase.MachineCapacity != 0)
            {
                cycles /= phase.MachineCapacity;
                cycles = CalculateQuantityIndivisible(cycles);
            }

            if (phase.FactorCycle != 0)
            {
                cycles /= phase.FactorCycle;
            }

            return cycles;
        }

        /// <summary>
        /// Unlike the duration, the estimate uses only machine figures: machine cycle time times
        /// cycles, plus machine preparation unless WithoutPreparation is set.
        /// </summary>
        public static decimal CalculateMachineTimeEstimated(decimal quantityToManufacture, ManufacturingOrderPhase phase)
        {
            var cycles = CalculatePhaseCycles(quantityToManufacture, phase);

            decimal machineTime = phase.MachineTimeCycle * cycles;

            if (!phase.WithoutPreparation)
            {
                machineTime += phase.MachineTimePreparation;
            }

            return machineTime;
        }

        public static decimal CalculateStaffTimeEstimated(decimal quantityToManufacture, ManufacturingOrderPhase phase)
        {
            var cycles = CalculatePhaseCycles(quantityToManufacture, phase);

            decimal staffTime = phase.StaffTimeCycle * cycles;

            if (!phase.WithoutPreparation)
            {
                staffTime += phase.StaffTimePreparation;
            }

            return staffTime;
        }

        public static TimeSpan CalculateTimeActivity(DateTime dateTimeStart, DateTime dateTimeEnd, string parameterPause)
        {
            // calcula tiempo de la operacion sin incluir las pausas
            var totalTime = Time.CalculateTime(dateTimeStart, dateTimeEnd);

            // calcula las pausas de la operación
            var pauseTime = CalculateTimePause(dateTimeStart, dateTimeEnd, parameterPause);

            var elapsedTime = totalTime.Subtract(pauseTime);

            return elapsedTime;
        }

        /// <summary>
        /// Walks each calendar day the interval touches, with the start and end days included, and
        /// sums the overlap of that day's pauses with the interval. The day's entry is picked from
        /// the ';'-separated parameter by weekday number. It is a comma list of begin-end times.
        /// </summary>
        static TimeSpan CalculateTimePause(DateTime dateTimeStart, DateTime dateTimeEnd, string parameterPause)
        {
            var pauseTime = new TimeSpan();

            var days = (dateTimeEnd.Date.Subtract(dateTimeStart.Date).Days + 1);

            for (int iDay = 0; iDay < days; iDay++)
            {
                var day = dateTimeStart.Date.AddDays(iDay);

                var weekDay = (int)day.DayOfWeek;

                // DayOfWeek numbers Sunday as 0, so it is moved to 7 to make the weekdays run from
                // 1 for Monday to 7 for Sunday.
                if (weekDay == 0)
                    weekDay = 7;

                var pauses = Parameters.ValuePart(parameterPause, weekDay, ';').Split(",".ToCharArray());

                for (int iPause = 0; iPause < pauses.Length; iPause++)
                {
                    // hora inicio y fin de la pausa
                    var hourBeginPause = Convert.ValueToTime(Parameters.ValuePart(pauses[iPause], 1, '-')); // hora inicio pausa
                    var hourEndPause = Convert.ValueToTime(Parameters.ValuePart(pauses[iPause], 2, '-')); // hora fin pausa

                    // Entries whose times do not convert are skipped.
                    if (hourBeginPause != null && hourEndPause != null)
                    {
                        hourBeginPause = day.Add(((DateTime)hourBeginPause).TimeOfDay);

                        if (dateTimeStart > hourBeginPause)
                            hourBeginPause = dateTimeStart;

                        hourEndPause = day.Add(((DateTime)hourEndPause).TimeOfDay);

                        // An end of 00:00:00 is taken as midnight at the end of the day, so a
                        // pause of 22:00-00:00 covers the day's last two hours.
                        if (hourEndPause != null && ((DateTime)hourEndPause).Hour == 0 && ((DateTime)hourEndPause).Minute == 0 && ((DateTime)hourEndPause).Second == 0)
                            hourEndPause = ((DateTime)hourEndPause).AddDays(1);

                        if (dateTimeEnd < hourEndPause)
                            hourEndPause = dateTimeEnd;

                        // Pauses are clipped to the interval, and one lying wholly outside it adds
                        // nothing. Example: a pause of 14:00-15:00 with an activity from 14:30 to
                        // 16:00 adds 30 minutes.
                        if (hourBeginPause < hourEndPause)
                            pauseTime = pauseTime.Add(((DateTime)hourEndPause).Subtract((DateTime)hourBeginPause));
                    }
                }
            }

            return pauseTime;
        }

        /// <summary>
        /// Rounds a fractional quantity away from zero, or toward zero when truncate is set, and
        /// returns whole values unchanged. Example: 2.1 gives 3, -2.1 gives -3, and 2.1 with
        /// truncate gives 2.
        /// </summary>
        public static decimal CalculateQuantityIndivisible(decimal quantity, bool truncate = false)
        {
            if (quantity != Math.Truncate(quantity))
            {
                if (truncate)
                {
                    quantity = Math.Truncate(quantity);
                }
                else
                {
                    quantity = Math.Truncate(quantity) + (quantity >= 0 ? 1 : -1);
                }
            }

            return quantity;
        }
    }
}
