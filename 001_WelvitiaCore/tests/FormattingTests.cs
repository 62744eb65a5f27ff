/*
 * Tests of Formats and of the FormatSettings family. They cover document numbers built from series
 * masks, padded and signed numbers, number and date patterns, text cutting, accounting-account
 * expansion, and format strings that FormatNumeric, FormatDate and FormatTime build and
 * FormatSettings parses back. The constructor sets the invariant culture so the comma thousands
 * separators and dot decimals in the expected strings hold on any machine. R refers to the library
 * resources, used where the expected text contains a resource abbreviation.
 */
using System;
using System.Globalization;
using Welvitia.Core.Configuration;
using Welvitia.Core.Exceptions;
using Xunit;
using R = Welvitia.Core.Properties.Resources;

namespace Welvitia.Core.Tests
{
    public class FormattingTests
    {
        public FormattingTests()
        {
            CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
        }

        [Fact]
        public void DocumentNumbersFollowTheSeriesMask()
        {
            // {SERIE} and {NUMERO,format} are replaced, and NUMERO with 00000 pads 15 to 00015;
            // the lower-case {serie} on the next line also matches.
            Assert.Equal("A/00015", Formats.InvoiceDocument("A", 15, "{SERIE}/{NUMERO,00000}"));
            // Commas after the first one belong to the number format.
            Assert.Equal("F-1,234,567", Formats.InvoiceDocument("F", 1234567, "{serie}-{NUMERO,#,##0}", CultureInfo.InvariantCulture));
            // A blank series shows the number alone, whatever the mask.
            Assert.Equal("15", Formats.InvoiceDocument(" ", 15, "{SERIE}/{NUMERO}"));
            // A non-zero version is added in parentheses after the resource abbreviation; a null
            // or empty mask gives series and number joined by a hyphen.
            Assert.Equal("A-15 (" + R.Formats_VersionNumber_Abbreviation + "2)", Formats.NoteDocument("A", 15, 2, null));
            Assert.Equal("A-15", Formats.NoteDocument("A", 15, 0, ""));
            // An unknown field raises HandledException with the field shown in square brackets; an
            // empty series with the mask " {SERIE} " is refused as well.
            var ex = Assert.Throws<HandledException>(() => Formats.NoteDocument("A", 1, 0, "{SERIE}{FOO}"));
            Assert.Contains("[FOO]", ex.Message);
            Assert.Throws<HandledException>(() => Formats.NoteDocument("", 1, 0, " {SERIE} "));
        }

        [Fact]
        public void NumbersArePaddedSignedAndLimited()
        {
            // The width of 8 includes the sign, so -123 gives a minus and seven digits. Without
            // zero padding, spaces fill the width, and initialSign writes + for a positive number.
            Assert.Equal("-0000123", Formats.Number(-123, 8));
            Assert.Equal("  +5", Formats.Number(5, 4, zerosToLeft: false, initialSign: true));
            // The default shows two decimals. A null decimal separator drops the point from 12.50,
            // giving 1250, and ',' takes its place in 12,50.
            Assert.Equal("12.50", Formats.Number(12.5m));
            Assert.Equal("1250", Formats.Number(12.5m, 0, "###0.00", null));
            Assert.Equal("12,50", Formats.Number(12.5m, 0, "", ','));
            // A value that needs more digits than the width throws, and the message quotes the
            // value.
            var ex = Assert.Throws<FormatException>(() => Formats.Number(12345, 3));
            Assert.Contains("12345", ex.Message);
            // Trailing decimal zeros are dropped and the thousands separator is kept: 1234.50
            // gives 1,234.5.
            Assert.Equal("1,234.5", Formats.NumberDecimal(1234.50m));
            // withoutZero adds a third section holding a space, so zero prints blank;
            // withoutDecimalZeros turns the decimal 0s into optional #.
            Assert.Equal("#,##0.00;-#,##0.00; ", Formats.NumberPattern(2, withoutZero: true));
            Assert.Equal("###0.##", Formats.NumberPattern(2, false, withoutDecimalZeros: true));
            // Standard specifiers are rewritten as custom patterns: N3 becomes a grouped pattern
            // with three decimals, and D3 three zero-padded digits.
            Assert.Equal("#,##0.000", Formats.CheckNumberStandardPattern("N3"));
            Assert.Equal("#000", Formats.CheckNumberStandardPattern("D3"));
        }

        [Fact]
        public void TextsAreCutPaddedAndJoined()
        {
            // Longer text is cut from the right by default, or from the left with cutRight false.
            // useTotalLength pads short text to the length, here on the left with '*'.
            Assert.Equal("abcd", Formats.String("abcdef", 4));
            Assert.Equal("cdef", Formats.String("abcdef", 4, cutRight: false));
            Assert.Equal("**ab", Formats.String("ab", 4, useTotalLength: true, padRight: false, paddingChar: '*'));
            // Each line break, \n or \r, becomes one space.
            Assert.Equal("a b c", Formats.String("a\nb\rc", removeLineBreaks: true));
            // The code goes in brackets before the trimmed name, or after it when the third
            // argument is true.
            Assert.Equal("[A1] Name", Formats.CodeAndName("A1", " Name "));
            Assert.Equal("Name [A1]", Formats.CodeAndName("A1", "Name", true));
            // CFG_Users counts as predefined, while ab_c and _Custom do not.
            Assert.True(Formats.IsPredefinedTableName("CFG_Users"));
            Assert.False(Formats.IsPredefinedTableName("ab_c"));
            Assert.False(Formats.IsPredefinedName("_Custom"));
        }

        [Fact]
        public void DatePatternsAreWidenedTo24Hours()
        {
            var culture = (CultureInfo)CultureInfo.InvariantCulture.Clone();
            culture.DateTimeFormat.ShortDatePattern = "d/M/yy";
            // The short pattern d/M/yy is widened to two-digit day and month and a four-digit
            // year. "g" becomes the date plus HH:mm, and in a custom pattern h, m and s become HH,
            // mm and ss while tt is kept.
            Assert.Equal("dd/MM/yyyy", Formats.DatePattern(culture));
            Assert.Equal("dd/MM/yyyy HH:mm", Formats.CheckDateTimePattern("g", culture));
            Assert.Equal("dd-MM-yyyy HH:mm:ss tt", Formats.CheckDateTimePattern("d-M-yy h:m:s tt", culture));
            // Six digits are read as year, month and day, so 240315 is 15 March 2024.
            Assert.Equal(new DateTime(2024, 3, 15), Formats.DateExtraShort("240315"));
            // A fiscal year starting in January is named by its year; one starting in July is
            // named by its first and last months, July 2023 to June 2024.
            Assert.Equal("2024", Formats.StandardExerciseName(new DateTime(2024, 1, 1)));
            Assert.Equal("07/2023 - 06/2024", Formats.StandardExerciseName(new DateTime(2023, 7, 1)));
            // Well-formed markup comes back indented by two spaces per level, and text that cannot
            // be parsed comes back unchanged.
            Assert.Contains("  <b>1</b>", Formats.XML("<a><b>1</b></a>"));
            Assert.Equal("not <xml", Formats.XML("not <xml"));
        }

        [Fact]
        public void AccountingAccountsExpandDotsAndPrefixes()
        {
            // A dot expands to zeros up to the account length, so 43.12 with length 8 gives 43,
            // four zeros, then 12. With the last argument true, 43 is filled on the right.
            // "4.3.1", with two dots, is returned as written.
            Assert.Equal("43000012", Formats.AccountingAccount("43.12", 8, false));
            Assert.Equal("43000000", Formats.AccountingAccount("43", 8, true));
            Assert.Equal("4.3.1", Formats.AccountingAccount("4.3.1", 8, false));
            // An account that starts with a dot fails the check.
            Assert.False(Formats.CheckDotInAccountingAccount(".4312", 8));
            // A suffix and a prefix are joined with zeros between them to fill the length; the
            // trailing 10 makes the dotted account reach 10 digits instead of 8.
            Assert.Equal("43000012", Formats.AccountingAccount(8, "12", "43"));
            Assert.Equal("4300001200", Formats.AccountingAccount(8, "4300.12", null, 10));
            // The prefix 43T with suffix 57 gives 43000057. A supplier prefix with a null suffix
            // throws HandledException, and so does a four-digit account checked against length 8.
            Assert.Equal("43000057", Formats.AccountingAccountPropertySuffix(8, PropertyDocumentType.Customer, "43T", "57"));
            Assert.Throws<HandledException>(() => Formats.AccountingAccountPropertySuffix(8, PropertyDocumentType.Supplier, "40T", null));
            Assert.Throws<HandledException>(() => Formats.CheckAccountDigits("4300", 8));
        }

        [Fact]
        public void FormatSettingsBuildAndParseFormatStrings()
        {
            // The currency placed after the number and parentheses for negatives build two
            // sections, with the symbol after the closing parenthesis.
            var numeric = new FormatNumeric { ThousandsSeparator = true, Decimals = 2, SymbolCurrency = "€", SymbolCurrencyPosition = FormatSymbolPosition.AfterExternal, StyleNegative = FormatNegativeStyle.Parenthesis };
            var format = numeric.GetFormat();
            Assert.Equal("#,##0.00€;(#,##0.00)€", format);
            Assert.Equal("(1,234.50)€", (-1234.5m).ToString(format, CultureInfo.InvariantCulture));
            // Without the thousands separator the pattern starts with ###0.
            Assert.Equal("###0.00", new FormatNumeric { Decimals = 2 }.GetFormat());

            // Parsing the built string recovers each setting and rebuilds the same string, so
            // GetFormat and the parser must stay in step.
            var parsed = new FormatSettings(format);
            Assert.True(parsed.Numeric.ThousandsSeparator);
            Assert.Equal(2, parsed.Numeric.Decimals);
            Assert.Equal("€", parsed.Numeric.SymbolCurrency);
            Assert.Equal(FormatNegativeStyle.Parenthesis, parsed.Numeric.StyleNegative);
            Assert.Equal(format, parsed.GetFormatNumeric());
            // The third section is the zero text only; its "-" does not change the negative style.
            var zeroText = new FormatSettings("#,##0.00;(#,##0.00);-");
            Assert.Equal(new object[] { FormatNegativeStyle.Parenthesis, "-" }, new object[] { zeroText.Numeric.StyleNegative, zeroText.Numeric.StringZero });

            // Year-month-day order with "-" gives yyyy-MM-dd. The 12-hour mode writes hh, AmPm
            // After appends " tt", and StyleSecond None leaves out the seconds.
            Assert.Equal("yyyy-MM-dd", new FormatDate { DateOrder = FormatDateOrder.YearMonthDay, Separator = "-" }.GetFormat());
            Assert.Equal("hh.mm tt", new FormatTime { Separator = ".", StyleSecond = FormatValueStyle.None, StyleModeHours = FormatHoursMode.Hours12, StyleAmPm = FormatAmPmStyle.After }.GetFormat());
            // MM/dd/yy is read as month-day-year with a short year, and the lack of ss means no
            // seconds.
            var dateTime = new FormatSettings("MM/dd/yy HH:mm");
            Assert.Equal(FormatDateOrder.MonthDayYear, dateTime.Date.DateOrder);
            Assert.Equal(FormatValueStyle.Short, dateTime.Date.StyleYear);
            Assert.Equal(FormatValueStyle.None, dateTime.Time.StyleSecond);
            Assert.Equal("MM/dd/yy HH:mm", dateTime.GetFormatDateTime());
            // Month and year alone keep the day-month-year order, which starts with the missing day.
            Assert.Equal("MM/yyyy", new FormatSettings("MM/yyyy").GetFormatDate());
        }
    }
}
