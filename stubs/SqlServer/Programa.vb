' Sustituto (stand-in) de Microsoft SQL Server para correr InformesWeb en estas máquinas.
' Uso: mono SqlServer.exe <puerto> <carpeta de datos>

Module Programa
    Sub Main(ByVal args As String())
        If args.Length < 2 Then
            Console.WriteLine("Uso: SqlServer.exe <puerto> <carpeta de datos>")
            Environment.Exit(2)
        End If
        Dim servidor As New ServidorSql(args(1))
        servidor.Iniciar(Integer.Parse(args(0)))
        Console.WriteLine("SqlServer escuchando en 127.0.0.1:" & servidor.Puerto & ", datos en " & Path.GetFullPath(args(1)))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
