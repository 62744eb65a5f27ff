using System.Diagnostics.CodeAnalysis;

namespace Welvitia.Core.Configuration
{
    /// <summary>
    /// Clase con las opciones de formato para horas.
    /// </summary>
    public class FormatTime
    {
        /// <summary>
        /// Obtiene o establece el estilo de las horas.
        /// </summary>
        public FormatValueStyle StyleHour { get; set; }

        /// <summary>
        /// Obtiene o establece el estilo de los minutos.
        /// </summary>
        public FormatValueStyle StyleMinute { get; set; }

        /// <summary>
        /// Obtiene o establece el estilo de los segundos.
        /// </summary>
        public FormatValueStyle StyleSecond { get; set; }

        /// <summary>
        /// Obtiene o establece el estilo del sepador entra horas/minutos/segundos.
        /// </summary>
        public string Separator { 
            // The stored separator never contains single quotes, because the setter quotes the
            // value and then removes every quote.
            get {
                return _separator; 
            }
            set
            {
                // The numeric quoting rules are applied and then all quotes are removed, which
                // leaves plain separator text; for example, "'.'" becomes ".".
                _separator = FormatSettings.FindContentNumeric(value);
                _separator = FormatSettings.ParameterWithoutQuotes(_separator);
            } 
        }
        private string _separator = ":";

        /// <summary>
        /// Obtiene o establece el modo de 12h/24h.
        /// </summary>
        public FormatHoursMode StyleModeHours { get; set; }

        /// <summary>
        /// Obtiene o establece el estilo de la nomenclatura AM/PM.
        /// </summary>
        public FormatAmPmStyle StyleAmPm { get; set; }

        /// <summary>
        /// Inicializa una nueva instancia de la clase <see cref="FormatTime"/>.
        /// </summary>
        public FormatTime()
        {
            StyleHour = FormatValueStyle.Long;
            StyleMinute = FormatValueStyle.Long;
            StyleSecond = FormatValueStyle.Long;
            StyleModeHours = FormatHoursMode.Hours24;
            StyleAmPm = FormatAmPmStyle.None;
        }

        /// <summary>
        /// Obtiene la cadena de formato de la hora.
        /// </summary>
        public string GetFormat()
        {
            // The time settings are wrapped in a temporary FormatSettings so its builder can be
            // reused. This instance is shared by reference, not copied.
            FormatSettings settings;

            settings = new FormatSettings();
            settings.Time = this;

            return settings.GetFormatTime();
        }
    }
}
