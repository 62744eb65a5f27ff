/*
 * Unit tests for the Welvitia.Core Convert class, aliased as WConvert so it does not clash with
 * System.Convert. Each fact feeds sample values, such as text, DBNull, numbers, dates, enums,
 * colours and exceptions, and asserts the typed result, the fallback default or the exception
 * expected. The constructor sets the invariant culture first, so decimal points and date text read
 * the same on any machine. The enum tests use NoteStatus, NoteType and LicencyModules as sample
 * types.
 */
using System;
using System.Globalization;
using Welvitia.Core.Exceptions;
using Xunit;
using WConvert = Welvitia.Core.Convert;

namespace Welvitia.Core.Tests
{
    public class ConversionTests
    {
        public ConversionTests()
        {
            // xUnit builds a new instance for each fact, so this runs before every test; under a
            // culture with a comma decimal separator, text such as "12.6" could otherwise parse
            // differently.
            CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
        }

        [Fact]
        public void DatabaseValuesConvertToTypedValuesWithDefaults()
        {
            Assert.Equal(42, WConvert.ValueToInt32("42"));
            // DBNull, the value of an empty database column, gives the type default 0 in the
            // non-nullable form.
            Assert.Equal(0, WConvert.ValueToInt32(DBNull.Value));
            // The Nullable form returns null for text that is not a number instead of throwing.
            Assert.Null(WConvert.ValueToInt32Nullable("abc"));
            // A fraction that Convert.ToInt32 refuses as text is retried through decimal (12.6 -> 13).
            Assert.Equal(13, WConvert.ValueToInt32("12.6"));
            // The second argument is the fallback returned when the value cannot be converted; in
            // the same way, "-" replaces DBNull for ValueToString.
            Assert.Equal(-1m, WConvert.ValueToDecimal("x", -1m));
            Assert.Equal("-", WConvert.ValueToString(DBNull.Value, "-"));
            // Blanks count as empty only when whiteSpaceIsEmpty is set; the next line shows that
            // by default "  " is not empty.
            Assert.True(WConvert.StringIsEmpty("  ", whiteSpaceIsEmpty: true));
            Assert.False(WConvert.StringIsEmpty("  "));
        }

        [Fact]
        public void BooleansFollowNumericZeroRule()
        {
            // Any non-zero number is true, including the fraction 0.5 and -1, while "0" as text is
            // false; "yes" is not accepted and throws.
            Assert.True(WConvert.ValueToBoolean(0.5m));
            Assert.True(WConvert.ValueToBoolean(-1));
            Assert.False(WConvert.ValueToBoolean("0"));
            Assert.Null(WConvert.ValueToBooleanNullable(DBNull.Value));
            Assert.Throws<FormatException>(() => WConvert.ValueToBoolean("yes"));
        }

        [Fact]
        public void DatesAreReadFromTextCompactDigitsAndTimes()
        {
            // DateTime equality compares ticks, so this passes only if the .250 milliseconds are
            // discarded.
            Assert.Equal(new DateTime(2024, 3, 15, 14, 30, 45), WConvert.ValueToDateTime("2024-03-15 14:30:45.250"));
            // Eight digits are read as year, month and day, so 20240315 gives 15 March 2024; eight
            // letters of the same length give null.
            Assert.Equal(new DateTime(2024, 3, 15), WConvert.ValueToDateTime("20240315"));
            Assert.Null(WConvert.ValueToDateTimeNullable("ABCDEFGH"));
            // A time alone falls on 1 January of year 1; ValueToTime keeps the hour and minute and
            // drops the date and seconds, so 14:30:45 gives 14:30:00.
            Assert.Equal(new DateTime(1, 1, 1, 14, 30, 0), WConvert.ValueToDateTime("14:30"));
            Assert.Equal(new DateTime(1, 1, 1, 14, 30, 0), WConvert.ValueToTime(new DateTime(2024, 1, 1, 14, 30, 45)));
            // Date of one value, hour and minute of the other.
            Assert.Equal(new DateTime(2024, 3, 15, 8, 5, 0), WConvert.ValueToDateTime(new DateTime(2024, 3, 15, 23, 0, 0), new DateTime(1, 1, 1, 8, 5, 9)));
            // With date1900IsNull set, 1 May 1899 is read as no date.
            Assert.Null(WConvert.ValueToDateNullable(new DateTime(1899, 5, 1), date1900IsNull: true));
            Assert.True(WConvert.DateTimeIsEmpty("n/a"));
        }

        [Fact]
        public void ValueToTypeNamesAndFallbacks()
        {
            // Type names are accepted as text; "long" yields a boxed Int64, hence 12L. A nullable
            // enum maps to the Integer category, and "guid" maps to Undefined.
            Assert.Equal(12L, WConvert.ValueToType("12", "long"));
            Assert.Equal(CategoryData.Integer, WConvert.ToCategoryData(typeof(NoteStatus?)));
            Assert.Equal(CategoryData.Undefined, WConvert.ToCategoryData("guid"));
            // Conversion errors: null with allowNull, the category default without it.
            Assert.Null(WConvert.ValueToType("abc", typeof(bool)));
            Assert.Equal(false, WConvert.ValueToType("abc", typeof(bool), allowNull: false));
            // Overflow is never hidden behind a default.
            Assert.Throws<OverflowException>(() => WConvert.ValueToType(300, typeof(byte), allowNull: false));
            // DBNull gives null only when the target type is nullable; for plain int it gives 0.
            Assert.Null(WConvert.ValueToTypeNullable(DBNull.Value, typeof(int?)));
            Assert.Equal(0, WConvert.ValueToTypeNullable(DBNull.Value, typeof(int)));
            Assert.Equal(NoteStatus.Closed, WConvert.ValueToType(5, typeof(NoteStatus)));
        }

        [Fact]
        public void NumbersRoundAndCountDecimals()
        {
            // The midpoint 2.345 goes up to 2.35, where banker's rounding, the decimal.Round
            // default, would give 2.34.
            Assert.Equal(2.35m, WConvert.ValueToRoundDecimal(2.345m));
            // Trailing zeros do not count: 1.250m has scale 3 but reports 2 places.
            Assert.Equal(2, WConvert.DecimalPlacesNumber(1.250m));
            Assert.Equal(0, WConvert.DecimalPlacesNumber(3m));
            // A zero with any scale, here 0.00, becomes null.
            Assert.Null(WConvert.ZeroToNullable(0.00m));
            // ExpressionCompute returns an object, so the result goes through
            // System.Convert.ToInt32 before it is compared with 7.
            Assert.Equal(7, System.Convert.ToInt32(WConvert.ExpressionCompute("2*3+1")));
            // Double quotes become the string quote; a single quote inside is kept as a literal.
            Assert.Equal("it's ok", WConvert.ExpressionCompute("\"it's\" + \" ok\""));
        }

        [Fact]
        public void EnumsConvertFromValuesAndReferences()
        {
            // References match without regard to case, so "cm" finds TransferStorageDelivery. For
            // an unknown reference, ContainsReferenceInEnum returns false, while ReferenceToEnum
            // throws NotImplementedException.
            Assert.Equal(NoteType.TransferStorageDelivery, WConvert.ReferenceToEnum<NoteType>("cm"));
            Assert.True(WConvert.ContainsReferenceInEnum<NoteStatus>("PF"));
            Assert.False(WConvert.ContainsReferenceInEnum<NoteStatus>("ZZ"));
            Assert.Throws<NotImplementedException>(() => WConvert.ReferenceToEnum<NoteType>("ZZ"));
            // Numeric text is accepted as the enum value, so "5" gives Closed.
            Assert.Equal(NoteStatus.Closed, WConvert.ValueToEnum<NoteStatus>("5"));
            // Undefined values throw, except for combined bits of a [Flags] enum.
            var ex = Assert.Throws<ArgumentException>(() => WConvert.ValueToEnum<NoteStatus>(99));
            // The error message names the enum type in the form its ToString gives.
            Assert.Contains(typeof(NoteStatus).ToString(), ex.Message);
            // The value 3 is accepted as the combination Basic | Files.
            Assert.Equal(LicencyModules.Basic | LicencyModules.Files, WConvert.ValueToEnum<LicencyModules>(3));
        }

        [Fact]
        public void DrawingColorsFromHexAndHsb()
        {
            // Six hex digits get an opaque alpha of FF, and eight digits carry the alpha first;
            // ToArgb returns a signed int, hence the unchecked and uint casts.
            Assert.Equal(unchecked((int)0xFF336699), WConvert.DrawingColorFromHex("#336699").ToArgb());
            Assert.Equal(0x80336699, (uint)WConvert.DrawingColorFromHex("80336699").ToArgb());
            // Unreadable hex gives Color.Empty rather than an exception. DrawingColorToHex writes
            // eight digits including alpha, so red becomes FFFF0000.
            Assert.True(WConvert.DrawingColorFromHex("zz").IsEmpty);
            Assert.Equal("FFFF0000", WConvert.DrawingColorToHex(System.Drawing.Color.Red));
            // Hue is in degrees, with saturation and brightness from 0 to 1. Hue 0 at full
            // saturation and 0.5 brightness gives pure red, hue 120 gives pure green, and zero
            // saturation gives grey 128 (0.5 × 255 rounded). Hue 400 is rejected.
            Assert.Equal(System.Drawing.Color.FromArgb(255, 255, 0, 0).ToArgb(), WConvert.DrawingColorFromHSB(0f, 1f, 0.5f).ToArgb());
            Assert.Equal(System.Drawing.Color.FromArgb(255, 0, 255, 0).ToArgb(), WConvert.DrawingColorFromHSB(120f, 1f, 0.5f).ToArgb());
            Assert.Equal(System.Drawing.Color.FromArgb(255, 128, 128, 128).ToArgb(), WConvert.DrawingColorFromHSB(0f, 0f, 0.5f).ToArgb());
            Assert.Throws<ArgumentOutOfRangeException>(() => WConvert.DrawingColorFromHSB(400f, 1f, 0.5f));
        }

        [Fact]
        public void HandledExceptionsCrossTheFaultBoundary()
        {
            // A HandledException becomes a fault object and comes back with the same type and
            // message; any other exception passes through as the same instance.
            var fault = WConvert.HandledExceptionToHandledFault(new HandledException("stock bajo"));
            Assert.True(WConvert.IsHandledFault(fault));
            var back = WConvert.HandledFaultToHandledException(fault);
            Assert.IsType<HandledException>(back);
            Assert.Equal("stock bajo", back.Message);
            var other = new InvalidOperationException();
            Assert.Same(other, WConvert.HandledExceptionToHandledFault(other));
            // A non-blank message throws; the blank call on the last line passes by not throwing.
            Assert.Throws<HandledException>(() => WConvert.CheckThrowHandledException("x"));
            WConvert.CheckThrowHandledException(" ");
        }
    }
}
