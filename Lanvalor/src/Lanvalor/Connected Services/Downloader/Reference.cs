/*
 * WCF contract and client for downloading one package. The request carries the package id, the
 * requester RFC and an xmldsig signature. The reply puts the status in a SOAP header and the
 * package bytes in the body. The public Descargar wraps the request in the message contract, calls
 * the channel and returns the status, handing the bytes on as a stream.
 */
using System.IO;
using System.ServiceModel;
using System.Xml.Serialization;

namespace Lanvalor.WsDescarga.Downloader
{
    [ServiceContract(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx", ConfigurationName = "Downloader.IDescargaMasivaTercerosService")]
    public interface IDescargaMasivaTercerosService
    {
        /// <summary>
        /// XmlSerializerFormat makes the Xml* attributes below set the wire shape, and ReplyAction
        /// "*" accepts a reply with any action.
        /// </summary>
        [OperationContract(Action = "http://DescargaMasivaTerceros.sat.gob.mx/IDescargaMasivaTercerosService/Descargar", ReplyAction = "*")]
        [XmlSerializerFormat(SupportFaults = true)]
        RespuestaDescargaMasivaTercerosSalida Descargar(PeticionDescargaMasivaTercerosEntrada request);
    }

    [XmlType(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx")]
    public class PeticionDescargaMasivaTerceros
    {
        /// <summary>
        /// Written as a child element in the xmldsig namespace, while the id and the RFC are
        /// attributes of peticionDescarga.
        /// </summary>
        [XmlElement(Namespace = "http://www.w3.org/2000/09/xmldsig#")]
        public SignatureType Signature { get; set; }
        [XmlAttribute]
        public string IdPaquete { get; set; }
        [XmlAttribute]
        public string RfcSolicitante { get; set; }
    }

    [XmlType(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx")]
    public class RespuestaDescargaMasivaTerceros
    {
        [XmlAttribute]
        public string CodEstatus { get; set; }
        [XmlAttribute]
        public string Mensaje { get; set; }
    }

    /// <summary>
    /// With IsWrapped, the body's element is named PeticionDescargaMasivaTercerosEntrada, the name
    /// that SatStandIn checks for.
    /// </summary>
    [MessageContract(WrapperName = "PeticionDescargaMasivaTercerosEntrada", WrapperNamespace = "http://DescargaMasivaTerceros.sat.gob.mx", IsWrapped = true)]
    public class PeticionDescargaMasivaTercerosEntrada
    {
        [MessageBodyMember(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx", Order = 0)]
        public PeticionDescargaMasivaTerceros peticionDescarga;
    }

    [MessageContract(WrapperName = "RespuestaDescargaMasivaTercerosSalida", WrapperNamespace = "http://DescargaMasivaTerceros.sat.gob.mx", IsWrapped = true)]
    public class RespuestaDescargaMasivaTercerosSalida
    {
        [MessageHeader(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx")]
        public RespuestaDescargaMasivaTerceros respuesta;
        /// <summary>
        /// Sent as base64 text in the body; when the reply has no Paquete element, it is null.
        /// </summary>
        [MessageBodyMember(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx", Order = 0)]
        public byte[] Paquete;
    }

    public class DescargaMasivaTercerosServiceClient : ClientBase<IDescargaMasivaTercerosService>, IDescargaMasivaTercerosService
    {
        /// <summary>
        /// Binding(false) gives transport security only on https; the request's own xmldsig block
        /// is the message's signature.
        /// </summary>
        public DescargaMasivaTercerosServiceClient()
            : base(SatEndpoint.Binding(false), SatEndpoint.Address("https://cfdidescargamasiva.clouda.sat.gob.mx/DescargaMasivaService.svc"))
        {
        }

        /// <summary>
        /// The explicit implementation keeps the wrapped form off the class's public surface, so
        /// callers use the overload below.
        /// </summary>
        RespuestaDescargaMasivaTercerosSalida IDescargaMasivaTercerosService.Descargar(PeticionDescargaMasivaTercerosEntrada request)
        {
            return Channel.Descargar(request);
        }

        /// <summary>
        /// The reply's header holds the status; its body the package zip, handed on as a stream.
        /// </summary>
        public RespuestaDescargaMasivaTerceros Descargar(PeticionDescargaMasivaTerceros peticionDescarga, out Stream Paquete)
        {
            RespuestaDescargaMasivaTercerosSalida salida = Channel.Descargar(new PeticionDescargaMasivaTercerosEntrada { peticionDescarga = peticionDescarga });
            // A reply without a package gives a null stream, so callers must check Paquete before
            // reading it.
            Paquete = salida.Paquete == null ? null : new MemoryStream(salida.Paquete);
            return salida.respuesta;
        }
    }
}
