''' <summary>
''' Writes one row to AUDITORIA through a command the caller supplies, so the insert runs on that
''' command's connection and any transaction it already carries. The key is worked out in the same
''' batch as the current largest CODAUDITORIA plus one. The amount fields pass through Numero_Sql,
''' so locally formatted numbers reach the database as invariant text or NULL.
''' </summary>
Public Class Auditoria
    Public Sub InsertarMovimiento(ByVal modulo As String, ByVal sucursal As String, ByVal operacion As String, ByVal numero As String, ByVal moneda As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fechaDocumento As String, ByVal fechaMovimiento As String, ByVal descripcion As String, ByVal importe As String, ByVal cantidadItems As String, _
    ByVal indicador1 As Integer, ByVal indicador2 As Integer, ByVal indicador3 As Integer, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlClient.SqlCommand)
        ' The command text is replaced whole. An empty table gives key 1 through ISNULL(MAX, 0) +
        ' 1.
        cmd.CommandText = "DECLARE @CODIGO AS NUMERIC(18) " & _
        "SET @CODIGO = (SELECT ISNULL(MAX(CODAUDITORIA), 0) + 1 FROM AUDITORIA) " & _
        "INSERT INTO AUDITORIA (CODAUDITORIA, MODULO, SUCURSAL, OPERACION, NUMERO, MONEDA, COTIZACION1, COTIZACION2, FECHADOCUMENTO, FECHAMOVIMIENTO, DESCRIPCION, IMPORTE, CANTIDADITEMS, INDICADOR1, INDICADOR2, INDICADOR3, CODUSUARIO, CODEMPRESA) " & _
        "VALUES (@CODIGO, @MODULO, @SUCURSAL, @OPERACION, @NUMERO, @MONEDA, @COTIZACION1, @COTIZACION2, @FECHADOCUMENTO, @FECHAMOVIMIENTO, @DESCRIPCION, @IMPORTE, @CANTIDADITEMS, @INDICADOR1, @INDICADOR2, @INDICADOR3, @CODUSUARIO, @CODEMPRESA)"
        cmd.Parameters.AddWithValue("@MODULO", modulo)
        cmd.Parameters.AddWithValue("@SUCURSAL", sucursal)
        cmd.Parameters.AddWithValue("@OPERACION", operacion)
        cmd.Parameters.AddWithValue("@NUMERO", numero)
        cmd.Parameters.AddWithValue("@MONEDA", moneda)
        cmd.Parameters.AddWithValue("@COTIZACION1", Numero_Sql(cotizacion1))
        cmd.Parameters.AddWithValue("@COTIZACION2", Numero_Sql(cotizacion2))
        cmd.Parameters.AddWithValue("@FECHADOCUMENTO", fechaDocumento)
        cmd.Parameters.AddWithValue("@FECHAMOVIMIENTO", fechaMovimiento)
        cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
        cmd.Parameters.AddWithValue("@IMPORTE", Numero_Sql(importe))
        cmd.Parameters.AddWithValue("@CANTIDADITEMS", Numero_Sql(cantidadItems))
        cmd.Parameters.AddWithValue("@INDICADOR1", indicador1)
        cmd.Parameters.AddWithValue("@INDICADOR2", indicador2)
        cmd.Parameters.AddWithValue("@INDICADOR3", indicador3)
        cmd.Parameters.AddWithValue("@CODUSUARIO", codUsuario)
        cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
        Try
            cmd.ExecuteNonQuery()
        Finally
            ' This runs even when the insert fails. It removes every parameter on the command,
            ' including any the caller had added, so the caller can reuse the command for its next
            ' statement.
            cmd.Parameters.Clear()
        End Try
    End Sub

    'importe con formato local ("1.234,5") a texto invariante, "" a NULL
    Private Function Numero_Sql(ByVal valor As String) As Object
        ' In VB, Nothing also compares equal to the empty string, so it becomes NULL too.
        If valor = "" Then Return DBNull.Value
        ' CDec parses with the current culture and throws on text that is not a number.
        Return CDec(valor).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
