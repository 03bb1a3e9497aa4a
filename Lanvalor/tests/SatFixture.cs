/*
 * Shared xUnit setup for the service tests, built once per test class. The order matters:
 * SAT_WS_URL must point at the port before AutenticacionClient is created, because SatEndpoint
 * reads it in each client's constructor.
 */
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using Lanvalor.WsDescarga.Authenticator;

namespace Lanvalor.Tests
{
    /// <summary>
    /// Starts the SAT stand-in on a free 127.0.0.1 port, points SAT_WS_URL at it, writes a test PFX and
    /// takes a token from the stand-in's Autentica.
    /// </summary>
    public class SatFixture
    {
        public const string Password = "prueba";
        public string Pfx { get; } = Path.Combine(Directory.CreateTempSubdirectory().FullName, "prueba.pfx");
        public string Token { get; }

        public SatFixture()
        {
            TcpListener free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            // Port 0 lets the system choose a free port; the listener is stopped so SatStandIn can
            // bind that port.
            int port = ((IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            SatStandIn.Start(port);
            // Because the address is http, SatEndpoint sets no security, so the Autentica call
            // below goes unsigned and unencrypted.
            Environment.SetEnvironmentVariable("SAT_WS_URL", $"http://127.0.0.1:{port}");
            using RSA key = RSA.Create(2048);
            File.WriteAllBytes(Pfx, NewCertificate(key).Export(X509ContentType.Pfx, Password));
            Token = new AutenticacionClient().Autentica();
        }

        public static X509Certificate2 NewCertificate(RSA key)
        {
            // The certificate starts a day back, so it is already valid now, and lasts a year.
            return new CertificateRequest("CN=AAA010101AAA", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                .CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(1));
        }
    }
}
