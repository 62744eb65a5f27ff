/*
 * Carries an email request (reply-to, recipient, subject, body and an HTML flag) as a plain data
 * contract. It does not derive from BindableCore, so its auto-properties have no setter logic.
 */
using System;
using System.Runtime.Serialization;

namespace Welvitia.Core.Models
{
    [Serializable]
    [DataContract]
    public class SendEmailInternal
    {
        [DataMember(Order = 1)]
        public string ReplyTo { get; set; }

        [DataMember(Order = 2)]
        public string To { get; set; }

        [DataMember(Order = 3)]
        public string Subject { get; set; }

        [DataMember(Order = 4)]
        public string Body { get; set; }

        [DataMember(Order = 5)]
        public bool IsBodyHtml { get; set; }
    }
}
