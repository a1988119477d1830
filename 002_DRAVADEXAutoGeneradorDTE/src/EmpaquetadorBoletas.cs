/*
 * Wraps one or more receipt DTEs in an EnvioBoleta envelope, signs it with the company certificate
 * and validates it against the EnvioBoleta schema. Each public packaging method loads the receipt
 * XML from files or a string and keeps both the deserialized DTE and its raw text. It then hands
 * both lists to GenerarPaquete, which builds the set and its Caratula from the company data and
 * the certificate. The Uri methods sign to a file under dteRaiz and validate that file, while the
 * string method signs in memory and returns an XDocument. The constructor points the engine's
 * schema folder at esquemas before any packaging.
 */
using System;
using System.Xml.Linq;
using System.Text;
using System.Net.Http;
using System.Windows.Forms;
using System.IO;
using System.Xml;
using System.Collections.Generic;
using System.Linq;


using ChileSystems.DTE.Engine;

using DRAVADEX.Documento;
using DRAVADEX.CertificadoX509;

using DTE_ENGINE_ENUM = ChileSystems.DTE.Engine.Enum;

using ChileSystems.DTE.Engine.Documento;
using ChileSystems.DTE.Engine.Envio;
using System.Security.Cryptography.X509Certificates;
using DRAVADEX.Security.Firma;

namespace DRAVADEX.AutoGeneradorDTE
{

    /// <summary>
    /// Clase empaquetador de boleta electronica
    /// </summary>
    public class EmpaquetadorBoletas
    {
        /// <summary>
        /// Supplies the resolution date, resolution number and issuer RUT for the Caratula.
        /// </summary>
        private Empresa empresa;
        /// <summary>
        /// Wraps the certificate passed to the constructor; its Certificado signs envelopes and its
        /// Rut_DV fills RutEnvia.
        /// </summary>
        private X509 miCertificado;

        /// <summary>
        /// Folder that the Uri methods pass to Firmar for writing the signed envelope.
        /// </summary>
        private Uri dteRaiz;
        private Uri esquemas;

        private Uri dteEmpaquetado;
        private Uri dte;
        /// <summary>
        /// Receives the messages from the most recent Validar call; no method returns it.
        /// </summary>
        private string log;

        /// <summary>
        /// Rebuilt at the start of every packaging call, so these lists hold only the current
        /// call's receipts.
        /// </summary>
        private List<ChileSystems.DTE.Engine.Documento.DTE> boletas = null;
        private List<string> xmlBoletas = null;

        private List<Uri> dtePaths = null;

        private EnvioBoleta paquete = null;

        /// <summary>
        /// Constructor de clase EmpaquetadorBoleta, recibe los datos esenciales para empaquetar 
        /// </summary>
        /// <param name="empresa">Estructura de datos con los datos de la empresa emisora </param>
        /// <param name="certificadoX509">Certificado con claves para la firma del documento electronico</param>
        /// <param name="dteRaiz">Ubicacion raiz donde se guardan los archivos dte</param>
        /// <param name="esquemas">Uri donde estan almacenados los archivos esquemas (xsd)</param>
        public EmpaquetadorBoletas(Empresa empresa, X509Certificate2 certificadoX509, Uri dteRaiz, Uri esquemas)
        {
            this.empresa = empresa;
            miCertificado = new X509(certificadoX509);

            this.dteRaiz = dteRaiz;
            this.esquemas = esquemas;

            // Static call on the engine's Schemas class, made on each construction with the local
            // path of esquemas.
            ChileSystems.DTE.Engine.XML.Schemas.CambiarRootFolder(esquemas.LocalPath);
        }

        /// <summary>
        /// Set by the EmpaquetarBoleta overloads; EmpaquetarBoletas leaves it unchanged.
        /// </summary>
        public EnvioBoleta Paquete {
            get { return paquete; }
            set { paquete = value; }
        }

        /// <summary>
        /// Metodo que retorna un paquete de envio de boleta
        /// </summary>
        /// <param name="boleta">Path de archivo de la boleta a enviar</param>
        public Uri EmpaquetarBoleta(Uri boleta, string rutReceptor = "60803000-K")
        {
            boletas = new List<ChileSystems.DTE.Engine.Documento.DTE>();
            xmlBoletas = new List<string>();

            // The file is read as ISO-8859-1, and the same text is kept beside the deserialized
            // object because GenerarPaquete copies it into the set's XML lists.
            string miBoletaSerializadaString = System.IO.File.ReadAllText(boleta.LocalPath, Encoding.GetEncoding("ISO-8859-1"));
            ChileSystems.DTE.Engine.Documento.DTE miBoletaS = ChileSystems.DTE.Engine.XML.XmlHandler.DeserializeFromString<ChileSystems.DTE.Engine.Documento.DTE>(miBoletaSerializadaString);
            boletas.Add(miBoletaS);
            xmlBoletas.Add(miBoletaSerializadaString);



            Paquete = GenerarPaquete(boletas, xmlBoletas, rutReceptor);

            // Firmar writes the signed envelope under dteRaiz and returns its location, which is
            // then validated and returned.
            dteEmpaquetado = Paquete.Firmar(miCertificado.Certificado, dteRaiz);

            // The validation result is discarded here; only the overloads with
            // resultadoValidacionEsquema return it.
            ChileSystems.DTE.Engine.XML.XmlHandler.Validar(dteEmpaquetado.LocalPath, Security.Firma.Firma.TipoXML.EnvioBoleta, ChileSystems.DTE.Engine.XML.Schemas.EnvioBoleta, out log);

            return dteEmpaquetado;
        }


        /// <summary>
        /// Metodo que retorna un paquete de envio de boleta
        /// </summary>
        /// <param name="dte">Path de archivo de la boleta a enviar</param>
        public Uri EmpaquetarBoleta(Uri dte, out bool resultadoValidacionEsquema, string rutReceptor = "60803000-K")
        {
            boletas = new List<ChileSystems.DTE.Engine.Documento.DTE>();
            xmlBoletas = new List<string>();

            string miBoletaSerializadaString = System.IO.File.ReadAllText(dte.LocalPath, Encoding.GetEncoding("ISO-8859-1"));
            ChileSystems.DTE.Engine.Documento.DTE miBoletaS = ChileSystems.DTE.Engine.XML.XmlHandler.DeserializeFromString<ChileSystems.DTE.Engine.Documento.DTE>(miBoletaSerializadaString);
            boletas.Add(miBoletaS);
            xmlBoletas.Add(miBoletaSerializadaString);

            Paquete = GenerarPaquete(boletas, xmlBoletas, rutReceptor);

            dteEmpaquetado = Paquete.Firmar(miCertificado.Certificado, dteRaiz);

            // Same flow as the single-file overload above, except that the schema check's result
            // reaches the caller.
            resultadoValidacionEsquema = ChileSystems.DTE.Engine.XML.XmlHandler.Validar(dteEmpaquetado.LocalPath, Security.Firma.Firma.TipoXML.EnvioBoleta, ChileSystems.DTE.Engine.XML.Schemas.EnvioBoleta, out log);

            return dteEmpaquetado;
        }




        /// <summary>
        /// Packages one receipt given as XML text and returns the signed envelope as an XDocument
        /// without writing a file.
        /// </summary>
        public XDocument EmpaquetarBoleta(string xmlDTE, string rutReceptor = "60803000-K")
        {


            XDocument empaquetado = null;

            boletas = new List<ChileSystems.DTE.Engine.Documento.DTE>();
            xmlBoletas = new List<string>();
            
            ChileSystems.DTE.Engine.Documento.DTE miBoletaS = ChileSystems.DTE.Engine.XML.XmlHandler.DeserializeFromString<ChileSystems.DTE.Engine.Documento.DTE>(xmlDTE);
            boletas.Add(miBoletaS);
            xmlBoletas.Add(xmlDTE);

            Paquete = GenerarPaquete(boletas, xmlBoletas, rutReceptor);

            // This Firmar overload takes no folder and returns the signed XmlDocument.
            XmlDocument paquetexml = Paquete.Firmar(miCertificado.Certificado);

            // The in-memory signed envelope is validated; the messages stay only in the log field.
            ChileSystems.DTE.Engine.XML.XmlHandler.Validar(paquetexml, Security.Firma.Firma.TipoXML.EnvioBoleta, ChileSystems.DTE.Engine.XML.Schemas.EnvioBoleta, out log);


            using (MemoryStream ms = new MemoryStream())
            {

                // The final true leaves ms open when the writer is disposed; disposing the writer
                // flushes the text, and the Seek rewinds so XDocument.Load reads from the start.
                using (StreamWriter sw = new StreamWriter(ms, Encoding.GetEncoding("ISO-8859-1"), 1024, true))
                {
                    sw.Write(paquetexml.OuterXml);
                }
                ms.Seek(0, SeekOrigin.Begin);

                // PreserveWhitespace keeps the signed text as written, since a signature covers
                // the exact content and reformatting could invalidate it.
                empaquetado = XDocument.Load(ms, LoadOptions.PreserveWhitespace);
            }

            return empaquetado;
            
        }


        /// <summary>
        /// Packages several receipt files into one envelope in list order; an empty list fails in
        /// GenerarPaquete at boletas[0].
        /// </summary>
        public Uri EmpaquetarBoletas(List<Uri> dte, out bool resultadoValidacionEsquema, string rutReceptor = "60803000-K") {
            boletas = new List<ChileSystems.DTE.Engine.Documento.DTE>();
            xmlBoletas = new List<string>();
            
            EnvioBoleta empaquetado;
            foreach (Uri d in dte)
            {
                string miBoletaSerializadaString = System.IO.File.ReadAllText(d.LocalPath, Encoding.GetEncoding("ISO-8859-1"));
                ChileSystems.DTE.Engine.Documento.DTE miBoletaS = ChileSystems.DTE.Engine.XML.XmlHandler.DeserializeFromString<ChileSystems.DTE.Engine.Documento.DTE>(miBoletaSerializadaString);
                boletas.Add(miBoletaS);
                xmlBoletas.Add(miBoletaSerializadaString);
            }

            // The envelope stays in a local variable, so Paquete is not updated here.
            empaquetado = GenerarPaquete(boletas, xmlBoletas, rutReceptor);

            dteEmpaquetado = empaquetado.Firmar(miCertificado.Certificado, dteRaiz);

            resultadoValidacionEsquema = ChileSystems.DTE.Engine.XML.XmlHandler.Validar(dteEmpaquetado.LocalPath, Security.Firma.Firma.TipoXML.EnvioBoleta, ChileSystems.DTE.Engine.XML.Schemas.EnvioBoleta, out log);

            return dteEmpaquetado;
        }

        /// <summary>
        /// Builds the unsigned envelope: a set Id from the first receipt, all receipts and their
        /// raw XML, and a Caratula with the issuer, sender and receiver RUTs.
        /// </summary>
        public EnvioBoleta GenerarPaquete(List<ChileSystems.DTE.Engine.Documento.DTE> boletas, List<string> xmlBoletas, string rutReceptor = "60803000-K")
        {
            EnvioBoleta envio = new EnvioBoleta();

            envio.SetDTE = new ChileSystems.DTE.Engine.Envio.SetDTE();
            // The Id is "E" followed by the first receipt's numeric type and folio from its TED;
            // for example, type 39 with folio 120 gives "E39120".
            envio.SetDTE.Id = string.Format("E{0}{1}", (int)boletas[0].Documento.TED.DatosBasicos.TipoDTE, boletas[0].Documento.TED.DatosBasicos.FolioDTE);

            foreach (ChileSystems.DTE.Engine.Documento.DTE dte in boletas)
                envio.SetDTE.DTEs.Add(dte);

            foreach (string d in xmlBoletas)
            {
                envio.SetDTE.dteXmls.Add(d);
                envio.SetDTE.signedXmls.Add(d); //en caso que volvamos a firmar...
            }
            

            envio.SetDTE.Caratula = new ChileSystems.DTE.Engine.Envio.Caratula();
            // FechaEnvio is the local time at the moment the envelope is built.
            envio.SetDTE.Caratula.FechaEnvio = DateTime.Now;
            envio.SetDTE.Caratula.FechaResolucion = empresa.FechaResolucion;
            envio.SetDTE.Caratula.NumeroResolucion = empresa.NumeroResolucion;
            envio.SetDTE.Caratula.RutEmisor = empresa.Rut_DV;
            envio.SetDTE.Caratula.RutEnvia = miCertificado.Rut_DV;
            // rutReceptor defaults to "60803000-K" in every public method.
            envio.SetDTE.Caratula.RutReceptor = rutReceptor;

            envio.SetDTE.Caratula.SubTotalesDTE = new List<ChileSystems.DTE.Engine.Envio.SubTotalesDTE>();

            // Subtotals are added only if at least one receipt has a non-empty Documento.Id, and
            // then one entry is added per TipoDTE with its count. For example, three receipts of
            // one type and one of another give two entries, with counts 3 and 1.
            if (envio.SetDTE.DTEs.Any(x => !string.IsNullOrEmpty(x.Documento.Id)))
            {
                var series = envio.SetDTE.DTEs.GroupBy(x => x.Documento.Encabezado.IdentificacionDTE.TipoDTE);

                foreach (var grupo in series)
                {
                    envio.SetDTE.Caratula.SubTotalesDTE.Add(new ChileSystems.DTE.Engine.Envio.SubTotalesDTE()
                    {
                        Cantidad = grupo.Count(),
                        TipoDTE = grupo.ElementAt(0).Documento.Encabezado.IdentificacionDTE.TipoDTE
                    });
                }
            }
            
            return envio;
        }
    }
}
