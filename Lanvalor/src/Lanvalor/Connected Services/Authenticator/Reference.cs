/*
 * WCF client for the authentication call: it sends no arguments and returns the token that the
 * other services' callers put in their Authorization header.
 */
using System.ServiceModel;

namespace Lanvalor.WsDescarga.Authenticator
{
    [ServiceContract(Namespace = "http://DescargaMasivaTerceros.gob.mx", ConfigurationName = "Authenticator.IAutenticacion")]
    public interface IAutenticacion
    {
        [OperationContract(Action = "http://DescargaMasivaTerceros.gob.mx/IAutenticacion/Autentica", ReplyAction = "*")]
        string Autentica();
    }

    public class AutenticacionClient : ClientBase<IAutenticacion>, IAutenticacion
    {
        /// <summary>
        /// Binding(true) makes this the only client whose message is also signed with the client
        /// certificate, when the address is https.
        /// </summary>
        public AutenticacionClient()
            : base(SatEndpoint.Binding(true), SatEndpoint.Address("https://cfdidescargamasivasolicitud.clouda.sat.gob.mx/Autenticacion/Autenticacion.svc"))
        {
        }

        public string Autentica()
        {
            return Channel.Autentica();
        }
    }
}
