using System;
using Welvitia.Core.Properties;
using Newtonsoft.Json;
using System.Runtime.Serialization;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Base;

namespace Welvitia.Core.Recurrence
{
    /// <summary>
    /// Modelo de datos que utilizado para configurar una tarea recurrente
    /// </summary>
    [Serializable]    
    [DataContract]    
    [KnownType(typeof(RecurrenceDaily))]
    [KnownType(typeof(RecurrenceWeekly))]
    [KnownType(typeof(RecurrenceMonthly))]
    [KnownType(typeof(RecurrenceYearly))]
    [KnownType(typeof(Period.MonthlyOrdinalPeriod))]
    [KnownType(typeof(Period.MonthlyDayPeriod))]
    [KnownType(typeof(Period.YearlyOrdinalPeriod))]
    [KnownType(typeof(Period.YearlyDayPeriod))]
    public class RecurrenceTask : BindableCore
    {
        #region Constantes

        private const int MAX_MINUTES_INTERVAL = 1440;
        #endregion

        #region Propiedades

        /// <summary>
        /// Fecha-Hora de última ejecución (propiedad interna, no utilizar)
        /// </summary>
        private DateTime? lastExecution;
        /// <summary>
        /// Utilizar LastExecutionUTC
        /// </summary>
        [DataMember]
        public DateTime? LastExecutionUTC
        {
            get { return lastExecution; }
            set
            {
                if (value.HasValue) value = DateTime.SpecifyKind(value.Value, DateTimeKind.Unspecified);
                SetProperty(ref lastExecution, value);
            }
        }

        private int executionsNumber;
        /// <summary>
        /// Cantidad de ejecuciones que promovio la tarea
        /// </summary>
        [DataMember]
        public int ExecutionsNumber
        {
            get { return executionsNumber; }
            set { SetProperty(ref executionsNumber, value); }
        }

        private DateTime? startDate;
        /// <summary>
        /// Fecha de inicio de la tarea
        /// </summary>
        [DataMember]
        public DateTime? StartDate
        {
            get { return startDate; }
            set
            {
                if (value.HasValue) value = DateTime.SpecifyKind(value.Value, DateTimeKind.Unspecified);
                SetProperty(ref startDate, value);
            }
        }

        private DateTime? endDate;
        /// <summary>
        /// Fecha de finalización de la tarea
        /// </summary>
        [DataMember]
        public DateTime? EndDate
        {
            get { return endDate; }
            set
            {
                if (value.HasValue) value = DateTime.SpecifyKind(value.Value, DateTimeKind.Unspecified);
                SetProperty(ref endDate, value);
            }
        }

        private TimeSpan? startTime;
        /// <summary>
        /// Hora de inicio de la tarea
        /// </summary>
        [DataMember]
        public TimeSpan? StartTime
        {
            get { return startTime; }
            set { SetProperty(ref startTime, value); }
        }

        private TimeSpan? endTime;
        /// <summary>
        /// Hora de finalización de la tarea
        /// </summary>
        [DataMember]
        public TimeSpan? EndTime
        {
            get { return endTime; }
            set { SetProperty(ref endTime, value); }
        }

        private string timeZoneId;
        [DataMember]
        public string TimeZoneId
        {
            get { return timeZoneId; }
            private set { timeZoneId = value; }
        }

        private TimeZoneInfo timeZone;

        public TimeZoneInfo TimeZone
        {
            get { return timeZone; }
            set
            {
                SetProperty(ref timeZone, value); 
                TimeZoneId = timeZone?.Id;
            }
        }

        private IRecurrencePattern recurrencePattern;
        /// <summary>
        /// Patrón de recurrencia (Diario, Semanal, Mensua o Anual)
        /// </summary>
        [DataMember]
        public IRecurrencePattern RecurrencePattern
        {
            get { return recurrencePattern; }
            set { SetProperty(ref recurrencePattern, value); }
        }

        private TimeSpan? intervalTime;
        /// <summary>
        /// Tiempo de intervalo para ejecución del patrón durante el día
        /// </summary>
        [DataMember]
        public TimeSpan? IntervalTime
        {
            get { return intervalTime; }
            set { SetProperty(ref intervalTime, value); }
        }

        private int? untilExecutionsNumber;
        /// <summary>
        /// Cantidad de ejecuciones por la que vencerá la tarea
        /// </summary>
        [DataMember]
        public int? UntilExecutionsNumber
        {
            get { return untilExecutionsNumber; }
            set { SetProperty(ref untilExecutionsNumber, value); }
        }
        #endregion

        #region Metodos
        /// <summary>
        /// Permite crear el modelo de recurrencia con opciones por defecto
        /// </summary>
        public RecurrenceTask()
        {
            RecurrencePattern = new RecurrenceDaily { Every = 1 };
        }

        /// <summary>
        /// Permite serializar el modelo a Json
        /// </summary>
        /// <returns>Retorna la cadena en formato Json</returns>
        public string SerializeToJson()
        {
            string json = Serialization.JsonSerializeObjectHandlingTypeNames(this, true);
            return json;
        }

        /// <summary>
        /// Permite deserializar la cadena de configuración de tarea recurrente
        /// </summary>
        /// <param name="json">Cadena de configuración en formato Json</param>
        /// <returns>Retorna el modelo de configuración de la tarea recurrente, o null si la cadena de configuración está vacía</returns>
        public static RecurrenceTask DeserializeFromJson(string json)
        {
            return !string.IsNullOrWhiteSpace(json) ? Serialization.JsonDeserializeObjectHandlingTypeNames<RecurrenceTask>(json) : null;
        }

        /// <summary>
        /// Permite obtener la próxima fecha de acción
        /// </summary>
        /// <returns>Retorna la próxima fecha de ejecución de la tarea según la recurrencia especificada</returns>
        public DateTime? GetNextExecutionUTC()
        {
            return GetNextExecutionUTC(DateTime.Now.ToUniversalTime());
        }

        /// <summary>
        /// Permite obtener la próxima fecha de acción según la fecha indicada por parámetro
        /// </summary>
        /// <param name="currentDateUTC">Fecha de referencia a realizar el calculo</param>
        /// <returns>Retorna la próxima fecha de ejecución de la tarea según la recurrencia especificada</returns>
        public DateTime? GetNextExecutionUTC(DateTime currentDateUTC)
        {
            if (!string.IsNullOrEmpty(timeZoneId))
            {
                timeZone = TimeZoneInfo.FindSystemTimeZoneById(timeZoneId);
            }
            else
            {
                this.TimeZone = TimeZoneInfo.Utc;
            }

            DateTime now = TimeZoneInfo.ConvertTimeFromUtc(currentDateUTC, this.timeZone);
            DateTime? date = now;
            if (IntervalTime.HasValue && IntervalTime.Value.TotalMinutes == Convert.ValueToInt64(Intervals.Undefined)) intervalTime = null;
            if (intervalTime.HasValue && intervalTime.Value.TotalMinutes > MAX_MINUTES_INTERVAL) throw new HandledException(string.Format(Resources.RecurrenceTask_IntervalIncorrect, MAX_MINUTES_INTERVAL.ToString()));
            if (intervalTime.HasValue && intervalTime.Value.TotalMinutes <= 0) throw new HandledException(Resources.RecurrenceTask_IntervalGreaterThanZero);
            // Si supero el numero de ejecuciones hasta expirar la tarea entonces no se repite
            if (ExecutionsNumber >= UntilExecutionsNumber) return null;
            // BUSCO LA ULTIMA FECHA DE INICIO
            DateTime? lastExecution = null;
            if (LastExecutionUTC.HasValue)
            {
                lastExecution = TimeZoneInfo.ConvertTimeFromUtc(LastExecutionUTC.Value, this.timeZone);
            }
            DateTime last;
            if (lastExecution != null)
            {
                last = lastExecution.Value;
            }
            else
            {
                last = now;
            }
            DateTime start = new DateTime();
            TimeSpan siTime = new TimeSpan();
            TimeSpan eTime = new TimeSpan();
            // Si no hay fecha de inicio se toma la fecha de la última ejecución
            if (!StartDate.HasValue)
            {
                start = last.Date;
            }
            else
            {
                start = StartDate.Value;
            }
            // Si no se definen horas de inicio y finalización ---> Siempre se ejecuta el intervalo
            if (StartTime.HasValue)
            {
                siTime = StartTime.Value;
            }
            else if (intervalTime.HasValue)
            {
                siTime = new TimeSpan(0, 0, 0);
            }
            else
            {
                siTime = last.TimeOfDay;
            }
            if (!EndTime.HasValue) eTime = new TimeSpan(23, 59, 59); else eTime = EndTime.Value;
            // EJ: start = 01/01/2017 y current = 31/12/2016 (empezaba desde la fecha de inicio...)
            if (last.Date < start.Date) last = start.Date.Add(siTime);
            // Valido la recurrencia de hoy.
            // IMPORTANTE --> CONSIGNAS ESPECIFICADAS (SI TIENE INTERVALO -> NO DESPUES ----> SE EJECUTA EN LOS HORARIOS BASE)
            bool recalculate = false;
            // SI ES INTERVALO Y NO DETERMINO HORA
            bool isInterval = (intervalTime.HasValue && intervalTime.Value.TotalMinutes > 0);
            if (!RecurrencePattern.ValidateDate(now))
            {
                recalculate = true;
                // SI NO VALIDA LA RECURRENCIA RECALCULO
            }
            else if (isInterval)
            {
                // ------------------------------------------------------
                // LUEGO DE EVALUAR LA RECURRENCIA ESPERO EL INTERVALO DEF
                // NO IMPORTA LOS HORARIOS INICIO Y FIN POR QUE SIEMPRE EJECUTA
                // EL INTERVALO
                // ------------------------------------------------------
                DateTime ilast = now;
                if (start > now) ilast = start;
                TimeSpan time;
                if (!StartTime.HasValue)
                {
                    ilast = ilast.Add(intervalTime.Value);
                    time = ilast.TimeOfDay;
                }
                else
                {
                    // A) Me quedo con la parte entera (cantidad de veces que entro dentro de los mins desde las 00:00 hs)
                    double ajustedTime = Math.Truncate((ilast.TimeOfDay.TotalMinutes / intervalTime.Value.TotalMinutes));
                    int minutesToAdd = Convert.ValueToInt32((ajustedTime + 1) * intervalTime.Value.TotalMinutes - siTime.TotalMinutes);
                    if (minutesToAdd < 0)
                    {
                        time = siTime;
                    }
                    else
                        time = siTime.Add(new TimeSpan(0, minutesToAdd, 0));
                }
                date = ilast.Date.Add(time);
                // SI HAY INTERVALO Y ME PASE DEL MAXIMO || Si el intervalo se dispara el dia siguiente - RECALCULO
                recalculate = (((date < now) || (time > eTime) || (!RecurrencePattern.ValidateDate(date.Value))));
            }
            else if ((now < last) && RecurrencePattern.ValidateDate(last))
            {
                date = last; // No importa el inicio del dia
            }
            // SI LA ULTIMA FECHA DE EJECUCIÓN ES IGUAL A LA ACTUAL Y --> EJ: 05/06/2017 - 05/06/2017
            else if (lastExecution == now)
            {
                recalculate = true;
            }
            else
            {
                date = now.Date.Add(siTime);
                recalculate = (date < now);
            }
            if (recalculate)
            {
                date = RecurrencePattern.GetNextDate(last, now);
                date = date.Value.Date.Add(siTime);
            }
            // Si supero la fecha de expiración --> NO TIENE MAS EJECUCIÓN
            if (EndDate != null && date > EndDate) return null;
            return TimeZoneInfo.ConvertTimeToUtc(date.Value, this.timeZone);
        }

        /// <summary>
        /// Permite obtener la representación del patrón de recurrencia en caracter de representación
        /// </summary>
        /// <returns>Retorna el caracter asociado al patrón de recurrencia</returns>
        public string PatternToChar()
        {
            return RecurrencePattern.ToChar();
        }
        #endregion
    }
}
