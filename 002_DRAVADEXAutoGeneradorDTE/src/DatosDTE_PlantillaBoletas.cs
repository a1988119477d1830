/*
 * Turns a raw text record for a boleta into a ChileSystems DTE Documento. The constructor splits
 * the record on '~' into at least three sections and derives the document id from the first one.
 * ObtenerDocumento then calls private builders that each re-split the stored sections. Section 0
 * feeds the header; section 1 is read three times, for taxes, item lines and subtotals; section 2
 * gives one discount or surcharge. Inside a section, lines are separated by '}' and fields by '|',
 * and each of the five section builders rethrows any failure as ErrorCargarDocumento.
 */
using DRAVADEX.AutoGeneradorDTE.Excepciones;
using ChileSystems.DTE.Engine;
using ChileSystems.DTE.Engine.Documento;
using System;
using System.Collections.Generic;
using ChileSystems.DTE.Engine.Enum;

namespace DRAVADEX.AutoGeneradorDTE
{
    /// <summary>
    /// Holds the split record between construction and ObtenerDocumento, so the same instance can
    /// build a document more than once.
    /// </summary>
    class DatosDTE_PlantillaBoletas
    {
        /// <summary>
        /// Set only for type codes 39 and 41, and stays null for any other code.
        /// </summary>
        string idDocumento;
        /// <summary>
        /// The '~' sections of the trimmed record, checked in the constructor to number at least
        /// three.
        /// </summary>
        string[] datos;
        /// <summary>
        /// Replaced with a fresh Documento on every ObtenerDocumento call.
        /// </summary>
        ChileSystems.DTE.Engine.Documento.Documento miDocumento;

        /// <summary>
        /// Checks only the section count, the field count of the first section and that the folio
        /// is numeric; the full header is parsed later in ConstruirEncabezado.
        /// </summary>
        public DatosDTE_PlantillaBoletas(string datos)
        {
            // Definiendo Documentos
            this.datos = datos.Trim().Split('~');

            // The first section is split on '|' without first splitting on '}', so d[0] and d[1]
            // are the type and folio of the first header line, while d.Length counts fields across
            // all header lines.
            string[] d = this.datos[0].Split('|');

            if (this.datos.Length < 3)
                throw new ErrorCargarDocumento("Error al cargar los datos crudos del DTE en constructor <DatosDTE_PlantillaBoletas>");

            if (d.Length < 6)
                throw new ErrorCargarDocumento("Error al cargar el numero de folio en constructor  <DatosDTE_PlantillaBoletas>");

            // Rescatando Id del Documento:
            int numeroIdDoc;
            if (!Int32.TryParse(d[1], out numeroIdDoc))
                throw new ErrorCargarDocumento("Error al cargar el numero de folio en constructor  <DatosDTE_PlantillaBoletas>");

            string tipoDoc = d[0].Trim();

            // Example: type "39" with folio 123 gives "BA_123", and "41" gives "BE_123".
            switch (tipoDoc)
            {
                case "41":
                    idDocumento = "BE_" + numeroIdDoc.ToString();
                    break;
                case "39":
                    idDocumento = "BA_" + numeroIdDoc.ToString();
                    break;
            }
        }

        /// <summary>
        /// Encabezado must be assigned before its Totales receives the tax list, since that
        /// assignment goes through the header built in the step before.
        /// </summary>
        public ChileSystems.DTE.Engine.Documento.Documento ObtenerDocumento()
        {
            miDocumento = new ChileSystems.DTE.Engine.Documento.Documento();
            miDocumento.Id = idDocumento;
            miDocumento.Encabezado = ConstruirEncabezado();
            miDocumento.Encabezado.Totales.ImpuestosRetenciones = ConstruirImpuesto();
            miDocumento.Detalles = ConstruirDetalles();
            miDocumento.SubTotales = ConstruirSubTotales();
            miDocumento.DescuentosRecargos = ConstruirDescuentosRecargos();
            return miDocumento;
        }

        private Encabezado ConstruirEncabezado()
        {
            Encabezado encabezado = new Encabezado();

            IdentificacionDTE identificacion = new IdentificacionDTE();
            Emisor emisor = new Emisor();
            Receptor receptor = new Receptor();
            Transporte transporte = new Transporte();
            Totales totales = new Totales();

            try
            {
                // All header text, including names, addresses and RUTs, is uppercased before
                // splitting, and at least four '}' lines are needed.
                string[] multiLinea = datos[0].Trim().ToUpper().Split('}');

                // encabezados
                string[] linea1 = multiLinea[0].Trim().Split('|');
                string[] linea2 = multiLinea[1].Trim().Split('|');
                string[] linea3 = multiLinea[2].Trim().Split('|');
                string[] linea4 = multiLinea[3].Trim().Split('|');

                //Identificacion
                identificacion.TipoDTE = (ChileSystems.DTE.Engine.Enum.TipoDTE.DTEType)Convert.ToInt16(linea1[0]);
                identificacion.Folio = Convert.ToInt32(linea1[1]);
                identificacion.FechaEmision = DateTime.Parse(linea1[2]);
                identificacion.IndicadorServicio = (IndicadorServicio.IndicadorServicioEnum)Utilidades.ConStr<Int16>(linea1[3]);
                identificacion.PeriodoDesde = Utilidades.ConStr<DateTime>(linea1[4]);
                identificacion.PeriodoHasta = Utilidades.ConStr<DateTime>(linea1[5]);
                identificacion.FechaVencimiento = Utilidades.ConStr<DateTime>(linea1[6]);
                // Emisor:
                emisor.Rut = linea2[0].Trim();
                emisor.RazonSocialBoleta = linea2[1].Trim();
                emisor.GiroBoleta = linea2[2].Trim();
                emisor.CodigoSucursal = Utilidades.ConStr<Int32>(linea2[3]);
                emisor.DireccionOrigen = linea2[4].Trim();
                emisor.ComunaOrigen = linea2[5].Trim();
                emisor.CiudadOrigen = linea2[6].Trim();
                // Receptor:
                receptor.Rut = linea3[0].Trim();
                receptor.CodigoInterno = linea3[1].Trim();
                receptor.RazonSocial = linea3[2].Trim();
                receptor.Contacto = linea3[3].Trim();
                receptor.Direccion = linea3[4].Trim();
                receptor.Ciudad = linea3[5].Trim();
                // Totales:
                totales.MontoExento = Utilidades.ConStr<Int32>(linea4[0]);
                totales.MontoTotal = Utilidades.ConStr<Int32>(linea4[1]);
                // Fields 2 and 5 of the totals line are not read; the non-billable amount and the
                // amount to pay are always set to 0.
                totales.MontoNoFacturable = 0;
                totales.MontoPeriodo = Utilidades.ConStr<Int32>(linea4[3]);
                totales.SaldoAnterior = Utilidades.ConStr<Int32>(linea4[4]);
                totales.ValorAPagar = 0;
                totales.MontoNeto = Utilidades.ConStr<Int32>(linea4[6]);
                totales.IVA = Utilidades.ConStr<Int32>(linea4[7]);

                encabezado.IdentificacionDTE = identificacion;
                encabezado.Emisor = emisor;
                encabezado.Receptor = receptor;
                encabezado.Totales = totales;
            }
            catch (Exception ex)
            {
                // Any failure, such as a missing field or an unparsable date, surfaces only as
                // this fixed message.
                throw new ErrorCargarDocumento("Error al cargar el encabezado en <DatosDTE_PlantillaBoletas.ConstruirEncabezado>");
            }

            return encabezado;
        }

        private List<ImpuestosRetenciones> ConstruirImpuesto()
        {
            // Stays null, rather than empty, when no line carries a qualifying tax.
            List<ImpuestosRetenciones> impuesto = null;

            try
            {
                string[] multiLinea = datos[1].Trim().ToUpper().Split('}');
                bool crearLista = false;
                foreach (string linea in multiLinea)
                {
                    string[] l = linea.Trim().Split('|');

                    // Lines that pass this check are read up to index 11, so they need twelve
                    // fields or the catch below fires.
                    if (l.Length < 8)
                        continue;

                    // A tax counts only when its type code is non-zero and its amount is positive.
                    if (Utilidades.ConStr<Int16>(l[9]) != 0 && Utilidades.ConStr<Int32>(l[11]) > 0)
                    {
                        ImpuestosRetenciones i = new ImpuestosRetenciones();
                        // The rate comes from the first line of each tax type; later lines of the
                        // same type add only their amount.
                        i.TipoImpuesto = (TipoImpuesto.TipoImpuestoEnum)Convert.ToInt32(l[9]);
                        i.TasaImpuesto = Utilidades.ConStr<Int32>(l[10]);
                        i.MontoImpuesto = Utilidades.ConStr<Int32>(l[11]);

                        if (!crearLista)
                        {
                            impuesto = new List<ImpuestosRetenciones>();
                            crearLista = true;
                        }

                        // En caso de valores repetidos, estos se suman en una linea
                        bool encontrado = false;
                        // Example: two lines with the same tax type and amounts 100 and 50 leave
                        // one entry with amount 150.
                        foreach (ImpuestosRetenciones ir in impuesto)
                        {
                            if (ir.TipoImpuesto == i.TipoImpuesto)
                            {
                                ir.MontoImpuesto += i.MontoImpuesto;
                                encontrado = true;
                            }
                        }

                        if (!encontrado)
                            impuesto.Add(i);
                    }
                }
            }
            catch (Exception ex)
            {
                throw new ErrorCargarDocumento("Error al cargar impuestos adicionales en <DatosDTE_PlantillaBoletas.ConstruirImpuesto>");
            }

            return impuesto;
        }

        private List<Detalle> ConstruirDetalles()
        {
            List<Detalle> detalles = new List<Detalle>();

            // Counts only accepted item lines, so skipped short lines leave no gaps in the
            // numbering.
            int numeroLinea = 1;

            try
            {
                string[] multiLinea = datos[1].Trim().ToUpper().Split('}');
                foreach (string linea in multiLinea)
                {
                    string[] l = linea.Trim().Split('|');

                    if (l.Length < 8)
                        continue;

                    double cantidad = Utilidades.ConStr<double>(l[5]);
                    double precio = Utilidades.ConStr<double>(l[7]);
                    // The item amount includes the line's tax amount in field 11.
                    int monto = Utilidades.ConStr<Int32>(l[8]) + Utilidades.ConStr<Int32>(l[11]);

                    // Example: quantity 2, field 8 = 1000 and field 11 = 190 give an amount of
                    // 1190 and a price of 595. Otherwise the price from field 7 is kept.
                    if (cantidad > 0 & monto > 0)
                        precio = monto / cantidad;

                    Detalle det = new Detalle();

                    det.NumeroLinea = numeroLinea;
                    det.CodigosItem = ListaItem(l);
                    det.IndicadorExento = (IndicadorFacturacionExencion.IndicadorFacturacionExencionEnum)Utilidades.ConStr<Int16>(l[2]);
                    // The name passes through Utilidades.DefStr with "DESCRITO EN GLOSA" as the
                    // fallback, while description and unit are copied untrimmed.
                    det.Nombre = Utilidades.DefStr(l[3], "DESCRITO EN GLOSA");
                    det.Descripcion = l[4];
                    det.Cantidad = cantidad;
                    det.UnidadMedida = l[6];
                    det.Precio = precio;
                    det.MontoItem = monto;

                    detalles.Add(det);

                    numeroLinea++;
                }
            }
            catch (Exception ex)
            {
                throw new ErrorCargarDocumento("Error al cargar detalles en <DatosDTE_PlantillaBoletas.ConstruirDetalles>");
            }

            return detalles;
        }

        /// <summary>
        /// Returns null when field 0 is blank; otherwise returns one code with its type from field
        /// 0 and its value from field 1.
        /// </summary>
        private List<CodigoItem> ListaItem(string[] linea)
        {
            List<CodigoItem> lci = null;

            if (!String.IsNullOrEmpty(linea[0].Trim()))
            {
                if (lci == null)
                {
                    lci = new List<CodigoItem>();
                }

                CodigoItem ci = new CodigoItem();
                ci.TipoCodigo = linea[0];
                ci.ValorCodigo = linea[1];

                lci.Add(ci);
            }

            return lci;
        }

        private List<SubTotal> ConstruirSubTotales()
        {
            List<SubTotal> subTotales = null;

            try
            {
                string[] multiLinea = datos[1].Trim().ToUpper().Split('}');
                bool crearLista = false;
                int correlativoSubtotales = 1;
                foreach (string linea in multiLinea)
                {
                    string[] l = linea.Trim().Split('|');

                    if (l.Length < 8)
                        continue;

                    // Uses the same test as ConstruirImpuesto, but repeated tax types are not
                    // merged here, so two lines of one type give two subtotals but only one tax
                    // entry.
                    if (Utilidades.ConStr<Int16>(l[9]) != 0 && Utilidades.ConStr<Int32>(l[11]) > 0)
                    {
                        SubTotal s = new SubTotal();
                        s.NumeroSubTotal = correlativoSubtotales++;
                        // The label is the enum member name in upper case; for a code that is not
                        // a defined member, Enum.ToString yields the number instead.
                        s.Glosa = ((TipoImpuesto.TipoImpuestoEnum)Convert.ToInt32(l[9])).ToString().ToUpper();
                        s.ImpuestoAdicional = Utilidades.ConStr<Int32>(l[11]);

                        if (!crearLista)
                        {
                            subTotales = new List<SubTotal>();
                            crearLista = true;
                        }

                        subTotales.Add(s);
                    }
                }
            }
            catch (Exception ex)
            {
                throw new ErrorCargarDocumento("Error al cargar impuestos adicionales en <DatosDTE_PlantillaBoletas.ConstruirSubTotales>");
            }

            // Null when no line qualifies, numbered 1, 2, … in line order otherwise.
            return subTotales;
        }

        private List<DescuentosRecargos> ConstruirDescuentosRecargos()
        {
            List<DescuentosRecargos> dr = null;

            try
            {
                // Section 2 is treated as a single line: field 0 is the movement symbol, field 3
                // the value type and field 4 the value, and fields 1 and 2 are not read.
                string[] linea = datos[2].Trim().ToUpper().Split('|');
                if (!String.IsNullOrEmpty(linea[0].Trim()))
                {
                    DescuentosRecargos d = new DescuentosRecargos();
                    d.Numero = 1;
                    // Uppercasing the section first lets a lowercase "d" or "r" match here as
                    // well.
                    d.TipoMovimiento = ObtenerTipoMovimiento(linea[0]);
                    d.TipoValor = ObtenerTipoValor(linea[3]);
                    d.Valor = Utilidades.ConStr<Double>(linea[4]);

                    dr = new List<DescuentosRecargos>();
                    dr.Add(d);
                }
            }
            catch (Exception ex)
            {
                throw new ErrorCargarDocumento("Error al cargar descuentos y recargos en <DatosDTE_PlantillaBoletas.ConstruirDescuentosRecargos>");
            }

            return dr;
        }

        /// <summary>
        /// Matches the exact untrimmed symbol; anything other than "D" or "R" gives NotSet.
        /// </summary>
        private ChileSystems.DTE.Engine.Enum.TipoMovimiento.TipoMovimientoEnum ObtenerTipoMovimiento(string simbolo)
        {
            ChileSystems.DTE.Engine.Enum.TipoMovimiento.TipoMovimientoEnum tm;

            switch (simbolo)
            {
                case "D":
                    tm = ChileSystems.DTE.Engine.Enum.TipoMovimiento.TipoMovimientoEnum.Descuento;
                    break;
                case "R":
                    tm = ChileSystems.DTE.Engine.Enum.TipoMovimiento.TipoMovimientoEnum.Recargo;
                    break;
                default:
                    tm = ChileSystems.DTE.Engine.Enum.TipoMovimiento.TipoMovimientoEnum.NotSet;
                    break;
            }

            return tm;
        }

        /// <summary>
        /// "$" means an amount in pesos and "%" a percentage; any other symbol, including
        /// surrounding spaces, gives NotSet.
        /// </summary>
        private ChileSystems.DTE.Engine.Enum.ExpresionDinero.ExpresionDineroEnum ObtenerTipoValor(string simbolo)
        {
            ChileSystems.DTE.Engine.Enum.ExpresionDinero.ExpresionDineroEnum tv;

            switch (simbolo)
            {
                case "$":
                    tv = ChileSystems.DTE.Engine.Enum.ExpresionDinero.ExpresionDineroEnum.Pesos;
                    break;
                case "%":
                    tv = ChileSystems.DTE.Engine.Enum.ExpresionDinero.ExpresionDineroEnum.Porcentaje;
                    break;
                default:
                    tv = ChileSystems.DTE.Engine.Enum.ExpresionDinero.ExpresionDineroEnum.NotSet;
                    break;
            }

            return tv;
        }
    }
}
