/*
 * Account level, ledger or subledger, with one-letter reference values M and A.
 */
namespace Welvitia.Core
{
    public enum AccountingAccountType
    {
        [ReferenceValue("M")]
        Ledger,
        [ReferenceValue("A")]
        Subledger
    }
}
