/*
 * Downloads result packages by id and writes each successful one as a zip file. The constructor
 * stores the package ids, token, certificate file and password, requester RFC and output naming.
 * MakeRequest opens one channel, attaches the token as a WRAP Authorization header and calls
 * Descargar once per id. Each request is signed through Signature, which hands the cryptography to
 * Signer.Sign under the element name peticionDescarga. The last answer's status code and message
 * stay available through getCodEstatus and getMensaje.
 */
using Lanvalor.WsDescarga.Downloader;
using System;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace Lanvalor.WsDescarga
{
    public class DownloadPackage
    {
        private string filezip;
        private string outputpath;
        private string RfcSolicitante;
        private string password;
        private string path;
        private string token;
        private string[] packages;
        /// <summary>
        /// CodEstatus and Mensaje hold only the most recent Descargar answer, so in a loop over
        /// several packages each answer overwrites the one before. Both stay null until MakeRequest
        /// runs.
        /// </summary>
        private string CodEstatus;
        private string Mensaje;

        public DownloadPackage(string[] packages, string token, string certificatePath, string password, string RfcSol, string output, string namefile)
        {
            this.packages = packages;
            this.token = token;
            this.path = certificatePath;
            this.password = password;
            this.RfcSolicitante = RfcSol;
            this.outputpath = output;
            this.filezip = namefile;
        }

        public string getCodEstatus()
        {
            return this.CodEstatus;
        }

        public string getMensaje()
        {
            return this.Mensaje;
        }

        /// <summary>
        /// Always returns null, so callers learn the outcome through getCodEstatus, getMensaje and
        /// the files written.
        /// </summary>
        public RespuestaDescargaMasivaTercerosSalida MakeRequest()
        {
            DescargaMasivaTercerosServiceClient downloadService = new DescargaMasivaTercerosServiceClient();
            X509Certificate2 certificate = new X509Certificate2(this.path, this.password);
            downloadService.ClientCredentials.ClientCertificate.Certificate = certificate;
            // The scope makes the message properties set below apply to calls made on this channel
            // while it is open, so the header is set once for all packages.
            using (new OperationContextScope(downloadService.InnerChannel))
            {
                HttpRequestMessageProperty value = new HttpRequestMessageProperty();
                // The header has the form WRAP access_token="token", and unlike in Request the
                // token is used as given, without URL decoding.
                value.Headers["Authorization"] = "WRAP access_token=\"" + this.token + "\"";
                OperationContext.Current.OutgoingMessageProperties[HttpRequestMessageProperty.Name] = value;
                // serie counts every package attempted, not only the successful ones. With ids a,
                // b, c where only c returns 5000, the single file written ends in 3.zip.
                int serie = 0;
                foreach (string packageId in this.packages)
                {
                    Stream package;
                    RespuestaDescargaMasivaTerceros answer = downloadService.Descargar(this.Request(packageId), out package);
                    this.CodEstatus = answer.CodEstatus;
                    this.Mensaje = answer.Mensaje;
                    serie++;
                    // Only status 5000 produces a file. Any other code writes nothing but still
                    // advances serie and overwrites CodEstatus and Mensaje.
                    if (answer.CodEstatus == "5000")
                    {
                        this.ProcessFile(package, serie);
                    }
                    package?.Dispose();
                }
            }
            downloadService.Close();
            return null;
        }

        private PeticionDescargaMasivaTerceros Request(string packageId)
        {
            PeticionDescargaMasivaTerceros peticionDescargaMasivaTerceros = new PeticionDescargaMasivaTerceros();
            peticionDescargaMasivaTerceros.IdPaquete = packageId;
            peticionDescargaMasivaTerceros.RfcSolicitante = this.RfcSolicitante;
            // Signing comes last so the signature covers IdPaquete and RfcSolicitante, and it is
            // computed while Signature on the request is still unset.
            peticionDescargaMasivaTerceros.Signature = this.Signature(this.path, this.password, peticionDescargaMasivaTerceros);
            return peticionDescargaMasivaTerceros;
        }

        /// <summary>
        /// Writes namefile{serie}.zip into the output folder, for example out/pkg2.zip for the
        /// second package. File.Create overwrites an existing file with that name.
        /// </summary>
        private void ProcessFile(Stream package, int serie)
        {
            // Path.Combine joins folder and name, so an empty outputpath writes into the current
            // directory.
            using (FileStream fileStream = File.Create(Path.Combine(this.outputpath, this.filezip + serie.ToString() + ".zip")))
            {
                package.CopyTo(fileStream);
                fileStream.Close();
            }
        }

        /// <summary>
        /// Builds an XML-DSig block naming exclusive C14N, RSA-SHA1 and SHA1. Signer.Sign fills in
        /// the reference and computes the value over the request serialized as peticionDescarga.
        /// The certificate's issuer, serial number and raw bytes become KeyInfo. The certificate
        /// file is read again on every call.
        /// </summary>
        public SignatureType Signature(string path, string password, PeticionDescargaMasivaTerceros request)
        {
            X509Certificate2 x509Certificate = new X509Certificate2(path, password);
            SignatureType signatureType = new SignatureType();
            signatureType.SignedInfo = new SignedInfoType();
            signatureType.SignedInfo.CanonicalizationMethod = new CanonicalizationMethodType();
            signatureType.SignedInfo.CanonicalizationMethod.Algorithm = SignedXml.XmlDsigExcC14NTransformUrl;
            signatureType.SignedInfo.SignatureMethod = new SignatureMethodType();
            signatureType.SignedInfo.SignatureMethod.Algorithm = SignedXml.XmlDsigRSASHA1Url;
            signatureType.SignedInfo.Reference = new ReferenceType();
            signatureType.SignedInfo.Reference.DigestMethod = new DigestMethodType();
            signatureType.SignedInfo.Reference.DigestMethod.Algorithm = SignedXml.XmlDsigSHA1Url;
            signatureType.SignatureValue = Signer.Sign(signatureType.SignedInfo, x509Certificate, request, "peticionDescarga");
            signatureType.KeyInfo = new KeyInfoType();
            signatureType.KeyInfo.X509Data = new X509DataType();
            signatureType.KeyInfo.X509Data.X509IssuerSerial = new X509IssuerSerialType();
            signatureType.KeyInfo.X509Data.X509IssuerSerial.X509IssuerName = x509Certificate.IssuerName.Name;
            signatureType.KeyInfo.X509Data.X509IssuerSerial.X509SerialNumber = x509Certificate.GetSerialNumberString();
            signatureType.KeyInfo.X509Data.X509Certificate = x509Certificate.RawData;
            return signatureType;
        }
    }
}
