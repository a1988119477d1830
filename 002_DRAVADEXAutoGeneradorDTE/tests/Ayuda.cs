/*
 * Test helpers that read the sample templates copied under the output folder's ejemplos directory
 * as ISO-8859-1, create a fresh temporary folder per call, and build a self-signed certificate by
 * running openssl. openssl must be on the PATH.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Text;

namespace DRAVADEX.AutoGeneradorDTE.Tests
{
    /// <summary>
    /// Plantillas de ejemplo, carpetas temporales y un certificado de prueba hecho con openssl.
    /// </summary>
    static class Ayuda
    {
        /// <summary>
        /// The same password protects the exported .p12 and is used by the tests to open it.
        /// </summary>
        public const string ClaveCertificado = "clave";

        public static string Plantilla(string nombre)
        {
            return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ejemplos", nombre), Encoding.GetEncoding("ISO-8859-1"));
        }

        public static string CarpetaNueva()
        {
            // Format "N" gives 32 hex digits without hyphens, so every call gets a distinct
            // folder; the folders are not deleted afterwards.
            string carpeta = Path.Combine(Path.GetTempPath(), "dte_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(carpeta);
            return carpeta;
        }

        /// <summary>
        /// Certificado PKCS#12 (legacy, el que Mono lee) cuyo titular tiene el RUT 12345678-5.
        /// </summary>
        public static string Certificado(string carpeta)
        {
            // The subject's serialNumber carries the RUT that becomes RutEnvia in the envelope.
            // The key and certificate files are written in carpeta.
            Openssl(carpeta, "req -x509 -newkey rsa:2048 -nodes -keyout clave.pem -out cert.pem -days 30 -subj /CN=Firmante/serialNumber=12345678-5");
            Openssl(carpeta, "pkcs12 -export -legacy -in cert.pem -inkey clave.pem -out certificado.p12 -passout pass:" + ClaveCertificado);
            return Path.Combine(carpeta, "certificado.p12");
        }

        private static void Openssl(string carpeta, string argumentos)
        {
            ProcessStartInfo inicio = new ProcessStartInfo("openssl", argumentos) { WorkingDirectory = carpeta, UseShellExecute = false, RedirectStandardError = true };
            using (Process proceso = Process.Start(inicio))
            {
                // Standard error is read to the end before waiting, so a full pipe cannot block
                // openssl; a non-zero exit throws with that text.
                string error = proceso.StandardError.ReadToEnd();
                proceso.WaitForExit();
                if (proceso.ExitCode != 0)
                    throw new InvalidOperationException(error);
            }
        }
    }
}
