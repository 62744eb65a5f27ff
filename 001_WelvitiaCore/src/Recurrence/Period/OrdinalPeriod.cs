using System;
using Welvitia.Core.Base;

namespace Welvitia.Core.Recurrence.Period
{
    /// <summary>
    /// Modelo que agrupa la configuración del periodo de recurrencia para numero de días o numero de semanas
    /// </summary>
    public class OrdinalPeriod : BindableCore
    {
        #region Metodos

        /// <summary>
        /// Permite obtener la fecha de próxima ejecución, en base a un numero de dia y semana dentro de un mes
        /// </summary>
        /// <param name="desiredDay">Día de la semana a obtener</param>
        /// <param name="occurrence">Indica el número de semanas ya sea positiva(lunes) o negativa(jueves)</param>
        /// <param name="month">Mes deseado</param>
        /// <param name="year">Año deseado</param>
        /// <returns>Retorna la fecha de próxima ejecución</returns>
        protected DateTime GetDateForWeekDay(DayOfWeek desiredDay, int occurrence, int month, int year)
        {
            if (occurrence > 0)
            {
                DateTime firstDayOfMonth = new DateTime(year, month, 1);
                int result;
                if ((Convert.ValueToInt32(desiredDay) - Convert.ValueToInt32(firstDayOfMonth.DayOfWeek)) >= 0)
                    result = Convert.ValueToInt32(desiredDay) - Convert.ValueToInt32(firstDayOfMonth.DayOfWeek) + 1;
                else
                {
                    result = (7 - Convert.ValueToInt32(firstDayOfMonth.DayOfWeek)) + (Convert.ValueToInt32(desiredDay) + 1);
                }
                return new DateTime(year, month, (result) + ((occurrence - 1) * 7));
            }
            else
            {
                // RECORRE DESDE ADELANTE HASTA ATRAS (5)
                DateTime lastDayOfMonth = new DateTime(year, month, DateTime.DaysInMonth(year, month));
                var lastDayType = lastDayOfMonth.DayOfWeek;
                int nroDaysToSubtract = ((int)lastDayType + 7 - (int)desiredDay) % 7;
                return lastDayOfMonth.AddDays(-nroDaysToSubtract);
            }
        }
        #endregion
    }
}
