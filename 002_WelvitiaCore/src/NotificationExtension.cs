/*
 * Converts notification tasks and their attachments between the internal and public models in both
 * directions. Each method creates an empty target and passes source and target to
 * Reflection.SetPropertiesValues with instance, public and non-public binding flags. The task
 * converters name AttachmentsList in that call's third argument and then rebuild the list
 * themselves, calling the attachment converters below once per element, so task conversion depends
 * on them. The attachment converters pass null there and do nothing further.
 */
using System.Collections.Generic;
using System.Reflection;
using Welvitia.Core.Models;

namespace Welvitia.Core
{
    /// <summary>
    /// Convierte un <see cref="NotificationTaskInternal"/> en un <see cref="NotificationTask"/>.
    /// </summary>
    public static class NotificationTaskInternalExtension
    {
        /// <inheritdoc cref="NotificationTaskInternalExtension"/>
        /// <param name="value">Valor a convertir.</param>
        public static NotificationTask ToNotificationTask(this NotificationTaskInternal value)
        {
            NotificationTask result = new NotificationTask();
            Reflection.SetPropertiesValues(value, result, new[] { nameof(NotificationTaskInternal.AttachmentsList) }, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
            // When the source list is null the target's list is not touched here; a non-null but
            // empty source yields an empty new list.
            if (value.AttachmentsList != null)
            {
                result.AttachmentsList = new List<NotificationAttachment>();
                foreach (var attachment in value.AttachmentsList)
                {
                    // Each element goes through ToNotificationAttachment, so the result list holds
                    // newly created attachments, not the source's objects.
                    result.AttachmentsList.Add(attachment.ToNotificationAttachment());
                }
            }
            return result;
        }

        /// <summary>
        /// Convierte un <see cref="NotificationTask"/> a un <see cref="NotificationTaskInternal"/>.
        /// </summary>
        /// <param name="value">Valor a convertir.</param>
        public static NotificationTaskInternal ToNotificationTaskInternal(this NotificationTask value)
        {
            NotificationTaskInternal result = new NotificationTaskInternal();
            Reflection.SetPropertiesValues(value, result, new[] { nameof(NotificationTask.AttachmentsList) }, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
            // Same rule as the opposite direction: a null source list skips this step, and each
            // element is converted with ToNotificationAttachmentInternal.
            if (value.AttachmentsList != null)
            {
                result.AttachmentsList = new List<NotificationAttachmentInternal>();
                foreach (var attachment in value.AttachmentsList)
                {
                    result.AttachmentsList.Add(attachment.ToNotificationAttachmentInternal());
                }
            }
            return result;
        }
    }

    /// <summary>
    /// Convierte un <see cref="NotificationAttachmentInternal"/> en un <see cref="NotificationAttachment"/>.
    /// </summary>
    public static class NotificationAttachmentInternalExtension
    {
        /// <inheritdoc cref="NotificationAttachmentInternalExtension"/>
        /// <param name="value">Valor a convertir.</param>
        public static NotificationAttachment ToNotificationAttachment(this NotificationAttachmentInternal value)
        {
            NotificationAttachment result = new NotificationAttachment();
            // Null in the third argument, unlike the task converters, leaves no follow-up step;
            // the result is returned straight after this call.
            Reflection.SetPropertiesValues(value, result, null, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
            return result;
        }

        /// <summary>
        /// Convierte un <see cref="NotificationAttachment"/> a un <see cref="NotificationAttachmentInternal"/>.
        /// </summary>
        /// <param name="value">Valor a convertir.</param>
        public static NotificationAttachmentInternal ToNotificationAttachmentInternal(this NotificationAttachment value)
        {
            NotificationAttachmentInternal result = new NotificationAttachmentInternal();
            Reflection.SetPropertiesValues(value, result, null, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
            return result;
        }
    }
}
