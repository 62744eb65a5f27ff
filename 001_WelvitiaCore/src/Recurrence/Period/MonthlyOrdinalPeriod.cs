using System;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Properties;

namespace Welvitia.Core.Recurrence.Period
{
    /// <summary>
    /// Modelo de datos que contiene la configuración del período mensual
    /// </summary>
    public class MonthlyOrdinalPeriod : OrdinalPeriod, IExecutionMonthlyPeriod
    {
        #region Propiedades

        private Ordinals ordinal;
        /// <summary>
        /// Ordinal del período mensual
        /// </summary>
        public Ordinals Ordinal
        {
            get { return ordinal; }
            set { SetProperty(ref ordinal, value); }

        }

        private DayOfWeek? dayOfWeek;
        /// <summary>
        /// Día de la semana para el ordinal para el período mensual
        /// </summary>
        public DayOfWeek? DayOfWeek
        {
            get { return dayOfWeek; }
            set { SetProperty(ref dayOfWeek, value); }
        }
        #endregion

        #region Metodos
        /// <summary>
        /// Permite obtener la próxima fecha de ejecución
        /// </summary>
        /// <param name="lastExecution">Fecha de última ejecución</param>
        /// <param name="currentDate">Fecha actual</param>
        /// <param name="every">Indica cuántos meses deben transcurrir para repetir la tarea (cada x meses)</param>
        /// <returns>Retorna la próxima fecha de ejecución</returns>
        public DateTime GetNextDate(DateTime lastExecution, DateTime currentDate, int every)
        {
            currentDate = currentDate.AddDays(1);
            ValidateModel();
            int ordinalNumber = Convert.ValueToInt32(Ordinal);
            DayOfWeek day = DayOfWeek.Value;
            DateTime next;
            int months = (currentDate.Year - lastExecution.Year) * 12 + currentDate.Month - lastExecution.Month;
            int every1;
            if (months % every == 0)
            {
                every1 = 0;
            }
            else
            {
                every1 = every - (months % every);
            }
            next = currentDate.AddMonths(every1);
            next = GetDateForWeekDay(day, ordinalNumber, next.Month, next.Year);
            if (next.Date < currentDate.Date)
            {
                next = currentDate.AddMonths(every);
                next = GetDateForWeekDay(day, ordinalNumber, next.Month, next.Year);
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
            DayOfWeek day = DayOfWeek.Value;
            if (!Enum.IsDefined(typeof(DayOfWeek), day))
            {
                throw new HandledException(Resources.RecurrenceTask_DayIncorrect);
            }
        }
        #endregion
    }
}
