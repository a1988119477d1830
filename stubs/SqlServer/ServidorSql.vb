' Sustituto (stand-in) de Microsoft SQL Server: escucha sólo en 127.0.0.1 y habla lo justo de TDS 7.x
' para el SqlClient de Mono: PRELOGIN (sin cifrado), LOGIN7 con usuario SQL, lotes SQL y llamadas RPC
' a sp_executesql (cada @nombre se reemplaza por su valor).
' Su base de datos es la carpeta de datos: un archivo separado por tabulaciones por tabla o por
' resultado de procedimiento, con los nombres de columna en la primera línea; los valores van como
' nvarchar. Un lote que empieza con el nombre de un procedimiento responde nombre.tsv, nombre.2.tsv…;
' un SELECT responde las filas de la primera tabla después de su FROM; cualquier otro lote no trae filas.
' Cada lote, con sus valores y sus espacios reducidos a uno, se agrega como una línea a journal.log.

''' <summary>
''' Servidor TDS de prueba sobre una carpeta de archivos .tsv.
''' </summary>
Public Class ServidorSql
    Private Const DONE_MORE As Integer = &H1
    Private Const DONE_ERROR As Integer = &H2
    Private Const DONE_COUNT As Integer = &H10
    ' SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly PalabrasSinFilas As String() = {"INSERT", "UPDATE", "DELETE", "IF", "BEGIN", "SET", "DECLARE", "USE", "WHILE", "PRINT", "TRUNCATE", "MERGE", "COMMIT", "ROLLBACK", "CREATE", "ALTER", "DROP"}

    Private ReadOnly _carpeta As String
    Private _escucha As TcpListener

    Public Sub New(ByVal carpeta As String)
        _carpeta = Path.GetFullPath(carpeta)
    End Sub

    Public ReadOnly Property Puerto As Integer
        Get
            Return CType(_escucha.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Empieza a escuchar en 127.0.0.1; con el puerto 0 el sistema elige uno libre.
    ''' </summary>
    Public Sub Iniciar(ByVal puerto As Integer)
        _escucha = New TcpListener(IPAddress.Loopback, puerto)
        _escucha.Start()
        Dim hilo As New Thread(AddressOf Aceptar) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Public Sub Detener()
        _escucha.Stop()
    End Sub

    Private Sub Aceptar()
        Try
            Do
                Dim cliente As TcpClient = _escucha.AcceptTcpClient()
                Dim hilo As New Thread(Sub() Atender(cliente)) With {.IsBackground = True}
                hilo.Start()
            Loop
        Catch ex As Exception
            ' Detener cierra la escucha y termina este ciclo.
        End Try
    End Sub

    Private Sub Atender(ByVal cliente As TcpClient)
        Using cliente
            Dim flujo As NetworkStream = cliente.GetStream()
            Try
                Dim tipo As Byte
                Dim datos As Byte() = LeerMensaje(flujo, tipo)
                While datos IsNot Nothing
                    Dim respuesta As New MemoryStream
                    Select Case tipo
                        Case &H12
                            EscribirPrelogin(respuesta)
                        Case &H10
                            EscribirLogin(respuesta, datos)
                        Case &H1
                            Ejecutar(Encoding.Unicode.GetString(datos, BitConverter.ToInt32(datos, 0), datos.Length - BitConverter.ToInt32(datos, 0)), respuesta)
                        Case &H3
                            Ejecutar(LeerRpc(datos), respuesta)
                        Case Else
                            EscribirDone(respuesta, 0, 0, 0)
                    End Select
                    Enviar(flujo, respuesta.ToArray())
                    datos = LeerMensaje(flujo, tipo)
                End While
            Catch ex As Exception
                ' El cliente cerró la conexión o mandó algo que este sustituto no entiende.
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Lee un mensaje completo (hasta el paquete con fin de mensaje); Nothing si se cerró la conexión.
    ''' </summary>
    Private Function LeerMensaje(ByVal flujo As Stream, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim encabezado(7) As Byte
        Do
            If Not LeerExacto(flujo, encabezado, 8) Then Return Nothing
            tipo = encabezado(0)
            Dim largo As Integer = (CInt(encabezado(2)) << 8 Or encabezado(3)) - 8
            Dim cuerpo(largo - 1) As Byte
            If Not LeerExacto(flujo, cuerpo, largo) Then Return Nothing
            mensaje.Write(cuerpo, 0, largo)
        Loop Until (encabezado(1) And &H1) = &H1
        Return mensaje.ToArray()
    End Function

    Private Function LeerExacto(ByVal flujo As Stream, ByVal buffer As Byte(), ByVal largo As Integer) As Boolean
        Dim leidos As Integer = 0
        While leidos < largo
            Dim n As Integer = flujo.Read(buffer, leidos, largo - leidos)
            If n = 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Envía la respuesta en paquetes de tipo 4 de hasta 4096 bytes.
    ''' </summary>
    Private Sub Enviar(ByVal flujo As Stream, ByVal datos As Byte())
        Dim posicion As Integer = 0
        Dim numero As Byte = 1
        Do
            Dim trozo As Integer = Math.Min(4088, datos.Length - posicion)
            Dim ultimo As Boolean = posicion + trozo = datos.Length
            Dim largo As Integer = trozo + 8
            Dim encabezado As Byte() = {&H4, CByte(If(ultimo, 1, 0)), CByte(largo >> 8), CByte(largo And &HFF), 0, &H33, numero, 0}
            flujo.Write(encabezado, 0, 8)
            flujo.Write(datos, posicion, trozo)
            posicion += trozo
            numero = CByte((numero + 1) And &HFF)
            If ultimo Then Exit Do
        Loop
        flujo.Flush()
    End Sub

    Private Sub EscribirPrelogin(ByVal m As Stream)
        ' VERSION, ENCRYPTION (2: no soportado), INSTOPT y MARS, con sus datos después del 0xFF.
        Dim opciones As Byte() = {
            0, 0, 21, 0, 6,
            1, 0, 27, 0, 1,
            2, 0, 28, 0, 1,
            4, 0, 29, 0, 1,
            &HFF,
            15, 0, &H7, &HD0, 0, 0,
            2,
            0,
            0}
        m.Write(opciones, 0, opciones.Length)
    End Sub

    Private Sub EscribirLogin(ByVal m As Stream, ByVal login As Byte())
        ' ibDatabase y cchDatabase están en los bytes 68 y 70 del LOGIN7.
        Dim baseDatos As String = Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, 68), BitConverter.ToUInt16(login, 70) * 2)
        Dim cambio As New MemoryStream
        cambio.WriteByte(1)
        BVarchar(cambio, baseDatos)
        BVarchar(cambio, "master")
        Token(m, &HE3, cambio.ToArray())
        Token(m, &HE3, New Byte() {7, 5}.Concat(Collation).Concat({CByte(0)}).ToArray())

        Dim ack As New MemoryStream
        ack.WriteByte(1)
        ack.Write(New Byte() {&H74, 0, 0, &H4}, 0, 4)
        BVarchar(ack, "SqlServer")
        ack.Write(New Byte() {15, 0, &H7, &HD0}, 0, 4)
        Token(m, &HAD, ack.ToArray())

        Dim paquete As New MemoryStream
        paquete.WriteByte(4)
        BVarchar(paquete, "4096")
        BVarchar(paquete, "4096")
        Token(m, &HE3, paquete.ToArray())
        EscribirDone(m, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Texto de una llamada RPC a sp_executesql (lo que manda SqlClient por un texto con parámetros):
    ''' la sentencia con cada @nombre reemplazado por su valor.
    ''' </summary>
    Private Function LeerRpc(ByVal datos As Byte()) As String
        ' Se saltan los encabezados, el nombre o número del procedimiento y sus opciones.
        Dim pos As Integer = BitConverter.ToInt32(datos, 0)
        pos += If(BitConverter.ToUInt16(datos, pos) = &HFFFF, 4, 2 + BitConverter.ToUInt16(datos, pos) * 2) + 2

        Dim nombres As New List(Of String)
        Dim valores As New List(Of Object)
        While pos < datos.Length
            Dim caracteres As Integer = datos(pos)
            nombres.Add(Encoding.Unicode.GetString(datos, pos + 1, caracteres * 2))
            pos += 1 + caracteres * 2 + 1
            valores.Add(LeerValor(datos, pos))
        End While

        ' El primero es la sentencia y el segundo la declaración de los parámetros.
        Dim texto As String = CStr(valores(0))
        For i As Integer = 2 To nombres.Count - 1
            Dim valor As String = Literal(valores(i))
            texto = Regex.Replace(texto, "(?<![@\w])" & Regex.Escape(nombres(i)) & "(?!\w)", Function(x) valor, RegexOptions.IgnoreCase)
        Next
        Return texto
    End Function

    Private Function LeerValor(ByVal datos As Byte(), ByRef pos As Integer) As Object
        Dim tipo As Byte = datos(pos)
        pos += 1
        Select Case tipo
            Case &H26 ' INTN
                Dim largo As Integer = datos(pos + 1)
                pos += 2 + largo
                Select Case largo
                    Case 4
                        Return BitConverter.ToInt32(datos, pos - 4)
                    Case 8
                        Return BitConverter.ToInt64(datos, pos - 8)
                End Select
                Return Nothing
            Case &HE7 ' NVARCHAR
                pos += 2 + 5
                Dim largo As Integer = BitConverter.ToUInt16(datos, pos)
                pos += 2
                If largo = &HFFFF Then Return Nothing
                pos += largo
                Return Encoding.Unicode.GetString(datos, pos - largo, largo)
            Case Else
                Throw New NotSupportedException("Tipo de parámetro TDS no soportado: 0x" & tipo.ToString("X2"))
        End Select
    End Function

    Private Shared Function Literal(ByVal valor As Object) As String
        If valor Is Nothing Then Return "NULL"
        If TypeOf valor Is String Then Return "'" & CStr(valor).Replace("'", "''") & "'"
        Return Convert.ToString(valor, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Anota el lote en el diario y responde sus resultados, o un error si el objeto no existe.
    ''' </summary>
    Private Sub Ejecutar(ByVal texto As String, ByVal m As Stream)
        Dim lote As String = Regex.Replace(texto, "\s+", " ").Trim()
        SyncLock Me
            File.AppendAllText(Path.Combine(_carpeta, "journal.log"), lote & Environment.NewLine)
        End SyncLock

        Dim palabras As String() = lote.Split(" "c)
        Dim primera As String = palabras(0).ToUpperInvariant()
        If primera = "EXEC" OrElse primera = "EXECUTE" Then
            palabras = palabras.Skip(1).ToArray()
            primera = palabras(0).ToUpperInvariant()
        End If

        If primera = "SELECT" Then
            Dim desde As Match = Regex.Match(lote, "\bFROM\s+([^\s,;()]+)", RegexOptions.IgnoreCase)
            If Not desde.Success Then
                EscribirDone(m, 0, 0, 0)
                Return
            End If
            Dim tabla As String = Objeto(desde.Groups(1).Value)
            Dim archivo As String = Buscar(tabla & ".tsv")
            If archivo Is Nothing Then
                EscribirError(m, 208, "Invalid object name '" & tabla & "'.")
            Else
                EscribirTabla(m, archivo, False)
            End If
        ElseIf PalabrasSinFilas.Contains(primera) Then
            EscribirDone(m, 0, 0, 0)
        Else
            Dim procedimiento As String = Objeto(palabras(0))
            Dim archivos As New List(Of String)
            Dim archivo As String = Buscar(procedimiento & ".tsv")
            While archivo IsNot Nothing
                archivos.Add(archivo)
                archivo = Buscar(procedimiento & "." & (archivos.Count + 1) & ".tsv")
            End While
            If archivos.Count = 0 Then
                EscribirError(m, 2812, "Could not find stored procedure '" & procedimiento & "'.")
            End If
            For i As Integer = 0 To archivos.Count - 1
                EscribirTabla(m, archivos(i), i < archivos.Count - 1)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Nombre de un objeto sin corchetes ni prefijos de base de datos y esquema.
    ''' </summary>
    Private Shared Function Objeto(ByVal nombre As String) As String
        Return nombre.Split("."c).Last().Trim("["c, "]"c)
    End Function

    Private Function Buscar(ByVal nombre As String) As String
        Return Directory.GetFiles(_carpeta).FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), nombre, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Sub EscribirTabla(ByVal m As Stream, ByVal archivo As String, ByVal hayMas As Boolean)
        Dim lineas As String() = File.ReadAllLines(archivo).Where(Function(l) l.Trim() <> "").ToArray()
        Dim columnas As String() = lineas(0).Split(ControlChars.Tab)
        m.WriteByte(&H81)
        Corto(m, columnas.Length)
        For Each columna As String In columnas
            m.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F}, 0, 9)
            m.Write(Collation, 0, 5)
            BVarchar(m, columna)
        Next
        For Each linea As String In lineas.Skip(1)
            Dim valores As String() = linea.Split(ControlChars.Tab)
            m.WriteByte(&HD1)
            For i As Integer = 0 To columnas.Length - 1
                Dim bytes As Byte() = Encoding.Unicode.GetBytes(If(i < valores.Length, valores(i), ""))
                Corto(m, bytes.Length)
                m.Write(bytes, 0, bytes.Length)
            Next
        Next
        EscribirDone(m, If(hayMas, DONE_MORE, 0) Or DONE_COUNT, &HC1, lineas.Length - 1)
    End Sub

    Private Sub EscribirError(ByVal m As Stream, ByVal numero As Integer, ByVal texto As String)
        Dim cuerpo As New MemoryStream
        cuerpo.Write(BitConverter.GetBytes(numero), 0, 4)
        cuerpo.WriteByte(1)
        cuerpo.WriteByte(16)
        Corto(cuerpo, texto.Length)
        cuerpo.Write(Encoding.Unicode.GetBytes(texto), 0, texto.Length * 2)
        BVarchar(cuerpo, "SqlServer")
        BVarchar(cuerpo, "")
        cuerpo.Write(BitConverter.GetBytes(1), 0, 4)
        Token(m, &HAA, cuerpo.ToArray())
        EscribirDone(m, DONE_ERROR, 0, 0)
    End Sub

    Private Sub EscribirDone(ByVal m As Stream, ByVal estado As Integer, ByVal comando As Integer, ByVal filas As Long)
        m.WriteByte(&HFD)
        Corto(m, estado)
        Corto(m, comando)
        m.Write(BitConverter.GetBytes(filas), 0, 8)
    End Sub

    Private Shared Sub Token(ByVal m As Stream, ByVal tipo As Byte, ByVal cuerpo As Byte())
        m.WriteByte(tipo)
        Corto(m, cuerpo.Length)
        m.Write(cuerpo, 0, cuerpo.Length)
    End Sub

    Private Shared Sub Corto(ByVal m As Stream, ByVal valor As Integer)
        m.WriteByte(CByte(valor And &HFF))
        m.WriteByte(CByte((valor >> 8) And &HFF))
    End Sub

    Private Shared Sub BVarchar(ByVal m As Stream, ByVal texto As String)
        m.WriteByte(CByte(texto.Length))
        m.Write(Encoding.Unicode.GetBytes(texto), 0, texto.Length * 2)
    End Sub
End Class
