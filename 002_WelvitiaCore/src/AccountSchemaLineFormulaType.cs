/*
 * Two kinds of accounting schema line formula: a formula between lines or a sum of accounts. Each
 * has a localized description key and a one-letter reference value, F or C.
 */
namespace Welvitia.Core
{
    public enum AccountSchemaLineFormulaType
    {
        [LocalizedDescription("Finance_AccountingSchema_FormulaType_RowFormula", typeof(Welvitia.Core.Properties.Resources))]
        [ReferenceValue("F")]
        RowFormula,         // Fórmula entre líneas - EnumAccountSchemaLineFormulaType.RowFormula

        [LocalizedDescription("Finance_AccountingSchema_FormulaType_AccountsSummary", typeof(Welvitia.Core.Properties.Resources))]
        [ReferenceValue("C")]
        AccountsSummary        // Suma de Conceptos
    }
}
