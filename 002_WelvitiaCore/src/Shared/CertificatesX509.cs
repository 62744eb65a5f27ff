/*
 * Loads, checks, reads and uses X.509 certificates. A certificate comes either from a file or from
 * a selection dialog over the current user's personal store. CheckCertificateIsValid then tests
 * the dates, the private key and optionally the revocation chain, throwing HandledException on the
 * first failure. CreateSignPKCS produces a CMS signature with the certificate, and GetProperties
 * copies its fields and pulls a company name and a VAT number out of the subject.
 */
using Welvitia.Core;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Models;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;

namespace Welvitia.Core.Shared
{
    public class CertificatesX509
    {
        public static X509Certificate2 GetCertificateFromFile(
            string path,
            string password,
            X509KeyStorageFlags flags = X509KeyStorageFlags.MachineKeySet | X509KeyStorageFlags.Exportable)
        {
            // A missing file yields null rather than an exception, but a wrong password or
            // unreadable file still throws from the X509Certificate2 constructor.
            if (!File.Exists(path))
                return null;

            X509Certificate2 x509Certificate = new X509Certificate2(path, password, flags);

            return x509Certificate;
        }

        public static X509Certificate2 GetCertificateFromStore()
        {
            X509Certificate2 x509Certificate = null;

            X509Store storeMy = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            // OpenExistingOnly avoids creating the store. The dialog allows a single choice, and
            // cancelling leaves the collection empty, so null is returned.
            storeMy.Open(OpenFlags.OpenExistingOnly);

            X509Certificate2Collection selectCollection = X509Certificate2UI.SelectFromCollection(
                storeMy.Certificates,
                Properties.Resources.Certificate_WindowTitle,
                Properties.Resources.Certificate_WindowMessage,
                X509SelectionFlag.SingleSelection
            );

            if (selectCollection.Count > 0)
                x509Certificate = selectCollection[0];

            storeMy.Close();

            return x509Certificate;
        }

        public static void CheckCertificateIsValid(X509Certificate2 certificate, bool revocationCheck = true)
        {
            // A null certificate passes silently. The dates are compared against local time, and a
            // certificate whose NotBefore is still ahead is rejected before expiry is checked.
            if (certificate == null) return;

            if (certificate.NotBefore > DateTime.Now)
                throw new HandledException(string.Format(Properties.Resources.Certificate_CheckNotValid, certificate.NotBefore));

            if (certificate.NotAfter < DateTime.Now)
                throw new HandledException(string.Format(Properties.Resources.Certificate_CheckExpired, certificate.NotAfter));

            if (!certificate.HasPrivateKey)
                throw new HandledException(Properties.Resources.Certificate_NotHasPrivateKey);

            if (revocationCheck)
            {
                using (X509Chain chain = new X509Chain())
                {
                    // Revocation is checked online for every chain element except the root, so
                    // this step needs network access. On failure, every chain status text is
                    // joined with commas into the message.
                    chain.ChainPolicy.RevocationMode = X509RevocationMode.Online;
                    chain.ChainPolicy.VerificationFlags = X509VerificationFlags.NoFlag;
                    chain.ChainPolicy.RevocationFlag = X509RevocationFlag.ExcludeRoot;
                    var isValid = chain.Build(certificate); 

                    if (!isValid)
                    {
                        var err = string.Join(", ", chain.ChainStatus.Select(status => status.StatusInformation));
                        throw new HandledException(string.Format(Properties.Resources.Certificate_Invalid, err));
                    }
                }
            }
        }

        public static byte[] CreateSignPKCS(byte[] message, X509Certificate2 certificate, bool detached)
        {
            //Obtenemos el sobre asociado al mensaje de texto para crear la  firma binaria a dicho mensaje
            ContentInfo contenido = new ContentInfo(message);

            //Firmamos
            SignedCms signedCms = new SignedCms(contenido, detached);

            //Obtenemos el certificado que nos proporciona la firma
            CmsSigner cmsSigner = new CmsSigner(certificate);
            // Only the signer's own certificate is embedded, not its issuers. With detached set to
            // true, the message bytes are left out of the encoded result and must be supplied
            // separately to verify it.
            cmsSigner.IncludeOption = X509IncludeOption.EndCertOnly;

            //Obtenemos la firma
            signedCms.ComputeSignature(cmsSigner, false);

            //Codificamos el mensaje con la firma a un array de bytes para poder incluirlo en el mensaje SOAP en base64.
            //Devolvemos el array de bytes que contiene la firma integrada en el mensaje original.
            return signedCms.Encode();
        }

        public static CertificatesX509Properties GetProperties(X509Certificate2 certificate)
        {
            CertificatesX509Properties info = new CertificatesX509Properties();
            info.CompanyName = string.Empty;
            info.Subject = certificate.Subject;
            info.Issuer = certificate.Issuer;
            info.Version = certificate.Version;
            info.NotBefore = certificate.NotBefore;
            info.NotAfter = certificate.NotAfter;
            info.Thumbprint = certificate.Thumbprint;
            info.SerialNumber = certificate.SerialNumber;
            info.FriendlyName = certificate.FriendlyName;

            // Subject pieces that don't split into exactly one name and one value are skipped.
            Dictionary<string, string> subjects = new Dictionary<string, string>();
            foreach (string subject in Strings.ToListOfString(certificate.Subject, ","))
            {
                string[] values = Strings.SplitTrim(subject, "=");

                if (values.Count() != 2)
                {
                    continue;
                }

                // A repeated attribute name keeps its first value.
                if (!subjects.ContainsKey(values[0]))
                    subjects.Add(values[0], values[1]);
            }

            // The organisation (O) takes priority over the common name (CN) for CompanyName, and
            // if neither is present CompanyName stays empty.
            if (subjects.ContainsKey("O"))
                info.CompanyName = subjects["O"];

            else if (subjects.ContainsKey("CN"))
                info.CompanyName = subjects["CN"];

            // OID.2.5.4.97 (organizationIdentifier) is preferred over SERIALNUMBER, and if neither
            // is present VATNumber is left unset.
            if (subjects.ContainsKey("OID.2.5.4.97"))
                info.VATNumber = subjects["OID.2.5.4.97"];

            else if (subjects.ContainsKey("SERIALNUMBER"))
                info.VATNumber = subjects["SERIALNUMBER"];


            // Double quotes that wrap subject values are removed from the company name.
            info.CompanyName = info.CompanyName.Replace("\"", "");

            return info; 
        }

    }
}
