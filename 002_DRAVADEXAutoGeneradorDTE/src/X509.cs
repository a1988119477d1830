using System.Security.Cryptography.X509Certificates;
using System.Text.RegularExpressions;

namespace DRAVADEX.CertificadoX509
{
    /// <summary>
    /// Certificado digital del que firma, con el RUT de su titular.
    /// </summary>
    public class X509
    {
        public X509(X509Certificate2 certificado)
        {
            Certificado = certificado;
            // El RUT del titular va en el serialNumber del sujeto, por ejemplo "12345678-5".
            Match rut = Regex.Match(certificado.Subject, @"(?:SERIALNUMBER|OID\.2\.5\.4\.5)=([^,+]+)", RegexOptions.IgnoreCase);
            Rut_DV = rut.Success ? rut.Groups[1].Value.Trim() : null;
        }

        public X509Certificate2 Certificado { get; private set; }

        public string Rut_DV { get; private set; }
    }
}
