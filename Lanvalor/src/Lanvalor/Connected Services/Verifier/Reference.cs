/*
 * WCF contract and client for checking a bulk-download request by its id. The signed request names
 * the id and the requester RFC. The reply gives the request state, the CFDI count, the ids of the
 * packages ready to download, a status code and a message.
 */
using System.ServiceModel;
using System.Xml.Serialization;

namespace Lanvalor.WsDescarga.Verifier
{
    [ServiceContract(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx", ConfigurationName = "Verifier.IVerificaSolicitudDescargaService")]
    public interface IVerificaSolicitudDescargaService
    {
        [OperationContract(Action = "http://DescargaMasivaTerceros.sat.gob.mx/IVerificaSolicitudDescargaService/VerificaSolicitudDescarga", ReplyAction = "*")]
        [XmlSerializerFormat(SupportFaults = true)]
        RespuestaVerificaSolicitudDescMasTercero VerificaSolicitudDescarga(VerificaSolicitudDescargaMasivaTercero solicitud);
    }

    [XmlType(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx")]
    public class VerificaSolicitudDescargaMasivaTercero
    {
        [XmlElement(Namespace = "http://www.w3.org/2000/09/xmldsig#")]
        public SignatureType Signature { get; set; }
        [XmlAttribute]
        public string IdSolicitud { get; set; }
        [XmlAttribute]
        public string RfcSolicitante { get; set; }
    }

    [XmlType(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx")]
    public class RespuestaVerificaSolicitudDescMasTercero
    {
        /// <summary>
        /// Each id is its own IdsPaquetes element directly under the result, with no wrapping array
        /// element; callers guard against a null array.
        /// </summary>
        [XmlElement("IdsPaquetes")]
        public string[] IdsPaquetes { get; set; }
        [XmlAttribute]
        public string CodEstatus { get; set; }
        /// <summary>
        /// These are int attributes, so a reply without them reads as 0; Program.cs downloads only
        /// on state 3.
        /// </summary>
        [XmlAttribute]
        public int EstadoSolicitud { get; set; }
        [XmlAttribute]
        public int NumeroCFDIs { get; set; }
        [XmlAttribute]
        public string Mensaje { get; set; }
    }

    public class VerificaSolicitudDescargaServiceClient : ClientBase<IVerificaSolicitudDescargaService>, IVerificaSolicitudDescargaService
    {
        /// <summary>
        /// Binding(false) gives transport security only; the request's xmldsig block is its
        /// signature.
        /// </summary>
        public VerificaSolicitudDescargaServiceClient()
            : base(SatEndpoint.Binding(false), SatEndpoint.Address("https://cfdidescargamasivasolicitud.clouda.sat.gob.mx/VerificaSolicitudDescargaService.svc"))
        {
        }

        public RespuestaVerificaSolicitudDescMasTercero VerificaSolicitudDescarga(VerificaSolicitudDescargaMasivaTercero solicitud)
        {
            return Channel.VerificaSolicitudDescarga(solicitud);
        }
    }
}
