/*
 * WCF contract and client for creating a bulk-download request. SolicitudDescargaMasivaTercero
 * holds the filters as XML attributes: dates, RFCs, kind, voucher type and state, and folio. The
 * optional receiver RFC list and the xmldsig signature go in as child elements. The reply gives
 * the request id, a status code and a message, and the id is then passed to verification.
 */
using System;
using System.ServiceModel;
using System.Xml.Serialization;

namespace Lanvalor.WsDescarga.Requester
{
    [ServiceContract(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx", ConfigurationName = "Requester.ISolicitaDescargaService")]
    public interface ISolicitaDescargaService
    {
        [OperationContract(Action = "http://DescargaMasivaTerceros.sat.gob.mx/ISolicitaDescargaService/SolicitaDescarga", ReplyAction = "*")]
        [XmlSerializerFormat(SupportFaults = true)]
        RespuestaSolicitudDescMasTercero SolicitaDescarga(SolicitudDescargaMasivaTercero solicitud);
    }

    [XmlType(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx")]
    public class SolicitudDescargaMasivaTercero
    {
        /// <summary>
        /// Order 0 and 1 put RfcReceptores ahead of Signature; once one element member has an
        /// Order, XmlSerializer requires every element member of the type to have one.
        /// </summary>
        [XmlArray(Order = 0)]
        [XmlArrayItem("RfcReceptor", IsNullable = false)]
        public string[] RfcReceptores { get; set; }
        [XmlElement(Namespace = "http://www.w3.org/2000/09/xmldsig#", Order = 1)]
        public SignatureType Signature { get; set; }
        [XmlAttribute]
        public DateTime FechaInicial { get; set; }
        /// <summary>
        /// This follows XmlSerializer's Specified pattern: while the flag is false, the matching
        /// attribute is not written, so the filter is left out despite the value type's default.
        /// </summary>
        [XmlIgnore]
        public bool FechaInicialSpecified { get; set; }
        [XmlAttribute]
        public DateTime FechaFinal { get; set; }
        [XmlIgnore]
        public bool FechaFinalSpecified { get; set; }
        [XmlAttribute]
        public string RfcEmisor { get; set; }
        [XmlAttribute]
        public string RfcSolicitante { get; set; }
        /// <summary>
        /// TipoSolicitud has no Specified flag, so it is always written, as CFDI when unset, since
        /// that is the enum's first member.
        /// </summary>
        [XmlAttribute]
        public TipoDescargaMasivaTerceros TipoSolicitud { get; set; }
        [XmlAttribute]
        public TipoDeComprobante TipoComprobante { get; set; }
        [XmlIgnore]
        public bool TipoComprobanteSpecified { get; set; }
        [XmlAttribute]
        public EstadoComprobante EstadoComprobante { get; set; }
        [XmlIgnore]
        public bool EstadoComprobanteSpecified { get; set; }
        [XmlAttribute]
        public string RfcACuentaTerceros { get; set; }
        [XmlAttribute]
        public string Complemento { get; set; }
        [XmlAttribute]
        public string Folio { get; set; }
    }

    [XmlType(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx")]
    public enum TipoDescargaMasivaTerceros { CFDI, Metadata }

    [XmlType(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx")]
    public enum TipoDeComprobante { I, E, T, N, P }

    [XmlType(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx")]
    public enum EstadoComprobante
    {
        /// <summary>
        /// XmlEnum writes these as 0 and 1; the tests map Cancelado to Item0 and Vigente to Item1.
        /// </summary>
        [XmlEnum("0")]
        Item0,
        [XmlEnum("1")]
        Item1,
    }

    [XmlType(Namespace = "http://DescargaMasivaTerceros.sat.gob.mx")]
    public class RespuestaSolicitudDescMasTercero
    {
        [XmlAttribute]
        public string IdSolicitud { get; set; }
        [XmlAttribute]
        public string CodEstatus { get; set; }
        [XmlAttribute]
        public string Mensaje { get; set; }
    }

    public class SolicitaDescargaServiceClient : ClientBase<ISolicitaDescargaService>, ISolicitaDescargaService
    {
        /// <summary>
        /// No message signature here, unlike authentication; the request carries its own xmldsig
        /// block.
        /// </summary>
        public SolicitaDescargaServiceClient()
            : base(SatEndpoint.Binding(false), SatEndpoint.Address("https://cfdidescargamasivasolicitud.clouda.sat.gob.mx/SolicitaDescargaService.svc"))
        {
        }

        public RespuestaSolicitudDescMasTercero SolicitaDescarga(SolicitudDescargaMasivaTercero solicitud)
        {
            return Channel.SolicitaDescarga(solicitud);
        }
    }
}
