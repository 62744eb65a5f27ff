namespace Welvitia.Core.Recurrence
{
    /// <summary>
    ///     Intervals for Real time jobs
    /// </summary>
    public enum Intervals
    {
        /// <summary>
        ///     The undefined
        /// </summary>
        [LocalizedDescription("RecurrenceControl_IntervalUndefined", typeof (Core.Properties.Resources))]
        Undefined = -1,

        /// <summary>
        ///     The five mins
        /// </summary>
        [LocalizedDescription("RecurrenceControl_Interval5Mins", typeof (Core.Properties.Resources))]
        FiveMins = 5,

        /// <summary>
        ///     The fifteen mins
        /// </summary>
        [LocalizedDescription("RecurrenceControl_Interval15Mins", typeof (Core.Properties.Resources))]
        FifteenMins = 15,

        /// <summary>
        ///     The thirty mins
        /// </summary>
        [LocalizedDescription("RecurrenceControl_Interval30Mins", typeof (Core.Properties.Resources))]
        ThirteenMins = 30,

        /// <summary>
        ///     The one hour
        /// </summary>
        [LocalizedDescription("RecurrenceControl_Interval1Hour", typeof (Core.Properties.Resources))]
        OneHour = 60,

        /// <summary>
        ///     The two hours
        /// </summary>
        [LocalizedDescription("RecurrenceControl_Interval2Hours", typeof (Core.Properties.Resources))]
        TwoHours = 120,

        /// <summary>
        ///     The four hours
        /// </summary>
        [LocalizedDescription("RecurrenceControl_Interval4Hours", typeof (Core.Properties.Resources))]
        FourHours = 240,

        /// <summary>
        ///     The six hours
        /// </summary>
        [LocalizedDescription("RecurrenceControl_Interval6Hours", typeof (Core.Properties.Resources))]
        SixHours = 360,

        /// <summary>
        ///     The twelve hours
        /// </summary>
        [LocalizedDescription("RecurrenceControl_Interval12Hours", typeof (Core.Properties.Resources))]
        TwelveHours = 720,

        /// <summary>
        ///     The eighteen hours
        /// </summary>
        [LocalizedDescription("RecurrenceControl_Interval18Hours", typeof (Core.Properties.Resources))]
        EighteenHours = 1080
    };
}
