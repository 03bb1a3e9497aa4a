/*
 * Runs Request, Verification and DownloadPackage end to end against SatStandIn, through the shared
 * SatFixture. Also tests how Request maps text filters to the wire enums, and that Autentication
 * refuses another IMEI. The helpers fill in a fixed 2026 range and the requester RFC.
 * NewVerification makes a fresh request when given no id, so each test works on its own request.
 */
using System.IO.Compression;
using System.Security.Cryptography;
using Lanvalor.WsDescarga;
using Lanvalor.WsDescarga.Requester;
using Xunit;

namespace Lanvalor.Tests
{
    public class SatServiceTests : IClassFixture<SatFixture>
    {
        private const string Rfc = "XAXX010101000";
        private readonly SatFixture sat;

        public SatServiceTests(SatFixture sat)
        {
            this.sat = sat;
        }

        private Request NewRequest(SolicitudDescarga solicitud)
        {
            // All of 2026; the CFDIs in SatStandIn's data must fall in this range for the tests to
            // find them.
            solicitud.FechaInicial = new DateTime(2026, 1, 1);
            solicitud.FechaFinal = new DateTime(2026, 12, 31);
            solicitud.RfcSolicitante = Rfc;
            return new Request(sat.Pfx, SatFixture.Password, sat.Token, solicitud);
        }

        private Verification NewVerification(string id, string rfcEmisor = "")
        {
            // A null id creates a request first; an empty rfcEmisor matches every issuer in
            // SatStandIn.
            return new Verification(id ?? NewRequest(new SolicitudDescarga { RfcEmisor = rfcEmisor }).MakeRequest().IdSolicitud,
                sat.Token, sat.Pfx, SatFixture.Password, Rfc);
        }

        [Fact]
        public void AnotherImeiCannotOpenTheCertificate()
        {
            // With the fixture's PFX and password, the IMEI "otro" must end in a
            // CryptographicException, which Program.cs reports as a licence refusal.
            Assert.ThrowsAny<CryptographicException>(() => new Autentication(sat.Pfx, SatFixture.Password, "otro").AuthenticationToken());
        }

        [Fact]
        public void RequestIsAccepted()
        {
            RespuestaSolicitudDescMasTercero answer = NewRequest(new SolicitudDescarga()).MakeRequest();

            Assert.Equal("5000", answer.CodEstatus);
            Assert.False(string.IsNullOrEmpty(answer.IdSolicitud));
        }

        [Fact]
        public void SolicitudRequestMapsTypesStatesAndKinds()
        {
            // Unknown type and state text leave their Specified flags false, so those filters are
            // not sent; a null kind falls back to CFDI.
            SolicitudDescargaMasivaTercero unknown = NewRequest(new SolicitudDescarga { TipoComprobante = "Otro", EstadoComprobante = "Otro", TipoSolicitud = null }).SolicitudRequest();
            SolicitudDescargaMasivaTercero current = NewRequest(new SolicitudDescarga { TipoComprobante = "Nomina", EstadoComprobante = "Vigente", TipoSolicitud = "Metadata" }).SolicitudRequest();
            // An unknown kind such as "XML" also falls back to CFDI.
            SolicitudDescargaMasivaTercero cancelled = NewRequest(new SolicitudDescarga { EstadoComprobante = "Cancelado", TipoSolicitud = "XML" }).SolicitudRequest();

            Assert.False(unknown.TipoComprobanteSpecified);
            Assert.False(unknown.EstadoComprobanteSpecified);
            Assert.Equal(TipoDescargaMasivaTerceros.CFDI, unknown.TipoSolicitud);
            Assert.True(current.TipoComprobanteSpecified && current.EstadoComprobanteSpecified);
            Assert.Equal(TipoDeComprobante.N, current.TipoComprobante);
            Assert.Equal(EstadoComprobante.Item1, current.EstadoComprobante);
            Assert.Equal(TipoDescargaMasivaTerceros.Metadata, current.TipoSolicitud);
            Assert.Equal(EstadoComprobante.Item0, cancelled.EstadoComprobante);
            Assert.Equal(TipoDescargaMasivaTerceros.CFDI, cancelled.TipoSolicitud);
        }

        [Fact]
        public void VerificationAnswersTheMatchingPackages()
        {
            // Issuer AAA010101AAA matches two of the data's CFDIs, which fit in one package of
            // two.
            var answer = NewVerification(null, "AAA010101AAA").MakeRequest();

            Assert.Equal("5000", answer.CodEstatus);
            Assert.Equal(3, answer.EstadoSolicitud);
            Assert.Equal(2, answer.NumeroCFDIs);
            Assert.Single(answer.IdsPaquetes);
            // An id that was never issued gives 5004.
            Assert.Equal("5004", NewVerification("desconocida").MakeRequest().CodEstatus);
        }

        [Fact]
        public void DownloadWritesOneZipPerPackage()
        {
            // With no issuer filter, all three CFDIs match; at two per package that makes two
            // packages, expected as pkg1.zip and pkg2.zip.
            string[] packages = NewVerification(null).MakeRequest().IdsPaquetes;
            string output = Directory.CreateTempSubdirectory().FullName;
            DownloadPackage download = new DownloadPackage(packages, sat.Token, sat.Pfx, SatFixture.Password, Rfc, output, "pkg");

            download.MakeRequest();

            Assert.Equal("5000", download.getCodEstatus());
            using ZipArchive first = ZipFile.OpenRead(Path.Combine(output, "pkg1.zip"));
            using ZipArchive second = ZipFile.OpenRead(Path.Combine(output, "pkg2.zip"));
            // Entries are named by UUID, and the files are taken in name order, so the first
            // package holds the first two.
            Assert.Equal(["11111111-AAAA-4AAA-8AAA-000000000001.xml", "22222222-BBBB-4BBB-8BBB-000000000002.xml"], first.Entries.Select(e => e.Name));
            Assert.Equal(["33333333-CCCC-4CCC-8CCC-000000000003.xml"], second.Entries.Select(e => e.Name));
        }

        [Fact]
        public void DownloadWithABadTokenWritesNothing()
        {
            string output = Directory.CreateTempSubdirectory().FullName;
            // A token that SatStandIn never issued gets status 300 and no package, so no file is
            // written.
            DownloadPackage download = new DownloadPackage(["paquete"], "malo", sat.Pfx, SatFixture.Password, Rfc, output, "pkg");

            download.MakeRequest();

            Assert.Equal("300", download.getCodEstatus());
            Assert.Empty(Directory.GetFiles(output));
        }
    }
}
