' Holds the program's shared state as module fields, together with helpers for a session log in
' the PELDAREX database, a connection check, a daily text log, message boxes and Rut formatting.
' Insertar_Log writes a Log row for this login, host and process over StrCon. ConexionOK connects
' to Master with mi_Servidor, usuario and pass and reads that same row, so both need login_id and
' Miproceso set first. A row with estado 1 sets terminarapp, a row with estado 2 stores its msg,
' and the row is then reset to 0. Connection failures go through Log to ErrorLog, which appends to
' one file per day under dirdellog.
Imports System.Data.SqlClient
Imports DevComponents.DotNetBar.Rendering
Imports DevComponents.DotNetBar
Imports System.Net
Imports System.IO
Imports System.Data

Public Module MdlVariables
    ' The connection strings come from the configuration of the program that uses the library
    ' (connectionStrings Facturas, Admin and Desarrollo); without it they stay Nothing.
    Public cnxFacturas As String = ConfigurationManager.ConnectionStrings("Facturas")?.ConnectionString
    Public cnxAdmin As String = ConfigurationManager.ConnectionStrings("Admin")?.ConnectionString
    Public cnxDesarrollo As String = ConfigurationManager.ConnectionStrings("Desarrollo")?.ConnectionString

    Public perfil As String
    Public login_id As String
    ''' <summary>
    ''' Connection string used by Insertar_Log; the other database calls here build their own string
    ''' to Master from mi_Servidor, usuario and pass.
    ''' </summary>
    Public StrCon As String
    Public codigocen As String

    Public m_ColorSelected As Boolean = False
    Public m_BaseColorScheme As eOffice2007ColorScheme
    Public eColor As Color

#Region "log mensajes"
    Private log_activo As Boolean
    ''' <summary>
    ''' Default folder passed to Log and ErrorLog by ConexionOK; ErrorLog creates it if it is
    ''' missing.
    ''' </summary>
    Public dirdellog As String = Path.Combine(My.Application.Info.DirectoryPath, "Log")
    Public tablatemp As String
    Public passencryp As String
    Public sErrorTime As String
    Public sLogFormat As String
    Public logfile As String
    ''' <summary>
    ''' Server, user and password are joined into the Master connection string in ConexionOK and
    ''' ObtenerToken, with a 5 second connect timeout.
    ''' </summary>
    Public mi_Servidor As String
    Public usuario As String
    Public pass As String
    Public puerto As Integer
    Public carga_sensor As Integer
    Public time_sensor As Integer
    Public show_tray As Integer
    Public carga_inicial As Integer
    Public dirini As String = My.Application.Info.DirectoryPath & "\config.ini"
    Public bdempresa As String
    Public rutempresa As String
    Public hosts As String
    Public server_version As String
    Public FechaSrv As Date

    Public modoexit As Integer = 0

    Public myProxy As WebProxy
    Public msjballoon1 As String 'mensaje que se muestra en el baloon del tray al cerrar el formulario
    Public msjballoon2 As String 'mensaje que se muestra en el baloon del tray sensor conexiones

    Public m_AlertOnLoad As Balloon 'ballon que se muestra al abrir el sistema
    Public IdContrato As Integer = 0
    Public IdEmpresa As Integer = 0
    Public version_Sistema As String = ""
    Public default_printer As String 'impresora por defecto

    Public proxy As Boolean = False
    Public imp_doc_elec As String 'impresora documento electronico
    Public imp_bol_elec As String 'impresora boletas electronicas
    Public uni_import As String
    Public uni_export As String
    Public mensaje_ex As String = ""
    Public informar_errores As Boolean = True
    Public nuevo_registro As Boolean = False
    Public abridoc As Boolean = False
    Public abrir_comprobante As Boolean

    Public Tipo_Analisis As Integer
    ''' <summary>
    ''' Its Id is stored as hostprocess in the Log rows and matched in ConexionOK, so it must be
    ''' assigned before either database log routine runs; otherwise Miproceso.Id throws.
    ''' </summary>
    Public Miproceso As Process
    Public form_close As Boolean = False


    Public formsocios As Boolean = False

    Public formInformeGestion As Boolean = False


    Public forminscripciones As Boolean = False

    Public rutformsocio As Integer = 0

    Public rutinscripcion As Integer = 0



    Public lanomina As Integer
    Public existecorrelativo As Boolean = False
    Public cartola As Long = 0
    Public rendicion As Long = 0

    Public pagoOk As Boolean = False
    ''' <summary>
    ''' Set only by ConexionOK when a Log row has estado 1; once True, later checks skip the Log
    ''' query entirely.
    ''' </summary>
    Public terminarapp As Boolean = False
    Public nuevo_registro_ok As Boolean
    ''' <summary>
    ''' Counts SqlExceptions in ConexionOK; it is reset as soon as it reaches 1, so every
    ''' SqlException is logged and the value never stays above 0 between calls.
    ''' </summary>
    Private count_errores As Integer
    Private msgusr As String
    ''' <summary>
    ''' Written as the sistema column of every Log row and used to match those rows, so rows from
    ''' other systems on the same host are left alone.
    ''' </summary>
    Private sistema As String = "Finanzas"
    ''' <summary>
    ''' Filled by ObtenerToken; it keeps its previous value when no token row is found.
    ''' </summary>
    Public token As String = ""

    Public codigo As Integer
    Public descripcion As String
    Public tipoInforme As Integer
    Public moduloReporte As String
#End Region

    ''' <summary>
    ''' With inicio True, deletes this login's earlier Log rows for the host and company, then
    ''' inserts a LogSistema row and a fresh Log row. With inicio False, only inserts the Log row if
    ''' none exists for this host and process. Every exception is swallowed, so a failure leaves no
    ''' trace.
    ''' </summary>
    Public Function Insertar_Log(ByVal inicio As Boolean)
        Try
            Dim hostname As String = System.Net.Dns.GetHostName
            Dim sSQL As String = ""
            If inicio = True Then
                ' The delete runs on its own connection before the insert batch is built, so a
                ' stale row from an earlier session cannot block the IF NOT EXISTS insert below.
                sSQL = "  DELETE peldarex.dbo.[Log]"
                sSQL += " WHERE login_id=@login_id"
                sSQL += " AND sistema = @sistema"
                sSQL += " AND hostname = @hostname"
                sSQL += " AND empresa = @empresa"
                Using sqlConn As New SqlConnection(StrCon)
                    Dim sqlcmd As New SqlCommand(sSQL, sqlConn)
                    sqlcmd.Parameters.AddWithValue("@login_id", If(login_id, ""))
                    sqlcmd.Parameters.AddWithValue("@sistema", sistema)
                    sqlcmd.Parameters.AddWithValue("@hostname", hostname)
                    sqlcmd.Parameters.AddWithValue("@empresa", If(rutempresa, ""))
                    sqlConn.Open()
                    sqlcmd.ExecuteScalar()
                End Using
            End If
            'id_log	  empresa  sistema  hostname	   hostprocess	 login_id
            'insert
            If inicio = True Then
                ' Plain assignment replaces the DELETE text that already ran, so it is not sent
                ' again; when inicio is False, sSQL is still empty here and the batch holds only
                ' the conditional insert.
                sSQL = "INSERT INTO [PELDAREX].[dbo].[LogSistema] "
                sSQL += "(empresa,sistema,hostname,hostprocess, login_id) "
                sSQL += "VALUES "
                sSQL += "(@empresa,@sistema,@hostname, @hostprocess, @login_id) "
                sSQL += "SELECT @@Identity"
            End If
            ' The existence check makes repeated calls, such as each ConexionOK(True), add at most
            ' one Log row per host, process, login, system and company.
            sSQL += " IF NOT EXISTS (SELECT TOP(1)id_log FROM [PELDAREX].[dbo].[Log]"
            sSQL += " WHERE empresa=@empresa AND sistema=@sistema AND hostname=@hostname"
            sSQL += " AND hostprocess=@hostprocess AND login_id = @login_id)"
            sSQL += " BEGIN INSERT INTO [PELDAREX].[dbo].[Log] "
            sSQL += " (empresa,sistema,hostname,hostprocess, login_id) VALUES (@empresa,@sistema,@hostname, @hostprocess, @login_id)"
            sSQL += " END"
            Using sqlConn As New SqlConnection(StrCon)
                Dim sqlcmd As New SqlCommand(sSQL, sqlConn)
                sqlcmd.Parameters.AddWithValue("@empresa", rutempresa)
                sqlcmd.Parameters.AddWithValue("@sistema", sistema)
                sqlcmd.Parameters.AddWithValue("@hostname", hostname)
                sqlcmd.Parameters.AddWithValue("@hostprocess", Miproceso.Id)
                sqlcmd.Parameters.AddWithValue("@login_id", login_id)
                sqlConn.Open()
                sqlcmd.ExecuteScalar()
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns True when Master on mi_Servidor accepts a connection, False on any exception. While
    ''' connected, it also reads any pending request for this process from Log and records
    ''' server_version. Log_ins first makes sure this process has a Log row.
    ''' </summary>
    Public Function ConexionOK(ByVal Log_ins As Boolean) As Boolean
        Dim tbl As New DataTable
        If Log_ins = True Then
            Insertar_Log(False)
        End If
        Dim strcn As String
        strcn = "Data Source=" & mi_Servidor & ";Initial Catalog=Master;Persist Security Info=False;User ID=" & usuario & ";Password=" & pass & ";Connect Timeout=5"
        Try
            Dim sqlConn As New SqlConnection(strcn)

            Using sqlConn
                sqlConn.Open()
                server_version = sqlConn.ServerVersion
                ' The adapter's SelectCommand is reused for both the SELECT and the UPDATE, so the
                ' parameters added below also serve the UPDATE.
                Dim gensql As New SqlDataAdapter(Nothing, sqlConn)
                If Not terminarapp Then
                    Dim hostname As String = System.Net.Dns.GetHostName
                    Dim ssql As String = "  SELECT estado,msg"
                    ssql += " FROM         sys.sysprocesses AS a INNER JOIN"
                    ssql += " sys.sysdatabases AS b ON a.dbid = b.dbid INNER JOIN"
                    ssql += " peldarex.dbo.[Log] ON a.hostname = peldarex.dbo.[Log].hostname "
                    ssql += " AND a.hostprocess = peldarex.dbo.[Log].hostprocess"
                    ' The join with sys.sysprocesses means a request is seen only while this host
                    ' and process hold a connection to a database whose name contains PELDAREX_.
                    ssql += " WHERE NAME LIKE '%PELDAREX_%'"
                    ssql += " AND login_id=@login_id"
                    ssql += " AND sistema =@sistema"
                    ssql += " AND estado >= 1 "
                    ssql += " AND a.hostname = @hostname"
                    ssql += " AND a.hostprocess = " & Miproceso.Id
                    gensql.SelectCommand.CommandText = ssql
                    gensql.SelectCommand.Parameters.AddWithValue("@login_id", If(login_id, ""))
                    gensql.SelectCommand.Parameters.AddWithValue("@sistema", sistema)
                    gensql.SelectCommand.Parameters.AddWithValue("@hostname", hostname)
                    gensql.Fill(tbl)
                    If tbl.Rows.Count > 0 Then
                        ' Only the first matching row is acted on, but the UPDATE clears all
                        ' matching rows, so other pending requests for this process are dropped.
                        If tbl.Rows(0).Item("estado") = 1 Then
                            terminarapp = True
                        End If
                        If tbl.Rows(0).Item("estado") = 2 Then
                            msgusr = tbl.Rows(0).Item("msg")
                        End If
                        'actualizar
                        ssql = "  UPDATE peldarex.dbo.[Log]"
                        ssql += " SET estado = 0"
                        ssql += " FROM         sys.sysprocesses AS a INNER JOIN"
                        ssql += " sys.sysdatabases AS b ON a.dbid = b.dbid INNER JOIN"
                        ssql += " peldarex.dbo.[Log] ON a.hostname = peldarex.dbo.[Log].hostname "
                        ssql += " AND a.hostprocess = peldarex.dbo.[Log].hostprocess"
                        ssql += " WHERE NAME LIKE '%PELDAREX_%'"
                        ssql += " AND login_id=@login_id"
                        ssql += " AND sistema =@sistema"
                        ssql += " AND estado >= 1 "
                        ssql += " AND a.hostname = @hostname"
                        ssql += " AND a.hostprocess = " & Miproceso.Id
                        gensql.SelectCommand.CommandText = ssql
                        ' ExecuteScalar runs the UPDATE text through the select command; the
                        ' SELECT filters are repeated so that only the rows just read are reset.
                        gensql.SelectCommand.ExecuteScalar()
                    End If

                End If

                sqlConn.Close()
            End Using
            ConexionOK = True
        Catch sqlEx As SqlException

            count_errores += 1
            If count_errores = 1 Then
                count_errores = 0
                ' info_error is False here, so a failed connection is only written to the log file
                ' and does not trigger Enviar_inf_error.
                Log(dirdellog, String.Format("ERROR – ‘{0}’", "SENSOR: Sin Conexión "), sqlEx.Message, False, MessageBoxIcon.Information, "Cuadro de Mensaje", False)
            End If

            ConexionOK = False
        Catch ex As Exception
            Log(dirdellog, String.Format("ERROR – ‘{0}’", "SENSOR: Sin Conexión "), ex.Message, False, MessageBoxIcon.Information, "Cuadro de Mensaje", False)
            ConexionOK = False
        End Try
    End Function
    ''' <summary>
    '''    Devuelve El Digito Verificador
    ''' </summary>
    ''' <param name="Rut">Rut a verificar</param>
    Public Function dv(ByVal Rut As String) As String
        Try
            Dim LargoRut As Integer
            Dim Suma As Integer
            Dim Multiplicador As String
            Dim Digito As String
            Dim Resto As Integer
            Dim Calculo As String
            Dim LargoMultiplicador As Integer
            Dim Factor As String
            Rut = Rut.Trim
            ' Dots are removed, so "12.345.678" and "12345678" give the same result.
            Rut = Rut.Replace(".", "")
            If Rut = "0" Or Rut = "" Then
                Exit Function
            End If
            If IsNumeric(Rut) Then
                If Rut = 0 Then
                    Exit Function
                End If
            Else
                Exit Function
            End If
            ' Digits are weighted from the right using the rightmost factors first, giving
            ' 2,3,4,5,6,7 repeating. A Rut longer than 12 digits makes Substring throw, and the
            ' Catch returns "0".
            Multiplicador = "765432765432"
            LargoRut = Rut.Length
            LargoMultiplicador = Multiplicador.Length
            Suma = 0
            For i As Integer = 1 To LargoRut
                Digito = Rut.Substring(LargoRut - i, 1)
                Factor = Multiplicador.Substring(LargoMultiplicador - i, 1)
                Suma += CInt(Digito) * CInt(Factor)
            Next
            ' Mod binds tighter than minus, so Resto is 11 minus the remainder and lies between 1
            ' and 11. Example: "12345678" weighs to 16+21+24+25+24+21+4+3 = 138, and 138 Mod 11 =
            ' 6, so Resto = 5 and the result is "5".
            Resto = 11 - Suma Mod 11
            Select Case Resto
                Case 11
                    Calculo = "0"
                Case 10
                    Calculo = "K"
                Case Else
                    Calculo = Resto
            End Select
            Return Calculo
        Catch exc As Exception
            Return "0"
        End Try
    End Function

    ''' <summary>
    ''' Writes the message to the daily file, shows it only when MostrarMsgBox is True, and calls
    ''' Enviar_inf_error only when both informar_errores and info_error are True.
    ''' </summary>
    Public Sub Log(ByVal sPathName As String, ByVal sMsg As String, Optional ByVal sMsg2 As String = Nothing, Optional ByVal MostrarMsgBox As Boolean = False, Optional ByVal TipoDeMsgBox As MessageBoxIcon = MessageBoxIcon.Asterisk, Optional ByVal titulo As String = "Cuadro de Mensaje", Optional info_error As Boolean = True)
        ErrorLog(sPathName, sMsg, sMsg2)
        If MostrarMsgBox = True Then
            MessageBoxEx.Show(sMsg, titulo, MessageBoxButtons.OK, TipoDeMsgBox)
        End If
        If informar_errores = True And info_error = True Then
            ' DoEvents lets pending window messages run, such as repainting after a message box
            ' closes, before the error report call.
            System.Windows.Forms.Application.DoEvents()
            Enviar_inf_error()
        End If
    End Sub
    Public Sub ErrorLog(ByVal sPathName As String, ByVal sErrMsg1 As String, Optional ByVal sErrMsg2 As String = Nothing)

        Try

            If Not System.IO.Directory.Exists(sPathName) Then
                System.IO.Directory.CreateDirectory(sPathName)
            End If
            ' sErrorTime and sLogFormat are kept in module fields; sLogFormat is the timestamp
            ' prefix written before sErrMsg1.
            sErrorTime = Date.Now.ToShortDateString.Replace("/", "")
            sLogFormat = Date.Now.ToShortDateString.Replace("-", "/") & " " & Date.Now.ToLongTimeString & " ==> "
            Dim sLogName As String
            Dim sPrefijo As String = "Finanzas_Log_"
            'CREAR ARCHIVO DIARIO 
            sLogName = sPrefijo & Date.Now.ToShortDateString.Replace("/", "-") & ".log"
            Dim sErrorFileCompletePath As String = System.IO.Path.Combine(sPathName, sLogName)
            'SI NO EXISTE EL ARCHIVO CREAS CON LOS DATOS DEL SISTEMA ,Y EQUIPO 
            If Not File.Exists(sErrorFileCompletePath) Then
                'datos del equipo
                sErrMsg2 = sErrMsg2 & vbCrLf & _
                        Space(24) & "SISTEMA: " & Application.ProductName & " Version: " & Application.ProductVersion
                sErrMsg2 += vbCrLf & _
                    Space(24) & "SERVIDOR :" & mi_Servidor
                sErrMsg2 += vbCrLf & _
                   Space(24) & "SISTEMA OPERATIVO:" & My.Computer.Info.OSFullName & IIf(IntPtr.Size = 8, " 64 Bits", " 32 Bits").ToString
                sErrMsg2 += vbCrLf & _
                   Space(24) & "RAM: " & GetMemoriaRam()
                sErrMsg2 += vbCrLf & _
                    Space(24) & "PC Name: " & My.Computer.Name

                sErrMsg2 += vbCrLf & _
                    Space(24) & "USUARIO WINDOWS: " & My.User.Name

                sErrMsg2 += vbCrLf & _
                    Space(24) & "FRAMEWORK VERSION: " & System.Runtime.InteropServices.RuntimeEnvironment.GetSystemVersion()
                sErrMsg2 += vbCrLf & _
               Space(24) & "DIRECTORIO INSTALACIÓN: " & My.Application.Info.DirectoryPath
                sErrMsg2 += vbCrLf & _
              Space(24) & "CARGA INICIAL: " & IIf(carga_inicial = 1, "Activada", "Desactivada").ToString
                sErrMsg2 += vbCrLf & _
             Space(24) & "SENSOR BD : " & IIf(carga_sensor = 1, "Activado", "Desactivado").ToString

            End If

            ' Crear Si no esta
            'ABRIR PARA ESCRIBIR
            Dim objWritter As New StreamWriter(sErrorFileCompletePath, True)

            objWritter.WriteLine(sLogFormat & sErrMsg1)
            ' In VB an empty string equals Nothing, so an empty second message writes no extra
            ' line.
            If sErrMsg2 <> Nothing Then
                objWritter.WriteLine(Space(24) & sErrMsg2)
            End If

            'cerrar el objeto escritor
            objWritter.Flush()
            objWritter.Close()
            objWritter.Dispose()
            logfile = sErrorFileCompletePath

        Catch ex As Exception
            ' Any failure to write the file is silenced; only log_activo records it.
            log_activo = False
        End Try

    End Sub
    Private Sub Enviar_inf_error()

    End Sub

    ''' <summary>
    ''' Size thresholds are powers of 1000 while the divisions use 1024, and Convert.ToInt32 rounds.
    ''' Example: 1500000 bytes takes the MB branch, 1.43 rounds to 1, shown as "1 MB".
    ''' </summary>
    Public Function GetMemoriaRam() As String
        Dim memoria As String = My.Computer.Info.TotalPhysicalMemory
        ' memoria is a String, so each comparison converts it to a number. Example: 8589934592 bytes
        ' is at least 1000000000 and divides to 8, shown as "8.00 GB".
        If memoria >= 0 And memoria <= 999.999D Then
            memoria = Format(Convert.ToInt32(memoria), "###,###,###,###,##0 bytes")
        ElseIf memoria >= 1000 And memoria <= 999999.999D Then
            memoria = Format(Convert.ToInt32(memoria / 1024), "###,###,###,##0 KB")
        ElseIf memoria >= 1000000 And memoria <= 999999999.999D Then
            memoria = Format(Convert.ToInt32((memoria / 1024) / 1024), "###,###,##0 MB")
        ElseIf memoria >= 1000000000 Then
            memoria = Format(Convert.ToInt32(((memoria / 1024) / 1024) / 1024), "#,###.00 GB")
        End If
        Return memoria
    End Function
    Public Sub Error_Msgbox(ByVal mensaje As String, Optional titulo As String = "Error")
        MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
        ' DoEvents after each box lets the form underneath repaint before the caller continues.
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub Info_Msgbox(ByVal mensaje As String, Optional titulo As String = "Información")
        If IsNothing(mensaje) Then mensaje = ""
        MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.OK, MessageBoxIcon.Information)
        System.Windows.Forms.Application.DoEvents()
    End Sub
    Public Sub Alerta_Msgbox(ByVal mensaje As String, Optional titulo As String = "Alerta")
        MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        System.Windows.Forms.Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Returns the DialogResult as an Integer: Yes is 6, No is 7 and Cancel is 2.
    ''' </summary>
    Public Function Pregunta_Msgbox(ByVal mensaje As String, Optional titulo As String = "Confirmación") As Integer
        Dim ans As DialogResult = MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
        Return ans
    End Function
    Public Function PreguntaSimple_Msgbox(Optional mensaje As String = " ¿ Está Seguro ? ", Optional titulo As String = "Confirmación") As Integer
        Dim ans As DialogResult = MessageBoxEx.Show(mensaje, titulo, MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
        Return ans
    End Function
    ''' <summary>
    ''' Runs the text through cmd /c with no window and echoes its standard output to the console.
    ''' ReadToEnd blocks until the command closes its output, so the caller waits for the command to
    ''' finish.
    ''' </summary>
    Public Sub ExecuteCommand(ByVal comando As String)
        Dim startInfo As System.Diagnostics.ProcessStartInfo
        startInfo = New System.Diagnostics.ProcessStartInfo("cmd", "/c " & comando)
        startInfo.RedirectStandardOutput = True
        startInfo.UseShellExecute = False
        startInfo.CreateNoWindow = True
        startInfo.WindowStyle = ProcessWindowStyle.Hidden
        Dim DOSProgram As System.Diagnostics.Process
        DOSProgram = New System.Diagnostics.Process()
        DOSProgram.StartInfo = startInfo
        DOSProgram.Start()
        Dim opStatus As String
        opStatus = DOSProgram.StandardOutput.ReadToEnd
        Console.WriteLine(opStatus)
        DOSProgram.Dispose()
    End Sub
    ''' <summary>
    ''' Returns True whenever the query runs, even if no row matches and token is left unchanged; it
    ''' returns False only on an exception, such as a failed connection.
    ''' </summary>
    Public Function ObtenerToken() As Boolean
        Dim ssql As String = ""
        Try


            Dim strcn As String
            strcn = "Data Source=" & mi_Servidor & ";Initial Catalog=Master;Persist Security Info=False;User ID=" & usuario & ";Password=" & pass & ";Connect Timeout=5"


            ' IdContrato is joined into the text as an integer, while the user goes in as a
            ' parameter, with an empty string when login_id is Nothing.
            ssql = "SELECT token FROM PELDAREX.DBO.ObusToken WHERE usuario = @usuario AND contrato = " & IdContrato
            Using Sqlconn As SqlConnection = New SqlConnection(strcn)
                Sqlconn.Open()

                Dim reader As SqlDataReader
                Dim cmd As New SqlCommand(ssql, Sqlconn)
                cmd.Parameters.AddWithValue("@usuario", If(login_id, ""))
                reader = cmd.ExecuteReader
                cmd.Dispose()

                If reader.Read = True Then
                    token = reader("token")
                End If

                Sqlconn.Close()
            End Using

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True for a character to reject, meaning anything other than a digit, Backspace or
    ''' Enter. Example: "5" gives False and "a" gives True.
    ''' </summary>
    Public Function SoloNumeros(ByVal valor As Char) As Boolean
        If InStr("0123456789", valor) = 0 And valor <> ControlChars.Back And valor <> ControlChars.Cr Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function formatRutConPuntos(ByVal rut As String, ByVal dv As String) As String
        Dim rutSinDv As String = rut.Replace(".", "")
        ' The "0,0" format inserts the current culture's group separator and shows at least two
        ' digits. Example: "12.345.678" with dv "5" gives "12.345.678-5" where the separator is a
        ' dot, or "12,345,678-5" where it is a comma. A non-numeric rut makes Integer.Parse throw.
        Dim siPuntos As String = String.Format("{0:0,0}", Integer.Parse(rutSinDv))
        Return siPuntos + "-" + dv
    End Function
    ''' <summary>
    ''' Expects "body-dv"; without a "-", _rutSplit(1) does not exist and the call throws. Bodies
    ''' shorter than 8 characters are left-padded with zeros, for example "1234567-4" becomes
    ''' "01234567-4", and longer bodies pass through unchanged.
    ''' </summary>
    Public Function AgregarCerosRut(ByVal rut As String) As String
        Dim _rutSplit = rut.Split("-")
        Dim _rutOnly As String = _rutSplit(0)

        Dim longitud = 8 - _rutOnly.Length
        If longitud > 0 Then
            _rutOnly = _rutOnly.PadLeft(8, "0")
        End If

        Return _rutOnly & "-" & _rutSplit(1)
    End Function
End Module
