''' <summary>
''' Sustituto de SQL Server sobre una carpeta temporal, con la cadena de conexión a él y su diario.
''' </summary>
Public Class ServidorPrueba
    Implements IDisposable

    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "sql_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _servidor As SqlServer.ServidorSql

    Public Sub New()
        Directory.CreateDirectory(Carpeta)
        _servidor = New SqlServer.ServidorSql(Carpeta)
        _servidor.Iniciar(0)
    End Sub

    Public ReadOnly Property Direccion As String
        Get
            Return "127.0.0.1," & _servidor.Puerto
        End Get
    End Property

    Public Function Cadena(ByVal baseDatos As String) As String
        Return "Data Source=" & Direccion & ";Initial Catalog=" & baseDatos & ";User ID=sa;Password=clave;Connect Timeout=5"
    End Function

    ''' <summary>
    ''' Escribe la tabla o el resultado de procedimiento nombre.tsv con sus columnas y filas.
    ''' </summary>
    Public Sub Tabla(ByVal nombre As String, ByVal ParamArray lineas As String())
        File.WriteAllLines(Path.Combine(Carpeta, nombre & ".tsv"), lineas.Select(Function(l) l.Replace("|", vbTab)))
    End Sub

    Public Function Diario() As String()
        Dim archivo As String = Path.Combine(Carpeta, "journal.log")
        Return If(File.Exists(archivo), File.ReadAllLines(archivo), New String() {})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _servidor.Detener()
    End Sub
End Class
