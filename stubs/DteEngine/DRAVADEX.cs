// Sustituto (stand-in) del motor DTE: tipos que reciben sus propios miembros (la validación y la
// aduana), para que el motor no dependa de nada del proyecto.
namespace DRAVADEX.Security.Firma
{
    public static class Firma
    {
        /// <summary>
        /// Clase de XML que se valida.
        /// </summary>
        public enum TipoXML { EnvioBoleta }
    }
}

namespace DRAVADEX.Enum.CodigosAduana
{
    public enum ModalidadVenta { NotSet = 0, AFirme = 1, BajoCondicion = 2, ConsignacionLibre = 3, ConsignacionConMinimoAFirme = 4, SinPago = 9 }

    public enum ClausulaCompraVenta { NotSet = 0, CIF = 1, CFR = 2, EXW = 3, FAS = 4, FOB = 5 }

    public enum ViasdeTransporte { NotSet = 0, Maritima = 1, Aerea = 4, Postal = 5, Ferroviaria = 6, Carretera = 7 }

    public enum Puertos { NotSet = 0 }

    public enum UnidadMedida { NotSet = 0, Kilogramo = 6, Unidad = 10 }

    public enum TipoBultoEnum { NotSet = 0, Caja = 29, Pallet = 73 }
}
