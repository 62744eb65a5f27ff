using System;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Properties;
using Welvitia.Core.Recurrence.Period;
using System.Runtime.Serialization;
using Welvitia.Core.Base;

namespace Welvitia.Core.Recurrence
{
    /// <summary>
    /// Modelo de datos utilizado para configurar un patrón de recurrencia Mensual
    /// </summary>
    [Serializable]
    [DataContract]
    public class RecurrenceMonthly : BindableCore, IRecurrencePattern
    {
        #region Propiedades
        private IExecutionMonthlyPeriod period;
        /// <summary>
        /// Contiene implementación de la recurrencia a nivel mensual de día
        /// </summary>
        [DataMember(Order = 1)]
        public IExecutionMonthlyPeriod Period
        {
            get { return period; }
            set { SetProperty(ref period, value); }
        }

        private int every;
        /// <summary>
        /// Indica cuántos meses deben transcurrir para repetir la tarea (cada x meses)
        /// </summary>
        [DataMember(Order = 2)]
        public int Every
        {
            get { return every; }
            set { SetProperty(ref every, value); }
        }
        #endregion

        #region Metodos
        /// <summary>
        /// Permite calcular la fecha de próxima repetición según la recuernecia de tipo Mensual
        /// </summary>
        /// <param name="lastExecution">Última fecha de ejecución</param>
        /// <param name="currentDate">Fecha actual</param>
        /// <returns>Retorna la próxima fecha de recurrencia en formato mensual</returns>
        public DateTime GetNextDate(DateTime lastExecution, DateTime currentDate)
        {
            ValidateModel();
            return Period.GetNextDate(lastExecution, currentDate, Every);
        }

        /// <summary>
        /// Indica si la fecha actual cumple con la recurrencia en modo mensual
        /// </summary>
        /// <param name="date">Fecha actual</param>
        /// <returns>Retorna un valor que indica si la fecha actual cumple con la recurrencia</returns>
        public bool ValidateDate(DateTime date)
        {
            DateTime lastDate = date.AddDays(-1);
            return GetNextDate(date, lastDate).Date == date.Date;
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
            if (Period == null)
            {
                throw new HandledException(Resources.RecurrenceTask_PeriodIncorrect);
            }
        }

        /// <summary>
        /// Permite obtener la representación del patrón de recurrencia en caracter de representación
        /// </summary>
        /// <returns>Retorna el caracter asociado al patrón de recurrencia</returns>
        public string ToChar()
        {
            return "M";
        }
        #endregion
    }
}
