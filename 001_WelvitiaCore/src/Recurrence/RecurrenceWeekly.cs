using Welvitia.Core.Base;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Properties;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.Serialization;

namespace Welvitia.Core.Recurrence
{
    /// <summary>
    /// Modelo de datos que contiene los campos para la configuración del patrón semanal
    /// </summary>
    [Serializable]    
    [DataContract]    
    public class RecurrenceWeekly : BindableCore, IRecurrencePattern
    {
        #region Propiedades

        private List<DayOfWeek> daysOfWeek;
        /// <summary>
        /// Días de la semana donde se ejecuta la recurrencia Semanal. En el caso de ser null o para un MonthlyOrdinalPeriod, DailyMonthlyPeriod, YearlyOrdinalPeriod y YearlyDayPeriod este parámetro sera ignorado.
        /// </summary>
        [DataMember(Order = 1)]
        public List<DayOfWeek> DaysOfWeek
        {
            get { return daysOfWeek; }
            set { SetProperty(ref daysOfWeek, value); }
        }

        private DayOfWeek firstDayOfWeek;
        /// <summary>
        /// Día de inicio de la semana
        /// </summary>
        [DataMember(Order = 2)]
        public DayOfWeek FirstDayOfWeek
        {
            get { return firstDayOfWeek; }
            set { SetProperty(ref firstDayOfWeek, value); }
        }

        private int every;
        /// <summary>
        /// Indica cuántas semanas deben transcurrir para repetir la tarea (cada x semanas)
        /// </summary>
        [DataMember(Order = 3)]
        public int Every
        {
            get { return every; }
            set { SetProperty(ref every, value); }
        }
        #endregion

        #region Metodos
        /// <summary>
        /// Método constructor de la clase que carga los valores por defecto.
        /// </summary>
        public RecurrenceWeekly()
        {
            this.FirstDayOfWeek = DateTimeFormatInfo.CurrentInfo.FirstDayOfWeek;
        }

        /// <summary>
        /// Verifica que los datos del modelo sean correctos
        /// </summary>
        /// <exception cref="HandledException">Si no se cumplen los datos necesarios para el patrón, se produce una excepción con un mensaje que indica la causa del error</exception>
        public void ValidateModel()
        {
            if (Every <= 0)
            {
                throw new HandledException(Resources.RecurrenceTask_EveryIncorrect);
            }
            if (DaysOfWeek == null || !DaysOfWeek.Any())
            {
                throw new HandledException(Resources.RecurenceTask_DayOfWeekIncorrect);
            }
        }

        /// <summary>
        /// Permite calcular la fecha de próxima repetición según la recurrencia de tipo Semanal
        /// </summary>
        /// <param name="lastExecution">Última fecha de ejecución</param>
        /// <param name="currentDate">Fecha actual</param>
        /// <returns>Retorna la próxima fecha de recurrencia en formato Semanal</returns>
        public DateTime GetNextDate(DateTime lastExecution, DateTime currentDate)
        {
            this.ValidateModel();            
            DayOfWeek day;
            int days = (StartOfWeek(currentDate).Subtract(StartOfWeek(lastExecution)).Days) / 7;
            if (days % Every == 0)
            {
                if (DaysOfWeek.Any(c => AdapterDay(c) > AdapterDay(currentDate.DayOfWeek)))
                {
                    day = DaysOfWeek.OrderBy(c => AdapterDay(c)).FirstOrDefault(c => AdapterDay(c) > AdapterDay(currentDate.DayOfWeek));
                    return currentDate.AddDays(AdapterDay(day) - AdapterDay(currentDate.DayOfWeek));
                }
            }
            currentDate = currentDate.AddDays(7 * (Every - (days % Every)));
            day = DaysOfWeek.OrderBy(c => AdapterDay(c)).First();
            return currentDate.AddDays(AdapterDay(day) - AdapterDay(currentDate.DayOfWeek));
        }

        /// <summary>
        /// Indica si la fecha actual cumple con la recurrencia en modo semanal
        /// </summary>
        /// <param name="date">Fecha actual</param>
        /// <returns>Retorna un valor que indica si la fecha actual cumple con la recurrencia</returns>
        public bool ValidateDate(DateTime date)
        {
            this.ValidateModel();
            return DaysOfWeek.Contains(date.DayOfWeek);
        }

        private DateTime StartOfWeek(DateTime date)
        {
            int diff = ((int)date.DayOfWeek - (int)FirstDayOfWeek + 7) % 7;
            return date.Date.AddDays(-diff);
        }

        private int AdapterDay(DayOfWeek day)
        {
            if ((FirstDayOfWeek == DayOfWeek.Monday) && (day == DayOfWeek.Sunday))
            {
                return 7;
            }
            else
            {
                return (int)day;
            }
        }

        /// <summary>
        /// Permite obtener la representación del patrón de recurrencia en caracter de representación
        /// </summary>
        /// <returns>Retorna el caracter asociado al patrón de recurrencia</returns>
        public string ToChar()
        {
            return "W";
        }
        #endregion
    }
}
