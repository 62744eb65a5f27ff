namespace Welvitia.Core
{
    /// <summary>
    /// Tipos de línea de documento. ReferenceValue holds the code stored in the TipoLinea column
    /// (read back by Lines.Type). The Spanish members are older names of the same values.
    /// </summary>
    public enum LineType
    {
        [ReferenceValue("A")]
        Product = 0,
        [ReferenceValue("C")]
        Chapter = 1,
        [ReferenceValue("P")]
        Heading = 2,
        [ReferenceValue("T")]
        Comment = 3,

        #region Aliases

        /// <summary>Línea de artículo.</summary>
        [ReferenceValue("A")]
        Linea = Product,
        /// <summary>Cabecera de capítulo.</summary>
        [ReferenceValue("C")]
        CabeceraCapitulo = Chapter,
        /// <summary>Subcapítulo (partida).</summary>
        [ReferenceValue("P")]
        CabeceraCapituloslash = Heading,
        /// <summary>Partida o tarea de fase (CodPartida).</summary>
        [ReferenceValue("P")]
        PhaseTask = Heading

        #endregion
    }

    /// <summary>
    /// Campos de línea que el usuario ha modificado a mano. The value is the 1-based position of
    /// the field's flag in the CamposModificados string (see Lines.IsChangedField).
    /// </summary>
    public enum ChangeFieldLine
    {
        Precio = 1,
        PrecioMoneda = 2,
        PrecioIVA = 3,
        PrecioIVAMoneda = 4,
        PorcentajeDescuento = 5,
        PorcentajeIva = 6,
        Impuesto = 7,
        PVP = 8,
        PorcentajeMargenBeneficio = 9,
        PorcentajeAccesorios = 10,
        ImporteAccesorios = 11,
        PorcentajeAdministracion = 12,
        ImporteAdministracion = 13,
        UltimoCoste = 14,
        CosteMedioProveedor = 15,
        CosteMedioOtros = 16,
        FechaEntrega = 17,
        FechaEntregaPedido = 18,
        Almacen = 19,
        UnidadesCertificadas = 20
    }

    /// <summary>
    /// Avisos de stock al introducir una cantidad en una línea (Lines.CheckStockWarning).
    /// </summary>
    public enum StockWarningType
    {
        None,
        [LocalizedDescription("StockWarning_WithoutStock", typeof(Welvitia.Core.Properties.Resources))]
        WithoutStock,
        [LocalizedDescription("StockWarning_WithoutAvailableStock", typeof(Welvitia.Core.Properties.Resources))]
        WithoutAvailableStock,
        [LocalizedDescription("StockWarning_WithoutTheoreticalStock", typeof(Welvitia.Core.Properties.Resources))]
        WithoutTheoreticalStock,
        [LocalizedDescription("StockWarning_BelowSafetyStock", typeof(Welvitia.Core.Properties.Resources))]
        BelowSafetyStock,
        [LocalizedDescription("StockWarning_BelowAvailableSafetyStock", typeof(Welvitia.Core.Properties.Resources))]
        BelowAvailableSafetyStock,
        [LocalizedDescription("StockWarning_BelowTheoreticalSafetyStock", typeof(Welvitia.Core.Properties.Resources))]
        BelowTheoreticalSafetyStock,
        [LocalizedDescription("StockWarning_ExceedMaximumStock", typeof(Welvitia.Core.Properties.Resources))]
        ExceedMaximumStock,
        [LocalizedDescription("StockWarning_ExceedTheoreticalMaximumStock", typeof(Welvitia.Core.Properties.Resources))]
        ExceedTheoreticalMaximumStock
    }

    /// <summary>
    /// Detalle de impresión de una línea. The value is the number stored in the DetalleImpresion
    /// column.
    /// </summary>
    public enum LinePrintingDetail
    {
        Completo = 0,
        Partial = 1,
        WithArticles = 2
    }
}
