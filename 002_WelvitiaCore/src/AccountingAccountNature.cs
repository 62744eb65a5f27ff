/*
 * Account nature, balance or profit and loss, with one-letter reference values B and R.
 */
namespace Welvitia.Core
{
    public enum AccountingAccountNature
    {
        [ReferenceValue("B")]
        Balance,
        [ReferenceValue("R")]
        ProfitAndLost
    }
}
