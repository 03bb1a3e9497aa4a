/*
 * Plain field container for a download request's inputs, read by Request.SolicitudRequest. Its
 * string options stay as text here and are mapped to enum values there, and unrecognized text
 * leaves the option out.
 */
using System;

namespace Lanvalor.WsDescarga
{
    public class SolicitudDescarga
    {
        public DateTime FechaInicial;
        public DateTime FechaFinal;
        public string RfcEmisor = "";
        public string RfcSolicitante = "";
        public string TipoSolicitud = "";
        public string RfcACuentaTerceros = "";
        public string[] RfcReceptores;
        public string outputpath = "";
        public string TipoComprobante;
        public string EstadoComprobante;
        public string Complemento;
        public string UUID;
    }
}
