/*
 * Generates an RSA key and a self-signed certificate, then passes both through CerKey2Pfx. Checks
 * that the result opens with the same password, holds the private key and matches the certificate,
 * and that a wrong key password gives null.
 */
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using sat_ws;
using Xunit;

namespace Lanvalor.Tests
{
    public class PfxTests
    {
        [Fact]
        public void CerKey2PfxOpensWithThePasswordAndHoldsTheKey()
        {
            using RSA key = RSA.Create(2048);
            X509Certificate2 certificate = SatFixture.NewCertificate(key);
            string cer = Convert.ToBase64String(certificate.RawData);
            // The form that CerKey2Pfx decrypts: encrypted PKCS#8, here AES-256-CBC with SHA-256
            // and 2048 iterations.
            string encryptedKey = Convert.ToBase64String(key.ExportEncryptedPkcs8PrivateKey("clave",
                new PbeParameters(PbeEncryptionAlgorithm.Aes256Cbc, HashAlgorithmName.SHA256, 2048)));

            using X509Certificate2 pfx = X509CertificateLoader.LoadPkcs12(new PFX().CerKey2Pfx(cer, encryptedKey, "clave"), "clave");

            Assert.True(pfx.HasPrivateKey);
            Assert.Equal(certificate.Thumbprint, pfx.Thumbprint);
            Assert.Null(new PFX().CerKey2Pfx(cer, encryptedKey, "otra"));
        }
    }
}
