// Sustituto (stand-in) del motor DTE: escritura y lectura de sus documentos en XML, y validación de
// un sobre contra su esquema y su firma.
using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace ChileSystems.DTE.Engine.XML
{
    public static class Schemas
    {
        private static string rootFolder = AppDomain.CurrentDomain.BaseDirectory;

        /// <summary>
        /// Cambia la carpeta de los esquemas para todo el motor.
        /// </summary>
        public static void CambiarRootFolder(string carpeta)
        {
            rootFolder = carpeta;
        }

        public static string EnvioBoleta
        {
            get { return Path.Combine(rootFolder, "EnvioBoleta.xsd"); }
        }
    }

    public static class XmlHandler
    {
        /// <summary>
        /// Escribe un objeto del motor: cada propiedad es un elemento, el Id es el atributo ID, una
        /// lista repite su elemento, los códigos van como número y las fechas como yyyy-MM-ddTHH:mm:ss.
        /// </summary>
        public static string SerializeToString<T>(T objeto)
        {
            return "<?xml version=\"1.0\" encoding=\"ISO-8859-1\"?>" + Environment.NewLine + Escribir(typeof(T).Name, objeto);
        }

        /// <summary>
        /// Lee lo que escribe SerializeToString.
        /// </summary>
        public static T DeserializeFromString<T>(string xml)
        {
            return (T)Leer(XDocument.Parse(xml).Root, typeof(T));
        }

        internal static XElement Escribir(string nombre, object valor)
        {
            XElement elemento = new XElement(nombre);
            if (valor is DateTime)
                elemento.Value = ((DateTime)valor).ToString("s", CultureInfo.InvariantCulture);
            else if (valor is System.Enum)
                elemento.Value = Convert.ToInt64(valor).ToString(CultureInfo.InvariantCulture);
            else if (valor is string || valor.GetType().IsPrimitive)
                elemento.Value = Convert.ToString(valor, CultureInfo.InvariantCulture);
            else
                foreach (PropertyInfo propiedad in valor.GetType().GetProperties())
                {
                    object v = propiedad.GetValue(valor);
                    if (v == null)
                        continue;
                    if (propiedad.Name == "Id")
                        elemento.SetAttributeValue("ID", v);
                    else if (v is IList)
                        foreach (object item in (IList)v)
                            elemento.Add(Escribir(propiedad.Name, item));
                    else
                        elemento.Add(Escribir(propiedad.Name, v));
                }
            return elemento;
        }

        private static object Leer(XElement elemento, Type tipo)
        {
            if (tipo == typeof(string))
                return elemento.Value;
            if (tipo == typeof(DateTime))
                return DateTime.ParseExact(elemento.Value, "s", CultureInfo.InvariantCulture);
            if (tipo.IsEnum)
                return System.Enum.ToObject(tipo, long.Parse(elemento.Value, CultureInfo.InvariantCulture));
            if (tipo.IsPrimitive)
                return Convert.ChangeType(elemento.Value, tipo, CultureInfo.InvariantCulture);

            object objeto = Activator.CreateInstance(tipo);
            foreach (PropertyInfo propiedad in tipo.GetProperties().Where(p => p.CanWrite))
            {
                XElement[] hijos = elemento.Elements(propiedad.Name).ToArray();
                if (propiedad.Name == "Id")
                    propiedad.SetValue(objeto, (string)elemento.Attribute("ID"));
                else if (hijos.Length > 0 && typeof(IList).IsAssignableFrom(propiedad.PropertyType))
                {
                    IList lista = (IList)Activator.CreateInstance(propiedad.PropertyType);
                    foreach (XElement hijo in hijos)
                        lista.Add(Leer(hijo, propiedad.PropertyType.GetGenericArguments()[0]));
                    propiedad.SetValue(objeto, lista);
                }
                else if (hijos.Length > 0)
                    propiedad.SetValue(objeto, Leer(hijos[0], propiedad.PropertyType));
            }
            return objeto;
        }

        /// <summary>
        /// Valida el archivo como el documento que contiene.
        /// </summary>
        public static bool Validar(string archivo, DRAVADEX.Security.Firma.Firma.TipoXML tipo, string esquema, out string log)
        {
            XmlDocument documento = new XmlDocument { PreserveWhitespace = true };
            documento.Load(archivo);
            return Validar(documento, tipo, esquema, out log);
        }

        /// <summary>
        /// Valida el documento contra el esquema y revisa su firma (la última del documento, la del
        /// sobre). Lo que encuentra queda en log; es verdadero sólo si las dos cosas se cumplen.
        /// </summary>
        public static bool Validar(XmlDocument documento, DRAVADEX.Security.Firma.Firma.TipoXML tipo, string esquema, out string log)
        {
            StringBuilder mensajes = new StringBuilder();
            bool firmaValida = false;
            XmlNodeList firmas = documento.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl);
            if (firmas.Count == 0)
                mensajes.AppendLine(tipo + ": no tiene firma");
            else
            {
                SignedXml firma = new SignedXml(documento);
                firma.LoadXml((XmlElement)firmas[firmas.Count - 1]);
                firmaValida = firma.CheckSignature();
                mensajes.AppendLine(tipo + (firmaValida ? ": firma válida" : ": firma inválida"));
            }

            bool esquemaValido = true;
            documento.Schemas.Add(null, esquema);
            documento.Validate((origen, e) =>
            {
                esquemaValido = false;
                mensajes.AppendLine(tipo + ": " + e.Message);
            });
            if (esquemaValido)
                mensajes.AppendLine(tipo + ": esquema válido");

            log = mensajes.ToString();
            return esquemaValido && firmaValida;
        }
    }
}
