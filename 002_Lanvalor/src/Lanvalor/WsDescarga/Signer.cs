using Lanvalor.WsDescarga.Requester;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;

namespace Lanvalor.WsDescarga
{
  /// <summary>
  /// Builds the SignatureType block for the request service from the certificate at path.
  /// </summary>
  public class Signer
  {
    private string path;
    private string password;

    public Signer(string path, string password)
    {
      this.path = path;
      this.password = password;
    }

    /// <summary>
    /// The certificate file is loaded with the password. A wrong password or a missing file throws
    /// here.
    /// </summary>
    public SignatureType Signature()
    {
      X509Certificate2 lcOCertificado = new X509Certificate2(path, password);
      
      SignatureType signature = new SignatureType();
      signature.SignedInfo = new SignedInfoType();
      signature.SignedInfo.CanonicalizationMethod = new CanonicalizationMethodType();
      signature.SignedInfo.CanonicalizationMethod.Algorithm = "Algorithm";
      signature.SignedInfo.SignatureMethod = new SignatureMethodType();
      signature.SignedInfo.SignatureMethod.Algorithm = "Algorithm";
      signature.SignedInfo.Reference = new ReferenceType();
      signature.SignedInfo.Reference.DigestMethod = new DigestMethodType();
      signature.SignedInfo.Reference.DigestMethod.Algorithm = "Algorithm";
      // DigestValue takes the certificate hash, and the issuer, serial and raw certificate are
      // copied into KeyInfo. These values come from the certificate alone, so every call for the
      // same file gives the same block.
      signature.SignedInfo.Reference.DigestValue = lcOCertificado.GetCertHash();
      signature.SignatureValue = lcOCertificado.GetPublicKey();
      signature.KeyInfo = new KeyInfoType();
      signature.KeyInfo.X509Data = new X509DataType();
      signature.KeyInfo.X509Data.X509IssuerSerial = new X509IssuerSerialType();
      signature.KeyInfo.X509Data.X509IssuerSerial.X509IssuerName = lcOCertificado.IssuerName.Name;
      signature.KeyInfo.X509Data.X509IssuerSerial.X509SerialNumber = lcOCertificado.GetSerialNumberString();
      signature.KeyInfo.X509Data.X509Certificate = lcOCertificado.RawData;

      return signature;
    }
  }
}
