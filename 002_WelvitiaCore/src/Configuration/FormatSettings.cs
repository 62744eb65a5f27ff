/*
 * Parses a .NET-style custom format string into three option objects, one for numbers, one for
 * dates and one for times, and rebuilds format strings from those options. SetFormat hands the
 * same string to a numeric parser and to a date/time parser. Each parser first resets its own
 * options to defaults, passes the string through a check in Formats, and then walks it token by
 * token, recording styles, separators, signs and currency symbols. The public getters read the
 * options back: numbers come out as one, two or three ';'-separated sections, while date and time
 * parts are joined only where both sides are non-empty. The option objects are created on first
 * read, and FormatTime.GetFormat attaches itself through the internal setter to reuse the time
 * getter.
 */
using System;
using System.Diagnostics.CodeAnalysis;


namespace Welvitia.Core.Configuration
{
    /// <summary>
    /// Clase para definir y analizar una cadena con las opciones de formato.
    /// </summary>
    public class FormatSettings
    {
        #region Atributos
        /// <summary>
        /// Characters the numeric tokenizer treats as format syntax: each one ends a literal run,
        /// and FindContentNumeric wraps any text holding one of them (or a quote or '%') in single
        /// quotes so it is emitted as a literal.
        /// </summary>
        private const string VALID_CHAR_NUMBERS = "#0,.;-()";
        /// <summary>
        /// Date and time letters playing the same role for SetPropertiesDateTime and
        /// FindContentDate; they are case-sensitive, so 'M' is month and 'm' minute, 'H' a 24-hour
        /// and 'h' a 12-hour value.
        /// </summary>
        private const string VALID_CHAR_DATE = "dMyHhmst";

        /// <summary>
        /// These stay null until the matching property is first read or set; the getters fill them,
        /// so callers never get null through the properties.
        /// </summary>
        private FormatNumeric _formatNumeric;
        private FormatDate _formatDate;
        private FormatTime _formatTime;
        #endregion

        #region Propiedades
        /// <summary>
        /// Opciones de formato para números.
        /// </summary>
        public FormatNumeric Numeric
        {
            get
            {
                // If the internal setter stored null, the next read replaces it with a new default
                // instance.
                if (_formatNumeric == null)
                    _formatNumeric = new FormatNumeric();
                return _formatNumeric;
            }
            // Internal so FormatTime.GetFormat can plug an existing FormatTime into a fresh
            // FormatSettings; outside the assembly the sub-objects can be changed through their
            // properties but not replaced.
            internal set
            {
                _formatNumeric = value;
            }
        }

        /// <summary>
        /// Opciones de formato para fechas.
        /// </summary>
        public FormatDate Date
        {
            get
            {
                if (_formatDate == null)
                    _formatDate = new FormatDate();
                return _formatDate;
            }
            internal set
            {
                _formatDate = value;
            }
        }

        /// <summary>
        /// Opciones de formato para horas.
        /// </summary>
        public FormatTime Time
        {
            get
            {
                if (_formatTime == null)
                    _formatTime = new FormatTime();
                return _formatTime;
            }
            internal set
            {
                _formatTime = value;
            }
        }
        #endregion

        #region Constructores
        /// <summary>
        /// Inicializa una nueva instancia de la clase <see cref="FormatSettings"/>.
        /// </summary>
        public FormatSettings()
        {
        }

        /// <summary>
        /// Inicializa una nueva instancia de la clase <see cref="FormatSettings"/>.
        /// </summary>
        /// <param name="format">Cadena con el formato.</param>
        public FormatSettings(string format)
        {
            // Parsing happens at once, so the options reflect the given string as soon as
            // construction returns.
            SetFormat(format);
        }
        #endregion

        #region Métodos
        /// <summary>
        /// Establece las propiedades de formato en base a la cadena proporcionada.
        /// </summary>
        /// <param name="format">Cadena con el formato.</param>
        public void SetFormat(string format)
        {
            // The two parsers set disjoint options and both always run, each resetting its own
            // part first; a purely numeric string therefore also resets the date and time options
            // to their defaults, and a date string resets the numeric ones.
            SetPropertiesNumeric(format);
            SetPropertiesDateTime(format);
        }

        /// <summary>
        /// Obtiene la cadena de formato para números con las propiedades actuales.
        /// </summary>
        public string GetFormatNumeric()
        {
            string negatives;
            string format;
            string formatZero;

            // The first call builds the pattern with no sign at all; the second builds the
            // negative pattern but drops a leading '-' for the Before style, so comparing them
            // tells whether negatives need more than a plain leading minus.
            negatives = GetFormatNumeric(false);
            format = GetFormatNumeric(true, true);

            formatZero = string.Empty;

            // When both match, one section is enough because .NET prefixes '-' to negatives of a
            // one-section format; e.g. Before style, thousands separator and 2 decimals give just
            // '#,##0.00'. None is excluded so negatives get an unsigned second section, and a
            // custom zero text forces the multi-section form.
            if (negatives == format && Numeric.StyleNegative != FormatNegativeStyle.None && Numeric.StringZero == "0")
            {
                // Every '123' substring is deleted from the pattern, and formatZero is reused to
                // hold the final result.
                negatives = negatives.Replace("123", formatZero);
                formatZero = negatives;
            }
            else
            {
                // The negative section is rebuilt with its sign and joined after the positive one;
                // e.g. Parenthesis style, no symbol and 2 decimals give '###0.00;(###0.00)', and
                // BeforeExternal with '$' gives '$###0.00;$-###0.00'.
                format = GetFormatNumeric(true);
                negatives = negatives.Replace("123", formatZero);
                format = format.Replace("123", formatZero);
                formatZero = negatives + ";" + format;

                // A zero text other than "0" becomes a third section, re-quoted by
                // FindContentNumeric; a stored zero text of '-' in quotes, with Before style and 2
                // decimals, yields ###0.00;-###0.00;'-'.
                if (Numeric.StringZero != "0")
                {
                    formatZero += ";" + FindContentNumeric(Numeric.StringZero);
                    // With Before style and no decimals, an empty zero text therefore gives
                    // '###0;-###0; '.
                    if (string.IsNullOrEmpty(Numeric.StringZero) & Numeric.Decimals == 0)
                    {
                        // Caso especial para cadenas vacías sin decimales
                        formatZero += " ";
                    }
                }
            }

            return formatZero;
        }

        /// <summary>
        /// Obtiene la cadena de formato para fechas con las propiedades actuales.
        /// </summary>
        public string GetFormatDate()
        {
            string format = null;
            string dayMonthYear = null;
            // A separator holding a quote or a date letter is wrapped in quotes by FindContentDate
            // so it stays literal; '/' or '-' pass through unchanged.
            string separator = FindContentDate(Date.Separator);

            string day = string.Empty;
            // Style values map to letter counts: a stored 0 gives 'd' and 1 gives 'dd', the
            // inverse of the Length - 1 cast in SetPropertiesDateTime; None leaves the day out.
            if (Date.StyleDay != FormatValueStyle.None)
                day = Strings.Repeat((int)Date.StyleDay + 1, "d");

            string month = string.Empty;
            // Month styles 0 to 3 give 'M' to 'MMMM' in the same way.
            if (Date.StyleMonth != FormatMonthStyle.None)
                month = Strings.Repeat((int)Date.StyleMonth + 1, "M");

            string year = string.Empty;
            // The year doubles the count, so a style value of 0 gives 'yy' and 1 gives 'yyyy'.
            if (Date.StyleYear != FormatValueStyle.None)
                year = Strings.Repeat(((int)Date.StyleYear + 1) * 2, "y");

            // Fields are assembled in the stored order; e.g. MonthDayYear with 'MM', 'dd', 'yyyy'
            // and '/' gives 'MM/dd/yyyy', and any order other than those two named cases falls
            // back to day-month-year.
            switch (Date.DateOrder)
            {
                case FormatDateOrder.MonthDayYear:
                    format = month;
                    // A separator is inserted only between two non-empty fields, so a missing
                    // leading field keeps the rest of the date.
                    if (!string.IsNullOrEmpty(day)) format = string.IsNullOrEmpty(format) ? day : format + separator + day;
                    if (!string.IsNullOrEmpty(year)) format = string.IsNullOrEmpty(format) ? year : format + separator + year;
                    break;
                case FormatDateOrder.YearMonthDay:
                    format = year;
                    if (!string.IsNullOrEmpty(month)) format = string.IsNullOrEmpty(format) ? month : format + separator + month;
                    if (!string.IsNullOrEmpty(day)) format = string.IsNullOrEmpty(format) ? day : format + separator + day;
                    break;
                default:
                    format = day;
                    if (!string.IsNullOrEmpty(month)) format = string.IsNullOrEmpty(format) ? month : format + separator + month;
                    if (!string.IsNullOrEmpty(year)) format = string.IsNullOrEmpty(format) ? year : format + separator + year;
                    break;
            }

            dayMonthYear = string.Empty;
            // The weekday prefix is 'dd' plus style + 1 letters, so styles 0 and 1 give 'ddd' and
            // 'dddd', and it is always placed before the date fields.
            if (Date.StyleWeekDay != FormatValueStyle.None)
                dayMonthYear = "dd" + Strings.Repeat((int)Date.StyleWeekDay + 1, "d");

            if (!string.IsNullOrEmpty(dayMonthYear))
            {
                // Without a weekday separator, a space keeps the weekday apart from a following
                // date; with one, its quoted form is used even when no date follows, e.g. 'dddd,
                // dd/MM/yyyy' for the separator ', '.
                if (string.IsNullOrEmpty(Date.SeparatorWeekDay) && !string.IsNullOrEmpty(format))
                {
                    dayMonthYear += " ";
                }
                else
                {
                    dayMonthYear += FindContentDate(Date.SeparatorWeekDay);
                }
            }
            return dayMonthYear + format;
        }

        /// <summary>
        /// Obtiene la cadena de formato para horas con las propiedades actuales.
        /// </summary>
        public string GetFormatTime()
        {
            string format = null;
            string dayMonthYear = null;
            // The time separator is quoted by the date rules, so a separator holding a date or
            // time letter is not read as a specifier.
            string separator = FindContentDate(this.Time.Separator);

            dayMonthYear = string.Empty;
            // Hour letters follow the clock mode: 'h' for 12-hour and 'H' for 24-hour, with style
            // 0 or 1 giving one or two letters.
            if (this.Time.StyleHour != FormatValueStyle.None)
            {
                if (this.Time.StyleModeHours == FormatHoursMode.Hours12)
                {
                    dayMonthYear = Strings.Repeat((int)this.Time.StyleHour + 1, "h");
                }
                else
                {
                    dayMonthYear = Strings.Repeat((int)this.Time.StyleHour + 1, "H");
                }
            }
            format = dayMonthYear;

            dayMonthYear = string.Empty;
            if (this.Time.StyleMinute != FormatValueStyle.None)
                dayMonthYear = Strings.Repeat((int)this.Time.StyleMinute + 1, "m");

            // The separator is added only when both the previous part and the current one exist,
            // so dropping the minutes of 'HH:mm:ss' yields 'HH:ss' instead of a doubled separator.
            if (!string.IsNullOrEmpty(format) && !string.IsNullOrEmpty(dayMonthYear))
                format = format + separator;
            format = format + dayMonthYear;

            dayMonthYear = string.Empty;
            if (this.Time.StyleSecond != FormatValueStyle.None)
                dayMonthYear = Strings.Repeat((int)this.Time.StyleSecond + 1, "s");

            if (!string.IsNullOrEmpty(format) && !string.IsNullOrEmpty(dayMonthYear))
                format = format + separator;
            format = format + dayMonthYear;

            // The AM/PM designator is written only in 12-hour mode; e.g. hour style 0, minute
            // style 1, no seconds, ':' and After give 'h:mm tt', while Before gives 'tt h:mm'.
            if (this.Time.StyleModeHours == FormatHoursMode.Hours12)
            {
                switch (this.Time.StyleAmPm)
                {
                    case FormatAmPmStyle.Before:
                        format = "tt " + format;
                        break;
                    case FormatAmPmStyle.After:
                        format = format + " tt";
                        break;
                }
            }

            return format;
        }

        /// <summary>
        /// Obtiene la cadena de formato para fechas y horas con las propiedades actuales.
        /// </summary>
        public string GetFormatDateTime()
        {
            string dateFormat = GetFormatDate();

            string timeFormat = GetFormatTime();

            // A single space joins date and time only when both exist, so a date-only setup
            // returns just the date pattern.
            if (!string.IsNullOrEmpty(dateFormat) && !string.IsNullOrEmpty(timeFormat))
            {
                return dateFormat + " " + timeFormat;
            }
            else
            {
                return dateFormat + timeFormat;
            }
        }
        #endregion

        #region Funciones
        /// <summary>
        /// The string is split into tokens: a run of '#', '0', ',' and '.' is one number token,
        /// each other character of VALID_CHAR_NUMBERS is a token of its own, and any other run,
        /// quoted text included, is a literal. mode counts the ';' seen so far, and parseSuccessful
        /// records whether the current section's number has been passed, which decides whether
        /// signs and symbols sit before or after it.
        /// </summary>
        private void SetPropertiesNumeric(string format)
        {
            string result;
            string currentChar;
            int i;
            int mode;
            int positionPoint;
            bool parseSuccessful;
            bool isValue;
            bool parenthesis;


            result = string.Empty;
            currentChar = string.Empty;
            i = 0;
            mode = 0;
            positionPoint = 0;
            parseSuccessful = false;
            isValue = false;
            parenthesis = false;

            // These defaults remain whenever the string has no number placeholder, for instance
            // for a pure date string.
            Numeric.ThousandsSeparator = false;
            Numeric.Decimals = 0;
            Numeric.StyleNegative = FormatNegativeStyle.Before;
            Numeric.SymbolCurrency = string.Empty;
            Numeric.SymbolCurrencyPosition = FormatSymbolPosition.BeforeInternal;
            Numeric.StringZero = "0";

            // Only the string returned by Formats.CheckNumberStandardPattern is parsed from here
            // on.
            format = Formats.CheckNumberStandardPattern(format);

            // The check also guarantees that format[0] exists for the first read.
            if (!string.IsNullOrEmpty(format) && format.IndexOfAny("#0".ToCharArray()) > -1)
            {
                currentChar = format[i].ToString();
                do
                {
                    // Outside quotes a token ends when its last character or the next one is a
                    // format character, and the end of the string always ends it; e.g. '$#,##0'
                    // ends its first token at '$' because '#' follows.
                    do
                    {
                        result += currentChar;
                        // Each quote toggles isValue, so characters between a pair of quotes,
                        // format characters included, stay in one literal token.
                        if (result.EndsWith("'"))
                            isValue = !isValue;
                        i++;
                        currentChar = string.Empty;
                        if (i >= format.Length)
                            break;
                        currentChar = format[i].ToString();
                    } while (!(
                        !isValue &&
                        (
                            result.IndexOfAny(VALID_CHAR_NUMBERS.ToCharArray(), result.Length - 1) > -1 ||
                            currentChar.IndexOfAny(VALID_CHAR_NUMBERS.ToCharArray()) > -1
                        )
                    ));

                    // A number token is not cleared while the next character is still '#', '0',
                    // ',' or '.', so the following passes extend it until the whole run, e.g.
                    // '#,##0.00', is collected.
                    if (result.IndexOfAny(new[] { '#', '0', ',', '.' }) > -1)
                    {
                        if (string.IsNullOrEmpty(currentChar) || currentChar.IndexOfAny(new[] { '#', '0', ',', '.' }) == -1)
                        {
                            if (mode == 0)
                            {
                                if (result.IndexOf(",") > -1)
                                    Numeric.ThousandsSeparator = true;
                                // Only the positive section sets grouping and decimals. Decimals
                                // counts every character after the point: for '#,##0.00' the point
                                // is at index 5 of 8, giving 8 - 5 - 1 = 2.
                                positionPoint = result.IndexOf(".");
                                if (positionPoint > -1)
                                {
                                    Numeric.Decimals = result.Length - positionPoint - 1;
                                }
                            }
                            // Marks that the current section's number has been passed; later '-',
                            // ')' and symbol tokens read it to know they come after the number.
                            parseSuccessful = true;
                            result = string.Empty;
                        }
                    }
                    else
                    {
                        switch (result)
                        {
                            // The first ';' opens the negative section; the second, met with mode
                            // already 1, ends parsing and keeps the rest of the string verbatim as
                            // the zero text, so '0;(0);nil' stores "nil".
                            case ";":
                                if (mode == 1)
                                {
                                    Numeric.StringZero = format.Substring(i);
                                    i = format.Length;
                                    break;
                                }
                                mode++;
                                parseSuccessful = false;
                                // A non-empty negative section first sets None, so a section
                                // without '-' or '(' shows negatives unsigned; an immediately
                                // following ';' keeps the default leading minus.
                                if (currentChar != ";")
                                    Numeric.StyleNegative = FormatNegativeStyle.None;
                                break;
                            // In the negative section a '-' after the number selects After and one
                            // before it selects Before; a '-' in the positive section is ignored.
                            case "-":
                                if (mode == 1)
                                {
                                    if (parseSuccessful)
                                        Numeric.StyleNegative = FormatNegativeStyle.After;
                                    else
                                        Numeric.StyleNegative = FormatNegativeStyle.Before;
                                }
                                break;
                            // An opening parenthesis counts only in the negative section and only
                            // before the number.
                            case "(":
                                if (mode == 1 & !parseSuccessful)
                                {
                                    Numeric.StyleNegative = FormatNegativeStyle.Parenthesis;
                                    parenthesis = true;
                                }
                                break;
                            case ")":
                                // Parenthesis style survives only when this ')' closes an open '('
                                // after the number in the negative section; otherwise it falls
                                // back to Before, as in '0;()0'.
                                if (Numeric.StyleNegative == FormatNegativeStyle.Parenthesis & !(mode == 1 & parenthesis & parseSuccessful))
                                {
                                    Numeric.StyleNegative = FormatNegativeStyle.Before;
                                }
                                parenthesis = false;
                                break;
                            default:
                                // Other tokens are literal text; they are re-quoted and then
                                // stripped of quotes, so kr written in quotes and kr without
                                // quotes compare equal.
                                result = FindContentNumeric(result);
                                result = ParameterWithoutQuotes(result);

                                // Every literal of the positive section overwrites the symbol, so
                                // the last one wins, spaces included: '#,##0.00 €' stores " €".
                                if (mode == 0)
                                {
                                    Numeric.SymbolCurrency = result;
                                }
                                // The position changes only for non-blank literals equal to the
                                // symbol after trimming, so blanks and other words leave it alone.
                                if (!string.IsNullOrEmpty(Numeric.SymbolCurrency.Trim()) && Numeric.SymbolCurrency.Trim() == result.Trim())
                                {
                                    // In the negative section, after the number the symbol is
                                    // AfterInternal inside an open parenthesis and AfterExternal
                                    // otherwise; before the number it is BeforeExternal while no
                                    // sign has been seen (style still None) and BeforeInternal
                                    // otherwise. E.g. '$#,##0.00;($#,##0.00)' ends with
                                    // Parenthesis and BeforeInternal, and '$0;$-0' with Before and
                                    // BeforeExternal.
                                    if (mode == 1)
                                    {
                                        if (parseSuccessful)
                                        {
                                            if (Numeric.StyleNegative == FormatNegativeStyle.Parenthesis & parenthesis)
                                            {
                                                Numeric.SymbolCurrencyPosition = FormatSymbolPosition.AfterInternal;
                                            }
                                            else
                                            {
                                                Numeric.SymbolCurrencyPosition = FormatSymbolPosition.AfterExternal;
                                            }
                                        }
                                        else
                                        {
                                            if (Numeric.StyleNegative == FormatNegativeStyle.None)
                                            {
                                                Numeric.SymbolCurrencyPosition = FormatSymbolPosition.BeforeExternal;
                                            }
                                            else
                                            {
                                                Numeric.SymbolCurrencyPosition = FormatSymbolPosition.BeforeInternal;
                                            }
                                        }
                                    }
                                    else if (parseSuccessful)
                                    {
                                        // In the positive section a symbol after the number means
                                        // AfterExternal; one before it keeps the default
                                        // BeforeInternal.
                                        Numeric.SymbolCurrencyPosition = FormatSymbolPosition.AfterExternal;
                                    }
                                }
                                break;
                        }
                        // Non-number tokens are consumed at once, so the next token starts empty.
                        result = string.Empty;
                    }
                } while (i < format.Length);
            }
        }

        /// <summary>
        /// Uses the same tokenizer as the numeric parser with the date letters. A run of one letter
        /// grows by one character per pass, so each prefix is handled before the full run;
        /// formatLast records whether the previous token was a day or month (F), a weekday (D) or
        /// an hour or minute (H), which decides what a following literal separates.
        /// </summary>
        private void SetPropertiesDateTime(string format)
        {
            string result;
            string currentChar;
            int i;
            bool isValue;

            string formatLast;

            result = string.Empty;
            currentChar = null;
            i = 0;
            isValue = false;

            formatLast = string.Empty;

            // These defaults remain when the guard below fails, for instance for a purely numeric
            // string.
            Date.StyleDay = FormatValueStyle.Long;
            Date.StyleMonth = FormatMonthStyle.TwoDigits;
            Date.StyleYear = FormatValueStyle.Long;
            Date.StyleWeekDay = FormatValueStyle.None;
            Date.Separator = "/";
            Date.SeparatorWeekDay = string.Empty;

            this.Time.StyleHour = FormatValueStyle.Long;
            this.Time.StyleMinute = FormatValueStyle.Long;
            this.Time.StyleSecond = FormatValueStyle.Long;
            this.Time.Separator = ":";
            this.Time.StyleModeHours = FormatHoursMode.Hours24;
            this.Time.StyleAmPm = FormatAmPmStyle.None;

            // Only the string returned by Formats.CheckDateTimeStandardPattern is parsed from here
            // on.
            format = Formats.CheckDateTimeStandardPattern(format);

            // 't' is not in this check, so a string whose only letters are 't' keeps the defaults.
            if (!string.IsNullOrEmpty(format) && format.IndexOfAny("dMyHhms".ToCharArray()) > -1)
            {
                // Past the guard every field starts absent and appears only when its letters
                // occur, and separators start empty so the first one found wins; the order is
                // reset here but keeps its previous value when the guard fails.
                Date.DateOrder = FormatDateOrder.DayMonthYear;
                Date.StyleDay = FormatValueStyle.None;
                Date.StyleMonth = FormatMonthStyle.None;
                Date.StyleYear = FormatValueStyle.None;
                Date.Separator = string.Empty;

                this.Time.StyleHour = FormatValueStyle.None;
                this.Time.StyleMinute = FormatValueStyle.None;
                this.Time.StyleSecond = FormatValueStyle.None;
                this.Time.Separator = string.Empty;

                // Order comes from first positions, and IndexOf gives -1 for an absent letter,
                // which fails each comparison: 'yyyy-MM-dd' gives YearMonthDay, 'MM/dd/yyyy' gives
                // MonthDayYear (0 < 3), and 'MM/yyyy', having no 'd', stays DayMonthYear.
                if (format.Contains("y") && format.IndexOf("y") < format.IndexOf("d") && format.IndexOf("y") < format.IndexOf("M"))
                {
                    Date.DateOrder = FormatDateOrder.YearMonthDay;
                }
                else if (format.Contains("M") && format.IndexOf("M") < format.IndexOf("d"))
                {
                    Date.DateOrder = FormatDateOrder.MonthDayYear;
                }

                currentChar = format[i].ToString();
                do
                {
                    do
                    {
                        result += currentChar;
                        if (result.EndsWith("'"))
                            isValue = !isValue;
                        i++;
                        currentChar = string.Empty;
                        if (i >= format.Length)
                            break;
                        currentChar = format[i].ToString();
                    } while (!(
                        !isValue &&
                        (
                            result.IndexOfAny(VALID_CHAR_DATE.ToCharArray(), result.Length - 1) > -1 ||
                            currentChar.IndexOfAny(VALID_CHAR_DATE.ToCharArray()) > -1
                        )
                    ));

                    // Letter tokens set a style and formatLast; anything else is a literal handled
                    // by the default branch.
                    switch (result)
                    {
                        case "d":
                        case "dd":
                            // The style is the run length minus one: 'd' stores 0 and, on the next
                            // pass, 'dd' overwrites it with 1.
                            Date.StyleDay = (FormatValueStyle)(result.Length - 1);
                            formatLast = "F";
                            break;
                        case "ddd":
                        case "dddd":
                            // A weekday run first passes through 'd' and 'dd', which set the day
                            // style and formatLast F; clearing the day here undoes those prefixes,
                            // and 'ddd' and 'dddd' then store weekday styles 0 and 1.
                            if (formatLast == "F")
                                Date.StyleDay = FormatValueStyle.None;
                            Date.StyleWeekDay = (FormatValueStyle)(result.Length - 3);
                            formatLast = "D";
                            break;
                        case "M":
                        case "MM":
                        case "MMM":
                        case "MMMM":
                            // Month runs 'M' to 'MMMM' store styles 0 to 3.
                            Date.StyleMonth = (FormatMonthStyle)(result.Length - 1);
                            formatLast = "F";
                            break;
                        case "y":
                        case "yy":
                            // One or two letters make a Short year and three or four a Long one;
                            // formatLast is cleared, so a literal after the year is not taken as a
                            // separator.
                            Date.StyleYear = FormatValueStyle.Short;
                            formatLast = string.Empty;
                            break;
                        case "yyy":
                        case "yyyy":
                            Date.StyleYear = FormatValueStyle.Long;
                            formatLast = string.Empty;
                            break;
                        case "h":
                        case "hh":
                            // Hour letters also set the clock mode, so the last hour token seen
                            // decides between 12- and 24-hour output.
                            this.Time.StyleHour = (FormatValueStyle)(result.Length - 1);
                            this.Time.StyleModeHours = FormatHoursMode.Hours12;
                            formatLast = "H";
                            break;
                        case "H":
                        case "HH":
                            this.Time.StyleHour = (FormatValueStyle)(result.Length - 1);
                            this.Time.StyleModeHours = FormatHoursMode.Hours24;
                            formatLast = "H";
                            break;
                        case "m":
                        case "mm":
                            this.Time.StyleMinute = (FormatValueStyle)(result.Length - 1);
                            formatLast = "H";
                            break;
                        case "s":
                        case "ss":
                            this.Time.StyleSecond = (FormatValueStyle)(result.Length - 1);
                            formatLast = string.Empty;
                            break;
                        case "t":
                        case "tt":
                            // AM/PM goes before the time when no hour, minute or second has been
                            // parsed yet and after it otherwise, so 'tt h:mm' gives Before and
                            // 'h:mm tt' gives After.
                            if (this.Time.StyleHour == FormatValueStyle.None & this.Time.StyleMinute == FormatValueStyle.None & this.Time.StyleSecond == FormatValueStyle.None)
                            {
                                this.Time.StyleAmPm = FormatAmPmStyle.Before;
                            }
                            else
                            {
                                this.Time.StyleAmPm = FormatAmPmStyle.After;
                            }
                            formatLast = string.Empty;
                            break;
                        default:
                            switch (formatLast)
                            {
                                // After a day or month only the first literal becomes the date
                                // separator; in 'dd/MM-yyyy' the '-' is ignored because '/' was
                                // already stored.
                                case "F":
                                    if (string.IsNullOrEmpty(Date.Separator))
                                        Date.Separator = result;
                                    break;
                                case "D":
                                    // A literal after a weekday always replaces the weekday
                                    // separator, e.g. ', ' in 'dddd, dd/MM/yyyy'.
                                    Date.SeparatorWeekDay = result;
                                    break;
                                case "H":
                                    // The first literal after an hour or minute becomes the time
                                    // separator, as with the date separator.
                                    if (string.IsNullOrEmpty(this.Time.Separator))
                                        this.Time.Separator = result;
                                    break;
                            }
                            formatLast = string.Empty;
                            // Clearing formatLast means only the literal directly after a field
                            // counts as its separator.
                            result = string.Empty;
                            break;
                    }
                    // A letter token is kept only while the next character extends it, which is
                    // how runs grow; in 'MMdd', after 'MM' the next character is 'd', so 'MM' is
                    // discarded before the day run starts.
                    if (!result.EndsWith(currentChar))
                        result = string.Empty;
                } while (i < format.Length);
            }
        }

        /// <summary>
        /// negatives adds the '-' or parentheses of the negative style, and symbolByDefault drops a
        /// leading '-' for the Before style (except with BeforeExternal), giving the same text .NET
        /// writes for negatives from a one-section format.
        /// </summary>
        private string GetFormatNumeric(bool negatives, bool symbolByDefault = false)
        {
            string format;
            string valueInt;
            string currencySymbol;
            string negativeStart = null;
            string negativeEnd = null;
            FormatSymbolPosition positionCurrencySymbol;
            FormatNegativeStyle styleNegative;

            format = string.Empty;
            negativeStart = string.Empty;
            negativeEnd = string.Empty;

            // The integer part has grouping or not, and decimals append zeros: 3 decimals turn
            // '###0' into '###0.000'.
            if (Numeric.ThousandsSeparator)
            {
                valueInt = "#,##0";
            }
            else
            {
                valueInt = "###0";
            }

            if (Numeric.Decimals > 0)
            {
                valueInt = valueInt + "." + Strings.Repeat(Numeric.Decimals, "0");
            }

            // The symbol is re-quoted when it holds quotes, '%' or format characters, so a stored
            // % is written as quoted text and not as the percent specifier.
            currencySymbol = FindContentNumeric(Numeric.SymbolCurrency);
            positionCurrencySymbol = Numeric.SymbolCurrencyPosition;
            styleNegative = Numeric.StyleNegative;

            if (string.IsNullOrEmpty(currencySymbol))
            {
                //Sin símbolo monetario
                switch (styleNegative)
                {
                    case FormatNegativeStyle.None:
                        format = valueInt;
                        break;
                    case FormatNegativeStyle.Before:
                        // Only this no-symbol Before case reads symbolByDefault here; the symbol
                        // cases below clear the sign per position instead.
                        if (negatives & !symbolByDefault)
                            negativeStart = "-";
                        format = negativeStart + valueInt;
                        break;
                    case FormatNegativeStyle.After:
                        if (negatives)
                            negativeStart = "-";
                        format = valueInt + negativeStart;
                        break;
                    case FormatNegativeStyle.Parenthesis:
                        if (negatives)
                        {
                            negativeStart = "(";
                            negativeEnd = ")";
                        }
                        format = negativeStart + valueInt + negativeEnd;
                        break;
                }
            }
            else
            {
                //Con un símbolo monetario
                switch (styleNegative)
                {
                    // With None no sign is written, so the Internal and External positions of each
                    // side give the same output.
                    case FormatNegativeStyle.None:
                        switch (positionCurrencySymbol)
                        {
                            case FormatSymbolPosition.BeforeInternal:
                            case FormatSymbolPosition.BeforeExternal:
                                format = currencySymbol + valueInt;
                                break;
                            case FormatSymbolPosition.AfterInternal:
                            case FormatSymbolPosition.AfterExternal:
                                format = valueInt + currencySymbol;
                                break;
                        }
                        break;
                    case FormatNegativeStyle.Before:
                        if (negatives)
                            negativeStart = "-";
                        // Internal puts the symbol inside the sign and External outside it:
                        // BeforeExternal gives '$-###0', BeforeInternal '-$###0', and both After
                        // positions '-###0$'.
                        switch (positionCurrencySymbol)
                        {
                            case FormatSymbolPosition.BeforeExternal:
                                format = currencySymbol + negativeStart + valueInt;
                                break;
                            case FormatSymbolPosition.BeforeInternal:
                                if (symbolByDefault)
                                    negativeStart = string.Empty;
                                format = negativeStart + currencySymbol + valueInt;
                                break;
                            case FormatSymbolPosition.AfterInternal:
                            case FormatSymbolPosition.AfterExternal:
                                if (symbolByDefault)
                                    negativeStart = string.Empty;
                                format = negativeStart + valueInt + currencySymbol;
                                break;
                        }
                        break;
                    case FormatNegativeStyle.After:
                        if (negatives)
                            negativeStart = "-";
                        // After style puts the sign behind the number: '$###0-' for either Before
                        // position, '###0$-' for AfterInternal and '###0-$' for AfterExternal.
                        switch (positionCurrencySymbol)
                        {
                            case FormatSymbolPosition.BeforeInternal:
                            case FormatSymbolPosition.BeforeExternal:
                                format = currencySymbol + valueInt + negativeStart;
                                break;
                            case FormatSymbolPosition.AfterInternal:
                                format = valueInt + currencySymbol + negativeStart;
                                break;
                            case FormatSymbolPosition.AfterExternal:
                                format = valueInt + negativeStart + currencySymbol;
                                break;
                        }
                        break;
                    case FormatNegativeStyle.Parenthesis:
                        if (negatives)
                        {
                            negativeStart = "(";
                            negativeEnd = ")";
                        }
                        // Parentheses follow the same rule: BeforeExternal '$(###0)',
                        // BeforeInternal '($###0)', AfterInternal '(###0$)', AfterExternal
                        // '(###0)$'.
                        switch (positionCurrencySymbol)
                        {
                            case FormatSymbolPosition.BeforeExternal:
                                format = currencySymbol + negativeStart + valueInt + negativeEnd;
                                break;
                            case FormatSymbolPosition.BeforeInternal:
                                format = negativeStart + currencySymbol + valueInt + negativeEnd;
                                break;
                            case FormatSymbolPosition.AfterInternal:
                                format = negativeStart + valueInt + currencySymbol + negativeEnd;
                                break;
                            case FormatSymbolPosition.AfterExternal:
                                format = negativeStart + valueInt + negativeEnd + currencySymbol;
                                break;
                        }
                        break;
                }
            }

            return format;
        }
        #endregion

        #region Private
        //Eliminar comillas simples
        internal static string ParameterWithoutQuotes(string parameter)
        {
            // Removes every single quote, inner ones included; a null argument throws because
            // Replace is called on it.
            return parameter.Replace("'", string.Empty);
        }

        //Convertir su contenido
        internal static string FindContentNumeric(string content)
        {
            // Null, empty text and text without quotes, '%' or numeric format characters are
            // returned as given. Otherwise one leading and one trailing quote are stripped, inner
            // single quotes become double quotes (character 34), and the whole is wrapped in
            // single quotes, so '-' in quotes comes back unchanged.
            if (!string.IsNullOrEmpty(content) && (content.IndexOfAny(new[] { '\'', '%' }) > -1 || content.IndexOfAny(VALID_CHAR_NUMBERS.ToCharArray()) > -1))
            {
                if (content.StartsWith("'"))
                    content = content.Remove(0, 1);
                if (content.EndsWith("'"))
                    content = content.Remove(content.Length - 1, 1);
                content = content.Replace("'", Microsoft.VisualBasic.Strings.Chr(34).ToString());
                // Complementar símbolos
                content = "'" + content + "'";
            }
            return content;
        }

        //Convertir su contenido
        internal static string FindContentDate(string content)
        {
            // Same conversion, triggered by quotes and date letters but not by '%', so a separator
            // 'h' comes back quoted while ' ' or '/' are returned as they are.
            if (!string.IsNullOrEmpty(content) && (content.IndexOf("'") > -1 || content.IndexOfAny(VALID_CHAR_DATE.ToCharArray()) > -1))
            {
                if (content.StartsWith("'"))
                    content = content.Remove(0, 1);
                if (content.EndsWith("'"))
                    content = content.Remove(content.Length - 1, 1);
                content = content.Replace("'", Microsoft.VisualBasic.Strings.Chr(34).ToString());
                // Complementar símbolo
                content = "'" + content + "'";
            }
            return content;
        }
        #endregion
    }
}
