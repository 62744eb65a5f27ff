using System;
using System.Data;
using System.Linq;
using System.Text;

namespace Welvitia.Core
{
    /// <summary>
    /// Metodos extendidos de Calendar.
    /// </summary>
    public class Calendars
    {
        /// <summary>
        /// Transforma un valor de Welvitia a enumerado.
        /// </summary>
        /// <param name="kind">Tipo de valor Welvitia.</param>
        /// <returns>Devuelve el tipo enumerado.</returns>
        public static CalendarDayKind ToCalendarDayKind(object kind)
        {
            return ToCalendarDayKind(Convert.ValueToString(kind));
        }
        /// <summary>
        /// Transforma un valor de Welvitia a enumerado.
        /// </summary>
        /// <param name="kind">Tipo de valor Welvitia.</param>
        /// <returns>Devuelve el tipo enumerado.</returns>
        public static CalendarDayKind ToCalendarDayKind(string kind)
        {
            // kind must not be null, because ToUpper would throw; the object overload first passes
            // the value through Convert.ValueToString.
            switch (kind.ToUpper())
            {
                case "L":
                    return CalendarDayKind.Working;
                case "N":
                    return CalendarDayKind.NonWorking;
                case "B":
                    return CalendarDayKind.WorkLeave;
                case "V":
                    return CalendarDayKind.Holidays;
                default:
                    // Any code other than L, N, B or V, the empty string included, throws instead
                    // of returning a default.
                    throw new NotImplementedException(Properties.Resources.Calendar_InvalidKindCalendarDay);
            }
        }
        /// <summary>
        /// Transforma un tipo de CalendarDay al valor Welvitia.
        /// </summary>
        public static string ToCalendarDayKind(CalendarDayKind kind)
        {
            // This is the inverse of the string overload, so the pair converts both ways for these
            // four kinds.
            switch (kind)
            {
                case CalendarDayKind.Working:
                    return "L";
                case CalendarDayKind.NonWorking:
                    return "N";
                case CalendarDayKind.WorkLeave:
                    return "B";
                case CalendarDayKind.Holidays:
                    return "V";
                default:
                    throw new NotImplementedException(Properties.Resources.Calendar_InvalidKindCalendarDay);
            }
        }
        /// <summary>
        /// Obtiene el tipo de calendario del registro de la tabla CalendariosLaborales.
        /// </summary>
        public static CalendarKind ToCalendarKind(DataRow rowCalendar)
        {
            // The checks run in order, so a row with both a calendar type and an employee is
            // reported as TypeCalendar.
            if (!rowCalendar.IsNull("CodTipoCalendario")) return CalendarKind.TypeCalendar;
            if (!rowCalendar.IsNull("CodEmpleado")) return CalendarKind.Employee;
            if (!rowCalendar.IsNull("CodMaquina")) return CalendarKind.Machine;
            // Only a row with none of the three codes counts as the company calendar.
            return CalendarKind.Company;
        }
        /// <summary>
        /// Obtiene el tipo de calendario de un Data de la tabla CalendariosLaborales.
        /// </summary>
        /// <param name="dataCalendar">Data del calendario.</param>
        /// <returns>Retorna el tipo de calendario.</returns>
        public static CalendarKind ToCalendarKind(Welvitia.Core.Models.Data dataCalendar)
        {
            // The order is the same as in the DataRow overload; all three fields must exist in the
            // Data.
            if (dataCalendar["CodTipoCalendario"].Value != null) return CalendarKind.TypeCalendar;
            if (dataCalendar["CodEmpleado"].Value != null) return CalendarKind.Employee;
            if (dataCalendar["CodMaquina"].Value != null) return CalendarKind.Machine;
            return CalendarKind.Company;
        }
        /// <summary>
        /// Devuelve un cadena de caracteres con el periodo de un turno.
        /// </summary>
        public static string ToString(DateTime timeStart, DateTime timeEnd)
        {
            // A MinValue end (00:00 on the minimum date) is shown as "24:00", so a shift running
            // until midnight reads e.g. "22:00 - 24:00".
            return string.Format(Properties.Resources.Calendar_Between, Formats.TimeShort(timeStart), timeEnd == DateTime.MinValue ? "24:00" : Formats.TimeShort(timeEnd));
        }
        /// <summary>
        /// Devuelve un cadena de caracteres con los turnos indicados.
        /// </summary>
        public static string ToString(DateTime timeStart1, DateTime timeEnd1, DateTime timeStart2, DateTime timeEnd2)
        {
            // A shift whose start equals its end counts as empty and is left out; if both are
            // empty the result is the empty string.
            if (timeStart1 != timeEnd1 && timeStart2 != timeEnd2) return string.Format(Properties.Resources.Calendar_And, ToString(timeStart1, timeEnd1), ToString(timeStart2, timeEnd2));
            if (timeStart1 != timeEnd1) return ToString(timeStart1, timeEnd1);
            if (timeStart2 != timeEnd2) return ToString(timeStart2, timeEnd2);
            return string.Empty;
        }
        /// <summary>
        /// Devuelve un cadena de caracteres con el periodo de calendario indicado.
        /// </summary>
        /// <param name="dateStart">Fecha inicial del calendario.</param>
        /// <param name="dateEnd">Fecha final del calendario.</param>
        /// <param name="timeStart1">Hora inicial del turno 1 del calendario.</param>
        /// <param name="timeEnd1">Hora final del turno 1 del calendario.</param>
        /// <param name="timeStart2">Hora inicial del turno 2 del calendario.</param>
        /// <param name="timeEnd2">Hora final del turno 2 del calendario.</param>
        /// <param name="hours">Horas de trabajo humano que es el sumatorio del turno 1 y el 2.</param>
        public static string ToString(DateTime dateStart, DateTime dateEnd, DateTime? timeStart1 = null, DateTime? timeEnd1 = null, DateTime? timeStart2 = null, DateTime? timeEnd2 = null, decimal? hours = 0m)
        {
            string tab = "  ";
            var str = new StringBuilder();
            str.Append(tab + "(" + Formats.Date(dateStart));
            if (dateStart != dateEnd) str.Append(" - " + Formats.Date(dateEnd));
            if (timeStart1 != null)
            {
                str.Append(tab + Formats.TimeShort(timeStart1));
                if (timeEnd1 != null) str.Append(" - " + Formats.TimeShort(timeEnd1));
            }
            if (timeStart2 != null)
            {
                str.Append(tab + Formats.TimeShort((DateTime)timeStart2));
                if (timeEnd2 != null) str.Append(" - " + Formats.TimeShort((DateTime)timeEnd2));
            }
            str.Append(")");
            // Hours are worked out from the shifts only when the caller passes null explicitly;
            // the default of 0 skips both the calculation and the hours text.
            if (hours == null)
            {
                hours = Time.ToDecimal(Time.CalculateTime(timeStart1, timeEnd1), TimeUnit.Hours);
                // Shift 2 is added only when it has a start, and shift 1 is calculated even when
                // its times are null.
                if (timeStart2 != null) hours += Time.ToDecimal(Time.CalculateTime(timeStart2, timeEnd2), TimeUnit.Hours);
            }
            // A total of zero hours leaves off the trailing "(hours)" part.
            if (Convert.ValueToDecimal(hours) != 0m) str.Append(string.Format("{0}({1})", tab, Time.ToString(TimeUnit.Hours, Convert.ValueToDecimal(hours), false)));
            return str.ToString();
        }
    }
}
