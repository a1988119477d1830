''' <summary>
''' Los trabajos de MdlVariables que hablan con el servidor (log de sesión, revisión de conexión y
''' token) y el de los comandos.
''' </summary>
Public Class SesionPruebas
    Implements IDisposable

    Private ReadOnly _servidor As New ServidorPrueba()
    ''' <summary>
    ''' The host name and process id are how the session queries tell this process apart from other
    ''' sessions of the same user.
    ''' </summary>
    Private ReadOnly _equipo As String = Net.Dns.GetHostName()

    Public Sub New()
        ' The session routines read only these shared values, so each test sets all of them
        ' against its own server. The log folder sits under that server's folder.
        StrCon = _servidor.Cadena("PELDAREX")
        mi_Servidor = _servidor.Direccion
        usuario = "sa"
        pass = "clave"
        login_id = "usuario1"
        rutempresa = "76123456"
        Miproceso = Process.GetCurrentProcess()
        terminarapp = False
        dirdellog = Path.Combine(_servidor.Carpeta, "Log")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _servidor.Dispose()
    End Sub

    <Fact>
    Public Sub InsertarLog_AlInicioBorraEInserta_DespuesSoloSiFalta()
        ' The True call sends a DELETE, then an INSERT that carries an IF NOT EXISTS part. The
        ' False call sends only the guarded IF NOT EXISTS insert. That gives three journal lines.
        Insertar_Log(True)
        Insertar_Log(False)

        Dim diario As String() = _servidor.Diario()
        Dim valores As String = "('76123456','Finanzas','" & _equipo & "', " & Miproceso.Id & ", 'usuario1')"
        Assert.Equal(3, diario.Length)
        Assert.Equal("DELETE peldarex.dbo.[Log] WHERE login_id='usuario1' AND sistema = 'Finanzas' AND hostname = '" & _equipo & "' AND empresa = '76123456'", diario(0))
        Assert.StartsWith("INSERT INTO [PELDAREX].[dbo].[LogSistema] (empresa,sistema,hostname,hostprocess, login_id) VALUES " & valores & " SELECT @@Identity IF NOT EXISTS", diario(1))
        Assert.StartsWith("IF NOT EXISTS (SELECT TOP(1)id_log FROM [PELDAREX].[dbo].[Log] WHERE empresa='76123456' AND sistema='Finanzas' AND hostname='" & _equipo & "' AND hostprocess=" & Miproceso.Id & " AND login_id = 'usuario1')", diario(2))
        Assert.EndsWith("VALUES " & valores & " END", diario(2))
    End Sub

    <Fact>
    Public Sub ConexionOK_SinPeticionesSoloRevisa()
        ' A header-only file makes the status query return no rows.
        _servidor.Tabla("sysprocesses", "estado|msg")

        ' With no pending request, exactly one batch is sent and terminarapp stays False.
        Assert.True(ConexionOK(False))
        Assert.False(terminarapp)
        Dim diario As String() = _servidor.Diario()
        Assert.Single(diario)
        Assert.Contains("AND login_id='usuario1' AND sistema ='Finanzas' AND estado >= 1 AND a.hostname = '" & _equipo & "' AND a.hostprocess = " & Miproceso.Id, diario(0))
    End Sub

    <Fact>
    Public Sub ConexionOK_Estado1PideCerrarYSeReinicia()
        ' One row with estado 1 asks the session to close.
        _servidor.Tabla("sysprocesses", "estado|msg", "1|cierre remoto")

        ' The True argument first sends the guarded log insert. After reading the close request,
        ' the code clears estado with an UPDATE and sets terminarapp.
        Assert.True(ConexionOK(True))
        Assert.True(terminarapp)
        Dim diario As String() = _servidor.Diario()
        Assert.StartsWith("IF NOT EXISTS", diario(0))
        Assert.StartsWith("SELECT estado,msg FROM sys.sysprocesses", diario(1))
        Assert.StartsWith("UPDATE peldarex.dbo.[Log] SET estado = 0", diario(2))
    End Sub

    <Fact>
    Public Sub ConexionOK_SinServidorAnotaEnElLogDiario()
        ' Stopping the listener makes the connection fail. "Connect Timeout=5" bounds how long
        ' that takes.
        _servidor.Dispose()

        Assert.False(ConexionOK(False))
        ' Single asserts that exactly one daily log file was created.
        Dim archivo As String = Directory.GetFiles(dirdellog).Single()
        Assert.Contains("SENSOR: Sin Conexión", File.ReadAllText(archivo))
    End Sub

    <Fact>
    Public Sub ObtenerToken_LeeElDelUsuario()
        _servidor.Tabla("ObusToken", "token", "abc123")

        Assert.True(ObtenerToken())
        Assert.Equal("abc123", token)
        ' The token is looked up by the login_id value, with contrato fixed at 0.
        Assert.Equal("SELECT token FROM PELDAREX.DBO.ObusToken WHERE usuario = 'usuario1' AND contrato = 0", _servidor.Diario().Single())
    End Sub

    <Fact>
    Public Sub ExecuteCommand_MuestraLaSalidaDelComando()
        ' Climbs five folders from the test output folder to reach stubs/cmd. That folder is put
        ' first in PATH so a cmd program there is found before any other.
        Dim stubs As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "cmd"))
        Environment.SetEnvironmentVariable("PATH", stubs & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Dim salida As New StringWriter()
        Dim anterior As TextWriter = Console.Out
        ' Console output is captured, and the Finally block restores the previous writer.
        Console.SetOut(salida)
        Try
            ExecuteCommand("echo hola desde cmd")
        Finally
            Console.SetOut(anterior)
        End Try
        Assert.Equal("hola desde cmd", salida.ToString().Trim())
    End Sub
End Class
