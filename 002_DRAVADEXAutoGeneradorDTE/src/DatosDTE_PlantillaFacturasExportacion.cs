/*
 * Turns one delimited text record into an Exportaciones document for an export invoice, debit note
 * or credit note. The constructor splits the record into sections on '~'. It checks that there are
 * at least five sections and that the header carries a numeric folio, then derives the document Id
 * from the type code. ObtenerExportaciones builds the header from sections 0 to 2, the detail
 * lines from section 3 and the references from section 4. Inside a section '}' separates lines and
 * '|' separates fields, and every field is read by fixed position. Any parse failure inside a
 * builder surfaces as ErrorCargarDocumento.
 */
using System;
using System.Collections.Generic;
using ChileSystems.DTE.Engine;
using ChileSystems.DTE.Engine.Documento;
using static ChileSystems.DTE.Engine.Enum.TipoDTE;
using static ChileSystems.DTE.Engine.Enum.TipoDespacho;
using static ChileSystems.DTE.Engine.Enum.FormaPago;
using static ChileSystems.DTE.Engine.Enum.TipoReferencia;

using DRAVADEX.AutoGeneradorDTE.Excepciones;
using DRAVADEX.Documento;

namespace DRAVADEX.AutoGeneradorDTE
{
    class DatosDTE_PlantillaFacturasExportacion
    {
        /// <summary>
        /// Document Id built in the constructor from type code and folio, for example "FEE_25"; it
        /// stays null when the type code is not one of the three handled in the switch.
        /// </summary>
        private string idDocumento;
        /// <summary>
        /// Raw sections of the record after splitting on '~': index 0 header, 1 customs, 2 totals,
        /// 3 details, 4 references.
        /// </summary>
        private string [] datos;
        /// <summary>
        /// Holds the last document returned by ObtenerExportaciones; each call replaces it.
        /// </summary>
        private Exportaciones misExportaciones;

        public DatosDTE_PlantillaFacturasExportacion(string datos)
        {
            // Trimming the whole record keeps surrounding whitespace out of the type code at the
            // start of the first section and out of the last section.
            this.datos = datos.Trim().Split('~');
            // This count covers the entire header section, because its '}' lines are not split
            // apart here; field 0 is the type code and field 1 the folio.
            string[] primerasLineas = this.datos[0].Split('|');

            // Five sections are required because the builders index sections 0 to 4 directly.
            if (this.datos.Length < 5)
            {
                throw new ErrorCargarDocumento("Error al cargar los datos crudos del DTE <DatosDTE_PlantillaFacturasExportacion>");
            }

            // Ten '|' fields is the minimum accepted for the header section taken as a whole.
            if (primerasLineas.Length < 10)
            {
                throw new ErrorCargarDocumento("Error al cargar el numero de folio en  <DatosDTE_PlantillaFacturasExportacion>");
            }

            int folio;
            if (!int.TryParse(primerasLineas[1], out folio))
            {
                throw new ErrorCargarDocumento("Error al cargar el numero de folio en  <DatosDTE_PlantillaFacturasExportacion>");
            }

            // Maps the type code to an Id prefix: "110|25|..." gives "FEE_25", "111" gives the
            // NDEE_ prefix and "112" the NCEE_ prefix; no other code sets idDocumento.
            switch (primerasLineas[0].Trim())
            {
                case "110":
                    this.idDocumento = "FEE_" + folio;
                    break;

                case "111":
                    this.idDocumento = "NDEE_" + folio;
                    break;

                case "112":
                    this.idDocumento = "NCEE_" + folio;
                    break;
            }
        }

        /// <summary>
        /// Builds a fresh document on each call, with the Id from the constructor, then the header,
        /// the details and the references in that order; the first builder that fails throws
        /// ErrorCargarDocumento and nothing is returned.
        /// </summary>
        public Exportaciones ObtenerExportaciones()
        {
            this.misExportaciones = new Exportaciones();

            this.misExportaciones.Id = this.idDocumento;
            this.misExportaciones.Encabezado = this.ConstruirEncabezado();
            this.misExportaciones.Detalles = this.ConstruirDetalles();
            this.misExportaciones.Referencias = this.ConstruirReferencias();

            return this.misExportaciones;
        }

        /// <summary>
        /// Fills identification, issuer, receiver, customs transport and totals from sections 0, 1
        /// and 2. Each section is upper-cased and split on '}' into lines and on '|' into fields
        /// read by fixed index.
        /// </summary>
        private Encabezado ConstruirEncabezado()
        {
            Encabezado encabezado = new Encabezado();

            IdentificacionDTE identificacionDTE = new IdentificacionDTE();
            Emisor emisor = new Emisor();
            Receptor receptor = new Receptor();
            Transporte transporte = new Transporte();
            Totales totales = new Totales();

            try
            {
                // Header lines are 0 identification, 1 issuer and 2 receiver; any further lines
                // are not read.
                string[] lineasSeccionEncabezado = this.datos[0].Trim().ToUpper().Split('}');
                string[] encabezadoIdentificacion = lineasSeccionEncabezado[0].Trim().Split('|');
                string[] encabezadoEmisor = lineasSeccionEncabezado[1].Trim().Split('|');
                string[] encabezadoReceptor = lineasSeccionEncabezado[2].Trim().Split('|');

                // The type code goes through Convert.ToInt16 and the issue date through
                // DateTime.Parse, so a non-numeric type or an unreadable date throws and is
                // reported as a header error.
                identificacionDTE.TipoDTE = (ChileSystems.DTE.Engine.Enum.TipoDTE.DTEType)Convert.ToInt16(encabezadoIdentificacion[0]);
                identificacionDTE.Folio = Convert.ToInt32(encabezadoIdentificacion[1]);
                identificacionDTE.FechaEmision = DateTime.Parse(encabezadoIdentificacion[2]);
                identificacionDTE.TipoDespacho = (TipoDespachoEnum)encabezadoIdentificacion[3].ConStr<short>();
                identificacionDTE.IndicadorServicio = (ChileSystems.DTE.Engine.Enum.IndicadorServicio.IndicadorServicioEnum)encabezadoIdentificacion[4].ConStr<short>();
                identificacionDTE.FormaPago = (FormaPagoEnum)encabezadoIdentificacion[5].ConStr<short>();
                identificacionDTE.FechaVencimiento = encabezadoIdentificacion[6].ConStr<DateTime>();

                // Dots are stripped from the RUT, so "12.345.678-9" becomes "12345678-9".
                emisor.Rut = encabezadoEmisor[0].Replace(".", "");
                emisor.RazonSocial = encabezadoEmisor[1];
                emisor.Giro = encabezadoEmisor[2];
                emisor.ActividadEconomica = encabezadoEmisor[3];
                emisor.Sucursal = encabezadoEmisor[4];
                emisor.CodigoSucursal = encabezadoEmisor[5].ConStr<int>();
                emisor.DireccionOrigen = encabezadoEmisor[6];
                emisor.ComunaOrigen = encabezadoEmisor[7];
                emisor.CiudadOrigen = encabezadoEmisor[8];
                emisor.CodigoVendedor = encabezadoEmisor[9];

                 receptor.Rut = encabezadoReceptor[0].Replace(".", "");
                 receptor.CodigoInterno = encabezadoReceptor[1];
                 receptor.RazonSocial = encabezadoReceptor[2];

                // The receiver's foreign Id is stored on a new Extranjero object, taken from
                // receiver field 3.
                receptor.Extranjero = new Extranjero();
                receptor.Extranjero.Id =  encabezadoReceptor[3];

                receptor.Giro = encabezadoReceptor[4];
                receptor.CorreoElectronico = encabezadoReceptor[5];
                receptor.Direccion = encabezadoReceptor[6];
                receptor.Comuna = encabezadoReceptor[7];
                receptor.Ciudad = encabezadoReceptor[8];

                string[] lineasSeccionAduana = this.datos[1].Trim().ToUpper().Split('}');
                string[] aduanaPorteo = lineasSeccionAduana[0].Trim().Split('|');
                string[] aduanaBultos = lineasSeccionAduana[1].Trim().Split('|');

                transporte.Aduana = new Aduana();

                transporte.Aduana.CodigoModalidadVenta = (DRAVADEX.Enum.CodigosAduana.ModalidadVenta)aduanaPorteo[0].ConStr<short>();
                transporte.Aduana.CodigoClausulaVenta = (DRAVADEX.Enum.CodigosAduana.ClausulaCompraVenta)aduanaPorteo[1].ConStr<short>();
                transporte.Aduana.TotalClausulaVenta = aduanaPorteo[2].ConStr<Double>();
                transporte.Aduana.CodigoViaTransporte = (DRAVADEX.Enum.CodigosAduana.ViasdeTransporte)aduanaPorteo[3].ConStr<short>();
                transporte.Aduana.NombreTransporte = aduanaPorteo[4];
                transporte.Aduana.RutCompañiaTransporte = aduanaPorteo[5];
                transporte.Aduana.NombreCompañiaTransporte = aduanaPorteo[6];
                transporte.Aduana.CodigoPuertoEmbarque = (DRAVADEX.Enum.CodigosAduana.Puertos)aduanaPorteo[7].ConStr<short>();
                transporte.Aduana.IdentificadorAdicionalPuertoEmbarque = aduanaPorteo[8];
                transporte.Aduana.CodigoPuertoDesembarque = (DRAVADEX.Enum.CodigosAduana.Puertos)aduanaPorteo[9].ConStr<short>();
                transporte.Aduana.IdentificadorAdicionalPuertoDesembarque = aduanaPorteo[10];
                transporte.Aduana.Tara = aduanaPorteo[11].ConStr<int>();
                transporte.Aduana.CodigoUnidadMedidaTara = (DRAVADEX.Enum.CodigosAduana.UnidadMedida)aduanaPorteo[12].ConStr<short>();
                transporte.Aduana.PesoBruto = aduanaPorteo[13].ConStr<double>();
                transporte.Aduana.CodigoUnidadPesoBruto = (DRAVADEX.Enum.CodigosAduana.UnidadMedida)aduanaPorteo[14].ConStr<short>();
                transporte.Aduana.PesoNeto = aduanaPorteo[15].ConStr<double>();
                transporte.Aduana.CodigoUnidadPesoNeto = (DRAVADEX.Enum.CodigosAduana.UnidadMedida)aduanaPorteo[16].ConStr<short>();
                // Country codes are converted to int and back to text, so the stored code is that
                // integer's plain decimal form.
                transporte.Aduana.CodigoPaisReceptor = aduanaPorteo[17].ConStr<int>().ToString();
                transporte.Aduana.CodigoPaisDestino = aduanaPorteo[18].ConStr<int>().ToString();
                transporte.Aduana.CantidadBultos = aduanaPorteo[19].ConStr<int>();

                // Exactly one package entry is created, from the second customs line.
                transporte.Aduana.TipoBultos = new List<TipoBulto>();
                
                  transporte.Aduana.TipoBultos.Add(new TipoBulto()
                    {
                        CodigoTipoBulto = (DRAVADEX.Enum.CodigosAduana.TipoBultoEnum)aduanaBultos[0].ConStr<short>(),
                        CantidadBultos = aduanaBultos[1].ConStr<int>(),
                        Marcas = aduanaBultos[2],
                        IdContainer = aduanaBultos[3],
                        Sello = aduanaBultos[4]
                
                    });

                // Totals line fields 0 to 2 are currency, exempt amount and total, and fields 4 to
                // 7 fill the other-currency block.
                string[] lineasSeccionTotales = this.datos[2].Trim().ToUpper().Split('}');
                string[] totalesTot = lineasSeccionTotales[0].Trim().Split('|');

                totales.TipoMoneda = totalesTot[0];
                totales.MontoExento = totalesTot[1].ConStr<int>();
                totales.MontoTotal = totalesTot[2].ConStr<int>();

                // OtraMoneda is written through encabezado directly, while the other parts are
                // attached only after all their fields have parsed.
                encabezado.OtraMoneda.TipoMoneda = totalesTot[4];
                encabezado.OtraMoneda.TipoCambio = totalesTot[5].ConStr<double>();
                encabezado.OtraMoneda.MontoExento = totalesTot[6].ConStr<double>();
                encabezado.OtraMoneda.MontoTotal = totalesTot[7].ConStr<double>();

                encabezado.IdentificacionDTE = identificacionDTE;
                encabezado.Emisor = emisor;
                encabezado.Receptor = receptor;
                encabezado.Transporte= transporte;
                encabezado.Totales = totales;
            }
            catch (Exception)
            {
                // Any exception in the block, including an index past the end of a short line, is
                // replaced by this one, and the original exception is not attached.
                throw new ErrorCargarDocumento("Error al cargar el encabezado en <DatosDTE_PlantillaFacturasExportacion.ConstruirEncabezado>");
            }

            return encabezado;
        }
        /// <summary>
        /// Turns each '}' line of section 3 into a detail item and numbers the kept items
        /// consecutively from 1.
        /// </summary>
        private List<DetalleExportacion> ConstruirDetalles()
        {
            List<DetalleExportacion> listaDetalles = new List<DetalleExportacion>();
            int numeroLinea = 1;

            try
            {
                string[] lineasSeccionDetalles = this.datos[3].Trim().ToUpper().Split('}');

                foreach (string detalle in lineasSeccionDetalles)
                {
                    string[] detalleItem = detalle.Trim().Split('|');

                    // Lines with fewer than eight fields, such as the empty piece after a trailing
                    // '}', are skipped without using up a line number.
                    if (detalleItem.Length < 8)
                        continue;

                    DetalleExportacion auxDetalle = new DetalleExportacion();

                    auxDetalle.NumeroLinea = numeroLinea;
                    auxDetalle.CodigosItem = new List<CodigoItem>();
                    // Each item gets exactly one code pair, built from fields 0 and 1.
                    auxDetalle.CodigosItem.Add(new CodigoItem
                    {
                        TipoCodigo = detalleItem[0],
                        ValorCodigo = detalleItem[1]
                    });

                    // Field 2 is the item name; DefStr receives "DESCRITO EN GLOSA" as its
                    // fallback text.
                    auxDetalle.Nombre = detalleItem[2].DefStr("DESCRITO EN GLOSA");

                    auxDetalle.Descripcion = detalleItem[3];
                    auxDetalle.Cantidad = detalleItem[4].ConStr<double>();
                    auxDetalle.UnidadMedida = detalleItem[5];
                    auxDetalle.Precio = detalleItem[6].ConStr<double>();
                    auxDetalle.MontoItem = detalleItem[7].ConStr<double>();

                    listaDetalles.Add(auxDetalle);

                    numeroLinea++;
                }
            }
            catch (Exception)
            {
                throw new ErrorCargarDocumento("Error al cargar detalles en <DatosDTE_PlantillaFacturasExportacion.ConstruirDetalles>");
            }

            return listaDetalles;
        }
        /// <summary>
        /// Builds references from section 4 and returns null, not an empty list, when no line
        /// qualifies.
        /// </summary>
        private List<Referencia> ConstruirReferencias()
        {
            List<Referencia> listaReferencias = null;

            try
            {
                
                int numeroLinea = 1;
                string[] lineasSeccionReferencia = this.datos[4].Trim().ToUpper().Split('}');

                foreach (string linea in lineasSeccionReferencia)
                {
                    string[] detalleReferencia = linea.Trim().Split('|');


                    // A line needs five fields and a non-blank document type; other lines are
                    // skipped and do not advance the number.
                    if (detalleReferencia.Length < 5 )
                        continue;
                    if (string.IsNullOrEmpty(detalleReferencia[0].Trim()))
                        continue;
                   
                    // The list is created only when the first qualifying line arrives, which is
                    // why the result is null when none qualify.
                    if (numeroLinea == 1)
                    {
                        listaReferencias = new List<Referencia>();
                    }
                    Referencia auxReferencia = new Referencia();

                    auxReferencia.Numero = numeroLinea;

                    // For example "1234" becomes "123"; shorter values pass through unchanged.
                    if (detalleReferencia[0].Length > 3)
                       detalleReferencia[0] = detalleReferencia[0].Substring(0, 3); //tomamo hasta los 3 primeros caracteres
                    auxReferencia.TipoDocumento = detalleReferencia[0] ;
                    auxReferencia.IndicadorGlobal = detalleReferencia[1].ConStr<int>();
                    auxReferencia.FolioReferencia = detalleReferencia[2];
                    auxReferencia.FechaDocumentoReferencia = detalleReferencia[3].ConStr<DateTime>();
                    // The short is cast to the enum without a range check, so an unlisted number
                    // still becomes an enum value.
                    auxReferencia.CodigoReferencia = (TipoReferenciaEnum)detalleReferencia[4].ConStr<short>();

                    listaReferencias.Add(auxReferencia);

                    numeroLinea++;
                }
            }
            catch (Exception)
            {
                // As in the other builders, a failure on any line ends the whole reference section
                // with this error.
                throw new ErrorCargarDocumento("Error al cargar referencias en <DatosDTE_PlantillaFacturasExportacion.ConstruirReferencias>");
            }

            return listaReferencias;
        }

    }
}
