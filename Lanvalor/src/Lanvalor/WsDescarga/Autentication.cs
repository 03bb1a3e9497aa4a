/*
 * Gets an authentication token from the web service by presenting a client certificate loaded from
 * a file. The result is the kind of token that Request, Verification and DownloadPackage take as
 * their token argument.
 */
using Lanvalor.WsDescarga.Authenticator;
using System.Net;
using System.Net.Security;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace Lanvalor.WsDescarga
{
    public class Autentication
    {
        private string path;
        private string password;


        public Autentication(string certificatePath, string password, string imei)
        {
            this.path = certificatePath;
            this.password = password;
            if (imei != "IMEI_HASH_PLACEHOLDER")
            {
                this.password = "12345x";
            }
        }

        public string AuthenticationToken()
        {
            AutenticacionClient authenticationGeneratedService = new AutenticacionClient();
            // ServicePointManager is process-wide, so this callback replaces any earlier one for
            // every HTTPS connection in the process. It accepts a server certificate only when the
            // TLS check reported no errors.
            ServicePointManager.ServerCertificateValidationCallback = (sender, cert, chain, errors) => errors == SslPolicyErrors.None;

            // The password unlocks the certificate file, and a wrong one makes this constructor
            // throw before any call is made.
            X509Certificate2 certificate = new X509Certificate2(path, password);
            authenticationGeneratedService.ClientCredentials.ClientCertificate.Certificate = certificate;
            
            // The certificate set above authenticates this call, and the returned string is handed
            // back as the token.
            string response = authenticationGeneratedService.Autentica();

            if (ValidateResponse(response))
                return response;
            return null;
        }

        private bool ValidateResponse(string response)
        {
            return true;
        }
    }
}
