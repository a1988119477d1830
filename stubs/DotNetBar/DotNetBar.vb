' Sustituto (stand-in) de la suite comercial DevComponents DotNetBar, que ningún registro sirve.
' Sólo lo que usa MdlVariables: MessageBoxEx.Show entrega al MessageBox de Windows Forms,
' Balloon y Rendering.eOffice2007ColorScheme son los tipos que declara.

''' <summary>
''' Cuadro de mensaje: muestra el MessageBox de Windows Forms y devuelve el botón pulsado.
''' </summary>
Public Class MessageBoxEx
    Public Shared Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon) As DialogResult
        Return MessageBox.Show(text, caption, buttons, icon)
    End Function
End Class

''' <summary>
''' Globo de aviso, una ventana.
''' </summary>
Public Class Balloon
    Inherits Form
End Class

Namespace Rendering
    ''' <summary>
    ''' Esquemas de color Office 2007.
    ''' </summary>
    Public Enum eOffice2007ColorScheme
        Blue
        Silver
        Black
    End Enum
End Namespace
