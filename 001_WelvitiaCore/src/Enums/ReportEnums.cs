namespace Welvitia.Core
{
    /// <summary>
    /// Agrupación de un listado (ListingGroup.GroupType, column Condicion).
    /// </summary>
    public enum ReportGroupType
    {
        Value,
        Day,
        Month,
        Quarter,
        Year
    }

    /// <summary>
    /// Orden de un grupo de listado (column Orden).
    /// </summary>
    public enum ReportOrderType
    {
        Ascending,
        Descending
    }

    /// <summary>
    /// Encabezado de un grupo de listado (column Encabezado).
    /// </summary>
    public enum ReportGroupHeaderType
    {
        None,
        Text
    }

    /// <summary>
    /// Pie de un grupo de listado (column Pie).
    /// </summary>
    public enum ReportGroupFooterType
    {
        None,
        Totals
    }
}
