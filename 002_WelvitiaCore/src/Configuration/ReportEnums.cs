namespace Welvitia.Core.Configuration
{
    /// <summary>
    /// Tipo de informe del asistente.
    /// </summary>
    public enum ReportType
    {
        Unknown,
        Information,
        Listing
    }

    /// <summary>
    /// Alineación de un campo en un informe. The value is the alignment number of the field
    /// (Utils.GetTypeReportAlignmentField: 1 right, 2 center, otherwise left).
    /// </summary>
    public enum ReportAlignmentType
    {
        Left = 0,
        Right = 1,
        Center = 2
    }

    /// <summary>
    /// Estilo de presentación de un campo de tabla (Utils.GetStyleFormat).
    /// </summary>
    public enum TableFieldStyle
    {
        None,
        Byte,
        Short,
        Integer,
        Long,
        Decimal,
        Date,
        TimeShort,
        Time,
        DateTime,
        DateTimeOffset
    }
}
