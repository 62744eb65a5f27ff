/*
 * Tests the certificate helpers with self-signed RSA certificates made by Mono's
 * X509CertificateBuilder and packed into a password-protected PKCS#12 blob. The helper loads a
 * certificate either from memory or by writing the blob to a file and reading it back through
 * CertificatesX509.GetCertificateFromFile. The first test covers file loading, reading company
 * data from the subject, the validity check, and attached and detached CMS signatures, which
 * SignedCms verifies. The second test covers the validity errors: expired, not yet valid, no
 * private key and untrusted chain. It also covers the CN fallback for the company name.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using Mono.Security.X509;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Shared;
using Xunit;
using R = Welvitia.Core.Properties.Resources;

namespace Welvitia.Core.Tools.Tests
{
    public class CertificateTests
    {
        // A self-signed certificate with its private key, as PFX (Mono has no CertificateRequest).
        private static X509Certificate2 SelfSigned(string subject, DateTime notBefore, DateTime notAfter, string path = null)
        {
            // A fresh 2048-bit key is made on each call. The same key is both the subject public
            // key and the signer, so issuer and subject match and the certificate is self-signed.
            var rsa = new RSACryptoServiceProvider(2048);
            // GUID bytes give each certificate its own serial. The local dates are turned into UTC
            // before the builder encodes them.
            var builder = new X509CertificateBuilder(3)
            {
                SerialNumber = Guid.NewGuid().ToByteArray(),
                IssuerName = subject,
                SubjectName = subject,
                NotBefore = notBefore.ToUniversalTime(),
                NotAfter = notAfter.ToUniversalTime(),
                SubjectPublicKey = rsa,
                Hash = "SHA256"
            };
            var pfx = new PKCS12 { Password = "clave" };
            // Signing with the subject's own key is what makes the certificate self-signed.
            pfx.AddCertificate(new Mono.Security.X509.X509Certificate(builder.Sign(rsa)));
            // The key bag is what gives the loaded certificate a private key. The later
            // HasPrivateKey assertion and the signing steps depend on it.
            pfx.AddPkcs8ShroudedKeyBag(rsa);
            // Without a path the blob is opened in memory with the same password. With a path it
            // goes through the file loader under test.
            if (path == null) return new X509Certificate2(pfx.GetBytes(), "clave");
            File.WriteAllBytes(path, pfx.GetBytes());
            return CertificatesX509.GetCertificateFromFile(path, "clave");
        }

        [Fact]
        public void CertificateLoadsFromFileAndSignsMessages()
        {
            // A unique temp name keeps test runs apart, and the finally block removes the file.
            string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".pfx");
            try
            {
                X509Certificate2 certificate = SelfSigned("CN=Prueba, O=Empresa SL, SERIALNUMBER=B12345678", DateTime.Now.AddDays(-1), DateTime.Now.AddDays(30), path);
                Assert.True(certificate.HasPrivateKey);
                // A file that does not exist gives null rather than an exception.
                Assert.Null(CertificatesX509.GetCertificateFromFile(path + ".none", "clave"));

                // The expected values show that O becomes CompanyName and SERIALNUMBER becomes
                // VATNumber.
                var properties = CertificatesX509.GetProperties(certificate);
                Assert.Equal("Empresa SL", properties.CompanyName);
                Assert.Equal("B12345678", properties.VATNumber);
                Assert.Equal(certificate.Thumbprint, properties.Thumbprint);

                // With false, this in-date certificate that holds its key passes without throwing,
                // although nothing trusts it.
                CertificatesX509.CheckCertificateIsValid(certificate, false);

                byte[] message = Encoding.UTF8.GetBytes("<factura/>");
                var attached = new SignedCms();
                // With false the content is embedded in the signature. CheckSignature(true) checks
                // only the signature, not the chain, so the self-signed signer is accepted.
                attached.Decode(CertificatesX509.CreateSignPKCS(message, certificate, false));
                attached.CheckSignature(true);
                Assert.Equal(message, attached.ContentInfo.Content);
                // The signer's certificate travels inside the CMS message.
                Assert.Equal(certificate.Thumbprint, attached.SignerInfos[0].Certificate.Thumbprint);

                // Detached: the verifier brings the message; another message fails.
                byte[] signature = CertificatesX509.CreateSignPKCS(message, certificate, true);
                // The true argument marks the CMS as detached, so the content given here is what
                // gets verified.
                var detached = new SignedCms(new ContentInfo(message), true);
                detached.Decode(signature);
                detached.CheckSignature(true);
                var tampered = new SignedCms(new ContentInfo(Encoding.UTF8.GetBytes("<otra/>")), true);
                tampered.Decode(signature);
                Assert.ThrowsAny<CryptographicException>(() => tampered.CheckSignature(true));
            }
            finally { File.Delete(path); }
        }

        [Fact]
        public void CertificateValidityChecks()
        {
            // A null certificate is accepted silently.
            CertificatesX509.CheckCertificateIsValid(null);

            X509Certificate2 expired = SelfSigned("CN=Caducado", DateTime.Now.AddDays(-30), DateTime.Now.AddDays(-1));
            // The certificate ended a day ago, and its NotAfter is formatted into the message.
            Assert.Equal(string.Format(R.Certificate_CheckExpired, expired.NotAfter), Assert.Throws<HandledException>(() => CertificatesX509.CheckCertificateIsValid(expired, false)).Message);

            X509Certificate2 future = SelfSigned("CN=Futuro", DateTime.Now.AddDays(1), DateTime.Now.AddDays(30));
            // NotBefore is tomorrow, so the certificate is not valid yet.
            Assert.Equal(string.Format(R.Certificate_CheckNotValid, future.NotBefore), Assert.Throws<HandledException>(() => CertificatesX509.CheckCertificateIsValid(future, false)).Message);

            X509Certificate2 valid = SelfSigned("CN=Solo Nombre", DateTime.Now.AddDays(-1), DateTime.Now.AddDays(30));
            // With no O in the subject, CompanyName falls back to the CN.
            Assert.Equal("Solo Nombre", CertificatesX509.GetProperties(valid).CompanyName);
            // OU values do not take part; the CN is still used.
            Assert.Equal("Dos Unidades", CertificatesX509.GetProperties(SelfSigned("CN=Dos Unidades, OU=Ventas, OU=Madrid", DateTime.Now.AddDays(-1), DateTime.Now.AddDays(30))).CompanyName);
            // Building from RawData keeps only the DER certificate, so the private key is lost.
            var publicOnly = new X509Certificate2(valid.RawData);
            Assert.Equal(R.Certificate_NotHasPrivateKey, Assert.Throws<HandledException>(() => CertificatesX509.CheckCertificateIsValid(publicOnly, false)).Message);
            // A self-signed root is not trusted, so the chain check refuses it.
            Assert.Throws<HandledException>(() => CertificatesX509.CheckCertificateIsValid(valid));
        }
    }
}
