namespace Welvitia.Core
{
    /// <summary>
    /// Clases de calendario. The value is stored in the Tipo column of the generated calendar
    /// details: 0 generic (company/exercise), 1 calendar type, 2 personnel, 3 machine. The other
    /// names are aliases used by the report wizard (E, T, P, M) and by Calendars.ToCalendarKind.
    /// </summary>
    public enum CalendarKind
    {
        Generic = 0,
        TypeGeneric = 1,
        Personnel = 2,
        Machine = 3,

        #region Aliases

        Company = Generic,
        Exercise = Generic,
        TypeCalendar = TypeGeneric,
        Type = TypeGeneric,
        Employee = Personnel,
        Period = Personnel,
        Month = Machine

        #endregion
    }

    /// <summary>
    /// Clases de día de un calendario laboral (codes L, N, B and V in Calendars.ToCalendarDayKind).
    /// </summary>
    public enum CalendarDayKind
    {
        Working,
        NonWorking,
        WorkLeave,
        Holidays
    }

    /// <summary>
    /// Unidades de tiempo.
    /// </summary>
    public enum TimeUnit
    {
        Hours,
        Minutes,
        Seconds,
        Hour = Hours
    }

    /// <summary>
    /// Tipos de periodicidad.
    /// </summary>
    public enum PeriodicityType
    {
        Daily,
        Weekly,
        Monthly,
        Annual
    }
}
