''' <summary>
''' Reads one trimmed column from the named table for the row matching a code and company, on a
''' connection of its own that is closed even when the query fails.
''' </summary>
Public Class Funcion
    Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As Long, ByVal codEmpresa As Long) As String
        Dim ser As New BD.ABD
        Dim sqlc As SqlClient.SqlConnection = ser.Abrir
        Try
            Dim cmd As New SqlClient.SqlCommand("SELECT RTRIM(" & campo & ") FROM " & tabla & " WHERE " & campoCodigo & " = @CODIGO AND CODEMPRESA = @CODEMPRESA", sqlc)
            cmd.Parameters.AddWithValue("@CODIGO", codigo)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            ' No matching row and a NULL value both end as an empty string.
            Return If(cmd.ExecuteScalar(), "").ToString
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
End Class
