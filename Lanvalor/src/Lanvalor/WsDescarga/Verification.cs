/*
 * Asks the web service for the status of an earlier download request by its id. The constructor
 * stores the request id, token, certificate file, password and requester RFC. MakeRequest opens a
 * channel, attaches the token as a WRAP Authorization header and sends one signed
 * VerificaSolicitudDescargaMasivaTercero. It returns the answer as received. Signature fills the
 * XML-DSig fields and hands the cryptography to Signer.Sign under the element name solicitud.
 */
using Lanvalor.WsDescarga.Verifier;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.ServiceModel;
using System.ServiceModel.Channels;

namespace Lanvalor.WsDescarga
{
    public class Verification
    {
        private string id;
        private string token;
        private string path;
        private string password;
        private string RfcSolicitante;

        public Verification(string idRequest, string token, string certificatePath, string password, string RfcSol)
        {
            this.id = idRequest;
            this.token = token;
            this.path = certificatePath;
            this.password = password;
            this.RfcSolicitante = RfcSol;
        }

        /// <summary>
        /// The answer is returned without inspecting its status, and unlike in Request the token
        /// goes into the header without URL decoding.
        /// </summary>
        public RespuestaVerificaSolicitudDescMasTercero MakeRequest()
        {
            VerificaSolicitudDescargaServiceClient verificationGeneratedService = new VerificaSolicitudDescargaServiceClient();
            RespuestaVerificaSolicitudDescMasTercero answer = null;

            using (OperationContextScope scope = new OperationContextScope(verificationGeneratedService.InnerChannel))
            {
                HttpRequestMessageProperty value = new HttpRequestMessageProperty();
                value.Headers["Authorization"] = "WRAP access_token=\"" + this.token + "\"";
                OperationContext.Current.OutgoingMessageProperties[HttpRequestMessageProperty.Name] = value;

                answer = verificationGeneratedService.VerificaSolicitudDescarga(this.Request());
            }
            verificationGeneratedService.Close();

            return answer;
        }

        /// <summary>
        /// The signature is built after the id and the RFC are set, and covers them. Each call
        /// reads the certificate file again.
        /// </summary>
        private VerificaSolicitudDescargaMasivaTercero Request()
        {
            VerificaSolicitudDescargaMasivaTercero request = new VerificaSolicitudDescargaMasivaTercero();
            request.IdSolicitud = this.id;
            request.RfcSolicitante = this.RfcSolicitante;
            request.Signature = this.Signature(this.path, this.password, request);
            return request;
        }

        /// <summary>
        /// Built the same way as DownloadPackage.Signature but for the verification request type.
        /// SignedInfo names exclusive C14N, RSA-SHA1 and SHA1, Signer.Sign adds the reference and
        /// the value, and the certificate's issuer, serial and raw bytes form KeyInfo.
        /// </summary>
        public SignatureType Signature(string path, string password, VerificaSolicitudDescargaMasivaTercero request)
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
            // Signature is not yet set on the request here, so the element being signed does not
            // contain a signature of its own.
            signatureType.SignatureValue = Signer.Sign(signatureType.SignedInfo, x509Certificate, request, "solicitud");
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
