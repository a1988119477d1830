/*
 * Runs Main in process with the working directory pointed at a temporary folder. That folder holds
 * the four samples, a broken boleta template, a generated certificate and the envelope schema. The
 * relative paths in the configuration resolve there. The test then checks the exit code, every
 * console line in order, and the written files.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;
using static DRAVADEX.AutoGeneradorDTE.Tests.Ayuda;

namespace DRAVADEX.AutoGeneradorDTE.Tests
{
    /// <summary>
    /// El programa desde su inicio, con la configuración de su App.config.
    /// </summary>
    public class ProgramaPruebas
    {
        [Fact]
        public void Main_EscribeLosDTEYElSobreDeBoletas()
        {
            string carpeta = CarpetaNueva();
            // The previous directory and console are restored in finally, so later tests are
            // unaffected even if Main throws.
            string anterior = Environment.CurrentDirectory;
            TextWriter salidaAnterior = Console.Out;
            StringWriter salida = new StringWriter();
            string[] plantillas = { "factura.txt", "exportacion.txt", "boleta1.txt", "boleta2.txt", "rota.txt" };
            foreach (string plantilla in plantillas.Take(4))
                File.WriteAllText(Path.Combine(carpeta, plantilla), Plantilla(plantilla));
            // The type reads as 39, so it reaches the boleta reader and fails at the folio.
            File.WriteAllText(Path.Combine(carpeta, "rota.txt"), "39|501~~");
            Certificado(carpeta);
            Directory.CreateDirectory(Path.Combine(carpeta, "stubs", "DteEngine"));
            // The schema is placed under stubs/DteEngine, where the configured schema folder
            // resolves relative to carpeta.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EnvioBoleta.xsd"), Path.Combine(carpeta, "stubs", "DteEngine", "EnvioBoleta.xsd"));

            int codigo;
            try
            {
                Environment.CurrentDirectory = carpeta;
                Console.SetOut(salida);
                // Bare file names are resolved against carpeta.
                codigo = Program.Main(plantillas);
            }
            finally
            {
                Console.SetOut(salidaAnterior);
                Environment.CurrentDirectory = anterior;
            }

            string dte = Path.Combine(carpeta, "DTE");
            string[] lineas = salida.ToString().Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);
            // The exit code is 1 because rota.txt failed, even though the other four templates
            // succeeded.
            Assert.Equal(1, codigo);
            Assert.Equal(new[] { "DTE_33_120.xml", "DTE_110_45.xml", "DTE_39_501.xml", "DTE_41_502.xml" }, lineas.Take(4).Select(Path.GetFileName));
            // rota.txt is the last argument, so its error follows the four written paths.
            Assert.Equal("rota.txt: Error al cargar el numero de folio en constructor  <DatosDTE_PlantillaBoletas>", lineas[4]);
            Assert.Equal("Envio: " + Path.Combine(dte, "EnvioBoleta_E39501.xml"), lineas[5]);
            Assert.Equal("Esquema: válido", lineas[6]);
            Assert.Equal("FEE_45", (string)XDocument.Load(Path.Combine(dte, "DTE_110_45.xml")).Root.Attribute("ID"));
            Assert.Equal("120", XDocument.Load(Path.Combine(dte, "DTE_33_120.xml")).Descendants("FolioDTE").Single().Value);
            // The envelope holds only the two boletas; the factura and exportación stay as
            // separate files.
            Assert.Equal(2, XDocument.Load(Path.Combine(dte, "EnvioBoleta_E39501.xml")).Root.Element("SetDTE").Elements("DTE").Count());
        }
    }
}
