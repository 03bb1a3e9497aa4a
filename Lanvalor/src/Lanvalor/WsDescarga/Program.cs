/*
 * Holds the console entry point, whose Main is empty and ignores args, so starting the program
 * sends no requests.
 */
using Lanvalor.WsDescarga.Authenticator;
using Lanvalor.WsDescarga.Requester;
using Lanvalor.WsDescarga.Verifier;
using Lanvalor.WsDescarga.Downloader;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel;
using System.Web;
using System.Net.Security;
using System.ServiceModel.Channels;
using System.Security.Cryptography;
using System.Security.Cryptography.Xml;
using System.Xml.Serialization;

namespace Lanvalor.WsDescarga
{
    class Program
    {
        static void Main(string[] args)
        {

        }
    }
}
