/*
 * Submits a bulk download request. SolicitudRequest maps a SolicitudDescarga of plain strings and
 * dates onto the service's request type, turning text options into enum values, and signs the
 * result with Signer. MakeRequest sends it with the URL-decoded token in a WRAP Authorization
 * header and returns the service's answer. The path and password name the certificate file used
 * for signing.
 */
using Lanvalor.WsDescarga.Requester;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Web;

namespace Lanvalor.WsDescarga
{
    public class Request
    {
        private string path;
        private string password;
        private string token;

        /// <summary>
        /// SolicitudRequest reads this object each time it runs, so changes made to it after
        /// construction appear in the next request.
        /// </summary>
        private SolicitudDescarga solicitud;

        public Request(string path, string password, string token, SolicitudDescarga sol)
        {
            this.path = path;
            this.password = password;
            this.token = token;

            solicitud = sol;
        }

        /// <summary>
        /// Returns the service answer unchanged, without checking its status, and a fault from
        /// SolicitaDescarga propagates to the caller.
        /// </summary>
        public RespuestaSolicitudDescMasTercero MakeRequest()
        {
            SolicitaDescargaServiceClient solicitudGeneratedService = new SolicitaDescargaServiceClient();
            RespuestaSolicitudDescMasTercero answer = null;

            using (OperationContextScope scope = new OperationContextScope(solicitudGeneratedService.InnerChannel))
            {
                HttpRequestMessageProperty requestMessage = new HttpRequestMessageProperty();
                // The token is URL-decoded first, so a stored value with escapes such as %3D is
                // sent as =.
                requestMessage.Headers["Authorization"] = "WRAP access_token=\"" + HttpUtility.UrlDecode(token) + "\"";
                OperationContext.Current.OutgoingMessageProperties[HttpRequestMessageProperty.Name] = requestMessage;
                answer = solicitudGeneratedService.SolicitaDescarga(SolicitudRequest());
            }
            solicitudGeneratedService.Close();

            return answer;
        }

        public SolicitudDescargaMasivaTercero SolicitudRequest()
        {
            SolicitudDescargaMasivaTercero request = new SolicitudDescargaMasivaTercero();

            // Both dates are always marked as specified, so they are serialized even when left at
            // DateTime's default value.
            request.FechaInicialSpecified = true;
            request.FechaFinalSpecified = true;

            request.FechaInicial = solicitud.FechaInicial;
            request.FechaFinal = solicitud.FechaFinal;
            request.RfcReceptores = solicitud.RfcReceptores;
            request.RfcEmisor = solicitud.RfcEmisor;
            request.RfcSolicitante = solicitud.RfcSolicitante;

            // The flag is set to true up front and cleared in the default branch. Any text other
            // than these five exact, case-sensitive names, null included, leaves TipoComprobante
            // out of the request.
            request.TipoComprobanteSpecified = true;
            switch (solicitud.TipoComprobante)
            {
                case "Ingreso":
                    request.TipoComprobante = TipoDeComprobante.I;
                    break;
                case "Egreso":
                    request.TipoComprobante = TipoDeComprobante.E;
                    break;
                case "Traslado":
                    request.TipoComprobante = TipoDeComprobante.T;
                    break;
                case "Pago":
                    request.TipoComprobante = TipoDeComprobante.P;
                    break;
                case "Nomina":
                    request.TipoComprobante = TipoDeComprobante.N;
                    break;
                default:
                    request.TipoComprobanteSpecified = false;
                    break;
            }

            request.EstadoComprobanteSpecified = true;
            // Vigente maps to Item1 and Cancelado to Item0, and any other value, null included,
            // leaves the state out.
            switch (solicitud.EstadoComprobante)
            {
                case "Vigente":
                    request.EstadoComprobante = EstadoComprobante.Item1;
                    break;
                case "Cancelado":
                    request.EstadoComprobante = EstadoComprobante.Item0;
                    break;
                default:
                    request.EstadoComprobanteSpecified = false;
                    break;
            }

            request.RfcACuentaTerceros = solicitud.RfcACuentaTerceros;
            request.Complemento = solicitud.Complemento;
            // The input's UUID field is sent as Folio.
            request.Folio = solicitud.UUID;

            // Only Metadata selects the metadata type, while CFDI, null and any other text all
            // give CFDI.
            if (solicitud.TipoSolicitud == "CFDI")
            {
                request.TipoSolicitud = TipoDescargaMasivaTerceros.CFDI;
            }
            else if (solicitud.TipoSolicitud == "Metadata")
            {
                request.TipoSolicitud = TipoDescargaMasivaTerceros.Metadata;
            }
            else
            {
                request.TipoSolicitud = TipoDescargaMasivaTerceros.CFDI;
            }

            // Signing must stay the last step, because Signer serializes the request as it is now
            // and the signature covers every field set above.
            request.Signature = new Signer(path, password).Signature(request);
            return request;
        }
    }
}
