/*
 * Reads each template path given on the command line as ISO-8859-1 and takes the type code before
 * the first '|'. That code picks one of three readers. The resulting document gets a TED holding
 * its type and folio, is serialized, and is written to the DTE folder as DTE_{type}_{folio}.xml. A
 * template that throws ErrorCargarDocumento is reported and skipped, and the run goes on with the
 * next one. After the loop, boletas written successfully are packed into one signed envelope using
 * the company and certificate settings from the application configuration.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using ChileSystems.DTE.Engine.Documento;
using ChileSystems.DTE.Engine.XML;
using DRAVADEX.AutoGeneradorDTE.Excepciones;
using DRAVADEX.Documento;

namespace DRAVADEX.AutoGeneradorDTE
{
    /// <summary>
    /// Inicio del generador: cada plantilla nombrada en la línea de comandos se convierte en su DTE,
    /// escrito en la carpeta de DTE; las boletas escritas se empaquetan en un solo envío firmado.
    /// </summary>
    class Program
    {
        /// <summary>
        /// Returns 1 when at least one template threw ErrorCargarDocumento, otherwise 0. Any other
        /// exception, such as a missing file or a bad setting, is not caught here and ends the run.
        /// </summary>
        internal static int Main(string[] args)
        {
            Encoding latin1 = Encoding.GetEncoding("ISO-8859-1");
            // A relative CarpetaDTE resolves against the current directory, which is what lets the
            // test redirect it. CreateDirectory does nothing when the folder already exists.
            string carpetaDTE = Path.GetFullPath(ConfigurationManager.AppSettings["CarpetaDTE"]);
            Directory.CreateDirectory(carpetaDTE);
            // Absolute file URIs of boletas that were written, in argument order; only these go
            // into the envelope.
            List<Uri> boletas = new List<Uri>();
            int salida = 0;

            foreach (string plantilla in args)
            {
                try
                {
                    string datos = File.ReadAllText(plantilla, latin1);
                    // Text before the first '|' of the trimmed template, so "33|120|..." gives
                    // "33". An empty template gives "" and falls through to the factura reader.
                    string tipo = datos.Trim().Split('|')[0].Trim();
                    bool boleta = tipo == "39" || tipo == "41";
                    string xml;
                    IdentificacionDTE identificacion;

                    // El tipo de documento al inicio de la plantilla elige su lector: 39 y 41 boletas,
                    // 110 a 112 exportaciones, cualquier otro una factura.
                    if (tipo == "110" || tipo == "111" || tipo == "112")
                    {
                        Exportaciones exportacion = new DatosDTE_PlantillaFacturasExportacion(datos).ObtenerExportaciones();
                        identificacion = exportacion.Encabezado.IdentificacionDTE;
                        exportacion.TED = Timbre(identificacion);
                        xml = XmlHandler.SerializeToString(exportacion);
                    }
                    else
                    {
                        // Fully qualified because the bare name Documento would resolve to the
                        // namespace DRAVADEX.Documento first.
                        ChileSystems.DTE.Engine.Documento.Documento documento = boleta
                            ? new DatosDTE_PlantillaBoletas(datos).ObtenerDocumento()
                            : new DatosDTE_PlantillaFacturas(datos).ObtenerDocumento();
                        identificacion = documento.Encabezado.IdentificacionDTE;
                        documento.TED = Timbre(identificacion);
                        // Boletas and facturas are wrapped in a DTE element, while exportaciones
                        // are serialized as they are.
                        xml = XmlHandler.SerializeToString(new DTE { Documento = documento });
                    }

                    // Type 33 with folio 120 gives DTE_33_120.xml. If two templates share a type
                    // and folio, the second overwrites the file, and a boleta's URI is added to
                    // the list twice.
                    string archivo = Path.Combine(carpetaDTE, string.Format("DTE_{0}_{1}.xml", (int)identificacion.TipoDTE, identificacion.Folio));
                    File.WriteAllText(archivo, xml, latin1);
                    // One line per written file, in argument order, interleaved with the error
                    // lines of failed templates.
                    Console.WriteLine(archivo);
                    if (boleta)
                        boletas.Add(new Uri(archivo));
                }
                catch (ErrorCargarDocumento ex)
                {
                    // The message is prefixed with the template path as given; marking exit code 1
                    // does not stop the loop.
                    Console.WriteLine(plantilla + ": " + ex.Message);
                    salida = 1;
                }
            }

            // With no boleta written, the company and certificate settings are never read.
            if (boletas.Count > 0)
            {
                // A missing or malformed setting throws here and is not caught.
                Empresa empresa = new Empresa
                {
                    Rut_DV = ConfigurationManager.AppSettings["RutEmpresa"],
                    FechaResolucion = DateTime.Parse(ConfigurationManager.AppSettings["FechaResolucion"], System.Globalization.CultureInfo.InvariantCulture),
                    NumeroResolucion = int.Parse(ConfigurationManager.AppSettings["NumeroResolucion"])
                };
                X509Certificate2 certificado = new X509Certificate2(Path.GetFullPath(ConfigurationManager.AppSettings["Certificado"]), ConfigurationManager.AppSettings["ClaveCertificado"]);
                // Both folder URIs end in a separator so they act as directory bases; without it,
                // relative resolution would drop the last path segment.
                EmpaquetadorBoletas empaquetador = new EmpaquetadorBoletas(empresa, certificado, new Uri(carpetaDTE + Path.DirectorySeparatorChar), new Uri(Path.GetFullPath(ConfigurationManager.AppSettings["CarpetaEsquemas"]) + Path.DirectorySeparatorChar));

                bool esquemaValido;
                // Schema validity is only printed and does not change the exit code.
                Uri envio = empaquetador.EmpaquetarBoletas(boletas, out esquemaValido);
                Console.WriteLine("Envio: " + envio.LocalPath);
                Console.WriteLine("Esquema: " + (esquemaValido ? "válido" : "inválido"));
            }

            return salida;
        }

        /// <summary>
        /// Datos del timbre: tipo y folio del documento. El timbre del SII con su CAF no se firma aquí.
        /// </summary>
        static TED Timbre(IdentificacionDTE identificacion)
        {
            // Only the type and folio are filled in; the timbre carries no other data.
            return new TED { DatosBasicos = new DatosBasicos { TipoDTE = identificacion.TipoDTE, FolioDTE = identificacion.Folio } };
        }
    }
}
