using System;
using System.ComponentModel;

namespace Welvitia.Core.Recurrence.Period
{
    /// <summary>
    ///     Defines a period for a monthly object
    /// </summary>
    public interface IExecutionMonthlyPeriod : INotifyPropertyChanged
    {
        /// <summary>
        ///     Validates the model.
        /// </summary>
        void ValidateModel();

        /// <summary>
        /// Gets the next date.
        /// </summary>
        /// <param name="lastExecution">The last execution.</param>
        /// <param name="currentDate">The current date.</param>
        /// <param name="every">The every.</param>
        /// <returns></returns>
        DateTime GetNextDate(DateTime lastExecution, DateTime currentDate, int every);
    }
}
