// A caller of the library: builds the PFX from a .cer/.key pair, authenticates, then requests, verifies and
// downloads the CFDIs that an RFC issued in a date range, against the address that SAT_WS_URL sets.
using System.Security.Cryptography;
using Lanvalor.WsDescarga;
using sat_ws;

if (args.Length != 8)
{
    Console.WriteLine("usage: Example <file.cer> <file.key> <key password> <IMEI> <RFC> <from yyyy-MM-dd> <to yyyy-MM-dd> <output folder>");
    return 2;
}
// Directory.CreateDirectory also succeeds when the folder exists and returns it, so output is an
// absolute path and a rerun writes into the same folder.
string password = args[2], rfc = args[4], output = Directory.CreateDirectory(args[7]).FullName;

// Both files are read raw and base64-encoded because CerKey2Pfx takes base64 text; the key
// password also protects the PFX it returns.
byte[] pfx = new PFX().CerKey2Pfx(Convert.ToBase64String(File.ReadAllBytes(args[0])), Convert.ToBase64String(File.ReadAllBytes(args[1])), password);
if (pfx == null)
{
    Console.WriteLine("No PFX: the .cer, the .key or its password is not right.");
    return 1;
}
// The PFX goes in the output folder's parent, so it is not listed with the zips below; for
// example, output /tmp/out gives /tmp/RFC.pfx.
string pfxPath = Path.Combine(Path.GetDirectoryName(output), rfc + ".pfx");
File.WriteAllBytes(pfxPath, pfx);
Console.WriteLine("PFX written: " + pfxPath);

string token;
try
{
    // This one token is used by the request, the verification and the download below.
    token = new Autentication(pfxPath, password, args[3]).AuthenticationToken();
}
catch (CryptographicException e)
{
    // Caught before the general handler because it is more specific; the test
    // AnotherImeiCannotOpenTheCertificate expects this exception for a wrong IMEI.
    Console.WriteLine("Authentication refused by the licence check: the certificate does not open for this IMEI (" + e.Message.Trim() + ")");
    return 1;
}
catch (Exception e)
{
    Console.WriteLine("Authentication failed: " + e.Message);
    return 1;
}

try
{
    // RfcEmisor equals RfcSolicitante, so the signer asks for the CFDIs it issued; a date that
    // DateTime.Parse rejects ends in the catch below.
    SolicitudDescarga solicitud = new SolicitudDescarga
    {
        FechaInicial = DateTime.Parse(args[5]),
        FechaFinal = DateTime.Parse(args[6]),
        RfcEmisor = rfc,
        RfcSolicitante = rfc,
        TipoSolicitud = "CFDI"
    };
    var requested = new Request(pfxPath, password, token, solicitud).MakeRequest();
    Console.WriteLine($"Request {requested.IdSolicitud}: {requested.CodEstatus} {requested.Mensaje}");
    if (requested.CodEstatus != "5000")
        return 1;

    var verified = new Verification(requested.IdSolicitud, token, pfxPath, password, rfc).MakeRequest();
    // IdsPaquetes can be null, hence the empty fallback.
    Console.WriteLine($"State {verified.EstadoSolicitud}, packages {string.Join(" ", verified.IdsPaquetes ?? [])}: {verified.CodEstatus} {verified.Mensaje}");
    // Only state 3 goes on to download; verification is made once, with no retry.
    if (verified.EstadoSolicitud != 3)
        return 1;

    DownloadPackage download = new DownloadPackage(verified.IdsPaquetes, token, pfxPath, password, rfc, output, rfc + "_");
    download.MakeRequest();
    Console.WriteLine($"Download: {download.getCodEstatus()} {download.getMensaje()}");
    foreach (string zip in Directory.GetFiles(output, "*.zip"))
        Console.WriteLine("Written: " + zip);
    // The exit code is 0 only when the download's status is 5000.
    return download.getCodEstatus() == "5000" ? 0 : 1;
}
catch (Exception e)
{
    Console.WriteLine("Failed: " + e.Message);
    return 1;
}
