namespace Welvitia.Core
{
    /// <summary>
    /// Extension de <see cref="NotificationAttachmentType"/>.
    /// </summary>
    public static class NotificationAttachmentTypeExtension
    {
        /// <summary>
        /// Devolvemos la extensión la extension de la tipología.
        /// </summary>
        /// <param name="type">Tipo.</param>
        public static string AllowedExtension(this NotificationAttachmentType type)
        {
            // Only DynamicContent, ReportContent and FormContent have a client extension. Any
            // other type falls through to an empty string.
            switch (type)
            {
                case NotificationAttachmentType.DynamicContent:
                    return "xlsx";
                case NotificationAttachmentType.ReportContent:
                case NotificationAttachmentType.FormContent:
                    return "pdf";
                default:
                    break;
            }
            return string.Empty;
        }

        /// <summary>
        /// Devolvemos la extensión permitida para el servidor.
        /// </summary>
        public static string AllowedServerExtension(this NotificationAttachmentType type)
        {
            // Only DynamicContent accepts server files, as a comma-separated pair. Every other
            // type returns an empty string.
            switch (type)
            {
                case NotificationAttachmentType.DynamicContent:
                    return "xls,xlsx";
                default:
                    break;
            }
            return string.Empty;
        }
    }
}
