''' <summary>
''' Pruebas de las ayudas de MdlVariables que no necesitan servidor: dígito verificador, formato
''' del RUT, teclas numéricas y el log diario.
''' </summary>
Public Class MdlVariablesPruebas

    <Theory>
    <InlineData("12345678", "5")>
    <InlineData("1000005", "K")>
    <InlineData("1.000.013", "0")>
    Public Sub Dv_CalculaElDigitoVerificador(rut As String, esperado As String)
        ' The third case shows that dotted input is accepted.
        Assert.Equal(esperado, dv(rut))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("0")>
    <InlineData("12A45")>
    Public Sub Dv_SinRutValidoDevuelveNothing(rut As String)
        ' Empty input, zero and input containing a letter all yield Nothing instead of a digit.
        Assert.Null(dv(rut))
    End Sub

    <Fact>
    Public Sub Rut_SeFormateaConPuntosYCeros()
        Dim cultura = Thread.CurrentThread.CurrentCulture
        ' formatRutConPuntos depends on the thread culture. The Finally block restores the
        ' previous culture so other tests on this thread see no change.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-CL")
        Try
            Assert.Equal("12.345.678-5", formatRutConPuntos("12.345.678", "5"))
            ' A single-digit body gets a leading zero.
            Assert.Equal("05-K", formatRutConPuntos("5", "K"))
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try
        ' The body before the dash is padded to eight digits. Input without a dash throws.
        Assert.Equal("01234567-8", AgregarCerosRut("1234567-8"))
        Assert.Equal("12345678-5", AgregarCerosRut("12345678-5"))
        Assert.Throws(Of IndexOutOfRangeException)(Function() AgregarCerosRut("12345678"))
    End Sub

    <Fact>
    Public Sub SoloNumeros_RechazaLoQueNoEsDigito()
        ' True means the key is rejected. Digits, backspace (8) and Enter (13) all return False.
        Assert.False(SoloNumeros("7"c))
        Assert.False(SoloNumeros(ChrW(8)))
        Assert.False(SoloNumeros(ChrW(13)))
        Assert.True(SoloNumeros("a"c))
        Assert.True(SoloNumeros("-"c))
    End Sub

    <Fact>
    Public Sub ErrorLog_CreaLaCarpetaYElArchivoDiarioConSuEncabezado()
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), "log_" & Guid.NewGuid().ToString("N"))
        ' The file name must be built the same way ErrorLog builds it: the current culture's short
        ' date, with "/" replaced by "-".
        Dim archivo As String = Path.Combine(carpeta, "Finanzas_Log_" & Date.Now.ToShortDateString.Replace("/", "-") & ".log")
        mi_Servidor = "servidor-prueba"

        ErrorLog(carpeta, "primer mensaje", "detalle")
        Dim primero As String = File.ReadAllText(archivo)
        ' ErrorLog also stores the path it wrote to in the shared logfile value.
        Assert.Equal(archivo, logfile)
        Assert.Contains("==> primer mensaje", primero)
        Assert.Contains("SERVIDOR :servidor-prueba", primero)
        Assert.Contains("PC Name: " & My.Computer.Name, primero)
        Assert.Contains("RAM: " & GetMemoriaRam(), primero)
        ' The detail is indented by 24 spaces and ends with CRLF.
        Assert.Contains(Space(24) & "detalle" & vbCrLf, primero)

        ErrorLog(carpeta, "segundo mensaje", "otro detalle")
        Dim nuevas As String = File.ReadAllText(archivo).Substring(primero.Length)
        Assert.Contains("==> segundo mensaje", nuevas)
        Assert.Contains("otro detalle", nuevas)
        ' The header with the server line is written only when the day's file is created. A second
        ' call appends only the message.
        Assert.DoesNotContain("SERVIDOR", nuevas)
        Directory.Delete(carpeta, True)
    End Sub
End Class
