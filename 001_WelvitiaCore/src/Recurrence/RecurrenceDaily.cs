using System;
using Welvitia.Core.Base;
using System.Runtime.Serialization;
using Welvitia.Core.Properties;
using Welvitia.Core.Exceptions;

namespace Welvitia.Core.Recurrence
{
    /// <summary>
    /// Modelo de datos utilizado para configurar un patrón de recurrencia Diario
    /// </summary>
    [Serializable]
    [DataContract]
    public class RecurrenceDaily : BindableCore, IRecurrencePattern
    {
        #region Propiedades
        private int every;
        /// <summary>
        /// Indica cuántos días deben transcurrir para repetir la tarea (cada x días)
        /// </summary>
        [DataMember(Order = 1)]
        public int Every
        {
            get { return every; }
            set { SetProperty(ref every, value); }
        }
        #endregion

        #region Metodos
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
        }

        /// <summary>
        /// Permite calcular la fecha de próxima repetición según la recurrencia de tipo diaria
        /// </summary>
        /// <param name="lastExecution">Última fecha de ejecución</param>
        /// <param name="currentDate">Fecha actual</param>
        /// <returns>Retorna la próxima fecha de recurrencia en formato diario</returns>
        public DateTime GetNextDate(DateTime lastExecution, DateTime currentDate)
        {
            int nextDay = 0;
            ValidateModel();
            int days = currentDate.Subtract(lastExecution).Days;            
            if (days % Every == 0)
            {
                nextDay = days + Every;
            }
            else
            {
                nextDay = ((days / Every) + 1) * Every;
            }
            return lastExecution.Date.AddDays(nextDay);
        }

        /// <summary>
        /// Indica si la fecha actual cumple con la recurrencia en modo diario
        /// </summary>
        /// <param name="date">Fecha actual</param>
        /// <returns>Retorna un valor que indica si la fecha actual cumple con la recurrencia</returns>
        public bool ValidateDate(DateTime date)
        {
            ValidateModel();
            return true;
        }

        /// <summary>
        /// Permite obtener la representación del patrón de recurrencia en caracter de representación
        /// </summary>
        /// <returns>Retorna el caracter asociado al patrón de recurrencia</returns>
        public string ToChar()
        {
            return "D";
        }
        #endregion
    }
}
