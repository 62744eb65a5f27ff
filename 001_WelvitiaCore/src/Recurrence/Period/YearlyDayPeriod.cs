using Welvitia.Core.Base;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Properties;
using System;

namespace Welvitia.Core.Recurrence.Period
{
    /// <summary>
    /// Modelo de datos que contiene la configuración de recurrencia según Mes y Dia
    /// </summary>
    public class YearlyDayPeriod : BindableCore, IExecutionYearlyPeriod
    {

        #region Propiedades

        private int month;
        /// <summary>
        /// Mes donde se ejecutara la tarea de recurrencia
        /// </summary>
        public int Month
        {
            get { return month; }
            set { SetProperty(ref month, value); }
        }

        private int day;
        /// <summary>
        /// Día del mes donde se ejecutara la tarea de recurrencia
        /// </summary>
        public int Day
        {
            get { return day; }
            set { SetProperty(ref day, value); }
        }
        #endregion

        #region Metodos
        /// <summary>
        /// Permite obtener la próxima fecha de ejecución anual según un Mes/Día
        /// </summary>
        /// <param name="lastExecution">Fecha de última ejecución</param>
        /// <param name="currentDate">Fecha actual</param>
        /// <param name="every">Indica cuántos meses deben transcurrir para repetir la tarea (cada x meses)</param>
        /// <returns>Retorna la próxima fecha de ejecución</returns>
        public DateTime GetNextDate(DateTime lastExecution, DateTime currentDate, int every)
        {
            currentDate = currentDate.AddDays(1);
            DateTime next = currentDate;
            int edays = 0;
            this.ValidateModel();
            int d = Day;
            int m = Month;
            int years = currentDate.Year - lastExecution.Year;
            int every1 = every - (years % every);
            if ((years % every == 0) && (currentDate.Month <= m))
            {
                every1 = 0;
            }
            next = new DateTime(next.AddYears(every1).Year, m, 1);
            #region Validar fechas inválidas para los meses
            if (d > DateTime.DaysInMonth(next.Year, next.Month)) d = DateTime.DaysInMonth(next.Year, next.Month);
            #endregion
            edays = d - (next.Day);
            next = next.AddDays(edays);
            // si la fecha de ocurrencia es menor a hoy le agrego 1 año
            if (next.Date < currentDate.Date)
            {
                every1 = every;
                int nextYear = next.AddYears(every1).Year;
                next = new DateTime(nextYear, next.Month, Math.Min(next.Day, DateTime.DaysInMonth(nextYear, next.Month)));
            }
            return next;
        }

        /// <summary>
        /// Verifica que los datos del modelo sean correctos
        /// </summary>
        /// <exception cref="HandledException">Si no se cumplen los datos necesarios para el modelo, se produce una excepción con un mensaje que indica la causa del error</exception>
        public void ValidateModel()
        {
            if (Day < 1 || Day > 31)
            {
                throw new HandledException(Resources.RecurrenceTask_DayIncorrect);
            }
            if (Month < 1 || Month > 12)
            {
                throw new HandledException(Resources.RecurrenceTask_MonthIncorrect);
            }
            if (Month != 2)
                if (Day > DateTime.DaysInMonth(DateTime.Today.Year, Month))
                {
                    throw new HandledException(Resources.RecurrenceTask_DayOfMonthIncorrect);
                }
            if (Month == 2 && (Day > 29))
            {
                throw new HandledException(Resources.RecurrenceTask_DayOfMonthIncorrect);
            }
        }
        #endregion
    }
}
