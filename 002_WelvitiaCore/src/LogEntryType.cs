namespace Welvitia.Core
{
	public enum LogEntryType
	{
		/// <summary>
		/// Log messages are Information Messages
		/// </summary>
		Information,
		/// <summary>
		/// Log messages are Warning Messages
		/// </summary>
		Warning,
		/// <summary>
		/// Log messages are Error Messages
		/// </summary>
		Error
	}
}
