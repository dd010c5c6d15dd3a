// Shared part of the stand-ins that answer TLS on 127.0.0.1 (stubs/StidMobile, DoorDeck, SafrCloud, VmsRest, CloudVideo,
// MailServer; no vendor code): a self-signed certificate for CN=127.0.0.1, made at start with Mono's own certificate builder
// (Mono has no certificate request API). The callers don't check it.
using System;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace CloudStandIn
{
    static class SelfSignedCertificate
    {
        public static X509Certificate2 Make()
        {
            // A key part that starts with a zero byte is written into the PKCS#12 in a form Mono's TLS layer refuses (the handshake
            // then fails now and then): such a key is drawn again.
            RSACryptoServiceProvider rsa;
            RSAParameters key;
            do { rsa = new RSACryptoServiceProvider(2048); key = rsa.ExportParameters(true); }
            while (new[] { key.D, key.P, key.Q, key.DP, key.DQ, key.InverseQ }.Any(part => part[0] == 0));
            var builder = new Mono.Security.X509.X509CertificateBuilder(3)
            {
                SerialNumber = Guid.NewGuid().ToByteArray(),
                IssuerName = "CN=127.0.0.1",
                SubjectName = "CN=127.0.0.1",
                NotBefore = DateTime.UtcNow.AddDays(-1),
                NotAfter = DateTime.UtcNow.AddYears(1),
                SubjectPublicKey = rsa
            };
            var p12 = new Mono.Security.X509.PKCS12 { Password = "standin" };
            p12.AddCertificate(new Mono.Security.X509.X509Certificate(builder.Sign(rsa)));
            p12.AddPkcs8ShroudedKeyBag(rsa);
            return new X509Certificate2(p12.GetBytes(), "standin");
        }
    }
}
