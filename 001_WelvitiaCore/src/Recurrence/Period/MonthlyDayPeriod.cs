using System;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Properties;
using Welvitia.Core.Base;

namespace Welvitia.Core.Recurrence.Period
{
    /// <summary>
    /// Modelo de datos que contiene la configuración del período mensual
    /// </summary>
    public class MonthlyDayPeriod : BindableCore, IExecutionMonthlyPeriod
    {
        #region Propiedades

        private int day;
        /// <summary>
        /// Día del período mensual
        /// </summary>
        public int Day
        {
            get { return day; }
            set { SetProperty(ref day, value); }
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
            var next = currentDate;
            this.ValidateModel();
            int d = Day;
            int months = (currentDate.Year - lastExecution.Year) * 12 + currentDate.Month - lastExecution.Month;
            int every1 = every - (months % every);
            if ((months % every == 0) && (currentDate.Day <= d))
            {
                every1 = 0;
            }
            next = currentDate.AddMonths(every1);
            #region Validar fechas inválidas para los meses
            if (d > DateTime.DaysInMonth(next.Year, next.Month)) d = DateTime.DaysInMonth(next.Year, next.Month);
            #endregion
            int ed = d - (next.Day);
            next = next.AddDays(ed);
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
        }
        #endregion
    }
}
