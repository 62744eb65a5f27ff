/*
 * Grid sort and summary choices; None is first in both, so default values mean none.
 */
namespace Welvitia.Core.Configuration
{
    public enum GridFieldSort
    {
        None,
        Ascending,
        Descending
    }

    public enum GridFieldSummaryType
    {
        None,
        Count,
        DistinctCount,
        Maximum,
        Minimum,
        Sum,
        Average
    }
}
