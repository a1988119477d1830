using System;

namespace DRAVADEX.AutoGeneradorDTE.Excepciones
{
    /// <summary>
    /// Error al cargar una plantilla de DTE; el mensaje dice qué sección falló.
    /// </summary>
    public class ErrorCargarDocumento : Exception
    {
        public ErrorCargarDocumento(string mensaje) : base(mensaje)
        {
        }
    }
}
