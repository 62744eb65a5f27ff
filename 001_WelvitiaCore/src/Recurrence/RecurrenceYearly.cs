using System;
using Welvitia.Core.Recurrence.Period;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Properties;
using System.Runtime.Serialization;
using Welvitia.Core.Base;

namespace Welvitia.Core.Recurrence
{
    /// <summary>
    /// Modelo de datos utilizado para configurar un patrón de recurrencia Anual
    /// </summary>
    [Serializable]    
    [DataContract]    
    public class RecurrenceYearly : BindableCore, IRecurrencePattern
    {

        #region Propiedades

        private IExecutionYearlyPeriod period;
        /// <summary>
        /// Contiene implementación de la modelo de datos para especificar la recurrencia Anual
        /// </summary>
        [DataMember(Order = 1)]
        public IExecutionYearlyPeriod Period
        {
            get { return period; }
            set { SetProperty(ref period, value); }
        }

        private int every;
        /// <summary>
        /// Indica cuántos años deben transcurrir para repetir la tarea (cada x años)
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
        /// Permite calcular la fecha de próxima repetición según la recuernecia de tipo Anual
        /// </summary>
        /// <param name="lastExecution">Última fecha de ejecución</param>
        /// <param name="currentDate">Fecha actual</param>
        /// <returns>Retorna la próxima fecha de recurrencia en formato anual</returns>
        public DateTime GetNextDate(DateTime lastExecution, DateTime currentDate)
        {
            this.ValidateModel();
            return Period.GetNextDate(lastExecution, currentDate, Every);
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
        /// Indica si la fecha actual cumple con la recurrencia en modo anual
        /// </summary>
        /// <param name="date">Fecha actual</param>
        /// <returns>Retorna un valor que indica si la fecha actual cumple con la recurrencia</returns>
        public bool ValidateDate(DateTime date)
        {
            DateTime lastDate = date.AddDays(-1);
            return GetNextDate(date, lastDate).Date == date.Date;
        }

        /// <summary>
        /// Permite obtener la representación del patrón de recurrencia en caracter de representación
        /// </summary>
        /// <returns>Retorna el caracter asociado al patrón de recurrencia</returns>
        public string ToChar()
        {
            return "Y";
        }
        #endregion
    }
}
