// Sustituto (stand-in) del motor DTE: códigos del SII usados por los documentos. Cada código se
// escribe y se lee como su número, así que uno que el enum no nombra igual pasa.
namespace ChileSystems.DTE.Engine.Enum
{
    public static class TipoDTE
    {
        public enum DTEType
        {
            NotSet = 0,
            FacturaElectronica = 33,
            FacturaExentaElectronica = 34,
            BoletaElectronica = 39,
            BoletaExentaElectronica = 41,
            GuiaDespachoElectronica = 52,
            NotaDebitoElectronica = 56,
            NotaCreditoElectronica = 61,
            FacturaExportacionElectronica = 110,
            NotaDebitoExportacionElectronica = 111,
            NotaCreditoExportacionElectronica = 112
        }
    }

    public static class TipoDespacho
    {
        public enum TipoDespachoEnum { NotSet = 0, DespachoPorCuentaReceptor = 1, DespachoPorCuentaEmisorACliente = 2, DespachoPorCuentaEmisorAOtrasInstalaciones = 3 }
    }

    public static class TipoTraslado
    {
        public enum TipoTrasladoEnum { NotSet = 0, OperacionConstituyeVenta = 1, VentaPorEfectuar = 2, Consignacion = 3, EntregaGratuita = 4, TrasladoInterno = 5 }
    }

    public static class IndicadorServicio
    {
        public enum IndicadorServicioEnum { NotSet = 0, ServiciosPeriodicos = 1, ServiciosPeriodicosDomiciliarios = 2, VentasYServicios = 3, EspectaculosPorTerceros = 4 }
    }

    public static class FormaPago
    {
        public enum FormaPagoEnum { NotSet = 0, Contado = 1, Credito = 2, SinCosto = 3 }
    }

    public static class TipoImpuesto
    {
        public enum TipoImpuestoEnum { NotSet = 0, IVA = 14, IVARetenidoTotal = 15, Licores = 24, Vinos = 25, Cervezas = 26, BebidasAnalcoholicas = 27, BebidasAzucaradas = 271 }
    }

    public static class IndicadorFacturacionExencion
    {
        public enum IndicadorFacturacionExencionEnum { NotSet = 0, NoAfectoOExento = 1, ProductoNoFacturable = 2, GarantiaDeposito = 3, ItemNoVenta = 4, ItemARebajar = 5, NoFacturableNegativo = 6 }
    }

    public static class IndicadorExento
    {
        public enum IndicadorExentoEnum { NotSet = 0, NoAfectoOExento = 1, NoFacturable = 2 }
    }

    public static class TipoMovimiento
    {
        public enum TipoMovimientoEnum { NotSet = 0, Descuento = 1, Recargo = 2 }
    }

    public static class ExpresionDinero
    {
        public enum ExpresionDineroEnum { NotSet = 0, Pesos = 1, Porcentaje = 2 }
    }

    public static class TipoReferencia
    {
        public enum TipoReferenciaEnum { NotSet = 0, AnulaDocumentoReferencia = 1, CorrigeTextoDocumentoReferencia = 2, CorrigeMontos = 3 }
    }

    public static class TipoRecargoComision
    {
        public enum TipoRecargoComisionEnum { NotSet = 0, Comision = 1, OtrosCargos = 2 }
    }
}
