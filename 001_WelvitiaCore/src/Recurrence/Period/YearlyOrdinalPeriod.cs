using Welvitia.Core.Base;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Properties;
using System;

namespace Welvitia.Core.Recurrence.Period
{
    /// <summary>
    /// Modelo de datos que contiene la configuración de recurrencia anual (Númerico y Día)
    /// </summary>
    public class YearlyOrdinalPeriod : OrdinalPeriod, IExecutionYearlyPeriod
    {

        #region Propiedades

        private Ordinals ordinal;
        /// <summary>
        /// Número de la recurrencia
        /// </summary>
        public Ordinals Ordinal
        {
            get { return ordinal; }
            set { SetProperty(ref ordinal, value); }

        }

        private DayOfWeek? dayOfWeek;
        /// <summary>
        /// Día de la semana para la recurrencia
        /// </summary>
        public DayOfWeek? DayOfWeek
        {
            get { return dayOfWeek; }
            set { SetProperty(ref dayOfWeek, value); }
        }

        private int month;
        /// <summary>
        /// Mes para con el que combina la recurrencia al año
        /// </summary>
        public int Month
        {
            get { return month; }
            set { SetProperty(ref month, value); }
        }

        #endregion

        #region Metodos
        /// <summary>
        /// Permite obtener la próxima fecha de ejecución anual según un modificador de Día/Número
        /// </summary>
        /// <param name="lastExecution">Fecha de última ejecución</param>
        /// <param name="currentDate">Fecha actual</param>
        /// <param name="every">Indica cuántos meses deben transcurrir para repetir la tarea (cada x meses)</param>
        /// <returns>Retorna la próxima fecha de ejecución</returns>
        public DateTime GetNextDate(DateTime lastExecution, DateTime currentDate, int every)
        {
            currentDate = currentDate.AddDays(1);
            DateTime next = currentDate;
            this.ValidateModel();
            int yearEvery = every;
            DayOfWeek day = (DayOfWeek)DayOfWeek;
            int month = Month;
            int ordinalNumber = Convert.ValueToInt32(Ordinal);
            int years = Convert.ValueToInt32(Math.Truncate(currentDate.Subtract(lastExecution).TotalDays / 365.25));
            if (years % every == 0)
            {
                yearEvery = 0;
            }
            else
            {
                yearEvery = every - (years % every);
            }                            
            next = currentDate.AddYears(yearEvery);
            next = GetDateForWeekDay(day, ordinalNumber, month, next.Year);
            if (next < currentDate.Date)
            {
                next = currentDate.AddYears(every);
                next = GetDateForWeekDay(day, ordinalNumber, month, next.Year);
            }
            return next;
        }

        /// <summary>
        /// Verifica que los datos del modelo sean correctos
        /// </summary>
        /// <exception cref="HandledException">Si no se cumplen los datos necesarios para el modelo, se produce una excepción con un mensaje que indica la causa del error</exception>
        public void ValidateModel()
        {
            int ordinalValue = Convert.ValueToInt32(Ordinal);
            if (!Enum.IsDefined(typeof(Ordinals), ordinalValue))
            {
                throw new HandledException(Resources.RecurrenceTask_OrdinalIncorrect);
            }
            if (DayOfWeek == null)
            {
                throw new HandledException(Resources.RecurrenceTask_DayIncorrect);
            }
            DayOfWeek day = (DayOfWeek)DayOfWeek;
            if (!Enum.IsDefined(typeof(DayOfWeek), day))
            {
                throw new HandledException(Resources.RecurrenceTask_DayIncorrect);
            }
            int month = Month;
            if (month < 1 || month > 12)
            {
                throw new HandledException(Resources.RecurrenceTask_MonthIncorrect);
            }
        }
        #endregion
    }
}
