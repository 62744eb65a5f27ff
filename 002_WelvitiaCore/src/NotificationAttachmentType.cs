/*
 * Kinds of notification attachment content: fixed, dynamic, report or form, each with a localized
 * description key. Numeric values follow declaration order, from 0 to 3.
 */
using Welvitia.Core.Properties;

namespace Welvitia.Core
{
    public enum NotificationAttachmentType
    {
        [LocalizedDescription("NotificationTasks_FixedContent", typeof(Resources))]
        FixedContent,
        [LocalizedDescription("NotificationTasks_DynamicContent", typeof(Resources))]
        DynamicContent,
        [LocalizedDescription("NotificationTasks_ContentReport", typeof(Resources))]
        ReportContent,
        [LocalizedDescription("NotificationTasks_ContentForm", typeof(Resources))]
        FormContent
    }
}
