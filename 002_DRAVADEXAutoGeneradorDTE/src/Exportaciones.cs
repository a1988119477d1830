using System.Collections.Generic;
using ChileSystems.DTE.Engine.Documento;

namespace DRAVADEX.Documento
{
    /// <summary>
    /// Documento de exportación: factura, nota de débito o nota de crédito de exportación.
    /// </summary>
    public class Exportaciones
    {
        public string Id { get; set; }
        public Encabezado Encabezado { get; set; }
        public List<DetalleExportacion> Detalles { get; set; }
        public List<Referencia> Referencias { get; set; }
        public TED TED { get; set; }
    }

    /// <summary>
    /// Línea de detalle de un documento de exportación.
    /// </summary>
    public class DetalleExportacion
    {
        public int NumeroLinea { get; set; }
        public List<CodigoItem> CodigosItem { get; set; }
        public string Nombre { get; set; }
        public string Descripcion { get; set; }
        public double Cantidad { get; set; }
        public string UnidadMedida { get; set; }
        public double Precio { get; set; }
        public double MontoItem { get; set; }
    }
}
