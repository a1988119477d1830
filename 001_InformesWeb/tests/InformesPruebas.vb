''' <summary>
''' Los catorce informes de ClsConInformes y ClsRendInformes contra el sustituto de SQL Server:
''' nombres de tablas, filas y el texto que llega al servidor.
''' </summary>
Public Class InformesPruebas
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so each test gets its own server on
    ''' a fresh temporary folder and an empty journal.
    ''' </summary>
    Private ReadOnly _servidor As New ServidorPrueba()
    ''' <summary>
    ''' The server answers a procedure call with nombre.tsv, then nombre.2.tsv, nombre.3.tsv and so
    ''' on, stopping at the first missing number. Listing the ".2" to ".4" names here makes
    ''' SP_web_informeRendicion return four result sets.
    ''' </summary>
    Private Shared ReadOnly Procedimientos As String() = {
        "SP_web_informeRendicion", "SP_web_informeRendicion.2", "SP_web_informeRendicion.3", "SP_web_informeRendicion.4",
        "sp_web_conBalanceClasResActivos", "sp_web_conBalanceClasResPasivos", "sp_web_conBalanceClasResResultado",
        "sp_web_conBalanceClasDetActivos", "sp_web_conBalanceClasDetPasivos", "sp_web_conBalanceClasDetResultado",
        "sp_web_conEstadoResultadoResumido", "sp_web_conEstadoResultadoDetallado", "sp_web_conLibro_Diario",
        "sp_web_conLibro_Mayor", "sp_web_conBalanceGeneral", "sp_web_conAnalisisCtaCte", "sp_web_conAnalisisUnidad",
        "sp_web_conAnalisisItem", "sp_web_conAnalisisItem_Item", "sp_web_conAnalisisItem_Cuenta",
        "sp_web_conResultadoAnual", "sp_web_conResultadoAnualTotalizado"}

    Public Sub New()
        ' The company lookup that every report sends first. Its single row is what each report's
        ' first table is expected to hold.
        _servidor.Tabla("sp_web_Registro_Sel", "rut|razon_social", "76123456|Comercial Dravadex")
        For Each procedimiento As String In Procedimientos
            ' Every procedure returns two rows whose "origen" column is its own file name. This
            ' lets the test tell which procedure, or which result set of a procedure, filled each
            ' table. Values travel as nvarchar, so "2500" is compared as text.
            _servidor.Tabla(procedimiento, "origen|monto", procedimiento & "|1000", procedimiento & "|2500")
        Next
        ' cnxDesarrollo and rutempresa are shared module-level values read by the report classes.
        ' They must be set before any report runs. The server resolves names only against its
        ' folder, whatever catalog the connection names.
        cnxDesarrollo = _servidor.Cadena("PELDAREX_11111111")
        rutempresa = "76123456"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the listener. Later connections to this port are refused.
        _servidor.Dispose()
    End Sub

    Private Shared Function Informe(ByVal clase As String, ByVal metodo As String) As DataSet
        ' CObj gives both branches of If the common type Object. Every call below is then
        ' late-bound by name.
        Dim informes As Object = If(clase = "ClsRendInformes", CObj(New ClsRendInformes(cnxDesarrollo)), New ClsConInformes(cnxDesarrollo))
        ' The expected text for this case is "0,9". So the 3 passed here does not reach the
        ' server; only the 9 does.
        If metodo = "Ds_RendicionLeer" Then Return informes.Ds_RendicionLeer(3, 9)
        ' Invokes the named report with a single argument of 5. No expected server line contains
        ' that 5.
        Return CallByName(informes, metodo, CallType.Method, 5)
    End Function

    ' Cada caso: tablas con el procedimiento que las llena y las líneas que llegan al servidor después
    ' de la de la empresa. {mes}, {año} y {hoy} son de la fecha actual; {fecha} es una fecha con hora.
    <Theory>
    <InlineData("ClsConInformes", "Ds_RendicionLeer", "Datos Empresa,Encabezado=SP_web_informeRendicion,Detalle=SP_web_informeRendicion.2,Datos Rendidor=SP_web_informeRendicion.3,Datos Aprobador=SP_web_informeRendicion.4", "SP_web_informeRendicion 0,9")>
    <InlineData("ClsRendInformes", "Ds_RendicionLeer", "Datos Empresa,Encabezado=SP_web_informeRendicion,Detalle=SP_web_informeRendicion.2,Datos Rendidor=SP_web_informeRendicion.3,Datos Aprobador=SP_web_informeRendicion.4", "SP_web_informeRendicion 0,9")>
    <InlineData("ClsConInformes", "Ds_ConBalanceClasificadoResumido", "sp_Registro_Sel,sp_conBalanceClasResActivos=sp_web_conBalanceClasResActivos,sp_conBalanceClasResPasivos=sp_web_conBalanceClasResPasivos,sp_conBalanceClasResResultado=sp_web_conBalanceClasResResultado", "sp_web_conBalanceClasResActivos {mes},{año},-1;sp_web_conBalanceClasResPasivos {mes},{año},-1;sp_web_conBalanceClasResResultado {mes},{año},-1")>
    <InlineData("ClsConInformes", "Ds_ConBalanceClasificadoDetallado", "sp_Registro_Sel,sp_conBalanceClasDetActivos=sp_web_conBalanceClasDetActivos,sp_conBalanceClasDetPasivos=sp_web_conBalanceClasDetPasivos,sp_conBalanceClasDetResultado=sp_web_conBalanceClasDetResultado", "sp_web_conBalanceClasDetActivos {mes},{año},-1;sp_web_conBalanceClasDetPasivos {mes},{año},-1;sp_web_conBalanceClasDetResultado {mes},{año},-1")>
    <InlineData("ClsConInformes", "Ds_ConEstadoResultadoResumido", "sp_Registro_Sel,sp_conEstadoResultadoResumido=sp_web_conEstadoResultadoResumido", "sp_web_conEstadoResultadoResumido {mes},{año},-1")>
    <InlineData("ClsConInformes", "Ds_ConEstadoResultadoDetallado", "sp_Registro_Sel,sp_conEstadoResultadoDetallado=sp_web_conEstadoResultadoDetallado", "sp_web_conEstadoResultadoDetallado {mes},{año},-1")>
    <InlineData("ClsConInformes", "Ds_ConLibroDiario", "sp_Registro_Sel,sp_ConLibro_Diario=sp_web_conLibro_Diario", "sp_web_conLibro_Diario '{hoy}', '{hoy}', '0', '99999999', 0, 99999999, 0, 0")>
    <InlineData("ClsConInformes", "Ds_ConLibroMayor", "sp_Registro_Sel,sp_ConLibro_Mayor=sp_web_conLibro_Mayor", "sp_web_conLibro_Mayor '{hoy}', '{hoy}', '0', '99999999', 0, 0, 0, 0")>
    <InlineData("ClsConInformes", "Ds_ConBalanceGeneral", "sp_Registro_Sel,sp_ConBalanceGeneral=sp_web_conBalanceGeneral", "sp_web_conBalanceGeneral 1, {mes}, {año}, 0, 0, '0', '99999999', 0, 0, 0, 0")>
    <InlineData("ClsConInformes", "Ds_ConAnalisRut", "sp_Registro_Sel,sp_conAnalisisCtaCte=sp_web_conAnalisisCtaCte", "sp_web_conAnalisisCtaCte '{fecha}', '{fecha}', '0', '99999999', '0', '99999999', 0, 0, 0, 'false', 0")>
    <InlineData("ClsConInformes", "Ds_ConAnalisUnidadNegocio", "sp_Registro_Sel,sp_conAnalisisUnidad=sp_web_conAnalisisUnidad", "sp_web_conAnalisisUnidad '{fecha}', '{fecha}', 0, 99999999, '0', '99999999'")>
    <InlineData("ClsConInformes", "Ds_ConAnalisItem", "sp_Registro_Sel,sp_conAnalisisItem=sp_web_conAnalisisItem", "sp_web_conAnalisisItem '{fecha}', '{fecha}', 0, 99999999, '0', '99999999'")>
    <InlineData("ClsConInformes", "Ds_ConAnalisItemResumido", "sp_Registro_Sel,sp_conAnalisisItem=sp_web_conAnalisisItem,sp_conAnalisisItem_Item=sp_web_conAnalisisItem_Item,sp_conAnalisisItem_Cuenta=sp_web_conAnalisisItem_Cuenta", "sp_web_conAnalisisItem '{fecha}', '{fecha}', 0, 99999999, '0', '99999999';sp_web_conAnalisisItem_Item '{fecha}','{fecha}',0,99999999,'0','99999999';sp_web_conAnalisisItem_Cuenta '{fecha}','{fecha}',0,99999999,'0','99999999'")>
    <InlineData("ClsConInformes", "Ds_ConResultadoAnual", "sp_Registro_Sel,sp_conResultadoAnual=sp_web_conResultadoAnual", "sp_web_conResultadoAnual '{fecha}', '{fecha}', 0, '0', '99999999', 0")>
    <InlineData("ClsConInformes", "Ds_ConResultadoAnualPlanCuenta_Unineg", "sp_Registro_Sel,sp_conResultadoAnualTotalizado=sp_web_conResultadoAnualTotalizado", "sp_web_conResultadoAnualTotalizado '{fecha}', '{fecha}', 0, '0', '99999999', 0")>
    Public Sub Informe_LlenaSusTablasDesdeSusProcedimientos(ByVal clase As String, ByVal metodo As String, ByVal tablas As String, ByVal lineas As String)
        Dim ds As DataSet = Informe(clase, metodo)

        ' Each entry is "TableName=procedure". The first entry has no "=" because it names the
        ' company table.
        Dim esperadas As String() = tablas.Split(","c)
        ' Table names must match in order, not just as a set.
        Assert.Equal(esperadas.Select(Function(t) t.Split("="c)(0)), ds.Tables.Cast(Of DataTable).Select(Function(t) t.TableName))
        Assert.Equal("Comercial Dravadex", ds.Tables(0).Rows(0)("razon_social"))
        For i As Integer = 1 To esperadas.Length - 1
            Dim filas As DataRowCollection = ds.Tables(i).Rows
            Assert.Equal(2, filas.Count)
            ' For example, "Detalle=SP_web_informeRendicion.2" requires the Detalle table to come
            ' from the second result set of the rendition call.
            Assert.Equal(esperadas(i).Split("="c)(1), filas(0)("origen"))
            Assert.Equal("2500", filas(1)("monto"))
        Next

        ' The server adds each batch to the journal as one line, with runs of whitespace collapsed
        ' to single spaces.
        Dim diario As String() = _servidor.Diario()
        Assert.Equal("sp_web_Registro_Sel 76123456", diario(0))
        Dim patrones As String() = lineas.Split(";"c)
        ' The +1 covers the company lookup. Equal counts mean the report sends no batch beyond the
        ' expected ones.
        Assert.Equal(patrones.Length + 1, diario.Length)
        For i As Integer = 0 To patrones.Length - 1
            ' Regex.Escape turns "{" into "\{" but leaves "}" alone, so undoing "\{" restores the
            ' placeholders before they are replaced. Month(Now) has no leading zero, so March
            ' gives "3". {hoy} becomes the escaped short date of the current culture. {fecha}
            ' becomes a run of characters with no quote or comma, which accepts any date with
            ' time. The ^ and $ force the whole line to match.
            Dim patron As String = "^" & Regex.Escape(patrones(i)).Replace("\{", "{") _
                .Replace("{mes}", Month(Now)).Replace("{año}", Year(Now)) _
                .Replace("{hoy}", Regex.Escape(Now.ToShortDateString())).Replace("{fecha}", "[^',]+") & "$"
            Assert.Matches(patron, diario(i + 1))
        Next
    End Sub

    <Fact>
    Public Sub RendicionLeer_ConMenosDeCuatroResultadosFalla()
        ' Removing the fourth result set leaves the rendition call with three.
        File.Delete(Path.Combine(_servidor.Carpeta, "SP_web_informeRendicion.4.tsv"))

        ' With only three result sets, the report is expected to throw rather than return a
        ' DataSet with fewer tables.
        Assert.Throws(Of IndexOutOfRangeException)(Function() New ClsConInformes(cnxDesarrollo).Ds_RendicionLeer(0, 1))
    End Sub
End Class
