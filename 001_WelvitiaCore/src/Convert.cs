/*
 * Converts loosely typed values, such as boxed primitives, strings and DBNull read from data
 * sources, into specific CLR types, and maps type names to a CategoryData value or a Type. Many
 * conversions come in threes: a ValueToXNullable method does the work and returns null when the
 * input cannot be read, a ValueToX(value, nullValue) overload substitutes the given default, and a
 * one-argument ValueToX supplies zero, false, an empty string or DateTime.MinValue. ValueToType
 * picks one of these by the lowercase type name from TypeToString. The numeric converters gate
 * their work on ValueIsNumeric, and the date converters gate theirs on the Visual Basic IsDate
 * test. Further helpers handle WPF and System.Drawing colors, HSL components, enum values and
 * attribute-driven property values, and wrap a HandledException into a WCF
 * FaultException<HandledFault> and back.
 */
using Welvitia.Core.Exceptions;
using System;
using System.Data;
using System.Linq;
using System.Reflection;
using System.ServiceModel;
using System.Windows.Media;
using System.ComponentModel.DataAnnotations;
using System.Globalization;

namespace Welvitia.Core
{
    /// <summary>
    /// Inside the Welvitia.Core namespace the name Convert binds to this class, which is why calls
    /// to the framework converter are written as System.Convert.
    /// </summary>
    public class Convert
    {
        /// <summary>
        /// Nullable&lt;T&gt; is unwrapped first and an enum is then replaced by its underlying
        /// integral type, so both int? and an int-backed enum end up as System.Int32. Example: a
        /// nullable enum backed by int resolves to System.Int32, whose name the string overload
        /// maps to CategoryData.Integer.
        /// </summary>
        public static CategoryData ToCategoryData(Type type)
        {
            if (type != null)
            {
                var underlyingType = Nullable.GetUnderlyingType(type);
                if (underlyingType != null) type = underlyingType;
                if (type.IsEnum) type = Enum.GetUnderlyingType(type);
            }

            // A null type is forwarded as a null string, which TypeToString passes through
            // ValueToString and so turns into an empty string.
            return ToCategoryData(type != null ? type.ToString() : null);
        }

        public static CategoryData ToCategoryData(string type)
        {
            // Both CLR names such as int32 and language-style aliases such as integer, short, long
            // and date are recognised. The labels are lowercase, so the name is lowered after
            // TypeToString has processed it against the "system." prefix.
            type = TypeToString(type).ToLower();

            switch (type)
            {
                case "string":
                    return CategoryData.String;
                // Floating-point types are grouped with decimal, so callers that switch on the
                // category treat double and float values as decimals.
                case "decimal":
                case "double":
                case "single":
                    return CategoryData.Decimal;
                // Only byte and the signed 16-, 32- and 64-bit integers are listed. Sbyte, the
                // unsigned types and guid fall to Undefined here, although ToType does recognise
                // guid.
                case "byte":
                case "int16":
                case "int32":
                case "int64":
                case "short":
                case "integer":
                case "long":
                    return CategoryData.Integer;
                case "datetime":
                case "date":
                    return CategoryData.DateTime;
                case "boolean":
                    return CategoryData.Boolean;
                case "timespan":
                    return CategoryData.TimeSpan;
                case "datetimeoffset":
                    return CategoryData.DateTimeOffset;
                default:
                    return CategoryData.Undefined;
            }
        }

        /// <summary>
        /// Enums are reduced to their underlying type before naming, but Nullable&lt;T&gt; is not
        /// unwrapped here: typeof(int?) has the name System.Nullable`1[System.Int32], which matches
        /// none of the lowercase labels used by ValueToType. ValueToTypeNullable unwraps nullables
        /// before calling ValueToType.
        /// </summary>
        public static string TypeToString(Type type)
        {
            if (type != null && type.IsEnum)
                type = Enum.GetUnderlyingType(type);

            return Strings.SubstringStartsWith(type != null ? type.ToString() : null, "system.");
        }

        /// <summary>
        /// The name goes through ValueToString first, so a null name becomes an empty string before
        /// the prefix helper sees it.
        /// </summary>
        public static string TypeToString(string type)
        {
            return Strings.SubstringStartsWith(ValueToString(type), "system.");
        }

        /// <summary>
        /// True only for Nullable&lt;T&gt; types; reference types such as string report false even
        /// though they accept null.
        /// </summary>
        public static bool TypeIsNullable(Type type)
        {
            return Nullable.GetUnderlyingType(type) != null;
        }

        /// <summary>
        /// Known names and aliases are matched case-insensitively after TypeToString and map
        /// straight to framework types. Other names go to Type.GetType with throwOnError false and
        /// ignoreCase true. Any exception in the lookup is swallowed, so an unknown name yields
        /// null rather than an error. Example: "Integer" maps to Int32.
        /// </summary>
        public static Type ToType(string type)
        {
            try
            {
                if (type == null) return null;

                switch (TypeToString(type).ToLower())
                {
                    case "string":
                        return typeof(String);
                    case "boolean":
                        return typeof(Boolean);
                    case "decimal":
                        return typeof(Decimal);
                    case "double":
                        return typeof(Double);
                    case "single":
                        return typeof(Single);
                    case "byte":
                        return typeof(Byte);
                    case "int16":
                    case "short":
                        return typeof(Int16);
                    case "int32":
                    case "integer":
                        return typeof(Int32);
                    case "int64":
                    case "long":
                        return typeof(Int64);
                    case "datetime":
                    case "date":
                        return typeof(DateTime);
                    case "timespan":
                        return typeof(TimeSpan);
                    case "datetimeoffset":
                        return typeof(DateTimeOffset);
                    case "guid":
                        return typeof(Guid);
                    default:
                        // The untouched input string is used here, not the lowered name, so a full
                        // type name such as System.Uri is needed. Types outside the core library
                        // or the calling assembly need an assembly-qualified name for Type.GetType
                        // to find them.
                        return Type.GetType(type, false, true);
                }
            }
            catch
            {
                return null;
            }
        }

        public static bool ValueIsDBNull(object value)
        {
            return System.Convert.IsDBNull(value);
        }

        /// <summary>
        /// Boolean counts as numeric, which lets ValueToBooleanNullable and the numeric converters
        /// read true and false as 1 and 0. DateTime, DBNull and Empty type codes are rejected
        /// outright. Other IConvertible values, such as strings and chars, are tested with
        /// double.TryParse on their text, so "12.5" passes where the culture uses a dot separator
        /// and "abc" fails. Null and values that do not implement IConvertible give false.
        /// </summary>
        public static bool ValueIsNumeric(object value)
        {
            if (value == null)
            {
                return false;
            }
            var convertible = value as IConvertible;
            if (convertible != null)
            {
                switch (convertible.GetTypeCode())
                {
                    case TypeCode.Boolean:
                    case TypeCode.SByte:
                    case TypeCode.Byte:
                    case TypeCode.Int16:
                    case TypeCode.UInt16:
                    case TypeCode.Int32:
                    case TypeCode.UInt32:
                    case TypeCode.Int64:
                    case TypeCode.UInt64:
                    case TypeCode.Single:
                    case TypeCode.Double:
                    case TypeCode.Decimal:
                        return true;
                    case TypeCode.Empty:
                    case TypeCode.DBNull:
                    case TypeCode.DateTime:
                        return false;
                    default:
                        double num;
                        // ToString(null) formats with the current culture, the same culture
                        // double.TryParse uses here, so the text and the parse agree on
                        // separators.
                        return double.TryParse(convertible.ToString(null), out num);
                }
            }
            return false;
        }

        /// <summary>
        /// Visual Basic's IsDate is true for DateTime values and for strings that the current
        /// culture can parse as a date or time.
        /// </summary>
        public static bool ValueIsDateTime(object value)
        {
            return Microsoft.VisualBasic.Information.IsDate(value);
        }

        /// <summary>
        /// The value's string form must be non-empty and made up solely of characters char.IsDigit
        /// accepts; the flag is reset at the first non-digit and the loop stops. Null, DBNull and
        /// "" give false, and so do "-5" and "12.0". char.IsDigit also accepts non-ASCII decimal
        /// digits, unlike StringIsDigitsOnly.
        /// </summary>
        public static bool ValueIsInteger(object value)
        {
            var someString = ValueToString(value);
            var ret = false;

            foreach (var myChar in someString)
            {
                if (char.IsDigit(myChar))
                {
                    ret = true;
                }
                else
                {
                    ret = false;
                    break;
                }
            }

            return ret;
        }

        /// <summary>
        /// Only ASCII '0' to '9' pass; null, empty and whitespace-only strings give false.
        /// </summary>
        public static bool StringIsDigitsOnly(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
                return false;

            foreach (var myChar in value)
            {
                if (myChar < '0' || myChar > '9')
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Shares ValueToStringNullable's rules: null, DBNull and values whose text is empty count
        /// as empty, and with whiteSpaceIsEmpty so does whitespace-only text.
        /// </summary>
        public static bool StringIsEmpty(object value, bool whiteSpaceIsEmpty = false)
        {
            value = ValueToStringNullable(value, whiteSpaceIsEmpty);

            return value == null;
        }

        /// <summary>
        /// A value is empty when it is null or when ValueToDateTime yields DateTime.MinValue, which
        /// also covers values that cannot be read as a date at all. With date1900IsEmpty, any
        /// moment up to 1900-01-01 00:00 also counts as empty, while later times on that day do
        /// not.
        /// </summary>
        public static bool DateTimeIsEmpty(object value, bool date1900IsEmpty = false)
        {
            if (value == null)
            {
                return true;
            }
            else if (ValueToDateTime(value) == DateTime.MinValue)
            {
                return true;
            }
            else if (date1900IsEmpty && ValueToDateTime(value) <= new DateTime(1900, 1, 1))
            {
                return true;
            }

            return false;
        }

        public static string ValueToString(object value)
        {
            return ValueToString(value, String.Empty);
        }

        /// <summary>
        /// nullValue replaces null, DBNull and empty text. The one-argument overload passes an
        /// empty string, so callers of that overload never receive null.
        /// </summary>
        public static string ValueToString(object value, string nullValue)
        {
            var ret = ValueToStringNullable(value);

            if (ret == null) return nullValue;

            return ret;
        }

        /// <summary>
        /// DBNull is tested before null. The text comes from System.Convert.ToString, which formats
        /// with the current culture, so 3.5m may become "3.5" or "3,5". Empty text yields null, and
        /// whitespace-only text does too when whiteSpaceIsNull is set.
        /// </summary>
        public static string ValueToStringNullable(object value, bool whiteSpaceIsNull = false)
        {
            try
            {
                if (ValueIsDBNull(value)) return null;
                if (value == null) return null;
                if (String.IsNullOrEmpty(System.Convert.ToString(value))) return null;

                if (whiteSpaceIsNull && String.IsNullOrWhiteSpace(System.Convert.ToString(value)))
                    return null;

                return System.Convert.ToString(value);
            }
            catch (Exception) { throw; }
        }

        public static bool ValueToBoolean(object value)
        {
            return ValueToBoolean(value, false);
        }

        public static bool ValueToBoolean(object value, bool nullValue)
        {
            return ValueToBooleanNullable(value) ?? nullValue;
        }

        /// <summary>
        /// Numeric input, booleans included, is compared with zero, so 2 and -1 give true and 0
        /// gives false. A string like "0" also takes this path because ValueIsNumeric parses it.
        /// Non-numeric strings go to System.Convert.ToBoolean, so "True" converts and "yes" throws
        /// a FormatException to the caller.
        /// </summary>
        public static bool? ValueToBooleanNullable(object value)
        {
            try
            {
                if (ValueIsDBNull(value)) return null;
                if (value == null) return null;

                if (ValueIsNumeric(value))
                {
                    if (ValueToDecimal(value) == decimal.Zero)
                        return false;
                    else
                        return true;
                }

                return System.Convert.ToBoolean(value);
            }
            catch (Exception) { throw; }
        }

        public static byte ValueToByte(object value)
        {
            return ValueToByte(value, (byte)0);
        }

        public static byte ValueToByte(object value, byte nullValue)
        {
            return ValueToByteNullable(value) ?? nullValue;
        }

        /// <summary>
        /// Non-numeric input returns null and so becomes 0 in ValueToByte. Numeric input goes
        /// straight to System.Convert.ToByte, whose exceptions reach the caller: both 300 and -1
        /// raise OverflowException.
        /// </summary>
        public static byte? ValueToByteNullable(object value)
        {
            try
            {
                if (ValueIsNumeric(value)) return System.Convert.ToByte(value);

                return null;
            }
            catch (Exception) { throw; }
        }

        public static short ValueToInt16(object value)
        {
            return ValueToInt16(value, (short)0);
        }

        public static short ValueToInt16(object value, short nullValue)
        {
            return ValueToInt16Nullable(value) ?? nullValue;
        }

        /// <summary>
        /// When System.Convert.ToInt16 rejects numeric text with a fraction, such as "12.5", the
        /// FormatException path reparses it as a decimal and converts that. The decimal conversion
        /// rounds half to even, so "12.5" gives 12 and "13.5" gives 14. Out-of-range values still
        /// raise OverflowException.
        /// </summary>
        public static short? ValueToInt16Nullable(object value)
        {
            try
            {
                if (ValueIsNumeric(value)) return System.Convert.ToInt16(value);

                return null;
            }
            catch (FormatException)
            {
                return System.Convert.ToInt16(System.Convert.ToDecimal(value));
            }
            catch (Exception) { throw; }
        }

        public static int ValueToInt32(object value)
        {
            return ValueToInt32(value, 0);
        }

        public static int ValueToInt32(object value, int nullValue)
        {
            return ValueToInt32Nullable(value) ?? nullValue;
        }

        /// <summary>
        /// Same fractional-text fallback as ValueToInt16Nullable, with half-to-even rounding, into
        /// a 32-bit result.
        /// </summary>
        public static int? ValueToInt32Nullable(object value)
        {
            try
            {
                if (ValueIsNumeric(value)) return System.Convert.ToInt32(value);

                return null;
            }
            catch (FormatException)
            {
                return System.Convert.ToInt32(System.Convert.ToDecimal(value));
            }
            catch (Exception) { throw; }
        }

        public static long ValueToInt64(object value)
        {
            return ValueToInt64(value, 0);
        }

        public static long ValueToInt64(object value, long nullValue)
        {
            return ValueToInt64Nullable(value) ?? nullValue;
        }

        /// <summary>
        /// Same fractional-text fallback as ValueToInt16Nullable, into a 64-bit result.
        /// </summary>
        public static long? ValueToInt64Nullable(object value)
        {
            try
            {
                if (ValueIsNumeric(value)) return System.Convert.ToInt64(value);

                return null;
            }
            catch (FormatException)
            {
                return System.Convert.ToInt64(System.Convert.ToDecimal(value));
            }
            catch (Exception) { throw; }
        }

        public static decimal ValueToDecimal(object value)
        {
            return ValueToDecimal(value, decimal.Zero);
        }

        public static decimal ValueToDecimal(object value, decimal nullValue)
        {
            return ValueToDecimalNullable(value) ?? nullValue;
        }

        /// <summary>
        /// Any failure of System.Convert.ToDecimal is retried through double. This covers text that
        /// double parsing accepts but decimal parsing does not, such as exponent notation: "1e5"
        /// passes ValueIsNumeric, fails as a decimal, and becomes 100000 through the double.
        /// Exceptions from the retry, such as the overflow for double.NaN, reach the caller.
        /// </summary>
        public static decimal? ValueToDecimalNullable(object value)
        {
            try
            {
                if (ValueIsNumeric(value)) return System.Convert.ToDecimal(value);

                return null;
            }
            catch
            {
                return System.Convert.ToDecimal(System.Convert.ToDouble(value));
            }
        }

        /// <summary>
        /// Unreadable input gives DateTime.MinValue, whose date part is the same value.
        /// </summary>
        public static DateTime ValueToDate(object value)
        {
            return ValueToDateTime(value).Date;
        }

        /// <summary>
        /// Null, MinValue and, when date1900IsNull is set, moments up to 1900-01-01 00:00 are
        /// reported as null; other values have their time of day removed.
        /// </summary>
        public static DateTime? ValueToDateNullable(object value, bool date1900IsNull = false)
        {
            var ret = ValueToDateTimeNullable(value);

            if (DateTimeIsEmpty(ret, date1900IsNull)) return null;

            if (ret.HasValue) return ret.Value.Date;

            return ret;
        }

        public static DateTime ValueToDateTime(object value)
        {
            return ValueToDateTimeNullable(value) ?? DateTime.MinValue;
        }

        /// <summary>
        /// With one argument this overload wins over the one with an optional flag. It passes false
        /// explicitly, and a bool argument matches the bool overload exactly, which keeps the call
        /// away from the (object, object) date-and-time overload.
        /// </summary>
        public static DateTime? ValueToDateTimeNullable(object value)
        {
            return ValueToDateTimeNullable(value, false);
        }

        /// <summary>
        /// For values IsDate accepts, the date part is read only when the text contains the
        /// culture's date separator or one of '/', '-' or '.'; otherwise, as for time-only text,
        /// the date stays at MinValue. The time comes from ValueToTime with seconds, so
        /// milliseconds are dropped. A MinValue date, or with date1900IsEmpty a date up to
        /// 1900-01-01, yields the bare time on 0001-01-01; otherwise date and time are joined.
        /// Example: a DateTime at 14:30:45.250 comes back at 14:30:45.
        /// </summary>
        public static DateTime? ValueToDateTimeNullable(object value, bool date1900IsEmpty = false)
        {
            try
            {
                if (ValueIsDateTime(value))
                {
                    var retDate = DateTime.MinValue;

                    if (value.ToString().Contains(CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator))
                        retDate = System.Convert.ToDateTime(value);
                    else if (!(value.ToString().IndexOfAny(new char[] { '/', '-', '.' }) == -1))
                        retDate = System.Convert.ToDateTime(value);

                    var retTime = ValueToTime(value, true).Value;

                    if (retDate.Date == DateTime.MinValue)
                        return retTime;
                    else if (date1900IsEmpty && retDate.Date <= new DateTime(1900, 1, 1))
                        return retTime;
                    else
                        return new DateTime(retDate.Year, retDate.Month, retDate.Day, retTime.Hour, retTime.Minute, retTime.Second);
                }
                else if (value is DateTimeOffset)
                {
                    // Reached only when IsDate rejects the value; the offset is converted to the
                    // machine's local time zone and returned as a local DateTime.
                    return ((DateTimeOffset)value).LocalDateTime;
                }
                else if (ValueToString(value).Length == 8 && DateTime.TryParseExact(ValueToString(value), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out _))
                {
                    return new DateTime(
                        ValueToInt16(ValueToString(value).Substring(0, 4)),
                        ValueToInt16(ValueToString(value).Substring(4, 2)),
                        ValueToInt16(ValueToString(value).Substring(6, 2))
                    );
                }

                // Anything else gives null, which the non-nullable overloads turn into
                // DateTime.MinValue.
                return null;
            }
            catch (Exception) { throw; }
        }

        /// <summary>
        /// ValueToTime is called without includeSeconds, so the time is truncated to the minute: a
        /// time value of 14:30:45 gives 14:30:00 on the chosen date. An unreadable time leaves the
        /// date at midnight, and an unreadable date gives 0001-01-01.
        /// </summary>
        public static DateTime ValueToDateTime(object dateValue, object timeValue)
        {
            var retDate = ValueToDate(dateValue);
            var retTime = ValueToTime(timeValue);

            if (retTime == null) return retDate;

            return new DateTime(retDate.Year, retDate.Month, retDate.Day, retTime.Value.Hour, retTime.Value.Minute, retTime.Value.Second);
        }

        /// <summary>
        /// Returns null when the date part is empty under ValueToDateNullable's rules; otherwise
        /// the boxed date re-enters the non-nullable overload together with the time.
        /// </summary>
        public static DateTime? ValueToDateTimeNullable(object dateValue, object timeValue)
        {
            var retDate = ValueToDateNullable(dateValue);
            if (retDate != null)
            {
                return ValueToDateTime(retDate, timeValue);
            }

            return null;
        }

        /// <summary>
        /// ToUniversalTime follows the value's Kind: Utc values are unchanged, while Local and
        /// Unspecified values are converted from the machine's local zone. The offset is then added
        /// to give wall-clock time in that zone, and the result keeps Kind Utc. Example: 10:00 UTC
        /// with an offset of +02:00 gives 12:00.
        /// </summary>
        public static DateTime ValueToDateTime(object value, TimeSpan timeZone)
        {
            var retDate = ValueToDateTime(value);

            retDate = retDate.ToUniversalTime();

            return retDate.Add(timeZone);
        }

        public static DateTimeOffset ValueToDateTimeOffset(object value)
        {
            try
            {
                var ret = ValueToDateTimeOffsetNullable(value);

                return ret ?? DateTimeOffset.MinValue;
            }
            catch (Exception) { throw; }
        }

        /// <summary>
        /// The Kind is cleared because the DateTimeOffset constructor rejects a Local or Utc value
        /// whose Kind disagrees with the given offset. Once cleared, the wall-clock time is read as
        /// being in offSet. Example: 09:00 with +01:00 gives 09:00+01:00, which is 08:00 UTC.
        /// </summary>
        public static DateTimeOffset ValueToDateTimeOffset(object value, TimeSpan offSet)
        {
            return new DateTimeOffset(DateTime.SpecifyKind(System.Convert.ToDateTime(value), DateTimeKind.Unspecified), offSet);
        }

        /// <summary>
        /// DateTime input goes back through ValueToDateTime, which drops milliseconds, and keeps
        /// its Kind, so a Utc value gets offset zero and Local or Unspecified values get the local
        /// offset. Strings are parsed with DateTimeOffset.TryParse. Strings that fail, and other
        /// values that are not a boxed DateTimeOffset, reach the final cast and throw
        /// InvalidCastException.
        /// </summary>
        public static DateTimeOffset? ValueToDateTimeOffsetNullable(object value, bool date1900IsEmpty = false)
        {
            try
            {
                if (value == null || ValueIsDBNull(value))
                {
                    return null;
                }
                else if (value is DateTime)
                {
                    return new DateTimeOffset(DateTime.SpecifyKind(ValueToDateTime(value), ((DateTime)value).Kind));
                }
                else if (value is string)
                {
                    if (DateTimeOffset.TryParse(value.ToString(), out DateTimeOffset date)) return date;
                }

                return (DateTimeOffset)value;
            }
            catch (Exception) { throw; }
        }

        /// <summary>
        /// The time of day is placed on 0001-01-01 so it can be compared or recombined without a
        /// date. Precision is minutes by default, seconds with includeSeconds, and milliseconds
        /// with includeMilliseconds, which takes precedence. Example: 14:30:45.250 gives 14:30,
        /// 14:30:45 or 14:30:45.250. Values IsDate rejects give null.
        /// </summary>
        public static DateTime? ValueToTime(object value, bool includeSeconds = false,
            bool includeMilliseconds = false)
        {
            try
            {
                if (!ValueIsDateTime(value)) return null;

                var time = System.Convert.ToDateTime(value);

                if (includeMilliseconds)
                    return new DateTime(DateTime.MinValue.Year, DateTime.MinValue.Month, DateTime.MinValue.Day,
                        time.Hour, time.Minute, time.Second, time.Millisecond);

                if (includeSeconds)
                    return new DateTime(DateTime.MinValue.Year, DateTime.MinValue.Month, DateTime.MinValue.Day,
                        time.Hour, time.Minute, time.Second);

                return new DateTime(DateTime.MinValue.Year, DateTime.MinValue.Month, DateTime.MinValue.Day,
                    time.Hour, time.Minute, 0);
            }
            catch (Exception) { throw; }
        }

        /// <summary>
        /// DBNull maps to TimeSpan.Zero. Other values are parsed from their text with
        /// TimeSpan.Parse, so "1.02:03:04" is one day, two hours, three minutes and four seconds,
        /// and unparseable text throws.
        /// </summary>
        public static TimeSpan ValueToTimeSpan(object value)
        {
            try
            {
                if (ValueIsDBNull(value))
                    return TimeSpan.Zero;

                return TimeSpan.Parse(value.ToString());
            }
            catch (Exception) { throw; }
        }

        /// <summary>
        /// The name is resolved through ToType, so aliases such as "integer" work, and unknown
        /// names leave a null Type.
        /// </summary>
        public static object ValueToType(object value, string type, bool allowNull = true)
        {
            return ValueToType(value, ToType(type), allowNull);
        }

        /// <summary>
        /// allowNull controls two things: null and DBNull return null up front, and the branches
        /// use the nullable converter instead of the one with a default. Enum targets skip the name
        /// switch and go through Enum.ToObject, which needs an integral or enum value. The double
        /// and single labels return decimals from the decimal converters, not double or float, and
        /// timespan ignores allowNull. Unlisted type names return the value unchanged.
        /// </summary>
        public static object ValueToType(object value, Type type, bool allowNull = true)
        {
            if (allowNull && value == null) return null;
            else if (allowNull && ValueIsDBNull(value)) return null;
            else if (type != null && type.IsEnum)
            {
                return Enum.ToObject(type, value);
            }

            try
            {
                switch (TypeToString(type)?.ToLower())
                {
                    case "string":
                        if (allowNull)
                        {
                            return ValueToStringNullable(value);
                        }
                        else
                        {
                            return ValueToString(value);
                        }
                    case "boolean":
                        if (allowNull)
                        {
                            return ValueToBooleanNullable(value);
                        }
                        else
                        {
                            return ValueToBoolean(value);
                        }
                    case "decimal":
                    case "double":
                    case "single":
                        if (allowNull)
                        {
                            return ValueToDecimalNullable(value);
                        }
                        else
                        {
                            return ValueToDecimal(value);
                        }
                    case "byte":
                        if (allowNull)
                        {
                            return ValueToByteNullable(value);
                        }
                        else
                        {
                            return ValueToByte(value);
                        }
                    case "int16":
                    case "short":
                        if (allowNull)
                        {
                            return ValueToInt16Nullable(value);
                        }
                        else
                        {
                            return ValueToInt16(value);
                        }
                    case "int32":
                    case "integer":
                        if (allowNull)
                        {
                            return ValueToInt32Nullable(value);
                        }
                        else
                        {
                            return ValueToInt32(value);
                        }
                    case "int64":
                    case "long":
                        if (allowNull)
                        {
                            return ValueToInt64Nullable(value);
                        }
                        else
                        {
                            return ValueToInt64(value);
                        }
                    case "datetime":
                    case "date":
                        if (allowNull)
                        {
                            return ValueToDateTimeNullable(value);
                        }
                        else
                        {
                            return ValueToDateTime(value);
                        }
                    case "timespan":
                        return ValueToTimeSpan(value);
                    case "datetimeoffset":
                        if (allowNull)
                        {
                            return ValueToDateTimeOffsetNullable(value);
                        }
                        else
                        {
                            return ValueToDateTimeOffset(value);
                        }
                    default:
                        return value;
                }
            }
            catch(Exception ex)
            {
                // OverflowException and ArgumentOutOfRangeException propagate, so out-of-range
                // numbers and dates are reported to the caller. Other failures, such as
                // FormatException or InvalidCastException, give null when allowNull is set and a
                // fallback by category otherwise. Example: ValueToType("abc", typeof(bool), false)
                // fails in System.Convert.ToBoolean and returns false.
                if (ex is OverflowException || ex is ArgumentOutOfRangeException)
                    throw ex;

                if (allowNull)
                    return null;

                // The numeric fallback is a boxed Int32 zero whatever the target, so a long or
                // decimal target receives an int here. The TimeSpan, DateTimeOffset and Undefined
                // categories give null.
                switch (ToCategoryData(type))
                {
                    case CategoryData.Integer:
                    case CategoryData.Decimal:
                        return 0;
                    case CategoryData.Boolean:
                        return false;
                    case CategoryData.DateTime:
                        return DateTime.MinValue;
                    case CategoryData.String:
                        return String.Empty;
                    default:
                        return null;
                }
            }
        }

        /// <summary>
        /// allowNull is set for string and for Nullable&lt;T&gt;, whose underlying type is then
        /// used for the conversion; plain value types get allowNull false, so a null for
        /// typeof(int) is not short-circuited. Example: null with typeof(int?) returns null.
        /// </summary>
        public static object ValueToTypeNullable(object value, Type type)
        {
            var allowNull = type == typeof(String) ? true : false;
            if (type != null)
            {
                Type underlyingType = Nullable.GetUnderlyingType(type);
                if (underlyingType != null)
                {
                    type = underlyingType;
                    allowNull = true;
                }
            }

            return ValueToType(value, type, allowNull);
        }

        /// <summary>
        /// Non-DataRow values, null included, give null rather than throwing.
        /// </summary>
        public static DataRow ValueToDataRow(object value)
        {
            if (value == null) return null;

            return value as DataRow;
        }

        /// <summary>
        /// Unreadable input rounds as 0. Midpoints round away from zero by default, so 2.345 gives
        /// 2.35, where the framework's default to-even rounding would give 2.34.
        /// </summary>
        public static decimal ValueToRoundDecimal(object value, int decimals = 2,
            MidpointRounding mode = MidpointRounding.AwayFromZero)
        {
            return Math.Round(ValueToDecimal(value), decimals, mode);
        }

        public static object ZeroToDBNull(object value)
        {
            return Core.Data.ZeroToDBNull(value);
        }

        /// <summary>
        /// Zero becomes null and other values are returned as they are, widened to int? in this
        /// short overload.
        /// </summary>
        public static int? ZeroToNullable(short value)
        {
            var retVal = ValueToInt16(value);

            if (retVal == 0) return null;

            return retVal;
        }

        public static int? ZeroToNullable(int value)
        {
            var retVal = ValueToInt32(value);

            if (retVal == 0) return null;

            return retVal;
        }

        public static long? ZeroToNullable(long value)
        {
            var retVal = ValueToInt64(value);

            if (retVal == 0) return null;

            return retVal;
        }

        /// <summary>
        /// Compares by value, so 0.00m also gives null.
        /// </summary>
        public static decimal? ZeroToNullable(decimal value)
        {
            var retVal = ValueToDecimalNullable(value);

            if (retVal == decimal.Zero) return null;

            return retVal;
        }

        public static object EmptyToDBNull(object value, bool whiteSpaceIsDBNull = false)
        {
            return Core.Data.EmptyToDBNull(value, whiteSpaceIsDBNull);
        }

        public static object NothingToDBNull(object value)
        {
            return Core.Data.NothingToDBNull(value);
        }

        /// <summary>
        /// Unknown or malformed culture names and a null name are caught and give null; an empty
        /// string gives the invariant culture.
        /// </summary>
        public static System.Globalization.CultureInfo LanguageToCultureInfo(string language)
        {
            try
            {
                return new System.Globalization.CultureInfo(language);
            }
            catch
            {
                return null;
            }
        }

        public static int DecimalPlacesNumber(object value, int maxDecimals = 10)
        {
            return DecimalPlacesNumber(ValueToDecimal(value), maxDecimals);
        }

        /// <summary>
        /// Finds the smallest place count i from 0 to maxDecimals at which rounding leaves the
        /// value unchanged. Example: 12.340m differs from 12 and 12.3 but equals 12.34, because
        /// decimal equality ignores trailing zeros, so 2 is returned. Values with more places than
        /// maxDecimals and a negative maxDecimals return maxDecimals. If the loop passes 28 places,
        /// Math.Round throws and the catch returns maxDecimals too.
        /// </summary>
        public static int DecimalPlacesNumber(decimal value, int maxDecimals = 10)
        {
            try
            {
                var ret = maxDecimals;

                for (int i = 0; i <= maxDecimals; i++)
                {
                    if (value == Math.Round(value, i)) return i;
                }

                return ret;
            }
            catch
            {
                return maxDecimals;
            }
        }

        /// <summary>
        /// Returns a WPF color. A leading '#' is added when missing and one trailing '#' is
        /// removed, then ColorConverter parses forms such as #RGB, #RRGGBB and #AARRGGBB. Named
        /// colors fail because of the added '#', and null or invalid input gives null.
        /// </summary>
        public static Color? ColorFromHex(string hex)
        {
            try
            {
                if (!hex.StartsWith("#")) hex = "#" + hex;
                if (hex.EndsWith("#")) hex = hex.Substring(0, hex.Length - 1);

                return (Color)ColorConverter.ConvertFromString(hex);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Produces uppercase ARGB hex without '#' and without zero padding: opaque red gives
        /// FFFF0000, while fully transparent black gives 0. An empty color gives an empty string.
        /// </summary>
        public static string DrawingColorToHex(System.Drawing.Color color)
        {
            if (color.IsEmpty) return String.Empty;

            return color.ToArgb().ToString("X");
        }

        /// <summary>
        /// A leading and a trailing '#' are removed, and six-digit input gets an opaque ff alpha
        /// prefix, so "#336699" becomes ff336699. The eight-digit text is read as a 32-bit integer;
        /// alpha values of 80 hex and above give a negative number, which FromArgb still unpacks as
        /// ARGB. Bad input gives Color.Empty.
        /// </summary>
        public static System.Drawing.Color DrawingColorFromHex(string hex)
        {
            try
            {
                if (hex.StartsWith("#")) hex = hex.Substring(1);
                if (hex.EndsWith("#")) hex = hex.Substring(0, hex.Length - 1);
                if (hex.Length == 6) hex = String.Format("ff{0}", hex);

                return System.Drawing.Color.FromArgb(System.Convert.ToInt32(hex, 16));
            }
            catch
            {
                return System.Drawing.Color.Empty;
            }
        }

        /// <summary>
        /// System.Drawing's GetHue, GetSaturation and GetBrightness return HSL components, matching
        /// the HSL conversion below. The result is opaque because alpha is reset to 255.
        /// </summary>
        public static System.Drawing.Color DrawingColorSetBrightness(System.Drawing.Color color, float brightness)
        {
            return DrawingColorFromHSB(255, color.GetHue(), color.GetSaturation(), brightness);
        }

        /// <summary>
        /// Alpha outside 0-255 makes DrawingColorFromHSB throw ArgumentOutOfRangeException.
        /// </summary>
        public static System.Drawing.Color DrawingColorSetAlpha(System.Drawing.Color color, int alpha)
        {
            return DrawingColorFromHSB(alpha, color.GetHue(), color.GetSaturation(), color.GetBrightness());
        }

        public static System.Drawing.Color DrawingColorFromHSB(float hue, float saturation, float brightness)
        {
            return DrawingColorFromHSB(255, hue, saturation, brightness);
        }

        /// <summary>
        /// Converts HSL to RGB. After the range checks, zero saturation gives a grey of brightness
        /// times 255. Otherwise fMax and fMin lie saturation times the smaller of brightness and 1
        /// minus brightness above and below brightness, and fMid is placed between them by the
        /// hue's position within its 60-degree sextant. The switch orders max, mid and min into
        /// red, green and blue per sextant. Example: hue 30, saturation 1, brightness 0.5 gives
        /// fMax 1, fMin 0, fMid 0.5 and RGB 255, 128, 0.
        /// </summary>
        public static System.Drawing.Color DrawingColorFromHSB(int alpha, float hue, float saturation, float brightness)
        {
            if (alpha < 0 || alpha > 255)
                throw new ArgumentOutOfRangeException("alpha", alpha, "InvalidAlpha");
            if (hue < 0.0f || hue > 360.0f)
                throw new ArgumentOutOfRangeException("hue", hue, "InvalidHue");
            if (saturation < 0.0f || saturation > 1.0f)
                throw new ArgumentOutOfRangeException("saturation", saturation, "InvalidSaturation");
            if (brightness < 0.0f || brightness > 1.0f)
                throw new ArgumentOutOfRangeException("brightness", brightness, "InvalidBrightness");

            if (saturation == 0)
                return System.Drawing.Color.FromArgb(alpha, System.Convert.ToInt32(brightness * 255),
                    System.Convert.ToInt32(brightness * 255), System.Convert.ToInt32(brightness * 255));

            float fMax, fMid, fMin;
            int iSextant, iMax, iMid, iMin;

            if (brightness > 0.5)
            {
                fMax = brightness - (brightness * saturation) + saturation;
                fMin = brightness + (brightness * saturation) - saturation;
            }
            else
            {
                fMax = brightness + (brightness * saturation);
                fMin = brightness - (brightness * saturation);
            }

            // Hue 360 gives sextant 6, which the switch's default case treats like sextant 0, so
            // it lands on red.
            iSextant = System.Convert.ToInt32(Math.Floor(hue / 60f));
            // Hues from 300 up are shifted below zero so that sextant 5 is measured against red at
            // 360. The subtraction then expresses hue as an offset from the nearest primary: even
            // sextants end in [0, 1) and odd ones in [-1, 0), and both branches set fMid to fMin
            // plus the offset's size times (fMax - fMin). Example: hue 330 becomes -0.5, giving
            // fMid halfway between fMin and fMax.
            if (hue >= 300f) hue -= 360f;
            hue /= 60f;
            hue -= 2f * System.Convert.ToSingle(Math.Floor((((iSextant + 1f) % 6f) / 2f)));
            if (iSextant % 2 == 0) fMid = hue * (fMax - fMin) + fMin;
            else fMid = fMin - hue * (fMax - fMin);

            // Convert.ToInt32 rounds half to even, so 127.5 becomes 128.
            iMax = System.Convert.ToInt32(fMax * 255);
            iMid = System.Convert.ToInt32(fMid * 255);
            iMin = System.Convert.ToInt32(fMin * 255);

            switch (iSextant)
            {
                case 1:
                    return System.Drawing.Color.FromArgb(alpha, iMid, iMax, iMin);
                case 2:
                    return System.Drawing.Color.FromArgb(alpha, iMin, iMax, iMid);
                case 3:
                    return System.Drawing.Color.FromArgb(alpha, iMin, iMid, iMax);
                case 4:
                    return System.Drawing.Color.FromArgb(alpha, iMid, iMin, iMax);
                case 5:
                    return System.Drawing.Color.FromArgb(alpha, iMax, iMin, iMid);
                default:
                    return System.Drawing.Color.FromArgb(alpha, iMax, iMid, iMin);
            }
        }

        /// <summary>
        /// Visual Basic's Asc returns the code in the current code page, which for characters above
        /// 127 can differ from the Unicode value.
        /// </summary>
        public static int ToAscII(char character)
        {
            return Microsoft.VisualBasic.Strings.Asc(character);
        }

        /// <summary>
        /// The string overload converts the first character of the string.
        /// </summary>
        public static int ToAscII(string str)
        {
            return Microsoft.VisualBasic.Strings.Asc(str);
        }

        /// <summary>
        /// A null or whitespace message does nothing; otherwise the message is raised as a
        /// HandledException.
        /// </summary>
        public static void CheckThrowHandledException(string ex)
        {
            if (!string.IsNullOrWhiteSpace(ex))
                throw new HandledException(ex);
        }

        /// <summary>
        /// The exact runtime type is compared, so exceptions derived from HandledException are not
        /// recognised.
        /// </summary>
        public static bool IsHandledException(Exception ex)
        {
            if (ex.GetType() == typeof(HandledException))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Exact type match again, so a FaultException with another detail type, or a subclass,
        /// gives false.
        /// </summary>
        public static bool IsHandledFault(Exception ex)
        {
            if (ex.GetType() == typeof(FaultException<HandledFault>))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Lets a HandledException cross a WCF boundary: it becomes a typed fault whose detail is a
        /// HandledFault built from the exception and whose reason is the original message. Other
        /// exceptions are returned unchanged, so the caller can rethrow the result either way.
        /// </summary>
        public static Exception HandledExceptionToHandledFault(Exception ex)
        {
            if (IsHandledException(ex))
            {
                var handledException = (HandledException)ex;

                return new FaultException<HandledFault>(new HandledFault(handledException), ex.Message);
            }

            return ex;
        }

        /// <summary>
        /// Reverses HandledExceptionToHandledFault: a FaultException&lt;HandledFault&gt; is rebuilt
        /// as a HandledException from its Detail, and anything else is returned as given.
        /// </summary>
        public static Exception HandledFaultToHandledException(Exception ex)
        {
            if (IsHandledFault(ex))
            {
                var faultException = ex as FaultException<HandledFault>;
                if (faultException != null)
                {
                    return new HandledException(faultException.Detail);
                }
            }

            return ex;
        }

        /// <summary>
        /// Evaluates the text with DataTable.Compute, which understands DataColumn expression
        /// syntax such as arithmetic, comparisons and IIF, with no row filter. Order matters:
        /// single quotes are doubled first and double quotes then become single quotes, so a
        /// double-quoted literal "it's" turns into 'it''s', a valid DataTable string. Swapping the
        /// two steps would double the new delimiters as well.
        /// </summary>
        public static object ExpressionCompute(string expression)
        {
            var dt = new DataTable();
            expression = expression.Replace("'", "''");
            expression = expression.Replace("\"", "'");

            return dt.Compute(expression, null);
        }

        /// <summary>
        /// Encodes with Encoding.Default and decodes the same bytes as UTF-8, which repairs text
        /// whose UTF-8 bytes were decoded with the default code page. Example: with Windows-1252 as
        /// the default, "Ã©" becomes "é". When the default encoding is UTF-8, well-formed text
        /// comes back unchanged.
        /// </summary>
        public static string ToUTF8(string str)
        {
            var bytes = System.Text.Encoding.Default.GetBytes(str);

            return System.Text.Encoding.UTF8.GetString(bytes);
        }

        /// <summary>
        /// Enum.Parse ignores case here and also accepts comma-separated names and numeric text;
        /// unknown names throw.
        /// </summary>
        public static T ParseEnum<T>(string value)
        {
            return (T)Enum.Parse(typeof(T), value, true);
        }

        public static T ValueToEnum<T>(object value)
        {
            // Non-numeric input becomes 0 through ValueToInt32 before validation, so it is
            // accepted only if 0 is defined or T is a [Flags] enum.
            return ValueToEnum<T>(ValueToInt32(value));
        }

        /// <summary>
        /// Undefined numbers are accepted only for enums marked [Flags], so a combination such as 1
        /// | 2 = 3 passes there, while other enums throw ArgumentException with the resource
        /// message. Enum.IsDefined requires the int to match T's underlying type, so T must be
        /// int-based.
        /// </summary>
        public static T ValueToEnum<T>(int value)
        {
            if (!Enum.IsDefined(typeof(T), value))
            {
                if (!typeof(T).GetCustomAttributes(typeof(FlagsAttribute), true).Any())
                {
                    throw new ArgumentException(string.Format(Properties.Resources.Exception_Enum_ValueNotDefined, typeof(T).ToString()));
                }
            }

            return (T)Enum.ToObject(typeof(T), value);
        }

        public static object ValueToEnumObject(Type enumType, int value)
        {
            return ValueToEnumObject(enumType, (object)value);
        }

        /// <summary>
        /// Applies the same Flags rule as ValueToEnum&lt;T&gt; to a runtime enum type. value may be
        /// a member name, an integral value of the enum's underlying type, or a value of the enum
        /// itself, as Enum.IsDefined accepts.
        /// </summary>
        public static object ValueToEnumObject(Type enumType, object value)
        {
            if (!Enum.IsDefined(enumType, value))
            {
                if (!enumType.GetCustomAttributes(typeof(FlagsAttribute), true).Any())
                {
                    throw new ArgumentException(string.Format(Properties.Resources.Exception_Enum_ValueNotDefined, enumType.ToString()));
                }
            }

            return Enum.ToObject(enumType, value);
        }

        /// <summary>
        /// Unlike ValueToEnum&lt;T&gt;, no Flags allowance is made, so a combination like 3 for
        /// flags 1 and 2 reports false.
        /// </summary>
        public static bool ContainsValueInEnum<T>(object value)
        {
            return ContainsValueInEnum<T>(ValueToInt32(value));
        }

        public static bool ContainsValueInEnum<T>(int value)
        {
            return Enum.IsDefined(typeof(T), value);
        }

        public static bool ContainsValueInEnumObject(Type enumType, object value)
        {
            return Enum.IsDefined(enumType, value);
        }

        public static T ReferenceToEnum<T>(object value) where T : struct, IConvertible
        {
            // The object overload turns null, DBNull and empty text into null before matching.
            return ReferenceToEnum<T>(ValueToStringNullable(value));
        }

        /// <summary>
        /// Scans the members in Enum.GetValues order, skipping those for which AnyReference() is
        /// false, and returns the first whose ToReference() text equals value ignoring case. A
        /// non-enum T throws ArgumentException, and an unmatched value throws
        /// NotImplementedException naming the enum and the value.
        /// </summary>
        public static T ReferenceToEnum<T>(string value) where T : struct, IConvertible
        {
            if (!typeof(T).IsEnum)
                throw new ArgumentException(Properties.Resources.Exception_Enum_TypeInvalid);

            foreach (Enum en in Enum.GetValues(typeof(T)))
            {
                if (en.AnyReference())
                {
                    if (string.Equals(en.ToReference(), value, StringComparison.OrdinalIgnoreCase))
                        return (T)Enum.ToObject(typeof(T), en);
                }
            }

            throw new NotImplementedException(String.Format(Properties.Resources.Exception_Enum_ReferenceStringNotImplemented, typeof(T).ToString(), Formats.NameInMessage(value)));
        }

        /// <summary>
        /// The same scan as ReferenceToEnum&lt;T&gt; for a runtime enum type, returning the boxed
        /// member.
        /// </summary>
        public static object ReferenceToEnumObject(Type enumType, string value)
        {
            if (!enumType.IsEnum)
                throw new ArgumentException(Properties.Resources.Exception_Enum_TypeInvalid);

            foreach (Enum en in Enum.GetValues(enumType))
            {
                if (en.AnyReference())
                {
                    if (string.Equals(en.ToReference(), value, StringComparison.OrdinalIgnoreCase))
                        return Enum.ToObject(enumType, en);
                }
            }

            throw new NotImplementedException(String.Format(Properties.Resources.Exception_Enum_ReferenceStringNotImplemented, enumType.ToString(), Formats.NameInMessage(value)));
        }

        public static bool ContainsReferenceInEnum<T>(object value) where T : struct, IConvertible
        {
            return ContainsReferenceInEnum<T>(ValueToStringNullable(value));
        }

        /// <summary>
        /// The same scan as ReferenceToEnum&lt;T&gt;, but a miss is reported as false instead of
        /// throwing; a non-enum T still throws.
        /// </summary>
        public static bool ContainsReferenceInEnum<T>(string value) where T : struct, IConvertible
        {
            if (!typeof(T).IsEnum)
                throw new ArgumentException(Properties.Resources.Exception_Enum_TypeInvalid);

            foreach (Enum en in Enum.GetValues(typeof(T)))
            {
                if (en.AnyReference())
                {
                    if (string.Equals(en.ToReference(), value, StringComparison.OrdinalIgnoreCase))
                        return true;
                }
            }

            return false;
        }

        public static T ReferenceNameToEnum<T>(object value) where T : struct, IConvertible
        {
            return ReferenceNameToEnum<T>(ValueToStringNullable(value));
        }

        /// <summary>
        /// The same scan as ReferenceToEnum&lt;T&gt;, but matching on AnyReferenceName() and
        /// ToReferenceName() and throwing its own resource message on a miss.
        /// </summary>
        public static T ReferenceNameToEnum<T>(string value) where T : struct, IConvertible
        {
            if (!typeof(T).IsEnum)
                throw new ArgumentException(Properties.Resources.Exception_Enum_TypeInvalid);

            foreach (Enum en in Enum.GetValues(typeof(T)))
            {
                if (en.AnyReferenceName())
                {
                    if (string.Equals(en.ToReferenceName(), value, StringComparison.OrdinalIgnoreCase))
                        return (T)Enum.ToObject(typeof(T), en);
                }
            }

            throw new NotImplementedException(String.Format(Properties.Resources.Exception_Enum_ReferenceNameNotImplemented, typeof(T).ToString(), Formats.NameInMessage(value)));
        }

        /// <summary>
        /// The runtime-type form of ReferenceNameToEnum&lt;T&gt;, returning the boxed member.
        /// </summary>
        public static object ReferenceNameToEnumObject(Type enumType, string value)
        {
            if (!enumType.IsEnum)
                throw new ArgumentException(Properties.Resources.Exception_Enum_TypeInvalid);

            foreach (Enum en in Enum.GetValues(enumType))
            {
                if (en.AnyReferenceName())
                {
                    if (string.Equals(en.ToReferenceName(), value, StringComparison.OrdinalIgnoreCase))
                        return Enum.ToObject(enumType, en);
                }
            }

            throw new NotImplementedException(String.Format(Properties.Resources.Exception_Enum_ReferenceNameNotImplemented, enumType.ToString(), Formats.NameInMessage(value)));
        }

        public static bool ContainsReferenceNameInEnum<T>(object value) where T : struct, IConvertible
        {
            return ContainsReferenceNameInEnum<T>(ValueToStringNullable(value));
        }

        /// <summary>
        /// Reports a ToReferenceName() match as true and a miss as false; a non-enum T still
        /// throws.
        /// </summary>
        public static bool ContainsReferenceNameInEnum<T>(string value) where T : struct, IConvertible
        {
            if (!typeof(T).IsEnum)
                throw new ArgumentException(Properties.Resources.Exception_Enum_TypeInvalid);

            foreach (Enum en in Enum.GetValues(typeof(T)))
            {
                if (en.AnyReferenceName())
                {
                    if (string.Equals(en.ToReferenceName(), value, StringComparison.OrdinalIgnoreCase))
                        return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Applies the property's DataTypeAttribute: DateTime values go through
        /// ValueToDateTimeNullable, Date values through ValueToDateNullable so empty dates become
        /// null, and Time values through ValueToTime with seconds. Properties without the
        /// attribute, or with another DataType, get the value unchanged.
        /// </summary>
        public static object PropertyValueWithDataTypeAttribute(PropertyInfo property, object value)
        {
            var attrs = property.GetAttributeFrom<DataTypeAttribute>();
            if (attrs != null)
            {
                if (attrs?.DataType == DataType.DateTime)
                {
                    value = ValueToDateTimeNullable(value);
                }
                else if (attrs?.DataType == DataType.Date)
                {
                    value = ValueToDateNullable(value);
                }
                else if (attrs?.DataType == DataType.Time)
                {
                    value = ValueToTime(value, true);
                }
            }

            return value;
        }

        /// <summary>
        /// Reads a stored value into the property's enum according to EnumValueTypeAttribute, using
        /// property.PropertyType as the enum type. The four modes mirror
        /// PropertyValueToEnumValueTypeAttribute. Without the attribute, or for another mode, the
        /// value is returned unchanged.
        /// </summary>
        public static object PropertyValueFromEnumValueTypeAttribute(PropertyInfo property, object value)
        {
            var attr = property.GetAttributeFrom<EnumValueTypeAttribute>();
            if (attr != null)
            {
                switch (attr.ValueType)
                {
                    case EnumValueType.Value:
                        // The integer is validated with ValueToEnumObject's Flags rule before
                        // conversion.
                        value = ValueToEnumObject(property.PropertyType, ValueToInt32Nullable(value));
                        break;
                    case EnumValueType.String:
                        // Enum.Parse here is case-sensitive, and ValueToEnumObject then checks the
                        // parsed member again.
                        value = ValueToEnumObject(property.PropertyType, Enum.Parse(property.PropertyType, ValueToStringNullable(value)));
                        break;
                    case EnumValueType.ReferenceValue:
                        value = ReferenceToEnumObject(property.PropertyType, ValueToStringNullable(value));
                        break;
                    case EnumValueType.ReferenceName:
                        value = ReferenceNameToEnumObject(property.PropertyType, ValueToStringNullable(value));
                        break;
                }
            }

            return value;
        }

        /// <summary>
        /// Turns an enum into its stored form, the inverse of
        /// PropertyValueFromEnumValueTypeAttribute. Value unboxes to int, which requires an
        /// int-based enum. String uses the member name, which is a comma-separated list for Flags
        /// combinations. The two reference modes use ToReference and ToReferenceName.
        /// </summary>
        public static object PropertyValueToEnumValueTypeAttribute(PropertyInfo property, object enumValue)
        {
            var attr = property.GetAttributeFrom<EnumValueTypeAttribute>();
            if (attr != null)
            {
                switch (attr.ValueType)
                {
                    case EnumValueType.Value:
                        enumValue = (int)enumValue;
                        break;
                    case EnumValueType.String:
                        enumValue = enumValue.ToString();
                        break;
                    case EnumValueType.ReferenceValue:
                        enumValue = ((Enum)enumValue).ToReference();
                        break;
                    case EnumValueType.ReferenceName:
                        enumValue = ((Enum)enumValue).ToReferenceName();
                        break;
                }
            }

            return enumValue;
        }
    }
}
