/*
 * XmlSerializer classes that lay out an xmldsig Signature element. SignedInfo names the
 * canonicalization, signature and digest algorithms and holds a single Reference. SignatureValue
 * holds the signature bytes, and KeyInfo carries the signer's issuer, serial number and DER
 * certificate. Verification.Signature fills them in, and the serialized tree must be one that
 * SignedXml can load and check, as SatStandIn's Signed does.
 */
using System.Xml.Serialization;

// The xmldsig Signature block that the Requester, Verifier and Downloader requests carry.
namespace Lanvalor.WsDescarga
{
    [XmlType(Namespace = "http://www.w3.org/2000/09/xmldsig#")]
    public class SignatureType
    {
        public SignedInfoType SignedInfo { get; set; }
        /// <summary>
        /// byte[] members are written as base64 text, the form xmldsig uses for SignatureValue,
        /// DigestValue and X509Certificate.
        /// </summary>
        public byte[] SignatureValue { get; set; }
        public KeyInfoType KeyInfo { get; set; }
    }

    [XmlType(Namespace = "http://www.w3.org/2000/09/xmldsig#")]
    public class SignedInfoType
    {
        public CanonicalizationMethodType CanonicalizationMethod { get; set; }
        public SignatureMethodType SignatureMethod { get; set; }
        /// <summary>
        /// Only one Reference is modelled.
        /// </summary>
        public ReferenceType Reference { get; set; }
    }

    [XmlType(Namespace = "http://www.w3.org/2000/09/xmldsig#")]
    public class CanonicalizationMethodType
    {
        [XmlAttribute(DataType = "anyURI")]
        public string Algorithm { get; set; }
    }

    [XmlType(Namespace = "http://www.w3.org/2000/09/xmldsig#")]
    public class SignatureMethodType
    {
        [XmlAttribute(DataType = "anyURI")]
        public string Algorithm { get; set; }
    }

    [XmlType(Namespace = "http://www.w3.org/2000/09/xmldsig#")]
    public class ReferenceType
    {
        /// <summary>
        /// Written as a Transforms element that wraps Transform items; a null array writes no
        /// element.
        /// </summary>
        [XmlArrayItem("Transform", IsNullable = false)]
        public TransformType[] Transforms { get; set; }
        public DigestMethodType DigestMethod { get; set; }
        public byte[] DigestValue { get; set; }
        [XmlAttribute(DataType = "anyURI")]
        public string URI { get; set; }
    }

    [XmlType(Namespace = "http://www.w3.org/2000/09/xmldsig#")]
    public class TransformType
    {
        [XmlAttribute(DataType = "anyURI")]
        public string Algorithm { get; set; }
    }

    [XmlType(Namespace = "http://www.w3.org/2000/09/xmldsig#")]
    public class DigestMethodType
    {
        [XmlAttribute(DataType = "anyURI")]
        public string Algorithm { get; set; }
    }

    [XmlType(Namespace = "http://www.w3.org/2000/09/xmldsig#")]
    public class KeyInfoType
    {
        public X509DataType X509Data { get; set; }
    }

    [XmlType(Namespace = "http://www.w3.org/2000/09/xmldsig#")]
    public class X509DataType
    {
        public X509IssuerSerialType X509IssuerSerial { get; set; }
        /// <summary>
        /// The raw DER certificate; SatStandIn checks the signature with this certificate's public
        /// key.
        /// </summary>
        public byte[] X509Certificate { get; set; }
    }

    [XmlType(Namespace = "http://www.w3.org/2000/09/xmldsig#")]
    public class X509IssuerSerialType
    {
        public string X509IssuerName { get; set; }
        public string X509SerialNumber { get; set; }
    }
}
