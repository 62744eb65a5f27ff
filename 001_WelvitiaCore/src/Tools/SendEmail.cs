/*
 * Builds and sends one email through SmtpClient: each SendEmail instance wraps one MailMessage and
 * one SmtpClient, and the To, CC and Bcc overloads, the attachment method and the properties all
 * write straight into those two objects. Recipient strings are split on commas or semicolons and
 * lowercased before each piece becomes a MailAddress. Server and sender settings come from the
 * parameterless constructor's defaults or from a semicolon-separated configuration string parsed
 * by AddConfig. Send hands the message to the client and reports failure through a ref exception
 * instead of throwing, and Dispose releases both objects.
 */
using System;
using System.Linq;
using System.Net.Mail;
using System.Net;

namespace Welvitia.Core.Tools
{
    public class SendEmail : IDisposable
    {
        private bool disposedValue;
        /// <summary>
        /// Created with the instance and shared by every recipient, attachment and property member;
        /// the Message setter can swap it for another instance.
        /// </summary>
        private MailMessage emailData = new MailMessage();
        private SmtpClient smtpServer = new SmtpClient();

        /// <summary>
        /// Points the client at an SMTP server on the local machine, port 25, without SSL and
        /// without setting credentials here.
        /// </summary>
        public SendEmail()
        {
            smtpServer.Host = "localhost";
            smtpServer.Port = 25;
            smtpServer.EnableSsl = false;
        }

        /// <summary>
        /// Keeps the host and port that SmtpClient starts with and lets AddConfig apply the
        /// configuration string; a string with only one field changes nothing, so those starting
        /// values stay.
        /// </summary>
        public SendEmail(string parameterEmail)
        {
            AddConfig(parameterEmail);
        }

        #region To
        /// <summary>
        /// With a single argument the compiler picks this overload over the one with the optional
        /// name, because it needs no default value filled in; the value is turned into a string by
        /// the project's converter and then split like any recipient list.
        /// </summary>
        public void ToAdd(object email) { if (email is not null) ToAdd(Convert.ValueToString(email)); }
        public void ToAdd(object email, object name = null) { if (email is not null) ToAdd(Convert.ValueToString(email), Convert.ValueToStringNullable(name, false)); }
        public void ToAdd(string email) { if (email is not null) foreach (string i in CheckEmailString(email)) if (!string.IsNullOrWhiteSpace(i)) emailData.To.Add(new MailAddress(i)); }

        public void ToAdd(string email, string name = null) {
            if (email is not null)
                foreach (string i in CheckEmailString(email))
                    if (!string.IsNullOrWhiteSpace(i))
                        if (string.IsNullOrWhiteSpace(name))
                            emailData.To.Add(new MailAddress(i));
                        else
                            emailData.To.Add(new MailAddress(i, name));
        }

        /// <summary>
        /// Copies the MailAddress objects as they are, without the splitting or lowercasing done by
        /// the string overloads.
        /// </summary>
        public void ToAdd(MailAddressCollection email) {
            if (email is not null) 
                foreach (MailAddress i in email) 
                    emailData.To.Add(i);
        }

        #endregion To

        #region To CC
        /// <summary>
        /// The CC overloads follow the same rules as the To overloads above, only writing into the
        /// CC collection.
        /// </summary>
        public void ToCC(object email) {
            if (email is not null)
                ToCC(Convert.ValueToString(email));
        }

        public void ToCC(object email, object name = null) {
            if (email is not null)
                ToCC(
                        Convert.ValueToString(email),
                        Convert.ValueToStringNullable(name, false)
                        );
        }

        public void ToCC(string email) {
            if (email is not null)
                foreach (string i in CheckEmailString(email))
                    if (!string.IsNullOrWhiteSpace(i))
                        emailData.CC.Add(new MailAddress(i));
        }

        public void ToCC(string email, string name = null) {
            if (email is not null)
                foreach (string i in CheckEmailString(email))
                    if (!string.IsNullOrWhiteSpace(i))
                        if (string.IsNullOrWhiteSpace(name))
                            emailData.CC.Add(new MailAddress(i));
                        else
                            emailData.CC.Add(new MailAddress(i, name));
        }

        public void ToCC(MailAddressCollection email) {
            if (email is not null)
                foreach (MailAddress i in email)
                    emailData.CC.Add(i);
        }

        #endregion To CC

        #region To Bcc
        /// <summary>
        /// The Bcc overloads follow the same rules as the To overloads above, only writing into the
        /// Bcc collection.
        /// </summary>
        public void ToBcc(object email) {
            if (email is not null)
                ToBcc(Convert.ValueToString(email));
        }

        public void ToBcc(object email, object name = null) {
            if (email is not null)
                ToBcc(
                    Convert.ValueToString(email),
                    Convert.ValueToStringNullable(name, false)
                    );
        }

        public void ToBcc(string email) {
            if (email is not null)
                foreach (string i in CheckEmailString(email))
                    if (!string.IsNullOrWhiteSpace(i))
                        emailData.Bcc.Add(new MailAddress(i));
        }

        public void ToBcc(string email, string name = null) {
            if (email is not null)
                foreach (string i in CheckEmailString(email))
                    if (!string.IsNullOrWhiteSpace(i))
                        if (string.IsNullOrWhiteSpace(name))
                            emailData.Bcc.Add(new MailAddress(i));
                        else
                            emailData.Bcc.Add(new MailAddress(i, name));
        }

        public void ToBcc(MailAddressCollection email) {
            if (email is not null)
                foreach (MailAddress i in email)
                    emailData.Bcc.Add(i);
        }

        #endregion To CCO

        /// <summary>
        /// file is a path opened by Attachment, and Name replaces the name the recipient sees; a
        /// null path adds nothing.
        /// </summary>
        public void AttachmentsAdd(string file, string fileName) {
            if (file is not null) {
                var attachedFile = new Attachment(file) { Name = fileName };
                emailData.Attachments.Add(attachedFile);
            }
        }
        
        #region Propiedad       
        public MailPriority Priority {
            get { return emailData.Priority; }
            set { emailData.Priority = value; }
        }

        public string Subject
        {
            get { return emailData.Subject; }
            set { emailData.Subject = value; }
        }

        public string Body
        {
            get { return emailData.Body; }
            set { emailData.Body = value; }
        }

        public bool IsBodyHtml {
            get { return emailData.IsBodyHtml; }
            set { emailData.IsBodyHtml = value; }
        }

        public MailAddress From {
            get { return emailData.From; }
            set { emailData.From = value; }
        }

        public string SMTPServerHost {
            get { return smtpServer.Host; }
            set { smtpServer.Host = value; }
        }

        public int SMTPServerPort {
            get { return smtpServer.Port; }
            set { smtpServer.Port = value; }
        }

        public bool SMTPServerEnableSsl {
            get { return smtpServer.EnableSsl; }
            set { smtpServer.EnableSsl = value; }
        }

        /// <summary>
        /// Asks the receiving mail client for a read receipt addressed to email by adding the
        /// Disposition-Notification-To header.
        /// </summary>
        public void SMTPServerNotification(string email) {
            emailData.Headers.Add("Disposition-Notification-To", email);
        }

        /// <summary>
        /// After a replacement every other member works on the new instance; the replaced one is no
        /// longer held here, so Dispose does not reach it.
        /// </summary>
        public MailMessage Message {
            get { return emailData; }
            set { emailData = value; }
        }

        public SmtpClient SMTP {
            get { return smtpServer; }
            set { smtpServer = value; }
        }

        #endregion

        /// <summary>
        /// Fields by position: 0 sender address, 1 display name, 2 user name, 3 password (possibly
        /// encrypted), 4 host, 5 port, 6 SSL flag, 7 receipt flag. A null string throws at Split.
        /// </summary>
        public void AddConfig(string parameterEmail) {
            string[] nomeCamp = parameterEmail.Split(';');
            // A single field, meaning no semicolon at all, configures nothing.
            if (nomeCamp.Count() > 1) {
                try {
                    // A sender set earlier is kept, so only the first configuration fills From.
                    if (emailData.From is null)
                        emailData.From = new MailAddress(nomeCamp[0], nomeCamp[1]);
                    // Exactly two fields mean sender only, with delivery through localhost; port
                    // and SSL stay as they were.
                    if (nomeCamp.Count() == 2)
                        SMTPServerHost = "localhost";
                    else {
                        // With more than two fields, at least five must be present, because
                        // indexes 3 and 4 are read without a length check; fewer raise an index
                        // error that the outer catch rethrows.
                        var password = nomeCamp[3];
                        if (!string.IsNullOrEmpty(password)) {
                            // If decryption throws, the empty catch leaves the field exactly as
                            // written, and that text becomes the password.
                            try {
                                var crypto = new Crypto();
                                password = crypto.Decrypt(Parameters.ValueKey(), password);
                            }
                            catch { }
                        }
                        smtpServer.Credentials = new NetworkCredential(nomeCamp[2], password);

                        SMTPServerHost = nomeCamp[4];
                        // The port falls back to 25 when the sixth field is missing or empty;
                        // non-numeric text makes Convert.ToInt32 throw.
                        if (nomeCamp.Count() > 5 && !string.IsNullOrEmpty(nomeCamp[5]))
                            SMTPServerPort = System.Convert.ToInt32(nomeCamp[5]);
                        else
                            SMTPServerPort = 25;

                        // Any converted value other than 0 turns SSL on, so "1" enables it, while
                        // "0" or an empty field leaves it off.
                        if (nomeCamp.Count() > 6 && !string.IsNullOrEmpty(nomeCamp[6]))
                            SMTPServerEnableSsl = Convert.ValueToInt16(nomeCamp[6]) == 0 ? false : true;
                        else
                            SMTPServerEnableSsl = false;

                        // Receipts are requested for the sender address taken from the first
                        // field.
                        if (nomeCamp.Count() > 7 && !string.IsNullOrEmpty(nomeCamp[7]))
                            // Notificação: disposition-notification-to
                            if (Convert.ValueToBoolean(Convert.ValueToInt16(nomeCamp[7])))
                                SMTPServerNotification(nomeCamp[0]);
                    }
                }
                catch (Exception ex) {
                    throw ex;
                }
            }
        }

        /// <summary>
        /// Returns true after a successful send and leaves exception untouched. On failure it
        /// returns false and sets exception to a wrapper whose message is "SendEmail: ", the
        /// SmtpClient message, two line breaks, then the inner message if there is one; the
        /// original stays as InnerException.
        /// </summary>
        public bool Send(ref Exception exception)
        {
            bool send = false;
            try {
                 smtpServer.Send(emailData);
                send = true;
            } catch (Exception ex) {
                exception = new Exception(string.Format("SendEmail: {0}\n\n{1}", ex.Message, ex.InnerException?.Message), ex);
            }
            return send;
        }

        private static string[] CheckEmailString(string email)
        {
            if (email.Contains(","))
                email = email.Replace(",", ";");
            return email.ToLower().Split(System.Convert.ToChar(";"));
        }

        #region IDisposable
        /// <summary>
        /// Disposes the message and client and drops the references. Afterwards any member that
        /// touches the message or client throws NullReferenceException.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            // The flag makes any repeated call do nothing.
            if (!disposedValue) {
                if (disposing) {
                    emailData?.Dispose();
                    smtpServer?.Dispose();
                }
                // The references are cleared even when disposing is false, so that path releases
                // nothing and only drops them.
                emailData = null;
                smtpServer = null;
            }
            disposedValue = true;
        }

        public void Dispose() {
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
