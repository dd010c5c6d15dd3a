/*
 * Builds, loads and exports X.509 certificates for a local TLS server.
 * CreateAndSaveSelfSignedServerCertificate makes a self-signed RSA certificate for the loopback
 * addresses and this machine's names, writes it as a password-protected PFX file and returns the
 * same bytes. LoadCertificate reads such a file back together with its private key. The other
 * methods export only the public part, as PEM text, a .crt file or raw DER bytes. The creating and
 * PEM methods log exceptions and return null, an empty string or nothing, while LoadCertificate
 * and GetPublicCertificateBytes let exceptions reach the caller.
 */
using System;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using NLog;

namespace UCommon.Miscellaneous
{
    public class CertificateHelper
    {
        /// <summary>
        /// The logger name is a fixed prefix plus the runtime type's full name, so a subclass logs
        /// under its own name; the logger is looked up again on every access.
        /// </summary>
        protected ILogger Logger => LogManager.GetLogger($"DraroNex.{GetType().FullName}");

        public X509Certificate2 LoadCertificate(string filename, string password)
        {
            // MachineKeySet keeps the private key in the machine key store rather than a user
            // profile, and Exportable lets that key be exported again; a wrong password or a
            // missing file throws to the caller.
            return new X509Certificate2(filename, password, X509KeyStorageFlags.MachineKeySet | X509KeyStorageFlags.Exportable);
        }

        /// <summary>
        /// Creates and saves the self signed server certificate.
        /// </summary>
        /// <returns>The certificate exported as PFX bytes.</returns>
        public byte[] CreateAndSaveSelfSignedServerCertificate(string path, string password)
        {
            // Stays null if any step below throws, so callers must treat null as failure.
            byte[] res = null;
            try
            {
                // SAN
                var builder = new SubjectAlternativeNameBuilder();
                // These names decide which addresses the certificate is valid for: IPv4 and IPv6
                // loopback, "localhost" and the machine name; clients using any other host name
                // fail the name check.
                builder.AddIpAddress(System.Net.IPAddress.Loopback);
                builder.AddIpAddress(System.Net.IPAddress.IPv6Loopback);
                builder.AddDnsName("localhost");
                builder.AddDnsName(Environment.MachineName);

                X500DistinguishedName distinguishedName = new X500DistinguishedName($"CN=DraroNex");

                using (RSA rsa = RSA.Create(2048))
                {
                    // Signs with SHA-256 and PKCS#1 v1.5 padding using the freshly generated
                    // 2048-bit key.
                    var request = new CertificateRequest(distinguishedName, rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);

                    // The false argument marks the key usage extension as non-critical.
                    request.CertificateExtensions.Add(
                           new X509KeyUsageExtension(X509KeyUsageFlags.DataEncipherment | X509KeyUsageFlags.KeyEncipherment | X509KeyUsageFlags.DigitalSignature, false));

                    // Limits the certificate to the server-authentication purpose, also
                    // non-critical.
                    request.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension(new OidCollection { new Oid("1.3.6.1.5.5.7.3.1") }, false));

                    request.CertificateExtensions.Add(builder.Build());

                    // Validity starts one day in the past so a client clock running slightly
                    // behind still accepts it, and runs 3650 days ahead.
                    var certificate = request.CreateSelfSigned(new DateTimeOffset(DateTime.UtcNow.AddDays(-1)), new DateTimeOffset(DateTime.UtcNow.AddDays(3650)));

                    var pfx = certificate.Export(X509ContentType.Pfx, password);

                    // Overwrites an existing file; a file left read-only by an earlier call makes
                    // this throw, which is logged and gives null.
                    File.WriteAllBytes(path, pfx);

                    // The file is marked read-only once written.
                    File.SetAttributes(path, FileAttributes.ReadOnly);

                    res = pfx;
                }
            }
            catch (Exception e)
            {
                Logger.Error(e);
            }

            return res;
        }

        /// <summary>
        /// Gets the public certificate.
        /// </summary>
        public string GetPublicCertificate(X509Certificate2 cert)
        {
            StringBuilder builder = new StringBuilder();

            try
            {
                builder.AppendLine("-----BEGIN CERTIFICATE-----");
                // Export(Cert) yields only the DER public certificate, no private key, and
                // InsertLineBreaks wraps the Base64 at 76 characters as PEM readers expect.
                builder.AppendLine(Convert.ToBase64String(cert.Export(X509ContentType.Cert), Base64FormattingOptions.InsertLineBreaks));
                builder.AppendLine("-----END CERTIFICATE-----");
            }
            catch (Exception e)
            {
                Logger.Error(e);
                // Clearing means a failure returns an empty string rather than a partial PEM
                // block.
                builder.Clear();
            }

            return builder.ToString();
        }

        /// <summary>
        /// Dumps the public certificate into a .crt file.
        /// </summary>
        /// <param name="filename"></param>
        /// <param name="cert"></param>
        public void WritePublicCertificate(string filename, X509Certificate2 cert)
        {
            try
            {
                StringBuilder builder = new StringBuilder();

                builder.AppendLine("-----BEGIN CERTIFICATE-----");
                builder.AppendLine(Convert.ToBase64String(cert.Export(X509ContentType.Cert), Base64FormattingOptions.InsertLineBreaks));
                builder.AppendLine("-----END CERTIFICATE-----");

                // Replaces any existing file at filename with the PEM text.
                File.WriteAllText(filename, builder.ToString());
            }
            catch (Exception e)
            {
                Logger.Error(e);
            }
        }

        public Byte[] GetPublicCertificateBytes(X509Certificate2 cert)
        {
            // Same DER bytes as inside the PEM output, without Base64; exceptions reach the
            // caller.
            return cert.Export(X509ContentType.Cert);

        }
    }
}
