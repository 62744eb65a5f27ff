/*
 * Distinguishes internal from email notification tasks, each with a localized display description
 * from Resources.
 */
using Welvitia.Core.Properties;

namespace Welvitia.Core
{
	public enum NotificationTaskType
	{
		[LocalizedDescription("NotificationTasks_TypeInternal", typeof(Resources))]
		Internal = 0,

		[LocalizedDescription("NotificationTasks_TypeEmail", typeof(Resources))]
		Email = 1
	}
}
