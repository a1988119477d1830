''' <summary>
''' Base de datos de la empresa: guarda la cadena de conexión con la que se crea.
''' </summary>
Public Class BD
    Private _strCon As String

    Public Sub New(ByVal strCon As String)
        _strCon = strCon
    End Sub
End Class
