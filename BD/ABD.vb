Public Class ABD
    'devuelve una conexion nueva y abierta
    Public Function Abrir() As SqlClient.SqlConnection
        Dim sqlc As New SqlClient.SqlConnection
        Me.Abrir(sqlc)
        Return sqlc
    End Function

    'abre la conexion si no esta abierta
    Public Sub Abrir(ByVal sqlc As SqlClient.SqlConnection)
        If sqlc.State <> ConnectionState.Open Then
            sqlc.ConnectionString = Configuration.ConfigurationManager.ConnectionStrings("BD").ConnectionString
            sqlc.Open()
        End If
    End Sub

    Public Sub Cerrar(ByVal sqlc As SqlClient.SqlConnection)
        sqlc.Close()
    End Sub
End Class
