using System;

namespace DRAVADEX.Documento
{
    /// <summary>
    /// Datos de la empresa emisora para la carátula del envío.
    /// </summary>
    public class Empresa
    {
        public string Rut_DV { get; set; }
        public DateTime FechaResolucion { get; set; }
        public int NumeroResolucion { get; set; }
    }
}
