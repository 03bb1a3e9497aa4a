// Stand-in for the SAT bulk-download web services, for tries and tests only: the SAT's sign-in and
// download services can't be had here. It listens on http://127.0.0.1:PORT/ and answers the four SOAP
// operations of Lanvalor's service references (Autentica, SolicitaDescarga, VerificaSolicitudDescarga,
// Descargar) from the few CFDI files in data/. It checks tokens, and each request's xmldsig signature
// against the certificate that the signature carries.
using System.IO.Compression;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;

public class SatStandIn
{
    static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
    static readonly XNamespace Auth = "http://DescargaMasivaTerceros.gob.mx";
    static readonly XNamespace Des = "http://DescargaMasivaTerceros.sat.gob.mx";
    static readonly XNamespace Cfdi = "http://www.sat.gob.mx/cfd/4";
    static readonly XNamespace Tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";
    const int CfdisPerPackage = 2;

    readonly HttpListener listener = new HttpListener();
    readonly HashSet<string> tokens = new HashSet<string>();
    readonly Dictionary<string, XElement> requests = new Dictionary<string, XElement>();
    readonly Dictionary<string, byte[]> packages = new Dictionary<string, byte[]>();

    public static void Main(string[] args)
    {
        Start(int.Parse(args[0]));
        Console.WriteLine($"SAT stand-in on http://127.0.0.1:{args[0]}/");
        Thread.Sleep(Timeout.Infinite);
    }

    public static void Start(int port)
    {
        SatStandIn standIn = new SatStandIn();
        standIn.listener.Prefixes.Add($"http://127.0.0.1:{port}/");
        standIn.listener.Start();
        new Thread(() => { while (true) standIn.Answer(standIn.listener.GetContext()); }) { IsBackground = true }.Start();
    }

    void Answer(HttpListenerContext context)
    {
        XElement body = XDocument.Load(context.Request.InputStream).Root.Element(Soap + "Body").Elements().First();
        string operation = body.Name.LocalName;
        string token = Regex.Match(context.Request.Headers["Authorization"] ?? "", "access_token=\"(.*)\"").Groups[1].Value;
        XElement header = null, reply, result = new XElement(Des + "Result");
        byte[] package = null;

        if (operation == "Autentica")
        {
            // Any Autentica call gets a new token in this stub, with no check of the caller's
            // certificate; the SAT authenticates the signed request before issuing a token.
            token = Guid.NewGuid().ToString("N");
            tokens.Add(token);
            reply = new XElement(Auth + "AutenticaResponse", new XElement(Auth + "AutenticaResult", token));
        }
        else
        {
            if (!tokens.Contains(token))
                Status(result, "300", "Usuario No Válido");
            else if (!Signed(body.Elements().First()))
                Status(result, "301", "XML Mal Formado");
            else if (operation == "SolicitaDescarga")
                Request(body.Element(Des + "solicitud"), result);
            else if (operation == "VerificaSolicitudDescarga")
                Verify(body.Element(Des + "solicitud"), result);
            else
                package = Download(body.Element(Des + "peticionDescarga"), result);

            if (operation == "PeticionDescargaMasivaTercerosEntrada")
            {
                result.Name = Des + "respuesta";
                header = result;
                reply = new XElement(Des + "RespuestaDescargaMasivaTercerosSalida",
                    package == null ? null : new XElement(Des + "Paquete", Convert.ToBase64String(package)));
            }
            else
            {
                result.Name = Des + (operation + "Result");
                reply = new XElement(Des + (operation + "Response"), result);
            }
        }

        context.Response.ContentType = "text/xml; charset=utf-8";
        new XElement(Soap + "Envelope", header == null ? null : new XElement(Soap + "Header", header), new XElement(Soap + "Body", reply))
            .Save(context.Response.OutputStream);
        context.Response.Close();
    }

    static void Status(XElement result, string code, string message)
    {
        result.SetAttributeValue("CodEstatus", code);
        result.SetAttributeValue("Mensaje", message);
    }

    /// <summary>
    /// The request element on its own is the signed document (Reference URI ""); the signature is
    /// checked with the public key of the certificate in its KeyInfo.
    /// </summary>
    static bool Signed(XElement request)
    {
        try
        {
            XmlDocument document = new XmlDocument { PreserveWhitespace = true };
            document.LoadXml(request.ToString(SaveOptions.DisableFormatting));
            XmlElement signature = document.DocumentElement["Signature", SignedXml.XmlDsigNamespaceUrl];
            SignedXml signedXml = new SignedXml(document);
            signedXml.LoadXml(signature);
            string certificate = signature["KeyInfo", SignedXml.XmlDsigNamespaceUrl]["X509Data", SignedXml.XmlDsigNamespaceUrl]["X509Certificate", SignedXml.XmlDsigNamespaceUrl].InnerText;
            return signedXml.CheckSignature(X509CertificateLoader.LoadCertificate(Convert.FromBase64String(certificate)), true);
        }
        catch (Exception)
        {
            return false;
        }
    }

    void Request(XElement solicitud, XElement result)
    {
        string id = Guid.NewGuid().ToString().ToUpperInvariant();
        requests[id] = solicitud;
        result.SetAttributeValue("IdSolicitud", id);
        Status(result, "5000", "Solicitud Aceptada");
    }

    /// <summary>
    /// Packs the CFDIs that match the kept request into packages of CfdisPerPackage and answers
    /// EstadoSolicitud 3 (finished) with their ids.
    /// </summary>
    void Verify(XElement solicitud, XElement result)
    {
        string id = (string)solicitud.Attribute("IdSolicitud");
        if (!requests.TryGetValue(id, out XElement request))
        {
            Status(result, "5004", "No se encontró la solicitud");
            return;
        }
        string[] files = Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "data"), "*.xml").Order()
            .Where(file => Matches(request, XElement.Load(file))).ToArray();
        if (files.Length == 0)
        {
            Status(result, "5004", "No se encontró la información");
            return;
        }
        bool metadata = (string)request.Attribute("TipoSolicitud") == "Metadata";
        int number = 0;
        foreach (string[] chunk in files.Chunk(CfdisPerPackage))
        {
            string packageId = $"{id}_{++number:00}";
            packages[packageId] = Zip(chunk, metadata);
            result.Add(new XElement(Des + "IdsPaquetes", packageId));
        }
        Status(result, "5000", "Solicitud Aceptada");
        // This stub answers state 3 on the first verification, with packages ready at once; the
        // SAT can answer an earlier state while it is still processing the request.
        result.SetAttributeValue("EstadoSolicitud", "3");
        result.SetAttributeValue("NumeroCFDIs", files.Length);
    }

    /// <summary>
    /// An empty or missing filter matches everything. The data's CFDIs are all current, so a request
    /// for cancelled ones (EstadoComprobante 0) matches none.
    /// </summary>
    static bool Matches(XElement request, XElement cfdi)
    {
        string Filter(string name) => (string)request.Attribute(name) ?? "";
        bool Fits(string name, string value) => Filter(name) == "" || string.Equals(Filter(name), value, StringComparison.OrdinalIgnoreCase);
        DateTime date = (DateTime)cfdi.Attribute("Fecha");
        string[] receivers = request.Element(Des + "RfcReceptores")?.Elements().Select(e => e.Value).ToArray() ?? [];
        return date >= DateTime.Parse(Filter("FechaInicial")) && date <= DateTime.Parse(Filter("FechaFinal"))
            && Fits("RfcEmisor", Rfc(cfdi, "Emisor"))
            && (receivers.Length == 0 || receivers.Contains(Rfc(cfdi, "Receptor")))
            && Fits("TipoComprobante", (string)cfdi.Attribute("TipoDeComprobante"))
            && Fits("EstadoComprobante", "1")
            && Fits("Folio", Uuid(cfdi));
    }

    static string Rfc(XElement cfdi, string party) => (string)cfdi.Element(Cfdi + party).Attribute("Rfc");

    static string Uuid(XElement cfdi) => (string)cfdi.Descendants(Tfd + "TimbreFiscalDigital").First().Attribute("UUID");

    /// <summary>
    /// CFDI: a zip of the XML files. Metadata: a zip of one text file, a line per CFDI
    /// (Uuid~RfcEmisor~RfcReceptor~FechaEmision~TipoComprobante~Estatus).
    /// </summary>
    static byte[] Zip(string[] files, bool metadata)
    {
        using MemoryStream memory = new MemoryStream();
        using (ZipArchive zip = new ZipArchive(memory, ZipArchiveMode.Create))
        {
            if (metadata)
            {
                using StreamWriter writer = new StreamWriter(zip.CreateEntry("metadata.txt").Open());
                foreach (XElement cfdi in files.Select(XElement.Load))
                    writer.WriteLine(string.Join("~", Uuid(cfdi), Rfc(cfdi, "Emisor"), Rfc(cfdi, "Receptor"),
                        (string)cfdi.Attribute("Fecha"), (string)cfdi.Attribute("TipoDeComprobante"), "1"));
            }
            else
            {
                foreach (string file in files)
                    zip.CreateEntryFromFile(file, Uuid(XElement.Load(file)) + ".xml");
            }
        }
        return memory.ToArray();
    }

    byte[] Download(XElement peticion, XElement result)
    {
        if (packages.TryGetValue((string)peticion.Attribute("IdPaquete"), out byte[] package))
        {
            Status(result, "5000", "Solicitud Aceptada");
            return package;
        }
        Status(result, "5004", "No se encontró el paquete");
        return null;
    }
}
