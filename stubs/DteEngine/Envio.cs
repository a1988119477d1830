// Sustituto (stand-in) del motor DTE: el sobre EnvioBOLETA con su carátula, firmado con el
// certificado del que envía.
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;
using ChileSystems.DTE.Engine.Enum;

namespace ChileSystems.DTE.Engine.Envio
{
    public class EnvioBoleta
    {
        public SetDTE SetDTE { get; set; }

        /// <summary>
        /// Arma el sobre: el SetDTE con su carátula y el XML de cada boleta tal como llegó, y una
        /// firma del SetDTE (por su ID) con la clave del certificado, que va en su KeyInfo.
        /// </summary>
        public XmlDocument Firmar(X509Certificate2 certificado)
        {
            XmlDocument sobre = new XmlDocument { PreserveWhitespace = true };
            sobre.AppendChild(sobre.CreateXmlDeclaration("1.0", "ISO-8859-1", null));
            XmlElement raiz = sobre.CreateElement("EnvioBOLETA");
            raiz.SetAttribute("version", "1.0");
            sobre.AppendChild(raiz);

            XmlElement set = sobre.CreateElement("SetDTE");
            set.SetAttribute("ID", SetDTE.Id);
            raiz.AppendChild(set);
            set.AppendChild(sobre.ReadNode(XML.XmlHandler.Escribir("Caratula", SetDTE.Caratula).CreateReader()));
            foreach (string xml in SetDTE.signedXmls)
            {
                XmlDocument boleta = new XmlDocument { PreserveWhitespace = true };
                boleta.LoadXml(xml);
                set.AppendChild(sobre.ImportNode(boleta.DocumentElement, true));
            }

            SignedXml firma = new SignedXml(sobre) { SigningKey = certificado.PrivateKey };
            firma.AddReference(new Reference("#" + SetDTE.Id));
            firma.KeyInfo = new KeyInfo();
            firma.KeyInfo.AddClause(new KeyInfoX509Data(certificado));
            firma.ComputeSignature();
            raiz.AppendChild(sobre.ImportNode(firma.GetXml(), true));
            return sobre;
        }

        /// <summary>
        /// Firma el sobre y lo escribe en la carpeta como EnvioBoleta_{ID}.xml; devuelve su ruta.
        /// </summary>
        public Uri Firmar(X509Certificate2 certificado, Uri carpeta)
        {
            XmlDocument sobre = Firmar(certificado);
            string ruta = Path.Combine(carpeta.LocalPath, "EnvioBoleta_" + SetDTE.Id + ".xml");
            using (XmlWriter escritor = XmlWriter.Create(ruta, new XmlWriterSettings { Encoding = Encoding.GetEncoding("ISO-8859-1") }))
                sobre.Save(escritor);
            return new Uri(ruta);
        }
    }

    public class SetDTE
    {
        public string Id { get; set; }
        public Caratula Caratula { get; set; }
        public List<Documento.DTE> DTEs { get; set; } = new List<Documento.DTE>();
        public List<string> dteXmls { get; set; } = new List<string>();
        public List<string> signedXmls { get; set; } = new List<string>();
    }

    public class Caratula
    {
        public string RutEmisor { get; set; }
        public string RutEnvia { get; set; }
        public string RutReceptor { get; set; }
        public DateTime FechaResolucion { get; set; }
        public int NumeroResolucion { get; set; }
        public DateTime FechaEnvio { get; set; }
        public List<SubTotalesDTE> SubTotalesDTE { get; set; }
    }

    public class SubTotalesDTE
    {
        public TipoDTE.DTEType TipoDTE { get; set; }
        public int Cantidad { get; set; }
    }
}
