/*
 * Lists period kinds from a day up to a year, the accounting period and exercise, and a customized
 * option, each tied to a localized resource description. No member has an explicit number, so the
 * values run from 0 to 6 in declared order, and reordering the members changes them.
 */
using System.Security.Policy;
using Welvitia.Core.Properties;

namespace Welvitia.Core
{
    public enum AccountingPeriodType
    {
        [LocalizedDescription("Day", typeof(Resources))]
        Day,        // Período diario
        [LocalizedDescription("Month", typeof(Resources))]
        Month,      // Período mensual
        [LocalizedDescription("Quarter", typeof(Resources))]
        Quarter,    // Período trimestral
        [LocalizedDescription("Year", typeof(Resources))]
        Year,       // Período anual
        [LocalizedDescription("Accounting_Period", typeof(Resources))]
        AccountingPeriod, // Período Contable
        [LocalizedDescription("Accounting_Exercise", typeof(Resources))]
        AccountingExercise, // Ejercicio Contable

        [LocalizedDescription("Customized", typeof(Resources))]
        Customized, // Personalizado
    }
}
