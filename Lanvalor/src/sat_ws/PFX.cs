/*
 * Builds a PKCS#12 file in memory with BouncyCastle from a base64 DER certificate and a base64
 * encrypted private key. The key is decrypted with keyPass, and the same password protects the
 * output. Any failure is written to the console and yields null instead of an exception.
 */
using System;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.OpenSsl;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;

namespace sat_ws
{
    public class PFX
    {
        public byte[] CerKey2Pfx(string cerText, string keyText, string keyPass)
        {
            try
            {
                byte[] pfx = null;
                X509Certificate2 x509Certificate2 = new X509Certificate2(Convert.FromBase64String(cerText));
                // DecryptKey reads the bytes as an encrypted PKCS#8 key, and a wrong password
                // throws and lands in the catch.
                AsymmetricKeyParameter key = PrivateKeyFactory.DecryptKey(keyPass.ToCharArray(), Convert.FromBase64String(keyText));
                Org.BouncyCastle.X509.X509Certificate certificate = new Org.BouncyCastle.X509.X509Certificate(DotNetUtilities.FromX509Certificate(x509Certificate2).CertificateStructure);
                X509CertificateEntry[] chain = new X509CertificateEntry[]
                {
                    new X509CertificateEntry(certificate)
                };
                Pkcs12Store pkcs12Store = new Pkcs12Store();
                // The chain holds only the end certificate, stored under an empty alias.
                pkcs12Store.SetKeyEntry("", new AsymmetricKeyEntry(key), chain);
                using (MemoryStream memoryStream = new MemoryStream())
                {
                    pkcs12Store.Save(memoryStream, keyPass.ToCharArray(), new SecureRandom());
                    pfx = memoryStream.ToArray();
                }
                // Re-encodes the saved store with definite-length encoding, checking it against
                // keyPass.
                return Pkcs12Utilities.ConvertToDefiniteLength(pfx, keyPass.ToCharArray());
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex);
                return null;
            }
        }
    }
}
