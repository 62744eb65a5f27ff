/*
 * Builds an AccountingEntryDraft from an AccountingEntryDraftInternal by passing both to
 * Reflection.SetPropertiesValues with Analytical named in its third argument, then filling
 * Analytical itself.
 */
using Welvitia.Core.Models;
using System.Collections.Generic;
using System.Reflection;

namespace Welvitia.Core
{
    /// <summary>
    /// Convierte un <see cref="AccountingEntryDraftInternal"/> en un <see cref="AccountingEntryDraft"/>.
    /// </summary>
    public static class AccountingEntryDraftInternalExtension
    {
        /// <inheritdoc cref="AccountingEntryDraftInternalExtension"/>
        /// <param name="value">Valor a convertir.</param>
        public static AccountingEntryDraft ToAccountingEntry(this AccountingEntryDraftInternal value)
        {
            AccountingEntryDraft result = new AccountingEntryDraft();
            Reflection.SetPropertiesValues(value, result, new[] { nameof(AccountingEntryDraftInternal.Analytical) }, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
            // A null source list leaves result.Analytical as the earlier call left it; otherwise a
            // new list gets each source element unconverted, so the two objects share elements but
            // not the list.
            if (value.Analytical != null)
            {
                result.Analytical = new List<Analytical>();
                foreach (var analytic in value.Analytical)
                {
                    result.Analytical.Add(analytic);
                }
            }
            return result;
        }
    }
}
