/*
 * Turns one delimited text record into a ChileSystems DTE Documento. The record is split on '~'
 * into five sections in a fixed order: header, item lines, one discount or surcharge line,
 * references and commissions. Within a section, '}' separates lines and '|' separates fields. The
 * constructor checks the section count, reads the document type and folio, and derives the
 * document Id. ObtenerDocumento then calls one builder per section, each reading its section by
 * position from the shared datos array and wrapping any failure in ErrorCargarDocumento, so a bad
 * field anywhere aborts the whole document.
 */
using System;
using System.Collections.Generic;
using DRAVADEX.AutoGeneradorDTE.Excepciones;
using ChileSystems.DTE.Engine;
using ChileSystems.DTE.Engine.Documento;
using ChileSystems.DTE.Engine.Enum;

namespace DRAVADEX.AutoGeneradorDTE
{
    /// <summary>
    /// Holds the split record and the derived Id between construction and ObtenerDocumento. All
    /// parsing of field contents waits until ObtenerDocumento, so the constructor only checks
    /// shape, type and folio.
    /// </summary>
    class DatosDTE_PlantillaFacturas
    {
        /// <summary>
        /// Set once by the constructor from the type code and folio, e.g. "A_1234", and copied into
        /// every Documento built.
        /// </summary>
        string idDocumento;
        /// <summary>
        /// The record's '~' sections: index 0 is the header, 1 items, 2 discount/surcharge, 3
        /// references and 4 commissions. Every builder indexes into this array directly.
        /// </summary>
        string[] datos;
        /// <summary>
        /// Holds the most recent Documento from ObtenerDocumento; each call replaces it with a new
        /// instance.
        /// </summary>
        ChileSystems.DTE.Engine.Documento.Documento miDocumento;

        /// <summary>
        /// Expects at least five '~' sections and at least ten '|' fields in the header section,
        /// where field 0 is the DTE type code and field 1 an integer folio; otherwise it throws
        /// ErrorCargarDocumento. A null argument fails at Trim with NullReferenceException instead.
        /// </summary>
        public DatosDTE_PlantillaFacturas(string datos)
        {
            this.datos = datos.Trim().Split('~');
            // Type and folio are the first two fields of the first header line, so splitting the
            // whole header section on '|' is enough to reach them.
            string[] d = this.datos[0].Split('|');

            if (this.datos.Length<5)
                throw new ErrorCargarDocumento("Error al cargar los datos crudos del DTE <DatosDTE_PlantillaFacturas.DatosDTE_PlantillaFacturas>");

            // Because section 0 is not split on '}' here, d.Length counts fields across all header
            // lines together, not just the first line.
            if(d.Length<10)
                throw new ErrorCargarDocumento("Error al cargar el numero de folio en  <DatosDTE_PlantillaFacturas.DatosDTE_PlantillaFacturas>");

            int folio;
            // A non-numeric or out-of-range folio such as "12A" rejects the record before any
            // builder runs.
            if (!int.TryParse(d[1], out folio))
                throw new ErrorCargarDocumento("Error al cargar el numero de folio en  <DatosDTE_PlantillaFacturas.DatosDTE_PlantillaFacturas>");

            // The type is trimmed before matching, so " 61" still gets the C_ prefix. Any code
            // outside the four listed falls to A_. Example: "56|900|..." gives "D_900", and
            // "33|1234|..." gives "A_1234".
            switch (d[0].Trim())
            {
                case "60"://factura de compra electronica
                case "61": //nota de credito de compra electronica
                    idDocumento = "C_"+folio.ToString();
                    break;

                case "55"://nota de debito electronica
                case "56": //nota de credito electronica
                    idDocumento = "D_" + folio.ToString();
                    break;

                default : //factura electronica
                    idDocumento = "A_" + folio.ToString();
                    break;
            }
        }

        /// <summary>
        /// Metodo que construye y obtiene un objeto del tipo <ChileSystems.DTE.Engine.Documento.Documento>
        /// </summary>
        /// <returns></returns>
        public ChileSystems.DTE.Engine.Documento.Documento ObtenerDocumento()
        {
            // Sections are built in this fixed order, and the first builder that throws stops the
            // rest. Each call rebuilds everything from datos, so two calls yield two separate
            // Documento objects.
            miDocumento = new ChileSystems.DTE.Engine.Documento.Documento();
            miDocumento.Id = this.idDocumento;
            miDocumento.Encabezado = this.ConstruirEncabezado();
            miDocumento.Detalles = this.ConstruirDetalles();
            miDocumento.DescuentosRecargos = ConstruirDescuentosRecargos();
            miDocumento.Referencias = ConstruirReferencias();
            miDocumento.Comisiones = ConstruirComisiones();

            return miDocumento;
        }

        /// <summary>
        /// Metodo que construye un objeto del tipo <ChileSystems.DTE.Engine.Documento.Encabezado>
        /// </summary>
        /// <returns></returns>
        private ChileSystems.DTE.Engine.Documento.Encabezado ConstruirEncabezado()
        {
            // The parts are created up front so the optional Transporte can be filled and then
            // attached only when a plate is present.
            Encabezado Encabezado = new Encabezado();
            IdentificacionDTE IdDTE = new IdentificacionDTE();
            Emisor Emisor = new Emisor();
            Receptor Receptor = new Receptor();
            Transporte Transporte = new Transporte();
            Totales Totales = new Totales();

            try
            {
                //Cargando la primera linea
                string[] LineasEncabezado = this.datos[0].Trim().ToUpper().Split('}');
                // The header is uppercased before splitting, so every header text value, including
                // names, addresses and the email, is stored in upper case. Exactly five '}' lines
                // are needed; a missing line raises IndexOutOfRangeException, which the catch
                // turns into ErrorCargarDocumento.
                string[] Linea1 = LineasEncabezado[0].Trim().Split('|');
                string[] Linea2 = LineasEncabezado[1].Trim().Split('|');
                string[] Linea3 = LineasEncabezado[2].Trim().Split('|');
                string[] Linea4 = LineasEncabezado[3].Trim().Split('|');
                string[] Linea5 = LineasEncabezado[4].Trim().Split('|');

                //Datos para construir el objeto tipo <IdentificacionDTE>
                IdDTE.TipoDTE = (ChileSystems.DTE.Engine.Enum.TipoDTE.DTEType)System.Convert.ToInt16(Linea1[0]);
                IdDTE.Folio = System.Convert.ToInt32(Linea1[1]);
                // DateTime.Parse uses the current culture, so the accepted emission date format
                // depends on the machine's settings.
                IdDTE.FechaEmision = DateTime.Parse(Linea1[2]);
                IdDTE.IndicadorNoRebaja = Utilidades.ConStr<Int16>(Linea1[3]);
                IdDTE.TipoDespacho = (TipoDespacho.TipoDespachoEnum)Utilidades.ConStr<Int16>(Linea1[4]);
                IdDTE.TipoTraslado = (TipoTraslado.TipoTrasladoEnum)Utilidades.ConStr<Int16>(Linea1[5]);
                IdDTE.IndicadorServicio = (IndicadorServicio.IndicadorServicioEnum)Utilidades.ConStr<Int16>(Linea1[6]);
                IdDTE.FormaPago = (FormaPago.FormaPagoEnum)Utilidades.ConStr<Int16>(Linea1[7]);
                IdDTE.FechaVencimiento = Utilidades.ConStr<DateTime>(Linea1[8]);

                //Datos para construir el objeto Emisor
                Emisor.Rut = Linea2[0].Trim();
                Emisor.RazonSocial = Linea2[1].Trim();
                Emisor.Giro = Linea2[2].Trim();
                Emisor.ActividadEconomica = Linea2[3].Trim();
                Emisor.Sucursal = Linea2[4].Trim();
                Emisor.CodigoSucursal = Utilidades.ConStr<Int32>(Linea2[5]);
                Emisor.DireccionOrigen = Linea2[6].Trim();
                Emisor.ComunaOrigen = Linea2[7].Trim();
                Emisor.CiudadOrigen = Linea2[8].Trim();
                Emisor.CodigoVendedor = Linea2[9].Trim();

                //Datos para construir el objeto Receptor
                Receptor.Rut = Linea3[0].Trim();
                Receptor.CodigoInterno = Linea3[1].Trim();
                Receptor.RazonSocial = Linea3[2].Trim();
                Receptor.Giro = Linea3[3].Trim();
                Receptor.Contacto = Linea3[4].Trim();
                Receptor.CorreoElectronico = Linea3[5].Trim();
                Receptor.Direccion = Linea3[6].Trim();
                Receptor.Comuna = Linea3[7].Trim();
                Receptor.Ciudad = Linea3[8].Trim();

                //Datos para construir el objeto Transporte
                Transporte.Patente = Linea4[0].Trim();
                Transporte.RutTransportista = Linea4[1].Trim();
                Transporte.DireccionDestino = Linea4[2].Trim();
                Transporte.ComunaDestino = Linea4[3].Trim();
                Transporte.CiudadDestino = Linea4[4].Trim();

                //Datos para construir el objeto Totales
                Totales.MontoNeto = Utilidades.ConStr<Int32>(Linea5[0]);
                Totales.MontoExento = Utilidades.ConStr<Int32>(Linea5[1]);
                Totales.TasaIVA = Utilidades.ConStr<Double>(Linea5[2]);
                Totales.IVA = Utilidades.ConStr<Int32>(Linea5[3]);
                // May be null when none of the three tax triplets is used.
                Totales.ImpuestosRetenciones = this.ListaImpuestosRetenciones(Linea5);
                Totales.IVANoRetenido = Utilidades.ConStr<Int32>(Linea5[13]);
                Totales.CreditoEmpresasConstructoras = Utilidades.ConStr<Int32>(Linea5[14]);
                Totales.MontoTotal = Utilidades.ConStr<Int32>(Linea5[15]);
                Totales.MontoNoFacturable = Utilidades.ConStr<Int32>(Linea5[16]);

                //Construyendo el objeto Encabezado
                Encabezado.IdentificacionDTE = IdDTE;
                Encabezado.Emisor = Emisor;
                Encabezado.Receptor = Receptor;
                // Transport is attached only when the plate is non-empty after trimming; the other
                // Linea4 values are then dropped even if they were filled.
                if(!string.IsNullOrEmpty(Transporte.Patente))
                    Encabezado.Transporte = Transporte;
                Encabezado.Totales = Totales;
            }
            catch(Exception)
            {
                // The original exception is discarded, so callers see only this message and the
                // failing field must be found by inspecting the input.
                throw new ErrorCargarDocumento("Error al cargar el encabezado en <DatosDTE_PlantillaFacturas.ConstruirEncabezado>");
            }

            return Encabezado;
        }

        /// <summary>
        /// Metodo que construye y retorna la lista de impuestos retenciones obtenidos de la linea de totales del encabezado. Retorna NULL sino se 
        /// encontraron datos
        /// </summary>
        /// <param name="Linea5"></param>
        /// <returns></returns>
        private List<ImpuestosRetenciones> ListaImpuestosRetenciones(string[] Linea5)
        {
            // Stays null until a triplet is used, so a header with no additional taxes yields
            // null, not an empty list.
            List<ImpuestosRetenciones> Lista = null;

            // A triplet is used when its trimmed type field is anything other than the exact text
            // "0". Example: fields 4–12 "0|0|0|27|10|500|0|0|0" give one entry with type 27, rate
            // 10 and amount 500.
            if (Linea5[4].Trim() != "0")
            {
                if (Lista == null)
                {
                    Lista = new List<ImpuestosRetenciones>();
                }
              
                    ImpuestosRetenciones impuesto = new ImpuestosRetenciones();
                    impuesto.TipoImpuesto = (TipoImpuesto.TipoImpuestoEnum)Utilidades.ConStr<Int16>(Linea5[4]);
                    impuesto.TasaImpuesto = Utilidades.ConStr<Double>(Linea5[5]);
                    impuesto.MontoImpuesto = Utilidades.ConStr<Int32>(Linea5[6]);

                    Lista.Add(impuesto);
            }

            // The second triplet, fields 7–9, follows the same rule. Entries are added in triplet
            // order.
            if (Linea5[7].Trim() != "0")
            {
                if (Lista == null)
                {
                    Lista = new List<ImpuestosRetenciones>();
                }

                ImpuestosRetenciones impuesto = new ImpuestosRetenciones();
                impuesto.TipoImpuesto = (TipoImpuesto.TipoImpuestoEnum)Utilidades.ConStr<Int16>(Linea5[7]);
                impuesto.TasaImpuesto = Utilidades.ConStr<Double>(Linea5[8]);
                impuesto.MontoImpuesto = Utilidades.ConStr<Int32>(Linea5[9]);

                Lista.Add(impuesto);
            }

            // The third triplet uses fields 10–12.
            if (Linea5[10].Trim() != "0")
            {
                if (Lista == null)
                {
                    Lista = new List<ImpuestosRetenciones>();
                }

                ImpuestosRetenciones impuesto = new ImpuestosRetenciones();
                impuesto.TipoImpuesto = (TipoImpuesto.TipoImpuestoEnum)Utilidades.ConStr<Int16>(Linea5[10]);
                impuesto.TasaImpuesto = Utilidades.ConStr<Double>(Linea5[11]);
                impuesto.MontoImpuesto = Utilidades.ConStr<Int32>(Linea5[12]);

                Lista.Add(impuesto);
            }

            return Lista;
        }

        /// <summary>
        /// Metodo que construye y retorna una liste de obtetos tipo <Detalle>
        /// </summary>
        /// <returns></returns>
        private List<Detalle> ConstruirDetalles()
        {
            // An item section with no accepted lines yields an empty list, unlike the other
            // optional sections, which yield null.
            List<Detalle> Listadetalles = new List<Detalle>();
            // Counts only accepted lines, so numbering stays 1, 2, 3 even when short lines are
            // skipped in between.
            int numeroLinea = 1;
            try
            {
                // Items are uppercased before splitting, so names, descriptions and units are
                // stored in upper case.
                string[] LineasDetalle = this.datos[1].Trim().ToUpper().Split('}');
                foreach (string linea in LineasDetalle)
                {
                    string[] aux = linea.Trim().Split('|');
                    // Lines with fewer than 16 fields are skipped without error. Anything that
                    // fails after this point becomes ErrorCargarDocumento through the catch.
                    if (aux.Length < 16)
                        continue;

                    Detalle d = new Detalle();
                    d.NumeroLinea = numeroLinea;
                    // Field layout: two code pairs in 0–3, exemption indicator 4, name 5,
                    // description 6, quantity 7, unit 8, price 9, discount percent and amount
                    // 10–11, surcharge percent and amount 12–13, additional tax code 14, line
                    // amount 15. Fields past 15 are ignored.
                    d.CodigosItem = this.ListaItem(aux);
                    d.IndicadorExento = (IndicadorFacturacionExencion.IndicadorFacturacionExencionEnum)Utilidades.ConStr<Int16>(aux[4]);
                    // Each of ^ & < > " ' is replaced with a space in the name and description, so
                    // none of them appear in the stored text.
                    d.Nombre = Utilidades.DefStr(aux[5], "DESCRITO EN GLOSA").Replace("^", " ").Replace("&", " ")
                        .Replace("<", " ").Replace(">", " ").Replace("\"", " ").Replace("'", " ");
                    d.Descripcion = aux[6].Trim().Replace("^", " ").Replace("&", " ").Replace("<", " ")
                        .Replace(">", " ").Replace("\"", " ").Replace("'", " ");
                    d.Cantidad = Utilidades.ConStr<Double>(aux[7]);
                    // The unit of measure is stored untrimmed, unlike most text fields here.
                    d.UnidadMedida = aux[8];
                    d.Precio = Utilidades.ConStr<Double>(aux[9]);
                    d.DescuentoPorcentaje = Utilidades.ConStr<Double>(aux[10]);
                    d.Descuento = Utilidades.ConStr<Int32>(aux[11]);
                    d.RecargoPorcentaje = Utilidades.ConStr<Double>(aux[12]);
                    d.Recargo = Utilidades.ConStr<Int32>(aux[13]);
                    // An additional tax code is recorded only when field 14 converts to a nonzero
                    // value; the list then holds exactly that one code.
                    if (Utilidades.ConStr<Int16>(aux[14]) != 0)
                    {
                        d.CodigoImpuestoAdicional = new List<TipoImpuesto.TipoImpuestoEnum>();
                        d.CodigoImpuestoAdicional.Add((TipoImpuesto.TipoImpuestoEnum)Utilidades.ConStr<Int16>(aux[14]));
                    }
                    d.MontoItem = Utilidades.ConStr<Int32>(aux[15]);

                    Listadetalles.Add(d);
                    // Advanced only after a successful Add, which keeps the numbering gap-free.
                    numeroLinea++;
                }
            }
            catch(Exception)
            {
                throw new ErrorCargarDocumento("Error al cargar detalles en <DatosDTE_PlantillaFacturas.ConstruirDetalles>");
            }

            return Listadetalles;
        }

        /// <summary>
        /// Metodo que construye y retorna la lista de codigos del detalle. Retorna NULL sino se hayan datos que lo coonforme
        /// </summary>
        /// <param name="linea"></param>
        /// <returns></returns>
        private List<CodigoItem> ListaItem(String[] linea)
        {
            // Reads two code pairs, fields 0/1 and 2/3. A pair is kept when its type field is
            // non-blank after trimming, while the values are stored untrimmed. Returns null when
            // both type fields are blank.
            List<CodigoItem> Lista = null;

            if (!string.IsNullOrEmpty(linea[0].Trim()))
            {
                if (Lista == null)
                {
                    Lista = new List<CodigoItem>();
                }

                CodigoItem item = new CodigoItem();

                item.TipoCodigo = linea[0].ToUpper();
                item.ValorCodigo = linea[1].ToUpper();

                Lista.Add(item);
            }

            // The second pair does not depend on the first. Example: fields "||INT|779" give one
            // entry with type INT and value 779.
            if (!string.IsNullOrEmpty(linea[2].Trim()))
            {
                if (Lista == null)
                {
                    Lista = new List<CodigoItem>();
                }

                CodigoItem item = new CodigoItem();

                item.TipoCodigo = linea[2].ToUpper();
                item.ValorCodigo = linea[3].ToUpper();

                Lista.Add(item);
            }

            return Lista;
        }

        /// <summary>
        /// Metodo que construye y retorna la lista deobjetos tipo <DescuentoRecargos>
        /// </summary>
        /// <returns></returns>
        private List<DescuentosRecargos> ConstruirDescuentosRecargos()
        {
            // Section 2 is split on '|' but not on '}', so it is read as a single line; the result
            // holds at most one entry, numbered 1.
            List<DescuentosRecargos> ListaDescuentosRecargos = null;
            try
            {
                //datos de la seccion de descuentos y recargos
                string[] linea = datos[2].Trim().ToUpper().Split('|');

                // A blank field 0 yields null. Field layout: movement symbol 0, description 1,
                // value-type symbol 2, value 3, exemption indicator 4. Fewer than five fields fail
                // and surface as ErrorCargarDocumento.
                if (!string.IsNullOrEmpty(linea[0].Trim()))
                {
                    DescuentosRecargos dr = new DescuentosRecargos();
                    dr.Numero = 1;
                    // The symbol is passed untrimmed, so " D" maps to NotSet. Because the section
                    // was uppercased, "d" maps to Descuento.
                    dr.TipoMovimiento = this.ObtenerTipoMovimiento(linea[0]);
                    // Sanitized with the same replacements as item names, but not trimmed.
                    dr.Descripcion = linea[1].Replace("^", " ").Replace("&", " ").Replace("<", " ")
                        .Replace(">", " ").Replace("\"", " ").Replace("'", " ");
                    dr.TipoValor = this.ObtenerTipoValor(linea[2]);
                    dr.Valor = Utilidades.ConStr<Double>(linea[3]);
                    dr.IndicadorExento = (IndicadorExento.IndicadorExentoEnum)Utilidades.ConStr<Int16>(linea[4]);

                    ListaDescuentosRecargos = new List<DescuentosRecargos>();
                    ListaDescuentosRecargos.Add(dr);
                }
            }
            catch (Exception)
            {
                throw new ErrorCargarDocumento("Error al cargar descuentos y recargos en <DatosDTE_PlantillaFacturas.ConstruirDescuentosRecargos>");
            }

            return ListaDescuentosRecargos;
        }

        /// <summary>
        /// Metodo que retorna el tipo de movvimiento segun el simbolo obtenido de la seccion de descuentos y recargos
        /// </summary>
        /// <param name="simbolo"></param>
        /// <returns></returns>
        private TipoMovimiento.TipoMovimientoEnum ObtenerTipoMovimiento(string simbolo)
        {
            TipoMovimiento.TipoMovimientoEnum Tipo;

            // Matching is exact: "D" is a discount, "R" a surcharge, and anything else gives
            // NotSet without raising an error.
            switch (simbolo)
            {
                case "D":
                    Tipo = TipoMovimiento.TipoMovimientoEnum.Descuento;
                    break;
                case "R":
                    Tipo = TipoMovimiento.TipoMovimientoEnum.Recargo;
                    break;
                default:
                    Tipo = TipoMovimiento.TipoMovimientoEnum.NotSet;
                    break;
            }

            return Tipo;
        }

        /// <summary>
        /// Metodo que retorna el tipo de valor segun el smbolo obtenido de la seccion de descuentos y recargos
        /// </summary>
        /// <param name="simbolo"></param>
        /// <returns></returns>
        private ExpresionDinero.ExpresionDineroEnum ObtenerTipoValor(string simbolo)
        {
            ExpresionDinero.ExpresionDineroEnum Tipo;

            // "$" means an amount in pesos and "%" a percentage. Anything else, including "$ "
            // with a space, gives NotSet.
            switch (simbolo)
            {
                case "$":
                    Tipo = ExpresionDinero.ExpresionDineroEnum.Pesos;
                    break;
                case "%":
                    Tipo = ExpresionDinero.ExpresionDineroEnum.Porcentaje;
                    break;
                default:
                    Tipo = ExpresionDinero.ExpresionDineroEnum.NotSet;
                    break;
            }

            return Tipo;
        }

        private List<Referencia> ConstruirReferencias()
        {
            // Stays null when no reference line is accepted.
            List<Referencia> ListaReferencias = null;

            try
            {
                int contador = 1;
                // Each reference line needs at least seven fields: type, global indicator, folio,
                // RUT, date, reference code and reason. Lines that are short or have a blank type
                // are skipped silently.
                string[] LineasReferencias = this.datos[3].Trim().ToUpper().Split('}');
                foreach (string linea in LineasReferencias)
                {
                    string[] lineaReferencia = linea.Trim().Split('|');
                    if (lineaReferencia.Length < 7)
                        continue;

                    if (string.IsNullOrEmpty(lineaReferencia[0].Trim()))
                        continue;

                    // contador is 1 only before the first accepted line, so the list is created
                    // lazily and stays null if every line is skipped.
                    if(contador == 1)
                    {
                        ListaReferencias = new List<Referencia>();
                    }

                    Referencia referencia = new Referencia();
                    // Numbered from contador, so accepted references run 1, 2, 3 regardless of
                    // skipped lines.
                    referencia.Numero = contador;
                    // The cut to three characters happens before trimming, so leading spaces
                    // count: " 801" becomes " 80" and then "80".
                    if (lineaReferencia[0].Length > 3)//restricción del SII del 3 cntenedor
                        lineaReferencia[0] = lineaReferencia[0].Substring(0, 3);
                    referencia.TipoDocumento = lineaReferencia[0].Trim();//restricción del SII del 3 cntenedor
                    referencia.IndicadorGlobal = Utilidades.ConStr<Int32>(lineaReferencia[1]);
                    referencia.FolioReferencia = lineaReferencia[2].Trim();
                    referencia.RutReferencia = lineaReferencia[3].Trim();
                    referencia.FechaDocumentoReferencia = Utilidades.ConStr<DateTime>(lineaReferencia[4]);
                    referencia.CodigoReferencia = (TipoReferencia.TipoReferenciaEnum)Utilidades.ConStr<Int16>(lineaReferencia[5]);
                    referencia.RazonReferencia = lineaReferencia[6].Trim();

                    ListaReferencias.Add(referencia);
                    contador++;
                }
            }
            catch(Exception)
            {
                throw new ErrorCargarDocumento("Error al cargar referencias en <DatosDTE_PlantillaFacturas.ConstruirReferencias>");
            }

            return ListaReferencias;
        }

        /// <summary>
        /// Metodo que construye y retorna una lista de objetos tipo <ComisionRecargo>
        /// </summary>
        /// <returns></returns>
        private List<ComisionRecargo> ConstruirComisiones()
        {
            // Stays null when no commission line is accepted.
            List<ComisionRecargo> lstComisiones = null;

            try
            {
                int contador = 1;
                // Each commission line needs at least five fields: movement type code, gloss, and
                // the net, exempt and VAT amounts. Short lines or lines with a blank type are
                // skipped silently.
                string[] LineasComisiones = this.datos[4].Trim().ToUpper().Split('}');
                foreach (string linea in LineasComisiones)
                {
                    string[] lineaComision = linea.Trim().Split('|');

                    if (lineaComision.Length < 5)
                        continue;

                    if (string.IsNullOrEmpty(lineaComision[0].Trim()))
                        continue;

                    // Created on the first accepted line, as with references.
                    if (contador == 1)
                    {
                        lstComisiones = new List<ComisionRecargo>();
                    }

                    ComisionRecargo comision = new ComisionRecargo();
                    // Numbered consecutively over accepted lines only.
                    comision.Numero = contador;
                    comision.TipoMovimiento = (TipoRecargoComision.TipoRecargoComisionEnum)Utilidades.ConStr<Int16>(lineaComision[0]);
                    // The gloss is trimmed and gets the same character replacements as item names.
                    comision.Glosa = lineaComision[1].Trim().Replace("^", " ").Replace("&", " ").Replace("<", " ")
                        .Replace(">", " ").Replace("\"", " ").Replace("'", " ");
                    comision.ValorNeto = Utilidades.ConStr<Int32>(lineaComision[2]);
                    comision.ValorExento = Utilidades.ConStr<Int32>(lineaComision[3]);
                    comision.IVA = Utilidades.ConStr<Int32>(lineaComision[4]);

                    lstComisiones.Add(comision);
                    contador++;
                }
            }
            catch (Exception)
            {
                throw new ErrorCargarDocumento("Error al cargar comisiones en <DatosDTE_PlantillaFacturas.ConstruirComisiones>");
            }

            return lstComisiones;
        }
    }
}
