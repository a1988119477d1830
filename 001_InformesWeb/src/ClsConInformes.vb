Public Class ClsConInformes
    ''' <summary>
    ''' Holds the BD built in the constructor; the report methods below open their own SqlConnection
    ''' from cnxDesarrollo rather than reading this field.
    ''' </summary>
    Dim _bd As BD
    Public Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub

    Private Sub AsignarRegistroSel(ByVal cmd As SqlClient.SqlCommand)
        cmd.CommandText = "sp_web_Registro_Sel @rutEmpresa"
        ' Clearing first keeps parameters already on the command from being sent with this call.
        cmd.Parameters.Clear()
        ' Prefixing "0" lets an empty rutempresa parse as 0 and leaves a digit string's value
        ' unchanged, e.g. "12345678" becomes "012345678", which is 12345678; a dash or letter
        ' anywhere in rutempresa makes Long.Parse throw FormatException. InvariantCulture keeps
        ' the parse independent of the server locale.
        cmd.Parameters.AddWithValue("@rutEmpresa", Long.Parse("0" & rutempresa, Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' Returns table 0 from the company query, then the result sets of SP_web_informeRendicion for
    ''' numRendicion. The renames below need exactly one table from the first Fill and at least four
    ''' from the second, or Tables(n) throws IndexOutOfRangeException.
    ''' </summary>
    Public Function Ds_RendicionLeer(ByVal tipo As Int32, ByVal numRendicion As Int64) As DataSet

        ' The caller's tipo is replaced, so the procedure's first argument is always 0.
        tipo = 0

        Dim ds As New DataSet
        Dim SQL As String = ""

        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            ' The adapter starts with empty text; AsignarRegistroSel fills in its SelectCommand
            ' before the first Fill, and that same command is reused for the second query.
            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)
            ds.DataSetName = "Datos"

            AsignarRegistroSel(da.SelectCommand)


            da.Fill(ds, "Empresa")
            ' Removes @rutEmpresa so the reused command carries only @numRendicion on the next
            ' Fill.
            da.SelectCommand.Parameters.Clear()

            ' The text comes out as "SP_web_informeRendicion 0,@numRendicion".
            SQL = "SP_web_informeRendicion " & tipo      'Lectura
            SQL = SQL & ",@numRendicion"     'Numero de rendicion

            da.SelectCommand.CommandText = SQL
            da.SelectCommand.Parameters.AddWithValue("@numRendicion", numRendicion)
            ' When the procedure returns several result sets, Fill adds them as rendicion,
            ' rendicion1, rendicion2 and so on, which become Tables(1) onward.
            da.Fill(ds, "rendicion")

            ' Names go by position, so any change in the order or count of sets returned by
            ' SP_web_informeRendicion relabels tables or makes these lines throw.
            ds.Tables(0).TableName = "Datos Empresa"
            ds.Tables(1).TableName = "Encabezado"
            ds.Tables(2).TableName = "Detalle"
            ds.Tables(3).TableName = "Datos Rendidor"
            ds.Tables(4).TableName = "Datos Aprobador"


            ' Using would close the connection anyway; this closes it before the DataSet is
            ' returned.
            CnxSql.Close()
        End Using

        Return ds

    End Function
    ''' <summary>
    ''' Fills four tables: company, then the results of the three sp_web_conBalanceClasRes
    ''' procedures, run in the order activos, pasivos, resultado on one command.
    ''' </summary>
    Public Function Ds_ConBalanceClasificadoResumido(ByVal tipo As Int32) As DataSet

        tipo = 0

        Dim SQL As String = ""
        Dim ds As New DataSet
        ' Month and year are read from Now at call time; there is no parameter to ask for another
        ' period, and libroMayor goes in as -1.
        Dim mes As Integer = Month(Now)
        Dim año As Integer = Year(Now)
        Dim libroMayor As Integer = -1
        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)

            AsignarRegistroSel(da.SelectCommand)
            da.Fill(ds, "Empresa")

            ' A new SqlCommand replaces the one used for the company query, so @rutEmpresa is not
            ' carried over; values are written into the text, e.g. month 3 gives
            ' "sp_web_conBalanceClasResActivos 3,<year>,-1".
            da.SelectCommand = New SqlClient.SqlCommand(String.Format("sp_web_conBalanceClasResActivos {0},{1},{2}", mes, año, libroMayor), CnxSql)
            da.Fill(ds, "DatosActivos")

            ' Reusing the command only changes its text; it has no parameters, so nothing needs
            ' clearing.
            da.SelectCommand.CommandText = String.Format("sp_web_conBalanceClasResPasivos {0},{1},{2}", mes, año, libroMayor)
            da.Fill(ds, "DatosPasivos")

            da.SelectCommand.CommandText = String.Format("sp_web_conBalanceClasResResultado {0},{1},{2}", mes, año, libroMayor)
            da.Fill(ds, "DatosResultado")

            ' Positional renaming expects each procedure to return exactly one result set; an
            ' extra set from any of them shifts the later names onto the wrong tables.
            ds.Tables(0).TableName = "sp_Registro_Sel"
            ds.Tables(1).TableName = "sp_conBalanceClasResActivos"
            ds.Tables(2).TableName = "sp_conBalanceClasResPasivos"
            ds.Tables(3).TableName = "sp_conBalanceClasResResultado"

            CnxSql.Close()
        End Using
        Return ds

    End Function

    ''' <summary>
    ''' Same flow as Ds_ConBalanceClasificadoResumido with the sp_web_conBalanceClasDet procedures,
    ''' giving tables 1 to 3 in the order activos, pasivos, resultado.
    ''' </summary>
    Public Function Ds_ConBalanceClasificadoDetallado(ByVal tipo As Int32) As DataSet

        tipo = 0

        Dim SQL As String = ""
        Dim ds As New DataSet
        Dim mes As Integer = Month(Now)
        Dim año As Integer = Year(Now)
        Dim libroMayor As Integer = -1
        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)

            AsignarRegistroSel(da.SelectCommand)
            da.Fill(ds, "Empresa")

            da.SelectCommand = New SqlClient.SqlCommand(String.Format("sp_web_conBalanceClasDetActivos {0},{1},{2}", mes, año, libroMayor), CnxSql)
            da.Fill(ds, "DatosActivos")

            da.SelectCommand.CommandText = String.Format("sp_web_conBalanceClasDetPasivos {0},{1},{2}", mes, año, libroMayor)
            da.Fill(ds, "DatosPasivos")

            da.SelectCommand.CommandText = String.Format("sp_web_conBalanceClasDetResultado {0},{1},{2}", mes, año, libroMayor)
            da.Fill(ds, "DatosResultado")

            ' Each of the three procedures must return exactly one result set for these four names
            ' to line up.
            ds.Tables(0).TableName = "sp_Registro_Sel"
            ds.Tables(1).TableName = "sp_conBalanceClasDetActivos"
            ds.Tables(2).TableName = "sp_conBalanceClasDetPasivos"
            ds.Tables(3).TableName = "sp_conBalanceClasDetResultado"

            CnxSql.Close()
        End Using
        Return ds

    End Function

    ''' <summary>
    ''' Two tables: company, then the single result of sp_web_conEstadoResultadoResumido for the
    ''' current month and year with libroMayor -1.
    ''' </summary>
    Public Function Ds_ConEstadoResultadoResumido(ByVal tipo As Int32) As DataSet

        tipo = 0

        Dim SQL As String = ""
        Dim ds As New DataSet
        Dim mes As Integer = Month(Now)
        Dim año As Integer = Year(Now)
        Dim libroMayor As Integer = -1
        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)

            AsignarRegistroSel(da.SelectCommand)
            da.Fill(ds, "Empresa")

            da.SelectCommand = New SqlClient.SqlCommand(String.Format("sp_web_conEstadoResultadoResumido {0},{1},{2}", mes, año, libroMayor), CnxSql)
            da.Fill(ds, "DatosResumido")

            ds.Tables(0).TableName = "sp_Registro_Sel"
            ds.Tables(1).TableName = "sp_conEstadoResultadoResumido"

            CnxSql.Close()
        End Using
        Return ds

    End Function
    ''' <summary>
    ''' Same as Ds_ConEstadoResultadoResumido but calls sp_web_conEstadoResultadoDetallado.
    ''' </summary>
    Public Function Ds_ConEstadoResultadoDetallado(ByVal tipo As Int32) As DataSet

        tipo = 0

        Dim SQL As String = ""
        Dim ds As New DataSet
        Dim mes As Integer = Month(Now)
        Dim año As Integer = Year(Now)
        Dim libroMayor As Integer = -1
        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)

            AsignarRegistroSel(da.SelectCommand)
            da.Fill(ds, "Empresa")

            da.SelectCommand = New SqlClient.SqlCommand(String.Format("sp_web_conEstadoResultadoDetallado {0},{1},{2}", mes, año, libroMayor), CnxSql)
            da.Fill(ds, "DatosDetallado")

            ds.Tables(0).TableName = "sp_Registro_Sel"
            ds.Tables(1).TableName = "sp_conEstadoResultadoDetallado"

            CnxSql.Close()
        End Using
        Return ds

    End Function

    ''' <summary>
    ''' Fills the company table and the result of sp_web_conLibro_Diario, with today as both ends of
    ''' the date range, account codes "0" to "99999999", type 0 to 99999999 and 0 for both glosa
    ''' bounds.
    ''' </summary>
    Public Function Ds_ConLibroDiario(ByVal tipo As Int32) As DataSet

        tipo = 0

        Dim SQL As String = ""
        Dim ds As New DataSet
        Dim fechadesd As Date = Now
        Dim fechahast As Date = Now
        Dim cuentadesde As String = "0"
        Dim cuentahasta As String = "99999999"
        Dim tipodesde As Integer = 0
        Dim tipohasta As Integer = 99999999
        Dim glosadesde As Integer = 0
        Dim glosahasta As Integer = 0

        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)

            AsignarRegistroSel(da.SelectCommand)
            da.Fill(ds, "Empresa")

            ' The multi-line literal puts line breaks and spaces between arguments, which T-SQL
            ' reads as whitespace. Dates go in quoted through ToShortDateString, whose pattern
            ' follows the current culture, so the server must accept that pattern; account bounds
            ' are quoted, type and glosa bounds are not, giving sp_web_conLibro_Diario '<date>',
            ' '<date>', '0', '99999999', 0, 99999999, 0, 0.
            da.SelectCommand = New SqlClient.SqlCommand(String.Format("sp_web_conLibro_Diario '{0}',
                                                                       '{1}',
                                                                       '{2}',
                                                                       '{3}',
                                                                       {4},
                                                                       {5},
                                                                       {6},
                                                                       {7}",
                                                                       fechadesd.ToShortDateString(),
                                                                       fechahast.ToShortDateString(),
                                                                       cuentadesde,
                                                                       cuentahasta,
                                                                       tipodesde,
                                                                       tipohasta,
                                                                       glosadesde,
                                                                       glosahasta), CnxSql)

            da.Fill(ds, "DatosDetallado")

            ds.Tables(0).TableName = "sp_Registro_Sel"
            ds.Tables(1).TableName = "sp_ConLibro_Diario"

            CnxSql.Close()
        End Using
        Return ds

    End Function
    ''' <summary>
    ''' Same shape as Ds_ConLibroDiario against sp_web_conLibro_Mayor; the only differing value is
    ''' tipohasta, 0 here instead of 99999999, so the type range is 0 to 0.
    ''' </summary>
    Public Function Ds_ConLibroMayor(ByVal tipo As Int32) As DataSet

        tipo = 0

        Dim SQL As String = ""
        Dim ds As New DataSet
        Dim fechadesd As Date = Now
        Dim fechahast As Date = Now
        Dim cuentadesde As String = "0"
        Dim cuentahasta As String = "99999999"
        Dim tipodesde As Integer = 0
        Dim tipohasta As Integer = 0
        Dim glosadesde As Integer = 0
        Dim glosahasta As Integer = 0

        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)

            AsignarRegistroSel(da.SelectCommand)
            da.Fill(ds, "Empresa")

            ' Placeholders and quoting match the Ds_ConLibroDiario query; the result goes to a
            ' table first named DatosLibroMayor, then renamed below.
            da.SelectCommand = New SqlClient.SqlCommand(String.Format("sp_web_conLibro_Mayor '{0}',
                                                                       '{1}',
                                                                       '{2}',
                                                                       '{3}',
                                                                       {4},
                                                                       {5},
                                                                       {6},
                                                                       {7}",
                                                                       fechadesd.ToShortDateString(),
                                                                       fechahast.ToShortDateString(),
                                                                       cuentadesde,
                                                                       cuentahasta,
                                                                       tipodesde,
                                                                       tipohasta,
                                                                       glosadesde,
                                                                       glosahasta), CnxSql)

            da.Fill(ds, "DatosLibroMayor")

            ds.Tables(0).TableName = "sp_Registro_Sel"
            ds.Tables(1).TableName = "sp_ConLibro_Mayor"

            CnxSql.Close()
        End Using
        Return ds

    End Function
    ''' <summary>
    ''' Fills the company table and the result of sp_web_conBalanceGeneral for the current month and
    ''' year; every other filter is fixed.
    ''' </summary>
    Public Function Ds_ConBalanceGeneral(ByVal tipo As Int32) As DataSet

        tipo = 0

        Dim SQL As String = ""
        Dim ds As New DataSet

        ' Eleven values go to the procedure in the order declared here; hastaMes starts at 1 and
        ' the level, comparison and perdida values at 0.
        Dim hastaMes As Integer = 1
        Dim mes As Integer = Month(Now)
        Dim año As Integer = Year(Now)
        Dim nivelDesde As Integer = 0
        Dim nivelHasta As Integer = 0
        Dim cuentaDesde As String = "0"
        Dim cuentaHasta As String = "99999999"
        Dim pasivoPostergado As Integer = 0
        Dim anoComparativo As Integer = 0
        Dim mesComparativo As Integer = 0
        Dim perdida As Integer = 0

        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)

            AsignarRegistroSel(da.SelectCommand)
            da.Fill(ds, "Empresa")

            ' Only the account bounds, {5} and {6}, are quoted; the rest go in as bare numbers,
            ' e.g. "1, 3, <year>, 0, 0, '0', '99999999', 0, 0, 0, 0" for month 3.
            da.SelectCommand = New SqlClient.SqlCommand(String.Format("sp_web_conBalanceGeneral {0},
                                                                        {1},
                                                                        {2},
                                                                        {3},
                                                                        {4},
                                                                       '{5}',
                                                                       '{6}',
                                                                       {7},
                                                                       {8},
                                                                       {9},
                                                                       {10}",
                                                                       hastaMes,
                                                                       mes,
                                                                       año,
                                                                       nivelDesde,
                                                                       nivelHasta,
                                                                       cuentaDesde,
                                                                       cuentaHasta,
                                                                       pasivoPostergado,
                                                                       anoComparativo,
                                                                       mesComparativo,
                                                                       perdida
                                                                       ), CnxSql)

            da.Fill(ds, "DatosBalance")

            ds.Tables(0).TableName = "sp_Registro_Sel"
            ds.Tables(1).TableName = "sp_ConBalanceGeneral"

            CnxSql.Close()
        End Using
        Return ds

    End Function
    ''' <summary>
    ''' Fills the company table and the result of sp_web_conAnalisisCtaCte, with today for both ends
    ''' of the date range and fixed account and RUT ranges.
    ''' </summary>
    Public Function Ds_ConAnalisRut(ByVal tipo As Int32) As DataSet

        tipo = 0

        Dim SQL As String = ""
        Dim ds As New DataSet

        Dim fechaDesd As Date = Now
        Dim fechaHast As Date = Now
        Dim cuentaDesd As String = "0"
        Dim cuentaHast As String = "99999999"
        Dim rutDesd As String = "0"
        Dim rutHast As String = "99999999"
        Dim orderBy1 As Integer = 0
        Dim orderBy2 As Integer = 0
        Dim orderBy3 As Integer = 0
        ' flujoOperacional is a string, so it goes in as the quoted text 'false'.
        Dim flujoOperacional As String = "false"
        Dim libroMayor As Integer = 0

        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)

            AsignarRegistroSel(da.SelectCommand)
            da.Fill(ds, "Empresa")

            ' Dates reach String.Format as Date values, so they are written with Date.ToString in
            ' the current culture, time of day included, unlike the ToShortDateString calls in the
            ' ledger methods; placeholders 0 to 5 and 9 are quoted, 6 to 8 and 10 are bare
            ' numbers.
            da.SelectCommand = New SqlClient.SqlCommand(String.Format("sp_web_conAnalisisCtaCte '{0}',
                                                                        '{1}',
                                                                        '{2}',
                                                                        '{3}',
                                                                        '{4}',
                                                                        '{5}',
                                                                         {6},
                                                                         {7},
                                                                         {8},
                                                                        '{9}',
                                                                         {10}",
                                                                      fechaDesd,
                                                                       fechaHast,
                                                                       cuentaDesd,
                                                                       cuentaHast,
                                                                       rutDesd,
                                                                       rutHast,
                                                                       orderBy1,
                                                                       orderBy2,
                                                                       orderBy3,
                                                                       flujoOperacional,
                                                                       libroMayor
                                                                       ), CnxSql)

            da.Fill(ds, "DatosBalance")

            ds.Tables(0).TableName = "sp_Registro_Sel"
            ds.Tables(1).TableName = "sp_conAnalisisCtaCte"

            CnxSql.Close()
        End Using
        Return ds

    End Function

    ''' <summary>
    ''' Fills the company table and the result of sp_web_conAnalisisUnidad for today's date with
    ''' fixed item and unidad ranges.
    ''' </summary>
    Public Function Ds_ConAnalisUnidadNegocio(ByVal tipo As Int32) As DataSet

        tipo = 0

        Dim SQL As String = ""
        Dim ds As New DataSet

        Dim fechaDesd As Date = Now
        Dim fechaHast As Date = Now
        Dim unidadDesd As String = "0"
        Dim unidadHast As String = "99999999"
        Dim itemDesd As String = "0"
        Dim itemHast As String = "99999999"
        Dim tipoDesd As Integer = 0
        Dim tipoHast As Integer = 0

        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)

            AsignarRegistroSel(da.SelectCommand)
            da.Fill(ds, "Empresa")

            ' Sends the two dates quoted, the item bounds bare and the unidad bounds quoted, e.g.
            ' "sp_web_conAnalisisUnidad '<now>', '<now>', 0, 99999999, '0', '99999999'".
            da.SelectCommand = New SqlClient.SqlCommand(String.Format("sp_web_conAnalisisUnidad '{0}',
                                                                        '{1}',
                                                                         {2},
                                                                         {3},
                                                                        '{4}',
                                                                        '{5}'",
                                                                         fechaDesd,
                                                                         fechaHast,
                                                                         itemDesd,
                                                                         itemHast,
                                                                         unidadDesd,
                                                                         unidadHast
                                                                         ), CnxSql)

            da.Fill(ds, "DatosBalance")

            ds.Tables(0).TableName = "sp_Registro_Sel"
            ds.Tables(1).TableName = "sp_conAnalisisUnidad"

            CnxSql.Close()
        End Using
        Return ds

    End Function

    ''' <summary>
    ''' Fills the company table and the result of sp_web_conAnalisisItem for today's date.
    ''' </summary>
    Public Function Ds_ConAnalisItem(ByVal tipo As Int32) As DataSet

        tipo = 0

        Dim SQL As String = ""
        Dim ds As New DataSet

        Dim fechaDesd As Date = Now
        Dim fechaHast As Date = Now
        Dim unidadDesd As String = "0"
        Dim unidadHast As String = "99999999"
        Dim itemDesd As String = "0"
        Dim itemHast As String = "99999999"
        Dim cuentaDesd As String = "0"
        Dim cuentaHast As String = "99999999"


        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)

            AsignarRegistroSel(da.SelectCommand)
            da.Fill(ds, "Empresa")

            ' Positions 2 and 3 take cuentaDesd and cuentaHast, bare, and positions 4 and 5 take
            ' the unidad bounds, quoted.
            da.SelectCommand = New SqlClient.SqlCommand(String.Format("sp_web_conAnalisisItem '{0}',
                                                                        '{1}',
                                                                         {2},
                                                                         {3},
                                                                        '{4}',
                                                                        '{5}'",
                                                                         fechaDesd,
                                                                         fechaHast,
                                                                         cuentaDesd,
                                                                         cuentaHast,
                                                                         unidadDesd,
                                                                         unidadHast
                                                                         ), CnxSql)

            da.Fill(ds, "DatosBalance")

            ds.Tables(0).TableName = "sp_Registro_Sel"
            ds.Tables(1).TableName = "sp_conAnalisisItem"

            CnxSql.Close()
        End Using
        Return ds

    End Function

    ''' <summary>
    ''' Runs three procedures with the same six arguments on one command and keeps four tables:
    ''' company, sp_web_conAnalisisItem, then its _Item and _Cuenta variants.
    ''' </summary>
    Public Function Ds_ConAnalisItemResumido(ByVal tipo As Int32) As DataSet

        tipo = 0

        Dim SQL As String = ""
        Dim ds As New DataSet

        Dim fechaDesd As Date = Now
        Dim fechaHast As Date = Now
        Dim unidadDesd As String = "0"
        Dim unidadHast As String = "99999999"
        Dim itemDesd As String = "0"
        Dim itemHast As String = "99999999"


        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)

            AsignarRegistroSel(da.SelectCommand)
            da.Fill(ds, "Empresa")

            ' Here positions 2 and 3 carry the item bounds, and the same argument list is repeated
            ' for the _Item and _Cuenta calls below.
            da.SelectCommand = New SqlClient.SqlCommand(String.Format("sp_web_conAnalisisItem '{0}',
                                                                        '{1}',
                                                                         {2},
                                                                         {3},
                                                                        '{4}',
                                                                        '{5}'",
                                                                         fechaDesd,
                                                                         fechaHast,
                                                                         itemDesd,
                                                                         itemHast,
                                                                         unidadDesd,
                                                                         unidadHast
                                                                         ), CnxSql)

            da.Fill(ds, "DatosBalance")

            ' Only the text changes on the parameterless command; each Fill adds a new table
            ' because the target table names differ.
            da.SelectCommand.CommandText = String.Format("sp_web_conAnalisisItem_Item '{0}','{1}',{2},{3},'{4}','{5}'", fechaDesd, fechaHast, itemDesd, itemHast, unidadDesd, unidadHast)
            da.Fill(ds, "DatosItem")

            da.SelectCommand.CommandText = String.Format("sp_web_conAnalisisItem_Cuenta '{0}','{1}',{2},{3},'{4}','{5}'", fechaDesd, fechaHast, itemDesd, itemHast, unidadDesd, unidadHast)
            da.Fill(ds, "DatosCuenta")

            ' Four renames by position, so each of the three procedures must return exactly one
            ' result set for the names to line up.
            ds.Tables(0).TableName = "sp_Registro_Sel"
            ds.Tables(1).TableName = "sp_conAnalisisItem"
            ds.Tables(2).TableName = "sp_conAnalisisItem_Item"
            ds.Tables(3).TableName = "sp_conAnalisisItem_Cuenta"

            CnxSql.Close()
        End Using
        Return ds

    End Function

    ''' <summary>
    ''' Fills the company table and the result of sp_web_conResultadoAnual for today's date and item
    ''' range "0" to "99999999".
    ''' </summary>
    Public Function Ds_ConResultadoAnual(ByVal tipo As Int32) As DataSet

        tipo = 0

        Dim SQL As String = ""
        Dim ds As New DataSet

        Dim fechadesd As Date = Now
        Dim fechahast As Date = Now
        Dim itemDesd As String = "0"
        Dim itemHast As String = "99999999"
        ' libroMayor is a string but goes in unquoted as {2}, so its text must read as a number;
        ' perdida is a Decimal written with current-culture formatting, which gives "0" for zero.
        Dim libroMayor As String = "0"
        Dim perdida As Decimal = 0


        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)

            AsignarRegistroSel(da.SelectCommand)
            da.Fill(ds, "Empresa")

            ' With these values the text reads sp_web_conResultadoAnual '<now>', '<now>', 0, '0',
            ' '99999999', 0.
            da.SelectCommand = New SqlClient.SqlCommand(String.Format("sp_web_conResultadoAnual '{0}',
                                                                        '{1}',
                                                                         {2},
                                                                        '{3}',
                                                                        '{4}',
                                                                        {5}",
                                                                         fechadesd,
                                                                         fechahast,
                                                                         libroMayor,
                                                                         itemDesd,
                                                                         itemHast,
                                                                         perdida
                                                                         ), CnxSql)

            da.Fill(ds, "DatosBalance")

            ds.Tables(0).TableName = "sp_Registro_Sel"
            ds.Tables(1).TableName = "sp_conResultadoAnual"

            CnxSql.Close()
        End Using
        Return ds

    End Function
    ''' <summary>
    ''' Same arguments as Ds_ConResultadoAnual, sent to sp_web_conResultadoAnualTotalizado instead.
    ''' </summary>
    Public Function Ds_ConResultadoAnualPlanCuenta_Unineg(ByVal tipo As Int32) As DataSet

        tipo = 0

        Dim SQL As String = ""
        Dim ds As New DataSet

        Dim fechadesd As Date = Now
        Dim fechahast As Date = Now
        Dim itemDesd As String = "0"
        Dim itemHast As String = "99999999"
        Dim libroMayor As String = "0"
        Dim perdida As Decimal = 0


        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)

            AsignarRegistroSel(da.SelectCommand)
            da.Fill(ds, "Empresa")

            da.SelectCommand = New SqlClient.SqlCommand(String.Format("sp_web_conResultadoAnualTotalizado '{0}',
                                                                        '{1}',
                                                                         {2},
                                                                        '{3}',
                                                                        '{4}',
                                                                        {5}",
                                                                         fechadesd,
                                                                         fechahast,
                                                                         libroMayor,
                                                                         itemDesd,
                                                                         itemHast,
                                                                         perdida
                                                                         ), CnxSql)

            da.Fill(ds, "DatosBalance")

            ds.Tables(0).TableName = "sp_Registro_Sel"
            ' As in the other report methods besides Ds_RendicionLeer, tables take the name of the
            ' procedure that filled them minus its web_ part.
            ds.Tables(1).TableName = "sp_conResultadoAnualTotalizado"

            CnxSql.Close()
        End Using
        Return ds

    End Function
End Class
