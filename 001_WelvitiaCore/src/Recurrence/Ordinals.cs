namespace Welvitia.Core.Recurrence
{
    /// <summary>
    ///     Define enum for ordinals
    /// </summary>
    public enum Ordinals
    {
        /// <summary>
        /// The first
        /// </summary>
        First = 1,
        /// <summary>
        /// The second
        /// </summary>
        Second = 2,
        /// <summary>
        /// The third
        /// </summary>
        Third = 3,
        /// <summary>
        /// The fourth
        /// </summary>
        Fourth = 4,
        /// <summary>
        /// The last
        /// </summary>
        Last = 0
    }
}
