/*
 * Produces XML digital signatures for service requests with a certificate loaded from a file.
 * Signature builds the SignatureType for a download request. The static Sign does the
 * cryptographic work and is also called by DownloadPackage and Verification with their own request
 * types and element names. Sign serializes the request into an XmlDocument, computes an enveloped
 * signature with SignedXml, and copies the resulting reference data back into the service's
 * SignedInfoType.
 */
using Lanvalor.WsDescarga.Requester;
using System;
using System.Collections.Concurrent;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Xml;
using System.Xml.Serialization;

namespace Lanvalor.WsDescarga
{
  public class Signer
  {
    private string path;
    private string password;
    /// <summary>
    /// XmlSerializer does not cache serializers built with a custom root attribute, so they are
    /// kept here per request type. The key is the type alone, so the element name passed the first
    /// time is reused for that type afterwards.
    /// </summary>
    private static readonly ConcurrentDictionary<Type, XmlSerializer> serializers = new ConcurrentDictionary<Type, XmlSerializer>();

    public Signer(string path, string password)
    {
      this.path = path;
      this.password = password;
    }

    /// <summary>
    /// The certificate is loaded on each call, so a wrong path or password throws here.
    /// </summary>
    public SignatureType Signature(SolicitudDescargaMasivaTercero request)
    {
      X509Certificate2 certificate = new X509Certificate2(path, password);
      
      SignatureType signature = new SignatureType();
      signature.SignedInfo = new SignedInfoType();
      signature.SignedInfo.CanonicalizationMethod = new CanonicalizationMethodType();
      signature.SignedInfo.CanonicalizationMethod.Algorithm = SignedXml.XmlDsigExcC14NTransformUrl;
      signature.SignedInfo.SignatureMethod = new SignatureMethodType();
      signature.SignedInfo.SignatureMethod.Algorithm = SignedXml.XmlDsigRSASHA1Url;
      signature.SignedInfo.Reference = new ReferenceType();
      signature.SignedInfo.Reference.DigestMethod = new DigestMethodType();
      signature.SignedInfo.Reference.DigestMethod.Algorithm = SignedXml.XmlDsigSHA1Url;
      // The digest and the signature value cover the request, signed with the certificate's private
      // key; the issuer, serial and raw certificate are copied into KeyInfo.
      signature.SignatureValue = Sign(signature.SignedInfo, certificate, request, "solicitud");
      signature.KeyInfo = new KeyInfoType();
      signature.KeyInfo.X509Data = new X509DataType();
      signature.KeyInfo.X509Data.X509IssuerSerial = new X509IssuerSerialType();
      signature.KeyInfo.X509Data.X509IssuerSerial.X509IssuerName = certificate.IssuerName.Name;
      signature.KeyInfo.X509Data.X509IssuerSerial.X509SerialNumber = certificate.GetSerialNumberString();
      signature.KeyInfo.X509Data.X509Certificate = certificate.RawData;

      return signature;
    }

    /// <summary>
    /// Signs request, serialized as the service's element of that name, with the certificate's
    /// private key and the algorithms in signedInfo: an enveloped signature over the whole element.
    /// Fills the reference's URI, transforms and digest, and returns the signature value.
    /// </summary>
    internal static byte[] Sign(SignedInfoType signedInfo, X509Certificate2 certificate, object request, string element)
    {
      XmlDocument document = new XmlDocument();
      // AppendChild on the empty document's navigator gives a writer whose output becomes the
      // document root. The writer must be disposed before signing so the element is complete.
      using (XmlWriter writer = document.CreateNavigator().AppendChild())
        serializers.GetOrAdd(request.GetType(), type => new XmlSerializer(type, new XmlRootAttribute(element) { Namespace = "http://DescargaMasivaTerceros.sat.gob.mx" })).Serialize(writer, request);
      // GetRSAPrivateKey returns null when the certificate has no RSA private key, and
      // ComputeSignature then throws.
      SignedXml signedXml = new SignedXml(document) { SigningKey = certificate.GetRSAPrivateKey() };
      signedXml.SignedInfo.CanonicalizationMethod = signedInfo.CanonicalizationMethod.Algorithm;
      signedXml.SignedInfo.SignatureMethod = signedInfo.SignatureMethod.Algorithm;
      // The empty URI references the whole document, and the enveloped transform excludes a
      // signature later placed inside that element.
      Reference reference = new Reference("") { DigestMethod = signedInfo.Reference.DigestMethod.Algorithm };
      reference.AddTransform(new XmlDsigEnvelopedSignatureTransform());
      reference.AddTransform(new XmlDsigExcC14NTransform());
      signedXml.AddReference(reference);
      signedXml.ComputeSignature();
      // These lines copy the reference used for signing into the service's type, so the serialized
      // Signature declares the same URI, transform order and digest that produced the value.
      signedInfo.Reference.URI = "";
      signedInfo.Reference.Transforms = [new TransformType { Algorithm = SignedXml.XmlDsigEnvelopedSignatureTransformUrl }, new TransformType { Algorithm = SignedXml.XmlDsigExcC14NTransformUrl }];
      signedInfo.Reference.DigestValue = reference.DigestValue;
      return signedXml.SignatureValue;
    }
  }
}
