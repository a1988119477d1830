// Sustituto (stand-in) del motor DTE: el documento tributario y sus partes, con los miembros que
// usa el programa.
using System;
using System.Collections.Generic;
using ChileSystems.DTE.Engine.Enum;

namespace ChileSystems.DTE.Engine.Documento
{
    public class DTE
    {
        public Documento Documento { get; set; }
    }

    public class Documento
    {
        public string Id { get; set; }
        public Encabezado Encabezado { get; set; }
        public List<Detalle> Detalles { get; set; }
        public List<SubTotal> SubTotales { get; set; }
        public List<DescuentosRecargos> DescuentosRecargos { get; set; }
        public List<Referencia> Referencias { get; set; }
        public List<ComisionRecargo> Comisiones { get; set; }
        public TED TED { get; set; }
    }

    /// <summary>
    /// Timbre del documento: sólo sus datos básicos, sin la firma del CAF.
    /// </summary>
    public class TED
    {
        public DatosBasicos DatosBasicos { get; set; }
    }

    public class DatosBasicos
    {
        public TipoDTE.DTEType TipoDTE { get; set; }
        public int FolioDTE { get; set; }
    }

    public class Encabezado
    {
        public IdentificacionDTE IdentificacionDTE { get; set; }
        public Emisor Emisor { get; set; }
        public Receptor Receptor { get; set; }
        public Transporte Transporte { get; set; }
        public Totales Totales { get; set; }
        public OtraMoneda OtraMoneda { get; set; } = new OtraMoneda();
    }

    public class IdentificacionDTE
    {
        public TipoDTE.DTEType TipoDTE { get; set; }
        public int Folio { get; set; }
        public DateTime FechaEmision { get; set; }
        public int IndicadorNoRebaja { get; set; }
        public TipoDespacho.TipoDespachoEnum TipoDespacho { get; set; }
        public TipoTraslado.TipoTrasladoEnum TipoTraslado { get; set; }
        public IndicadorServicio.IndicadorServicioEnum IndicadorServicio { get; set; }
        public DateTime PeriodoDesde { get; set; }
        public DateTime PeriodoHasta { get; set; }
        public FormaPago.FormaPagoEnum FormaPago { get; set; }
        public DateTime FechaVencimiento { get; set; }
    }

    public class Emisor
    {
        public string Rut { get; set; }
        public string RazonSocial { get; set; }
        public string RazonSocialBoleta { get; set; }
        public string Giro { get; set; }
        public string GiroBoleta { get; set; }
        public string ActividadEconomica { get; set; }
        public string Sucursal { get; set; }
        public int CodigoSucursal { get; set; }
        public string DireccionOrigen { get; set; }
        public string ComunaOrigen { get; set; }
        public string CiudadOrigen { get; set; }
        public string CodigoVendedor { get; set; }
    }

    public class Receptor
    {
        public string Rut { get; set; }
        public string CodigoInterno { get; set; }
        public string RazonSocial { get; set; }
        public Extranjero Extranjero { get; set; }
        public string Giro { get; set; }
        public string Contacto { get; set; }
        public string CorreoElectronico { get; set; }
        public string Direccion { get; set; }
        public string Comuna { get; set; }
        public string Ciudad { get; set; }
    }

    public class Extranjero
    {
        public string Id { get; set; }
    }

    public class Transporte
    {
        public string Patente { get; set; }
        public string RutTransportista { get; set; }
        public string DireccionDestino { get; set; }
        public string ComunaDestino { get; set; }
        public string CiudadDestino { get; set; }
        public Aduana Aduana { get; set; }
    }

    public class Aduana
    {
        public DRAVADEX.Enum.CodigosAduana.ModalidadVenta CodigoModalidadVenta { get; set; }
        public DRAVADEX.Enum.CodigosAduana.ClausulaCompraVenta CodigoClausulaVenta { get; set; }
        public double TotalClausulaVenta { get; set; }
        public DRAVADEX.Enum.CodigosAduana.ViasdeTransporte CodigoViaTransporte { get; set; }
        public string NombreTransporte { get; set; }
        public string RutCompañiaTransporte { get; set; }
        public string NombreCompañiaTransporte { get; set; }
        public DRAVADEX.Enum.CodigosAduana.Puertos CodigoPuertoEmbarque { get; set; }
        public string IdentificadorAdicionalPuertoEmbarque { get; set; }
        public DRAVADEX.Enum.CodigosAduana.Puertos CodigoPuertoDesembarque { get; set; }
        public string IdentificadorAdicionalPuertoDesembarque { get; set; }
        public int Tara { get; set; }
        public DRAVADEX.Enum.CodigosAduana.UnidadMedida CodigoUnidadMedidaTara { get; set; }
        public double PesoBruto { get; set; }
        public DRAVADEX.Enum.CodigosAduana.UnidadMedida CodigoUnidadPesoBruto { get; set; }
        public double PesoNeto { get; set; }
        public DRAVADEX.Enum.CodigosAduana.UnidadMedida CodigoUnidadPesoNeto { get; set; }
        public int CantidadBultos { get; set; }
        public List<TipoBulto> TipoBultos { get; set; }
        public string CodigoPaisReceptor { get; set; }
        public string CodigoPaisDestino { get; set; }
    }

    public class TipoBulto
    {
        public DRAVADEX.Enum.CodigosAduana.TipoBultoEnum CodigoTipoBulto { get; set; }
        public int CantidadBultos { get; set; }
        public string Marcas { get; set; }
        public string IdContainer { get; set; }
        public string Sello { get; set; }
    }

    public class Totales
    {
        public string TipoMoneda { get; set; }
        public int MontoNeto { get; set; }
        public int MontoExento { get; set; }
        public double TasaIVA { get; set; }
        public int IVA { get; set; }
        public List<ImpuestosRetenciones> ImpuestosRetenciones { get; set; }
        public int IVANoRetenido { get; set; }
        public int CreditoEmpresasConstructoras { get; set; }
        public int MontoTotal { get; set; }
        public int MontoNoFacturable { get; set; }
        public int MontoPeriodo { get; set; }
        public int SaldoAnterior { get; set; }
        public int ValorAPagar { get; set; }
    }

    public class OtraMoneda
    {
        public string TipoMoneda { get; set; }
        public double TipoCambio { get; set; }
        public double MontoExento { get; set; }
        public double MontoTotal { get; set; }
    }

    public class ImpuestosRetenciones
    {
        public TipoImpuesto.TipoImpuestoEnum TipoImpuesto { get; set; }
        public double TasaImpuesto { get; set; }
        public int MontoImpuesto { get; set; }
    }

    public class Detalle
    {
        public int NumeroLinea { get; set; }
        public List<CodigoItem> CodigosItem { get; set; }
        public IndicadorFacturacionExencion.IndicadorFacturacionExencionEnum IndicadorExento { get; set; }
        public string Nombre { get; set; }
        public string Descripcion { get; set; }
        public double Cantidad { get; set; }
        public string UnidadMedida { get; set; }
        public double Precio { get; set; }
        public double DescuentoPorcentaje { get; set; }
        public int Descuento { get; set; }
        public double RecargoPorcentaje { get; set; }
        public int Recargo { get; set; }
        public List<TipoImpuesto.TipoImpuestoEnum> CodigoImpuestoAdicional { get; set; }
        public int MontoItem { get; set; }
    }

    public class CodigoItem
    {
        public string TipoCodigo { get; set; }
        public string ValorCodigo { get; set; }
    }

    public class SubTotal
    {
        public int NumeroSubTotal { get; set; }
        public string Glosa { get; set; }
        public int ImpuestoAdicional { get; set; }
    }

    public class DescuentosRecargos
    {
        public int Numero { get; set; }
        public TipoMovimiento.TipoMovimientoEnum TipoMovimiento { get; set; }
        public string Descripcion { get; set; }
        public ExpresionDinero.ExpresionDineroEnum TipoValor { get; set; }
        public double Valor { get; set; }
        public IndicadorExento.IndicadorExentoEnum IndicadorExento { get; set; }
    }

    public class Referencia
    {
        public int Numero { get; set; }
        public string TipoDocumento { get; set; }
        public int IndicadorGlobal { get; set; }
        public string FolioReferencia { get; set; }
        public string RutReferencia { get; set; }
        public DateTime FechaDocumentoReferencia { get; set; }
        public TipoReferencia.TipoReferenciaEnum CodigoReferencia { get; set; }
        public string RazonReferencia { get; set; }
    }

    public class ComisionRecargo
    {
        public int Numero { get; set; }
        public TipoRecargoComision.TipoRecargoComisionEnum TipoMovimiento { get; set; }
        public string Glosa { get; set; }
        public int ValorNeto { get; set; }
        public int ValorExento { get; set; }
        public int IVA { get; set; }
    }
}
