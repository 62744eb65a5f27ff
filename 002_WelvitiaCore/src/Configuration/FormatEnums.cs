/*
 * Display-formatting choices for AM/PM markers, date order, hour mode, month style, negative
 * numbers, symbol position and value length. None is the first member only in FormatNegativeStyle,
 * so it is that enum's default value; in the other enums None comes last.
 */
namespace Welvitia.Core.Configuration
{
    public enum FormatAmPmStyle
    {
        Before,
        After,
        None
    }

    public enum FormatDateOrder
    {
        YearMonthDay,
        DayMonthYear,
        MonthDayYear
    }

    public enum FormatHoursMode
    {
        Hours12,
        Hours24,
    }

    public enum FormatMonthStyle
    {
        Number,
        TwoDigits,
        ShortName,
        LongName,
        None
    }

    public enum FormatNegativeStyle
    {
        None,
        Before,
        After,
        Parenthesis
    }

    public enum FormatSymbolPosition
    {
        BeforeInternal,
        BeforeExternal,
        AfterInternal,
        AfterExternal
    }

    public enum FormatValueStyle
    {
        Short,
        Long,
        None
    }
}
