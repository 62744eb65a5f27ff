/*
 * Chooses which amount of an accounting schema line is used: balance, debit or credit. Each member
 * has a localized description key and a one-letter reference value.
 */
namespace Welvitia.Core
{
    public enum AccountSchemaLineAmountType
    {
        /// <summary>
        /// The three letters S, D and H are distinct, so each reference value maps back to exactly
        /// one member.
        /// </summary>
        [LocalizedDescription("Finance_Balance", typeof(Welvitia.Core.Properties.Resources))]
        [ReferenceValue("S")]
        Balance,        // Importe - EnumAccountSchemaLineAmountType.Balance

        [LocalizedDescription("Finance_Debit", typeof(Welvitia.Core.Properties.Resources))]
        [ReferenceValue("D")]
        Debit,          // Importe Debe - EnumAccountSchemaLineAmountType.Debit

        [LocalizedDescription("Finance_Credit", typeof(Welvitia.Core.Properties.Resources))]
        [ReferenceValue("H")]
        Credit          // Importe Haber - EnumAccountSchemaLineAmountType.Credit
    }
}
