using System;

namespace Welvitia.Core.Recurrence
{
    /// <summary>
    ///     Defines a recurrence pattern (daily, weekly, monthly or yearly)
    /// </summary>
    public interface IRecurrencePattern
    {
        /// <summary>
        /// Gets the next date.
        /// </summary>
        /// <param name="lastExecution">The last execution.</param>
        /// <param name="currentDate">The current date.</param>
        /// <returns></returns>
        DateTime GetNextDate(DateTime lastExecution, DateTime currentDate);

        /// <summary>
        /// Validates that the date belongs to the pattern.
        /// </summary>
        /// <param name="date">The date.</param>
        /// <returns></returns>
        bool ValidateDate(DateTime date);

        /// <summary>
        /// Gets the pattern as a text.
        /// </summary>
        /// <returns></returns>
        string ToChar();
    }
}
