' Lo que las pruebas leen directamente de la base, por la conexión del programa (BD.ABD).
Module Base
    Function Valor(ByVal sql As String) As Object
        Dim ser As New BD.ABD
        Dim sqlc As SqlClient.SqlConnection = ser.Abrir
        Try
            Return New SqlClient.SqlCommand(sql, sqlc).ExecuteScalar
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    Function Leer(ByVal dr As SqlClient.SqlDataReader) As DataTable
        Dim dt As New DataTable
        dt.Load(dr)
        dr.Close()
        Return dt
    End Function
End Module
