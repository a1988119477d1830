''' <summary>
''' Ejemplo de InformesWeb: la biblioteca toma la conexión Desarrollo de su configuración; el
''' ejemplo corre el informe nombrado en la línea de comandos e imprime cada tabla del DataSet.
''' Uso: InformesWebEjemplo.exe [ClsRendInformes.]Ds_Metodo [numRendicion]
''' </summary>
Module Ejemplo
    Sub Main(ByVal args As String())
        If args.Length < 1 Then
            Console.WriteLine("Uso: InformesWebEjemplo.exe [ClsRendInformes.]Ds_Metodo [numRendicion]")
            Environment.Exit(2)
        End If
        rutempresa = ConfigurationManager.AppSettings("RutEmpresa")

        Dim metodo As String = args(0)
        Dim informes As Object = New ClsConInformes(cnxDesarrollo)
        If metodo.StartsWith("ClsRendInformes.") Then
            informes = New ClsRendInformes(cnxDesarrollo)
        End If
        metodo = metodo.Split("."c).Last()

        Dim ds As DataSet
        If metodo = "Ds_RendicionLeer" Then
            ds = informes.Ds_RendicionLeer(0, If(args.Length > 1, CLng(args(1)), 0))
        Else
            ds = CallByName(informes, metodo, CallType.Method, 0)
        End If

        For Each tabla As DataTable In ds.Tables
            Console.WriteLine("== " & tabla.TableName & " ==")
            Console.WriteLine(String.Join(vbTab, tabla.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
            For Each fila As DataRow In tabla.Rows
                Console.WriteLine(String.Join(vbTab, fila.ItemArray))
            Next
        Next
    End Sub
End Module
