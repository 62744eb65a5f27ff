using System;
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    /// <summary>
    /// Tarea de notificación con sus adjuntos.
    /// </summary>
    [Serializable]
    [DataContract]
    public class NotificationTask
    {
        [DataMember] public List<NotificationAttachment> AttachmentsList { get; set; }
    }

    /// <summary>
    /// Internal notification task, whose attachments are internal ones.
    /// </summary>
    [Serializable]
    [DataContract]
    public class NotificationTaskInternal : NotificationTask
    {
        [DataMember] public new List<NotificationAttachmentInternal> AttachmentsList { get; set; }
    }

    /// <summary>
    /// Adjunto de una tarea de notificación.
    /// </summary>
    [Serializable]
    [DataContract]
    public class NotificationAttachment
    {
    }

    /// <summary>
    /// Internal notification attachment.
    /// </summary>
    [Serializable]
    [DataContract]
    public class NotificationAttachmentInternal : NotificationAttachment
    {
    }

    /// <summary>
    /// Configuración del informe de un adjunto.
    /// </summary>
    [Serializable]
    [DataContract]
    public class AttachmentReportSettings
    {
        [DataMember] public ParametersDictionary ReportParameters { get; set; }
    }
}
