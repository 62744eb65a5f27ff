namespace Welvitia.Core
{
    /// <summary>
    /// Origen de un asiento contable.
    /// </summary>
    public enum AccountingEntrySourceType
    {
        FromAccountingDraft,
        FromSalesInvoice,
        FromSalesInvoiceGroup,
        FromPortfolio
    }

    /// <summary>
    /// Clase de código de origen de un apunte: cuenta contable o banco.
    /// </summary>
    public enum AccountingOriginType
    {
        Account,
        Bank
    }

    /// <summary>
    /// Impuesto de un apunte contable; Unknown when the line carries no tax code.
    /// </summary>
    public enum TaxType
    {
        Unknown,
        VAT,
        Retention
    }

    /// <summary>
    /// Forma de calcular la base de la retención. The value is the number stored in the
    /// database (DocumentsInternal.ToTaxRetentionCalculationType).
    /// </summary>
    public enum TaxRetentionCalculationType
    {
        StandardBasesOnly = 0,
        StandardBasesAndTaxes = 1,
        AllBasesOnly = 2,
        AllBasesAndTaxes = 3
    }

    /// <summary>
    /// Tratamiento del impuesto de un documento. The value is the number stored in
    /// Notas.CodTipoTratamientoImpuesto.
    /// </summary>
    public enum TaxTreatmentType
    {
        Normal = 0,
        IntraCommunityOperations = 1,
        Export = 2
    }
}
