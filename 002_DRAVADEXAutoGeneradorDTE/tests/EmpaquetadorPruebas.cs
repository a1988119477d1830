/*
 * Builds boleta XML from the sample templates the same way Program does, then packages it with a
 * freshly generated certificate. The tests check the envelope's SetDTE ID, document IDs, carátula
 * RUTs and per-type subtotals. They also check the file name and that the in-memory signature
 * verifies. The API is exercised three ways: from files, from XML text, and from already parsed
 * DTEs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using ChileSystems.DTE.Engine.Documento;
using ChileSystems.DTE.Engine.Envio;
using ChileSystems.DTE.Engine.XML;
using DRAVADEX.Documento;
using Xunit;
using static DRAVADEX.AutoGeneradorDTE.Tests.Ayuda;

namespace DRAVADEX.AutoGeneradorDTE.Tests
{
    /// <summary>
    /// Empaquetado de boletas en un EnvioBoleta firmado: desde archivos y desde texto XML.
    /// </summary>
    public class EmpaquetadorPruebas
    {
        /// <summary>
        /// xUnit creates a new instance for each test, so every test gets its own folder and
        /// certificate.
        /// </summary>
        private readonly string carpeta = CarpetaNueva();

        private EmpaquetadorBoletas NuevoEmpaquetador()
        {
            Empresa empresa = new Empresa { Rut_DV = "76123456-0", FechaResolucion = new DateTime(2014, 8, 22), NumeroResolucion = 80 };
            X509Certificate2 certificado = new X509Certificate2(Certificado(carpeta), ClaveCertificado);
            // The schemas are taken from the test output directory.
            string esquemas = AppDomain.CurrentDomain.BaseDirectory;
            return new EmpaquetadorBoletas(empresa, certificado, new Uri(carpeta + Path.DirectorySeparatorChar), new Uri(esquemas));
        }

        private string BoletaXml(string plantilla)
        {
            var documento = new DatosDTE_PlantillaBoletas(Plantilla(plantilla)).ObtenerDocumento();
            var identificacion = documento.Encabezado.IdentificacionDTE;
            // Mirrors Program.Timbre, so the XML matches what Main writes.
            documento.TED = new TED { DatosBasicos = new DatosBasicos { TipoDTE = identificacion.TipoDTE, FolioDTE = identificacion.Folio } };
            return XmlHandler.SerializeToString(new DTE { Documento = documento });
        }

        private Uri BoletaArchivo(string plantilla)
        {
            // For example, boleta1.txt becomes boleta1.txt.xml inside the test folder.
            string archivo = Path.Combine(carpeta, plantilla + ".xml");
            File.WriteAllText(archivo, BoletaXml(plantilla), Encoding.GetEncoding("ISO-8859-1"));
            return new Uri(archivo);
        }

        [Fact]
        public void DosBoletas_UnSobreFirmadoYValido()
        {
            bool valido;
            // boleta1 is type 39 with folio 501, and boleta2 is type 41 with folio 502.
            Uri sobre = NuevoEmpaquetador().EmpaquetarBoletas(new List<Uri> { BoletaArchivo("boleta1.txt"), BoletaArchivo("boleta2.txt") }, out valido);

            Assert.True(valido);
            Assert.True(File.Exists(sobre.LocalPath));
            XElement set = XDocument.Load(sobre.LocalPath).Root.Element("SetDTE");
            // Expected ID is E followed by the first boleta's type and folio, as E41502 is for a
            // lone 41/502 below.
            Assert.Equal("E39501", (string)set.Attribute("ID"));
            Assert.Equal(new[] { "BA_501", "BE_502" }, set.Elements("DTE").Select(d => (string)d.Element("Documento").Attribute("ID")));
            var caratula = set.Element("Caratula");
            // RutEnvia comes from the certificate subject, not from Empresa.Rut_DV.
            Assert.Equal("12345678-5", (string)caratula.Element("RutEnvia"));
            Assert.Equal("76123456-0", (string)caratula.Element("RutEmisor"));
            // One subtotal per document type with its count, in the order 39 then 41.
            Assert.Equal(new[] { "39:1", "41:1" }, caratula.Elements("SubTotalesDTE").Select(s => s.Element("TipoDTE").Value + ":" + s.Element("Cantidad").Value));
        }

        [Fact]
        public void UnaBoleta_DesdeTextoYDesdeArchivo()
        {
            EmpaquetadorBoletas empaquetador = NuevoEmpaquetador();
            // El de texto valida su propio sobre en memoria, sin un empaquetado desde archivo antes.
            XDocument enMemoria = empaquetador.EmpaquetarBoleta(BoletaXml("boleta2.txt"));
            Assert.Equal("E41502", (string)enMemoria.Root.Element("SetDTE").Attribute("ID"));
            // Whitespace is preserved and formatting is disabled so the text matches the signed
            // bytes; reformatted XML would fail the check.
            XmlDocument firmado = new XmlDocument { PreserveWhitespace = true };
            firmado.LoadXml(enMemoria.ToString(SaveOptions.DisableFormatting));
            SignedXml firma = new SignedXml(firmado);
            firma.LoadXml((XmlElement)firmado.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)[0]);
            // CheckSignature without arguments verifies with the key carried in the signature's
            // KeyInfo.
            Assert.True(firma.CheckSignature());

            bool valido;
            Uri sobre = empaquetador.EmpaquetarBoleta(BoletaArchivo("boleta1.txt"), out valido);
            Assert.True(valido);
            // The file name is EnvioBoleta_ plus the SetDTE ID.
            Assert.Equal("EnvioBoleta_E39501.xml", Path.GetFileName(sobre.LocalPath));
        }

        [Fact]
        public void SinId_NoHaySubtotales()
        {
            // Only the Documento ID attribute is removed, leaving the type and folio in place.
            string xml = BoletaXml("boleta2.txt").Replace(" ID=\"BE_502\"", "");
            // The parsed DTEs and their XML text are passed as parallel lists.
            EnvioBoleta envio = NuevoEmpaquetador().GenerarPaquete(new List<DTE> { XmlHandler.DeserializeFromString<DTE>(xml) }, new List<string> { xml });

            // The SetDTE ID is still E41502 without a Documento ID, while the subtotals come out
            // empty.
            Assert.Equal("E41502", envio.SetDTE.Id);
            Assert.Empty(envio.SetDTE.Caratula.SubTotalesDTE);
        }
    }
}
