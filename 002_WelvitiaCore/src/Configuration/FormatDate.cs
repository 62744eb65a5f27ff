

/*
 * Holds the parts of a date display format: the field order, a style for each field and two
 * separators, with defaults set in the constructor. GetFormat hands the whole object to a new
 * FormatSettings and returns the string that GetFormatDate builds from it, so a property change
 * shows up on the next call.
 */
namespace Welvitia.Core.Configuration
{
    public class FormatDate
    {
        private string _separator = "/";
        private string _separatorWeekDay = string.Empty;

        #region Properties

        public FormatDateOrder DateOrder { get; set; }
        public FormatValueStyle StyleDay { get; set; }
        public FormatMonthStyle StyleMonth { get; set; }
        public FormatValueStyle StyleYear { get; set; }
        public FormatValueStyle StyleWeekDay { get; set; }

        public string Separator
        {
            get
            {
                return _separator;
            }
            set
            {
                // Incoming text goes through FindContentNumeric and then ParameterWithoutQuotes,
                // in that order, and the stored value is that result rather than the raw input.
                _separator = FormatSettings.FindContentNumeric(value);
                _separator = FormatSettings.ParameterWithoutQuotes(_separator);
            }
        }

        public string SeparatorWeekDay
        {
            get
            {
                return _separatorWeekDay;
            }
            set
            {
                // Uses the same two clean-up steps as Separator, and the default is empty text.
                _separatorWeekDay = FormatSettings.FindContentNumeric(value);
                _separatorWeekDay = FormatSettings.ParameterWithoutQuotes(_separatorWeekDay);
            }
        }

        #endregion

        public FormatDate()
        {
            DateOrder = FormatDateOrder.DayMonthYear;
            StyleDay = FormatValueStyle.Long;
            StyleMonth = FormatMonthStyle.TwoDigits;
            StyleYear = FormatValueStyle.Long;
            StyleWeekDay = FormatValueStyle.None;
        }

        public string GetFormat()
        {
            FormatSettings settings = new FormatSettings();
            settings.Date = this;

            return settings.GetFormatDate();
        }

    }
}
