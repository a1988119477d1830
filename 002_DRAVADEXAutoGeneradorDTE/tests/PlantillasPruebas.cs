/*
 * Each test reads a sample template, sometimes alters it with string Replace, runs it through one
 * of the three readers, and checks the result. A Replace fragment that does not occur in the
 * sample changes nothing, so fragments must match the sample text exactly. Replace also changes
 * every occurrence, not just the first. The error theories break one field or separator per
 * section and expect ErrorCargarDocumento with that section named in its message.
 */
using System;
using System.Linq;
using ChileSystems.DTE.Engine.Enum;
using DRAVADEX.AutoGeneradorDTE.Excepciones;
using Xunit;
using static DRAVADEX.AutoGeneradorDTE.Tests.Ayuda;

namespace DRAVADEX.AutoGeneradorDTE.Tests
{
    /// <summary>
    /// Los tres lectores de plantillas: factura, boleta y exportación, con sus reglas y sus errores.
    /// </summary>
    public class PlantillasPruebas
    {
        [Fact]
        public void Factura_SeConvierteEnDocumento()
        {
            var documento = new DatosDTE_PlantillaFacturas(Plantilla("factura.txt")).ObtenerDocumento();

            // Type 33 gives prefix A, then an underscore and the folio 120.
            Assert.Equal("A_120", documento.Id);
            Assert.Equal(TipoDTE.DTEType.FacturaElectronica, documento.Encabezado.IdentificacionDTE.TipoDTE);
            Assert.Equal("AB1234", documento.Encabezado.Transporte.Patente);
            // Assert.Single also fails when the list holds more than one tax.
            var impuesto = Assert.Single(documento.Encabezado.Totales.ImpuestosRetenciones);
            Assert.Equal(TipoImpuesto.TipoImpuestoEnum.BebidasAnalcoholicas, impuesto.TipoImpuesto);
            Assert.Equal(1000, impuesto.MontoImpuesto);
            Assert.Equal(15280, documento.Encabezado.Totales.MontoTotal);
            // La línea corta se salta sin dejar hueco en la numeración.
            Assert.Equal(new[] { 1, 2 }, documento.Detalles.Select(d => d.NumeroLinea));
            Assert.Equal(TipoImpuesto.TipoImpuestoEnum.BebidasAnalcoholicas, Assert.Single(documento.Detalles[0].CodigoImpuestoAdicional));
            // A line with no additional tax gets a null list, not an empty one.
            Assert.Null(documento.Detalles[1].CodigoImpuestoAdicional);
            Assert.Equal("DESCRITO EN GLOSA", documento.Detalles[1].Nombre);
            var descuento = Assert.Single(documento.DescuentosRecargos);
            Assert.Equal(TipoMovimiento.TipoMovimientoEnum.Descuento, descuento.TipoMovimiento);
            Assert.Equal(ExpresionDinero.ExpresionDineroEnum.Porcentaje, descuento.TipoValor);
            var referencia = Assert.Single(documento.Referencias);
            Assert.Equal("801", referencia.TipoDocumento);
            Assert.Equal(new DateTime(2026, 12, 1), referencia.FechaDocumentoReferencia);
            // 95 is the last field of the commission line "1|Comision venta|500|0|95", with 500
            // and 0 before it.
            Assert.Equal(95, Assert.Single(documento.Comisiones).IVA);
        }

        [Theory]
        [InlineData("33|120", "A_120")]
        [InlineData("56|120", "D_120")]
        [InlineData("61|120", "C_120")]
        public void Factura_IdSegunTipo_YTransporteSoloConPatente(string inicio, string id)
        {
            // Blanking the plate leaves Transporte null as a whole, even though the other
            // transport fields remain.
            string datos = Plantilla("factura.txt").Replace("33|120", inicio).Replace("AB1234|", "|");
            var documento = new DatosDTE_PlantillaFacturas(datos).ObtenerDocumento();

            // Type 56 gives prefix D and type 61 gives C.
            Assert.Equal(id, documento.Id);
            Assert.Null(documento.Encabezado.Transporte);
        }

        [Fact]
        public void Boleta_SeConvierteEnDocumento()
        {
            var documento = new DatosDTE_PlantillaBoletas(Plantilla("boleta1.txt")).ObtenerDocumento();

            // Type 39 gives prefix BA.
            Assert.Equal("BA_501", documento.Id);
            // Los impuestos adicionales repetidos se suman en los totales...
            var impuesto = Assert.Single(documento.Encabezado.Totales.ImpuestosRetenciones);
            Assert.Equal(150, impuesto.MontoImpuesto);
            // ...pero hay un subtotal por línea con impuesto.
            Assert.Equal(new[] { 100, 50 }, documento.SubTotales.Select(s => s.ImpuestoAdicional));
            Assert.Equal(new[] { 1, 2 }, documento.SubTotales.Select(s => s.NumeroSubTotal));
            Assert.Equal("BEBIDASANALCOHOLICAS", documento.SubTotales[0].Glosa);
            // El precio se recalcula desde el monto con impuesto: (1000 + 100) / 2.
            Assert.Equal(550, documento.Detalles[0].Precio);
            // 1100 equals 2 × 550, so MontoItem includes the additional tax.
            Assert.Equal(1100, documento.Detalles[0].MontoItem);
            Assert.Equal(new[] { 1, 2, 3 }, documento.Detalles.Select(d => d.NumeroLinea));
            Assert.Equal("DESCRITO EN GLOSA", documento.Detalles[2].Nombre);
            var descuento = Assert.Single(documento.DescuentosRecargos);
            // "$" in the discount line gives Pesos, while "%" in the factura gives Porcentaje; 100
            // is the field after it.
            Assert.Equal(ExpresionDinero.ExpresionDineroEnum.Pesos, descuento.TipoValor);
            Assert.Equal(100, descuento.Valor);
        }

        [Fact]
        public void Boleta_ImpuestoAdicionalSobre32767()
        {
            // 40000 is above 32767, the largest short value, so both the sum 40000 + 50 = 40050
            // and the subtotal must keep it intact.
            string datos = Plantilla("boleta1.txt").Replace("|27|10|100}", "|27|10|40000}");
            var documento = new DatosDTE_PlantillaBoletas(datos).ObtenerDocumento();

            Assert.Equal(40050, Assert.Single(documento.Encabezado.Totales.ImpuestosRetenciones).MontoImpuesto);
            Assert.Equal(new[] { 40000, 50 }, documento.SubTotales.Select(s => s.ImpuestoAdicional));
        }

        [Theory]
        [InlineData("41|501", "BE_501")]
        [InlineData("35|501", null)]
        public void Boleta_IdSegunTipo_SinImpuestosNiDescuento(string inicio, string id)
        {
            // Type 41 gives BE, and type 35 still reads but gets a null Id. Zeroing the tax fields
            // on every line and deleting the discount line leaves those lists null, not empty.
            string datos = Plantilla("boleta1.txt").Replace("39|501", inicio).Replace("|27|10|", "|0|0|").Replace("D|||$|100", "");
            var documento = new DatosDTE_PlantillaBoletas(datos).ObtenerDocumento();

            Assert.Equal(id, documento.Id);
            Assert.Null(documento.Encabezado.Totales.ImpuestosRetenciones);
            Assert.Null(documento.SubTotales);
            Assert.Null(documento.DescuentosRecargos);
        }

        [Fact]
        public void Exportacion_SeConvierteEnExportaciones()
        {
            var exportacion = new DatosDTE_PlantillaFacturasExportacion(Plantilla("exportacion.txt")).ObtenerExportaciones();

            Assert.Equal("FEE_45", exportacion.Id);
            Assert.Equal("TAX-998", exportacion.Encabezado.Receptor.Extranjero.Id);
            var aduana = exportacion.Encabezado.Transporte.Aduana;
            Assert.Equal(DRAVADEX.Enum.CodigosAduana.ClausulaCompraVenta.CFR, aduana.CodigoClausulaVenta);
            // Puertos defines only NotSet, so 906 arrives as an undefined enum value and is
            // compared as an int.
            Assert.Equal(906, (int)aduana.CodigoPuertoEmbarque);
            Assert.Equal("225", aduana.CodigoPaisDestino);
            Assert.Equal(20, Assert.Single(aduana.TipoBultos).CantidadBultos);
            Assert.Equal(950, exportacion.Encabezado.OtraMoneda.TipoCambio);
            Assert.Equal(15000, exportacion.Encabezado.Totales.MontoTotal);
            Assert.Equal(new[] { 1, 2 }, exportacion.Detalles.Select(d => d.NumeroLinea));
            Assert.Equal("DESCRITO EN GLOSA", exportacion.Detalles[1].Nombre);
            Assert.Equal("801", Assert.Single(exportacion.Referencias).TipoDocumento);
        }

        [Theory]
        [InlineData("111|45", "NDEE_45")]
        [InlineData("112|45", "NCEE_45")]
        [InlineData("113|45", null)]
        public void Exportacion_IdSegunTipo(string inicio, string id)
        {
            // Type 111 gives NDEE, 112 gives NCEE, and 113 gives a null Id. Blanking the leading
            // reference field leaves Referencias null.
            string datos = Plantilla("exportacion.txt").Replace("110|45", inicio).Replace("8010|", "|");
            var exportacion = new DatosDTE_PlantillaFacturasExportacion(datos).ObtenerExportaciones();

            Assert.Equal(id, exportacion.Id);
            Assert.Null(exportacion.Referencias);
        }

        /// <summary>
        /// Each row gives a fragment, its broken replacement and the text the message must contain.
        /// Non-numeric text, a truncated line or a removed "~" section separator each trip a
        /// different section.
        /// </summary>
        [Theory]
        [InlineData("33|120", "33|doce", "numero de folio")]
        [InlineData("~\n1|Comision venta|500|0|95", "", "datos crudos")]
        [InlineData("Santiago|V01}", "Santiago", "el encabezado")]
        [InlineData("Lata 350cc|10|", "Lata 350cc|diez|", "detalles")]
        [InlineData("D|Descuento cliente|%|5|0", "D|Descuento", "descuentos y recargos")]
        [InlineData("2026-12-01|0|Orden", "ayer|0|Orden", "referencias")]
        [InlineData("|500|0|95", "|quinientos|0|95", "comisiones")]
        public void Factura_ErrorPorSeccion(string original, string roto, string seccion)
        {
            string datos = Plantilla("factura.txt").Replace(original, roto);
            // Assert.Throws requires exactly ErrorCargarDocumento, so conversion errors must not
            // escape as FormatException or a subclass.
            var error = Assert.Throws<ErrorCargarDocumento>(() => new DatosDTE_PlantillaFacturas(datos).ObtenerDocumento());
            // Contains is a case-sensitive substring check.
            Assert.Contains(seccion, error.Message);
        }

        /// <summary>
        /// A missing tax field names ConstruirImpuesto instead of a section.
        /// </summary>
        [Theory]
        [InlineData("39|501", "39|x", "numero de folio")]
        [InlineData("~\nD|||$|100", "", "datos crudos")]
        [InlineData("0|2150|0|2150|0|0|1681|319", "0|2150", "el encabezado")]
        [InlineData("|27|10|100}", "}", "ConstruirImpuesto")]
        [InlineData("Lata 350cc|2|", "Lata 350cc|dos|", "detalles")]
        [InlineData("D|||$|100", "D|||$", "descuentos y recargos")]
        public void Boleta_ErrorPorSeccion(string original, string roto, string seccion)
        {
            string datos = Plantilla("boleta1.txt").Replace(original, roto);
            var error = Assert.Throws<ErrorCargarDocumento>(() => new DatosDTE_PlantillaBoletas(datos).ObtenerDocumento());
            Assert.Contains(seccion, error.Message);
        }

        [Theory]
        [InlineData("110|45", "110|x", "numero de folio")]
        [InlineData("~\n8010|0|OC-9|2026-12-01|0", "", "datos crudos")]
        [InlineData("73|20|FRUTA CL|CONT123|S-01", "73|20", "el encabezado")]
        [InlineData("Cajas 8kg|1000|", "Cajas 8kg|mil|", "detalles")]
        [InlineData("2026-12-01|0", "ayer|0", "referencias")]
        public void Exportacion_ErrorPorSeccion(string original, string roto, string seccion)
        {
            string datos = Plantilla("exportacion.txt").Replace(original, roto);
            var error = Assert.Throws<ErrorCargarDocumento>(() => new DatosDTE_PlantillaFacturasExportacion(datos).ObtenerExportaciones());
            Assert.Contains(seccion, error.Message);
        }
    }
}
