using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Xml;

namespace Lanvalor.WsDescarga
{
    /// <summary>
    /// Binding and address of the four SAT service references. The setting SAT_WS_URL (environment
    /// variable), where set, replaces the scheme and host of the production address.
    /// </summary>
    internal static class SatEndpoint
    {
        private static string Setting => Environment.GetEnvironmentVariable("SAT_WS_URL");

        public static EndpointAddress Address(string production)
        {
            if (string.IsNullOrEmpty(Setting))
                return new EndpointAddress(production);
            Uri host = new Uri(Setting);
            return new EndpointAddress(new UriBuilder(production) { Scheme = host.Scheme, Host = host.Host, Port = host.Port }.Uri);
        }

        /// <summary>
        /// https gets transport security, and with signed the client certificate signs the message;
        /// http gets none. Replies may be as large as a package.
        /// </summary>
        public static Binding Binding(bool signed)
        {
            BasicHttpBinding binding = new BasicHttpBinding
            {
                MaxReceivedMessageSize = int.MaxValue,
                MaxBufferSize = int.MaxValue,
                ReaderQuotas = XmlDictionaryReaderQuotas.Max
            };
            if (string.IsNullOrEmpty(Setting) || new Uri(Setting).Scheme == Uri.UriSchemeHttps)
            {
                binding.Security.Mode = signed ? BasicHttpSecurityMode.TransportWithMessageCredential : BasicHttpSecurityMode.Transport;
                binding.Security.Message.ClientCredentialType = BasicHttpMessageCredentialType.Certificate;
            }
            return binding;
        }
    }
}
