/*
 * Static helpers that turn values and settings into display strings and back. They cover
 * predefined-name checks by prefix, culture date and time patterns widened to two-digit day and
 * month, four-digit year and 24-hour time, and number and text padding. They also cover document
 * numbers built from brace masks, expansion of accounting accounts, fiscal exercise names and
 * indented XML. Most methods first pass the input through the ValueTo* helpers of Convert, then
 * format the result. The class holds no mutable state, only constants, so calls can come in any
 * order.
 */
using System;
using Welvitia.Core.Exceptions;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using Ali = Welvitia.Core.Properties.Resources;

namespace Welvitia.Core
{
    /// <summary>
    /// Every member is static, and the only data it holds are the constants below, so nothing is
    /// shared between calls.
    /// </summary>
    public class Formats
    {
        #region Variables publicas

        public const string WELVITIA_PROTOCOL = "welvitia:";

        /// <summary>
        /// IsPredefinedName treats any name starting with this prefix as user-defined rather than
        /// predefined.
        /// </summary>
        public const string PREFIX_NOT_PREDEFINED = "_";

        public const string ACCOUNT_REFERENCE_BANK = "B";

        /// <summary>
        /// AccountingAccountPropertySuffix treats an account ending in this letter as a prefix to
        /// be completed with the property's own account.
        /// </summary>
        public const string ACCOUNT_REFERENCE_PROPERTY = "T";

        public const int ACCOUNT_MIN_DIGITS = 6;

        public const int ACCOUNT_MAX_DIGITS = 12;

        #endregion

        #region Predefinidos

        /// <summary>
        /// Null or empty gives false, and a leading underscore gives false; any other name,
        /// whatever its content, counts as predefined.
        /// </summary>
        public static bool IsPredefinedName(string name)
        {
            if (string.IsNullOrEmpty(name))
                return false;
            else if (name.StartsWith(PREFIX_NOT_PREDEFINED))
                return false;
            else
                return true;
        }
        /// <summary>
        /// Example: "ARTICULOS" has no underscore in "ARTI", so it is predefined, while "ABC_X" has
        /// one in "ABC_" and is not. The CFG_ and TPV_ prefixes (case-insensitive) are tested first
        /// because their underscore sits inside the first four characters and would otherwise make
        /// them fail the last test.
        /// </summary>
        public static bool IsPredefinedTableName(string name)
        {
            if (string.IsNullOrEmpty(name))
                return false;
            else if (name.StartsWith("CFG_", StringComparison.OrdinalIgnoreCase))
                return true;
            else if (name.StartsWith("TPV_", StringComparison.OrdinalIgnoreCase))
                return true;
            else if (!Strings.Substring(name, 0, 4).Contains("_"))
                return true;
            else
                return false;
        }
        /// <summary>
        /// Same underscore-in-the-first-four-characters rule as for tables, but without the
        /// CFG_/TPV_ exceptions, so "CFG_X" is not a predefined field.
        /// </summary>
        public static bool IsPredefinedFieldName(string name)
        {
            if (string.IsNullOrEmpty(name))
                return false;
            else if (!Strings.Substring(name, 0, 4).Contains("_"))
                return true;
            else
                return false;
        }

        #endregion

        #region Fechas y horas

        /// <summary>
        /// Adds the " zzz" UTC-offset specifier after the full date and 24-hour time pattern of the
        /// current culture.
        /// </summary>
        public static string DateTimeOffsetPattern()
        {
            return string.Format("{0} zzz", DateTimePattern());
        }
        public static string DateTimeOffsetPattern(CultureInfo culture)
        {
            return string.Format("{0} zzz", DateTimePattern(culture));
        }

        public static string DateTimePattern()
        {
            return string.Format("{0} {1}", DatePattern(), TimePattern());
        }
        public static string DateTimePattern(CultureInfo culture)
        {
            return string.Format("{0} {1}", DatePattern(culture), TimePattern());
        }
        public static string DateTimeShortPattern()
        {
            return string.Format("{0} {1}", DatePattern(), TimeShortPattern());
        }

        public static string DateTimeShortPattern(CultureInfo culture)
        {
            return string.Format("{0} {1}", DatePattern(culture), TimeShortPattern());
        }

        /// <summary>
        /// The culture pattern is widened rather than used raw. For example, "M/d/yyyy" has no "dd"
        /// and becomes "M/dd/yyyy", then has no "MM" and becomes "MM/dd/yyyy", and "yyyy" is
        /// already present.
        /// </summary>
        public static string DatePattern()
        {
            string pattern = DateTimeFormatInfo.CurrentInfo.ShortDatePattern;
            return ConvertDatePattern(pattern);
        }

        public static string DatePattern(CultureInfo culture)
        {
            string pattern = culture.DateTimeFormat.ShortDatePattern;
            return ConvertDatePattern(pattern);
        }
        /// <summary>
        /// Fixed 24-hour time with seconds, whatever the culture; the short form below drops the
        /// seconds.
        /// </summary>
        public static string TimePattern()
        {
            return "HH:mm:ss";
        }

        public static string TimeShortPattern()
        {
            return "HH:mm";
        }
        /// <summary>
        /// "G" and "g" are the general long and short TimeSpan format strings.
        /// </summary>
        public static string TimeSpanPattern()
        {
            return "G";
        }

        public static string TimeSpanShortPattern()
        {
            return "g";
        }

        public static string CheckDateTimeStandardPattern(string format)
        {
            return CheckDateTimeStandardPattern(format, CultureInfo.CurrentCulture);
        }
        /// <summary>
        /// Maps the single-letter standard specifiers onto the widened custom patterns of this
        /// class, so "d", "g" and "G" take their date part from the given culture and "t"/"T"
        /// always give 24-hour time. Every other string, including null, comes back unchanged.
        /// </summary>
        public static string CheckDateTimeStandardPattern(string format, CultureInfo culture)
        {
            switch (format)
            {
                case "d":
                    return DatePattern(culture);
                case "g":
                    return DateTimeShortPattern(culture);
                case "G":
                    return DateTimePattern(culture);
                case "t":
                    return TimeShortPattern();
                case "T":
                    return TimePattern();
                default:
                    return format;
            }
        }

        public static string CheckDateTimePattern(string format)
        {
            return CheckDateTimePattern(format, CultureInfo.CurrentCulture);
        }
        /// <summary>
        /// The order matters. Standard letters are expanded first, so "d" becomes a full date
        /// pattern instead of being widened to "dd". For example, "d/M/yy h:m" turns into
        /// "dd/MM/yyyy h:m". The literal "dd/MM/yyyy" is then replaced by the culture's own date
        /// pattern, and the time step finally gives "HH:mm".
        /// </summary>
        public static string CheckDateTimePattern(string format, CultureInfo culture)
        {
            format = Convert.ValueToString(format);
            format = CheckDateTimeStandardPattern(format, culture);
            format = ConvertDatePattern(format);
            if (format.Contains("dd/MM/yyyy"))
            {
                format = format.Replace("dd/MM/yyyy", DatePattern(culture));
            }
            format = ConvertTimePattern(format);

            return format;
        }
        /// <summary>
        /// Each part is widened only when its wide form is absent anywhere in the string, because
        /// Replace changes every occurrence. A lone "y" is left as it is, and only "yy" is turned
        /// into "yyyy".
        /// </summary>
        private static string ConvertDatePattern(string format)
        {
            if (!format.Contains("dd"))
            {
                format = format.Replace("d", "dd");
            }
            if (!format.Contains("MM"))
            {
                format = format.Replace("M", "MM");
            }
            if (!format.Contains("yyyy"))
            {
                format = format.Replace("yy", "yyyy");
            }

            return format;
        }
        private static string ConvertTimePattern(string format)
        {
            // Every "h" becomes "H", which forces 24-hour time; after that, single H, m and s are
            // doubled in the same way as the date parts.
            format = format.Replace("h", "H");
            if (!format.Contains("HH"))
            {
                format = format.Replace("H", "HH");
            }
            if (!format.Contains("mm"))
            {
                format = format.Replace("m", "mm");
            }
            if (!format.Contains("ss"))
            {
                format = format.Replace("s", "ss");
            }

            return format;
        }

        /// <summary>
        /// Uses the widened current-culture date pattern, while the CultureInfo overload below uses
        /// the culture's raw short date pattern.
        /// </summary>
        public static string Date(object value)
        {
            return Convert.ValueToDateTime(value).ToString(DatePattern());
        }
        public static string Date(object value, string format)
        {
            return Convert.ValueToDateTime(value).ToString(format);
        }
        public static string Date(object value, CultureInfo customCulture)
        {
            return Convert.ValueToDateTime(value).ToString(customCulture.DateTimeFormat.ShortDatePattern);
        }
        /// <summary>
        /// Reads a compact yyMMdd string. Characters 0-1 are the years after 2000, 2-3 the month
        /// and 4-5 the day, and anything past the sixth character is ignored. A string shorter than
        /// six characters makes Substring throw ArgumentOutOfRangeException.
        /// </summary>
        public static DateTime DateExtraShort(string value)
        {
            return new DateTime(2000 + Convert.ValueToInt16(value.Substring(0, 2)), Convert.ValueToInt16(value.Substring(2, 2)), Convert.ValueToInt16(value.Substring(4, 2)));
        }

        /// <summary>
        /// Joins the culture's short date and long time patterns with one space, so the time part
        /// follows the culture rather than the fixed HH:mm:ss.
        /// </summary>
        public static string DateTime(object value, CultureInfo customCulture)
        {
            return Date(value, customCulture) + " " + Time(value, customCulture);
        }
        public static string DateTime(object value, TimeSpan timeZone, CultureInfo customCulture)
        {
            // The value is converted with the timeZone overload of ValueToDateTime before both
            // parts are formatted, so the date and the time come from the same converted instant.
            value = Convert.ValueToDateTime(value, timeZone);
            return Date(value, customCulture) + " " + Time(value, customCulture);
        }

        public static string Time(object value)
        {
            return Convert.ValueToDateTime(value).ToString(TimePattern());
        }
        public static string Time(object value, string format)
        {
            return Convert.ValueToDateTime(value).ToString(format);
        }
        /// <summary>
        /// Uses the culture's LongTimePattern, unlike Time(object), which always uses HH:mm:ss.
        /// </summary>
        public static string Time(object value, CultureInfo customCulture)
        {
            return Convert.ValueToDateTime(value).ToString(customCulture.DateTimeFormat.LongTimePattern);
        }
        public static string TimeShort(object value)
        {
            return Convert.ValueToDateTime(value).ToString(TimeShortPattern());
        }
        public static string TimeSpan(object value)
        {
            return Convert.ValueToTimeSpan(value).ToString(TimeSpanPattern());
        }
        public static string TimeSpan(object value, string format)
        {
            return Convert.ValueToTimeSpan(value).ToString(format);
        }
        public static string TimeSpanShort(object value)
        {
            return Convert.ValueToTimeSpan(value).ToString(TimeSpanShortPattern());
        }

        #endregion

        #region Numerico

        /// <summary>
        /// Turns "N" or "D" standard numeric specifiers, in either case, into custom patterns. For
        /// example, "N3" becomes "#,##0.000". "D6" becomes "000000", and "D2" becomes "00", which
        /// is padded with '#' to "##00". A digit count of zero or less is forced to one, so "D0"
        /// gives "###0". A letter followed by non-digits, such as "Dx", is left unchanged.
        /// </summary>
        public static string CheckNumberStandardPattern(string format)
        {
            if (format.StartsWith("N", StringComparison.OrdinalIgnoreCase))
            {
                string decimals = format.Substring(1);
                if (string.IsNullOrWhiteSpace(decimals) || Convert.StringIsDigitsOnly(decimals))
                {
                    format = Formats.NumberPattern(Convert.ValueToInt32(decimals));
                }
            }
            // An "N" format already converted above starts with '#', so this second check cannot
            // catch it again.
            if (format.StartsWith("D", StringComparison.OrdinalIgnoreCase))
            {
                string digits = format.Substring(1);
                if (string.IsNullOrWhiteSpace(digits) || Convert.StringIsDigitsOnly(digits))
                {
                    if (Convert.ValueToInt32(digits) <= 0) digits = "1";
                    format = string.Empty.PadLeft(Convert.ValueToInt32(digits), '0');
                    format = format.PadLeft(4, '#');
                }
            }

            return format;
        }

        /// <summary>
        /// Gives "D" for no minimum digits, or for example "D5".
        /// </summary>
        public static string NumberIntegerStandardPattern(int digits = 0)
        {
            return digits > 0 ? string.Format("D{0}", digits) : "D";
        }

        public static string NumberDecimalStandardPattern(int decimals = 2)
        {
            return string.Format("N{0}", decimals);
        }

        /// <summary>
        /// Examples: NumberPattern() gives "#,##0.00", and thousandsSeparator false gives
        /// "###0.00". withoutDecimalZeros gives "#,##0.##", which hides trailing decimal zeros.
        /// withoutZero adds the sections ";-#,##0.00; ", so a value of zero prints as a single
        /// space. A decimals value of zero or less leaves out the decimal part.
        /// </summary>
        public static string NumberPattern(int decimals = 2, bool thousandsSeparator = true, bool withoutZero = false, bool withoutDecimalZeros = false)
        {
            string pattern = null;
            if (thousandsSeparator)
            {
                pattern = "#,##0";
            }
            else
            {
                pattern = "###0";
            }
            if (decimals > 0) pattern = pattern + "." + new string(System.Convert.ToChar(withoutDecimalZeros ? "#" : "0"), decimals);
            if (withoutZero)
            {
                pattern += ";-" + pattern + "; ";
            }

            return pattern;
        }
        /// <summary>
        /// Formats with the current culture, so both separators depend on that culture.
        /// </summary>
        public static string Number(object value, string format)
        {
            return Convert.ValueToDecimal(value).ToString(format);
        }
        /// <summary>
        /// The sign is kept apart and the absolute value is formatted, so zero padding can go
        /// between the sign and the digits. Example in a culture that uses '.': for -12.5 with
        /// maxLength 8 and format "###0.00", the digits are "12.50". zerosToLeft gives "-0012.50",
        /// zerosToLeft false gives "  -12.50", and useTotalLength false gives "-12.50".
        /// </summary>
        public static string Number(object value, int maxLength = 0, string format = "", char? decimalSymbol = '.', bool useTotalLength = true, bool zerosToLeft = true, bool initialSign = false)
        {
            string sign = string.Empty;
            if (Convert.ValueToDecimal(value) < 0)
                sign = "-";
            else if (initialSign)
                sign = "+";

            if (string.IsNullOrEmpty(format))
            {
                // With no format, the pattern is chosen by the value's data category. Any other
                // category keeps the empty format, which formats in the general form.
                switch (Convert.ToCategoryData(value?.GetType()))
                {
                    case CategoryData.Integer:
                        format = "###0";
                        break;
                    case CategoryData.Decimal:
                        format = "###0.00";
                        break;
                }
            }

            string result = Math.Abs(Convert.ValueToDecimal(value)).ToString(format);
            // A null symbol removes the separator entirely, so 12.5 with "###0.00" becomes "1250",
            // which fits fixed-width numeric fields.
            if (decimalSymbol == null)
            {
                result = result.Replace(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, "");
            }
            else if (!decimalSymbol.Equals(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator))
            {
                result = result.Replace(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, decimalSymbol.ToString());
            }

            if (maxLength <= 0)
            {
                result = sign + result;
            }
            else
            {
                // The length check counts the sign, so a value that does not fit raises
                // FormatException instead of being cut.
                if (sign.Length + result.Length > maxLength)
                {
                    throw new FormatException(string.Format(Ali.Exception_FormatNumberExceedsMaximunLength, sign + result, maxLength));
                }

                if (!useTotalLength)
                {
                    result = sign + result;
                }
                else if (zerosToLeft)
                {
                    result = sign + result.PadLeft(maxLength - sign.Length, '0');
                }
                else
                {
                    result = (sign + result).PadLeft(maxLength, ' ');
                }
            }

            return result;
        }
        /// <summary>
        /// The decimal count comes from Convert.DecimalPlacesNumber, called with maxDecimals, and
        /// the pattern fills those places with zeros. This shows as many decimals as that helper
        /// returns and no more.
        /// </summary>
        public static string NumberDecimal(object value, int maxDecimals = 10, bool thousandsSeparator = true)
        {
            int decimals = Convert.DecimalPlacesNumber(value, maxDecimals);
            string format = NumberPattern(decimals, thousandsSeparator);

            return Number(value, format);
        }

        #endregion

        #region Texto

        /// <summary>
        /// Turns a value into text, with optional line-break removal, cutting and padding. Example
        /// with maxLength 4: "ABCDEF" becomes "ABCD" when cutRight is set and "CDEF" otherwise.
        /// "AB" is padded only when useTotalLength is set, giving "AB  " or, with padRight false, "
        /// AB". A maxLength of zero or less leaves the length alone.
        /// </summary>
        public static string String(object value, int maxLength = 0, bool useTotalLength = false, bool cutRight = true, bool padRight = true, char paddingChar = ' ', bool removeLineBreaks = false)
        {
            string result = Convert.ValueToString(value);
            if (removeLineBreaks)
            {
                // Environment.NewLine is replaced first so that a CRLF pair becomes one space; the
                // single CR and LF passes then catch any stray breaks.
                result = result.Replace(Environment.NewLine, " ");
                result = result.Replace("\r", " ");
                result = result.Replace("\n", " ");
            }
            if (maxLength > 0)
            {
                if (result.Length > maxLength) if (cutRight) result = result.Substring(0, maxLength); else result = result.Substring(result.Length - maxLength, maxLength);
                if (useTotalLength) if (padRight) result = result.PadRight(maxLength, paddingChar); else result = result.PadLeft(maxLength, paddingChar);
            }

            return result;
        }

        #endregion

        #region Documentos

        public static string NoteDocument(object serial, object number, object version, string mask)
        {
            return NoteDocument(serial, number, version, mask, null);
        }
        /// <summary>
        /// Builds the masked number and, only when version converts to a number above zero, appends
        /// " (" plus the version abbreviation resource, the version and ")".
        /// </summary>
        public static string NoteDocument(object serial, object number, object version, string mask, CultureInfo culture)
        {
            string result = DocumentWithMask(serial, number, mask, culture);
            if (Convert.ValueToInt64(version) > 0)
            {
                result = $"{result} ({Ali.Formats_VersionNumber_Abbreviation}{Convert.ValueToString(version)})";
            }
            return result;
        }

        [Obsolete]
        public static string InvoiceDocument(object serial, object number, bool isCredit, string suffixCredit, string mask)
        {
            return InvoiceDocument(serial, number, mask, null);
        }

        [Obsolete]
        public static string InvoiceDocument(object serial, object number, bool isCredit, string suffixCredit, string mask, CultureInfo culture)
        {
            return InvoiceDocument(serial, number, mask, culture);
        }
        public static string InvoiceDocument(object serial, object number, string mask)
        {
            return InvoiceDocument(serial, number, mask, null);
        }
        /// <summary>
        /// A serial that is empty or only whitespace skips the mask entirely and gives the bare
        /// number.
        /// </summary>
        public static string InvoiceDocument(object serial, object number, string mask, CultureInfo culture)
        {
            if (Convert.StringIsEmpty(serial, whiteSpaceIsEmpty: true))
            {
                return Convert.ValueToString(number);
            }
            return DocumentWithMask(serial, number, mask, culture);
        }
        /// <summary>
        /// With no mask, the result is "serial-number". Otherwise each {...} token is replaced
        /// through DocumentMatchEvaluator, and any text outside the braces is kept as written. A
        /// result that is empty or whitespace, such as mask "{SERIE}" with an empty serial, raises
        /// HandledException.
        /// </summary>
        private static string DocumentWithMask(object serial, object number, string mask, CultureInfo culture)
        {
            string result = null;
            if (string.IsNullOrWhiteSpace(mask))
            {
                result = DocumentWithoutMask(serial, number);
            }
            else
            {
                result = Regex.Replace(
                    mask,
                    "{[^}]*}",
                    match => DocumentMatchEvaluator(match, serial, number, culture),
                    RegexOptions.Multiline);
            }
            if (string.IsNullOrWhiteSpace(result))
            {
                throw new HandledException(Ali.Exception_DocumentMaskNotValid);
            }

            return result;
        }
        /// <summary>
        /// Resolves one {CODE,format} token. The code is matched without regard to case, so
        /// "{numero}" works. Unknown codes throw HandledException with the code in brackets.
        /// </summary>
        private static string DocumentMatchEvaluator(Match match, object serial, object number, CultureInfo culture)
        {
            string code = string.Empty;
            string format = string.Empty;
            string result = string.Empty;

            string parameter = match.Value;
            // Drops the surrounding braces before the inner text is split.
            parameter = parameter.Substring(1, parameter.Length - 2);

            // The text is split on commas through Strings.SplitText, which is given a single quote
            // as its third argument.
            string[] subparameters = Strings.SplitText(parameter, ",", "'", true);
            if (subparameters.Length > 0) code = subparameters[0].Trim();
            if (subparameters.Length > 1) format = subparameters[1].Trim();
            // Pieces after the first are joined again with commas, so a format that contains
            // commas survives. For example, "{NUMERO,#,##0}" gives code "NUMERO" and format
            // "#,##0".
            if (subparameters.Length > 2)
            {
                for (int i = 2; i <= subparameters.Length - 1; i++) format += string.Format(",{0}", subparameters[i].Trim());
            }

            switch (code?.ToUpper())
            {
                case "SERIE":
                    result = Convert.ValueToString(serial);
                    break;
                // With a format, the number goes through ValueToInt64 and is formatted, with the
                // culture when one is given. For example, "{SERIE}/{NUMERO,00000}" with serial "A"
                // and number 42 gives "A/00042". Without a format, the number's plain text is
                // used.
                case "NUMERO":
                    if (string.IsNullOrEmpty(format))
                    {
                        result = Convert.ValueToString(number);
                    }
                    else if (culture != null)
                    {
                        result = Convert.ValueToInt64(number).ToString(format, culture);
                    }
                    else
                    {
                        result = Convert.ValueToInt64(number).ToString(format);
                    }
                    break;
                default:
                    throw new HandledException($"{Ali.Exception_DocumentMaskNotValid} {Formats.CodeInMessage(code)}");
            }

            return result;
        }
        /// <summary>
        /// Always puts the hyphen in, even when the serial or number is empty.
        /// </summary>
        private static string DocumentWithoutMask(object serial, object number)
        {
            return Convert.ValueToString(serial) + "-" + Convert.ValueToString(number);
        }

        #endregion

        #region Serie/Numero

        /// <summary>
        /// Same "serial-number" text as the unmasked document, plus a version suffix when version
        /// is above zero. Null or zero adds nothing.
        /// </summary>
        public static string SerialAndNumber(object serial, object number, object version = null)
        {
            string result = DocumentWithoutMask(serial, number);
            if (Convert.ValueToInt64(version) > 0)
            {
                result = $"{result} ({Ali.Formats_VersionNumber_Abbreviation}{Convert.ValueToString(version)})";
            }

            return result;
        }
        /// <summary>
        /// Like SerialAndNumber, but the suffix uses the delivery abbreviation and appears only
        /// when delivery is above zero.
        /// </summary>
        public static string SerialAndNumberCertification(object serial, object number, object delivery = null)
        {
            string result = DocumentWithoutMask(serial, number);
            if (Convert.ValueToInt64(delivery) > 0)
            {
                result = $"{result} ({Ali.Formats_DeliveryNumber_Abbreviation}{Convert.ValueToString(delivery)})";
            }

            return result;
        }
        /// <summary>
        /// Like SerialAndNumber, but with the manufacturing-number abbreviation.
        /// </summary>
        public static string SerialAndNumberOfManufacturing(object serial, object number, object manufacturingNumber = null)
        {
            string result = DocumentWithoutMask(serial, number);
            if (Convert.ValueToInt64(manufacturingNumber) > 0)
            {
                return $"{result} ({Ali.Formats_ManufacturingNumber_Abbreviation}{Convert.ValueToString(manufacturingNumber)})";
            }
            return result;
        }

        #endregion

        #region Codigo/Nombre

        /// <summary>
        /// Gives "[C01] Name", or "Name [C01]" when reversed. Only the name is trimmed; the code is
        /// kept exactly as converted.
        /// </summary>
        public static string CodeAndName(object code, object name, bool isReversed = false)
        {
            string result = "[{0}] {1}";
            if (isReversed) result = "{1} [{0}]";

            return string.Format(result, Convert.ValueToString(code), Convert.ValueToString(name).Trim());
        }
        /// <summary>
        /// Brackets the code, for use inside exception and user messages.
        /// </summary>
        public static string CodeInMessage(object code)
        {
            return $"[{Convert.ValueToString(code)}]";
        }
        /// <summary>
        /// Single quotes around the name, untrimmed.
        /// </summary>
        public static string NameInMessage(object name)
        {
            return $"'{Convert.ValueToString(name)}'";
        }
        public static string CodeAndNameInMessage(object code, object name)
        {
            return string.Format("[{0}] {1}", Convert.ValueToString(code), Convert.ValueToString(name).Trim());
        }

        #endregion

        #region Finanzas

        /// <summary>
        /// Expands an account typed by the user in one of three ways. Digits only: padding with
        /// zeros up to the configured length happens only when addTrailingZeros is set, so "4300"
        /// with 8 digits becomes "43000000". Exactly one dot that passes
        /// CheckDotInAccountingAccount: the dot is filled with zeros, so "43.1" with 8 digits
        /// becomes "43000001". Anything else is returned untouched.
        /// </summary>
        public static string AccountingAccount(string account, int digits, bool addTrailingZeros)
        {
            if (Convert.StringIsDigitsOnly(account))
            {
                //Cuenta con solo digitos

                if (account.Length < digits && addTrailingZeros)
                {
                    return AddTrailingZeros(account, digits);
                }
                else
                    return account;
            }
            else if (!CheckDotInAccountingAccount(account, digits))
                //No es posible que contenga un punto(punto debe ser menor que el numero de digitos)
                //o no contiene un solo punto para los digitos indicados
                return account;
            else
                return ReplaceDotByZeros(account, digits);

        }

        /// <summary>
        /// Throws HandledException unless the account is digits only and exactly the configured
        /// length.
        /// </summary>
        public static void CheckAccountDigits(string account, int digits)
        {
            if (!Convert.StringIsDigitsOnly(account) || account.Length != digits)
                throw new HandledException(string.Format(Ali.Finance_InvalidAccountingAccountLength, CodeInMessage(account), digits));
        }

        /// <summary>
        /// Chequea si la cuenta contiene SOLO Y UNICAMENTE digitos o en caso contrario un punto, en cuyo caso el punto no debe ser el primer caracter de la cuenta(posición 0) y 
        /// se asume que en este caso solo se trata de un punto para la cuenta,nunca para la representación de un decimal.
        /// El punto siempre tendrá una posición inferior a los digitos que se han configurado para cuentas.
        /// </summary>
        public static bool CheckDotInAccountingAccount(string account, int digits)
        {
            //El punto no puede estar en un lugar donde haya mas caracteres de los permitidos para cuentas.
            if (account.Length > digits)
                return false;

            char dotChar = '.';

            // Char.TryParse only succeeds for a one-character string, so the account is rejected
            // if it has more than one non-digit, such as two dots or a dot and a letter. "43.1"
            // yields "." and passes, while "4.3.1" yields ".." and fails. An account that is all
            // digits has no non-digits and skips this check.
            string notDigits = string.Concat(account.Where(c => !Char.IsDigit(c)));
            // Si existe caracteres que no son digitos, todos estos no digitos deben ser simbolos igual al del punto, de lo contrario la cuenta no es valida
            if (!string.IsNullOrEmpty(notDigits))
            {
                char notDigitsChar;
                if (!Char.TryParse(notDigits, out notDigitsChar))
                    return false;

                if (!notDigitsChar.Equals(dotChar))
                    return false;
            }

            //No puede ser parte de una posible representación de un decimal(considerando que el punto de separador de decimales jamás puede estar en la
            //posición 0)
            if (account.IndexOf(dotChar) == 0)
                return false;
            //La posición del punto debe ser inferior al numero de digitos configurado, de lo contrario el caracter es parte de la representación de
            // un decimal.
            else if (account.IndexOf(dotChar) >= digits)
                return false;
            else
                return true;
        }

        /// <summary>
        /// Pads on the right with '0' until the text is maxDigits long. It is only called when the
        /// account is shorter than that length.
        /// </summary>
        private static string AddTrailingZeros(string initialString, int maxDigits)
        {
            int numberOfZeros = maxDigits - initialString.Length;

            string result = initialString.PadRight(initialString.Length + numberOfZeros, '0');

            return result;
        }

        /// <summary>
        /// The count is of the characters that are not dots, not of zeros. For example, "43.1" has
        /// 3, so with 8 digits the dot becomes five zeros. When the non-dot characters already
        /// reach maxDigits, the text comes back with its dot still in place.
        /// </summary>
        private static string ReplaceDotByZeros(string initialString, int maxDigits)
        {
            int numberOfZeros = initialString.Replace(".", string.Empty).Count();

            if (numberOfZeros >= maxDigits)
            {
                return initialString;
            }
            else
            {
                int numberOfZerosToReplace = maxDigits - numberOfZeros;

                return initialString.Replace(".", string.Concat(Enumerable.Repeat<string>("0", numberOfZerosToReplace)));
            }
        }

        /// <summary>
        /// Builds the final account from an optional numeric prefix. The result is padded with '0'
        /// to the digit count and then, if paddingDigits is larger, padded further with
        /// paddingChar. An empty result stays empty.
        /// </summary>
        public static string AccountingAccount(int digits, object account, object prefix = null, int paddingDigits = 0, char paddingChar = '0')
        {
            string buffer = string.Empty;
            string result = string.Empty;
            int pos = 0;

            buffer = Convert.ValueToString(prefix).Trim();
            // A prefix that is not digits only is dropped rather than rejected.
            if (!Convert.StringIsDigitsOnly(buffer)) buffer = string.Empty;
            result = Convert.ValueToString(account).Trim();
            result = AccountingAccount(result, digits, false);

            // With a prefix, the account is right-aligned with leading zeros to exactly `digits`
            // characters. An account longer than `digits` makes Number throw FormatException.
            if (!string.IsNullOrEmpty(buffer)) result = Number(result, digits, "", '.'); // force right aligning

            if (!string.IsNullOrEmpty(result))
            {
                if (buffer.Length > 0)
                {
                    // A prefix at least as long as the account length is cut to that length, and
                    // the account itself is discarded.
                    if (buffer.Length >= digits)
                    {
                        buffer = buffer.Substring(0, digits);
                        result = string.Empty;
                    }
                    else
                    {
                        // The account now has exactly `digits` characters, so this drops as many
                        // leading characters as the prefix is long. Example with 8 digits, prefix
                        // "430" and account "25": "00000025" loses "000" and gives "43000025".
                        pos = buffer.Length + result.Length - digits;
                        if (pos > 0) result = result.Remove(0, pos);
                    }
                }
                else if (result.Length > digits)
                {
                    result = result.Substring(0, digits);
                }
            }
            result = buffer + result;

            if (!string.IsNullOrEmpty(result))
            {
                result = result.PadRight(digits, '0');
                if (paddingDigits > digits)
                {
                    result = result.PadRight(paddingDigits, paddingChar);
                }
            }

            return result;
        }
        /// <summary>
        /// Turns an account setting into a final account. For example, "430T" with property account
        /// "25" and 8 digits becomes "43000025". Without the trailing letter, the account is
        /// formatted on its own. A null or blank account comes back as null or empty without
        /// formatting.
        /// </summary>
        public static string AccountingAccountPropertySuffix(int digits, PropertyDocumentType propertyType, string account, string accountProperty)
        {
            account = account?.Trim();
            if (!string.IsNullOrEmpty(account))
            {
                if (!account.EndsWith(Formats.ACCOUNT_REFERENCE_PROPERTY))
                    account = Formats.AccountingAccount(digits, account);
                else
                {
                    // The reference letter is stripped, and the remainder becomes the prefix for
                    // the property's own account.
                    account = account.Remove(account.Length - 1, 1);

                    if (!string.IsNullOrEmpty(accountProperty))
                        account = Formats.AccountingAccount(digits, accountProperty, account);
                    else
                    {
                        // With no property account to complete the prefix, HandledException is
                        // raised, naming customer or supplier from propertyType.
                        string entity = propertyType == PropertyDocumentType.Customer ? Ali.Customer.ToLower() : Ali.Supplier.ToLower();
                        throw new HandledException(string.Format(Ali.Finance_NotFoundAccountData, entity));
                    }


                }

            }
            return account;
        }


        /// <summary>
        /// Assumes a twelve-month exercise that ends on the day before the same date a year later.
        /// </summary>
        public static string StandardExerciseName(DateTime initExercise)
        {
            return StandardExerciseName(initExercise, initExercise.AddYears(1).AddDays(-1));
        }
        /// <summary>
        /// An exercise that starts in January and ends in the same year gives just "yyyy". Any
        /// other gives "MM/yyyy - MM/yyyy", so one starting in month 7 of year Y shows "07/Y -
        /// 06/Y+1".
        /// </summary>
        public static string StandardExerciseName(DateTime initExercise, DateTime endExercise)
        {
            string result = string.Empty;
            if (initExercise.Year == endExercise.Year && initExercise.Month == 1)
                result = initExercise.ToString("yyyy");
            else
                result = string.Format("{0:MM}/{1:yyyy} - {2:MM}/{3:yyyy}", initExercise, initExercise, endExercise, endExercise);

            return result;
        }

        #endregion

        #region XML

        /// <summary>
        /// Reformats XML text with two-space indentation and one attribute per line. Setting
        /// XmlResolver to null stops external resources from being resolved while loading. Any
        /// failure, such as text that is not valid XML, returns the input as it was.
        /// </summary>
        public static string XML(string text)
        {
            try
            {
                string result = string.Empty;

                XmlDocument doc = new XmlDocument { XmlResolver = null };
                doc.LoadXml(text);

                XmlWriterSettings settings = new XmlWriterSettings
                {
                    Indent = true,
                    IndentChars = "  ",
                    NewLineOnAttributes = true
                };

                using (System.IO.StringWriter sw = new System.IO.StringWriter())
                {
                    using (XmlWriter writer = XmlWriter.Create(sw, settings))
                    {
                        // The writer is disposed before the StringWriter is read, so its buffered
                        // output is flushed into the string first.
                        doc.Save(writer);
                    }
                    result = sw.ToString();
                }

                return result;
            }
            catch
            {
                return text;
            }
        }

        #endregion
    }
}
