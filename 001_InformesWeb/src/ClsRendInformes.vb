Public Class ClsRendInformes

    Dim _bd As BD

    Public Sub New(ByVal strCon As String)
        _bd = New BD(strCon)
    End Sub

    Private Sub AsignarRegistroSel(ByVal cmd As SqlClient.SqlCommand)
        cmd.CommandText = "sp_web_Registro_Sel @rutEmpresa"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@rutEmpresa", Long.Parse("0" & rutempresa, Globalization.CultureInfo.InvariantCulture))
    End Sub

    Public Function Ds_RendicionLeer(ByVal tipo As Int32, ByVal numRendicion As Int64) As DataSet

        ' The caller's tipo is overwritten, so the procedure's first argument is always 0.
        tipo = 0

        Dim ds As New DataSet
        Dim SQL As String = ""

        Using CnxSql As New SqlClient.SqlConnection(cnxDesarrollo)

            CnxSql.Open()

            Dim da As New SqlClient.SqlDataAdapter(SQL, CnxSql)
            ds.DataSetName = "Datos"

            AsignarRegistroSel(da.SelectCommand)


            da.Fill(ds, "Empresa")
            ' Drops @rutEmpresa so only @numRendicion is sent with the second query.
            da.SelectCommand.Parameters.Clear()

            SQL = "SP_web_informeRendicion " & tipo      'Lectura
            SQL = SQL & ",@numRendicion"     'Numero de rendicion

            da.SelectCommand.CommandText = SQL
            da.SelectCommand.Parameters.AddWithValue("@numRendicion", numRendicion)
            da.Fill(ds, "rendicion")

            ds.Tables(0).TableName = "Datos Empresa"
            ds.Tables(1).TableName = "Encabezado"
            ds.Tables(2).TableName = "Detalle"
            ds.Tables(3).TableName = "Datos Rendidor"
            ds.Tables(4).TableName = "Datos Aprobador"


            CnxSql.Close()
        End Using

        Return ds

    End Function

End Class
