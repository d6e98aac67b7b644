Imports Funcion
Imports SentRangoComprobanteDetalle
Imports SentAuditoria
Public Class Ventas
    ''' <summary>
    ''' Shared helper whose Descripcion_Tabla is called by anular, CambiarDatos and
    ''' MODIFICAR_CABECERA. Each call passes a description column, a table, a key column, a code and
    ''' the company, and the text it returns is used only to build the audit record for that change.
    ''' </summary>
    Dim funcion As New Funcion.Funcion
    Dim SentRangoComprobanteDetalle As New SentRangoComprobanteDetalle.SentRangoComprobanteDetalle
    ''' <summary>
    ''' The auditing object is handed the shared cmd at the end of each writing method. At that
    ''' point cmd.Transaction is still the open myTrans, so anything it runs through that command
    ''' belongs to the same transaction and is undone by the same rollback.
    ''' </summary>
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Connection helper reused by every method. Each method calls Abrir on sqlc before using it
    ''' and Cerrar in its Finally block, except the methods that hand back a live SqlDataReader on
    ''' sqlc.
    ''' </summary>
    Dim ser As BD.ABD
    ''' <summary>
    ''' sqlc, cmd, myTrans, sql, dr and da are single instance-wide objects that every method
    ''' overwrites. Calls on one Ventas instance therefore have to run one after another, and a
    ''' reader returned on sqlc must be closed before the next method reuses the connection.
    ''' </summary>
    Dim sqlc As SqlClient.SqlConnection
    Dim cmd As SqlClient.SqlCommand
    ''' <summary>
    ''' Field transaction used by MODIFICAR_GIROS, MODIFICAR_CABECERA and the two
    ''' Insertar_reimpresion methods. anular, AutorizarReimpresion, CambiarDatos and
    ''' Deshabilitar_Reimpresion declare a local myTrans of the same name that hides this field.
    ''' </summary>
    Dim myTrans As SqlClient.SqlTransaction
    Dim sql As String
    Dim dtCodigo As DataTable
    Dim dtDescripcion As DataTable
    Dim dt As DataTable
    ''' <summary>
    ''' Holds the last reader opened by any method. Methods that return a reader return this field,
    ''' so a later call replaces the reference the caller may still be using.
    ''' </summary>
    Dim dr As SqlClient.SqlDataReader
    Dim da As SqlClient.SqlDataAdapter
    Dim costo_promedio As String
    Dim dtFormaCobro, dtCheque, dtTarjeta, dtNotaCredito As DataTable
    Dim row As DataRow
    ''' <summary>
    ''' Reused by RecorrerDetallePedido. Its rows are cleared on every call, so each call hands back
    ''' the same DataTable instance with new contents.
    ''' </summary>
    Dim dtrDetalle As New DataTable
    ''' <summary>
    ''' Reused by RecorrerDetalleVencimientos. It follows the same clear-and-refill rule as
    ''' dtrDetalle, so earlier results are lost on the next call.
    ''' </summary>
    Dim dtrDetalleVencimientos As New DataTable
    ''' <summary>
    ''' Replaced with a new DataTable on every call to DsRecorrerDetalleTipoIngreso. A table
    ''' returned earlier is therefore not altered by later calls.
    ''' </summary>
    Dim dtDetalleIngreso As New DataTable

    ''' <summary>
    ''' Builds every shared object once, so the methods can clear and refill dtCodigo and
    ''' dtDescripcion and reuse cmd and sqlc without checking for Nothing. The named tables
    ''' FORMACOBRO, CHEQUE, TARJETA and NOTACREDITO are created here and are not filled anywhere in
    ''' this class.
    ''' </summary>
    Public Sub New()
        ser = New BD.ABD
        dtCodigo = New DataTable("CODIGO")
        dtDescripcion = New DataTable("DESCRIPCION")
        dtFormaCobro = New DataTable("FORMACOBRO")
        dtCheque = New DataTable("CHEQUE")
        dtTarjeta = New DataTable("TARJETA")
        dtNotaCredito = New DataTable("NOTACREDITO")
        dt = New DataTable
        cmd = New SqlClient.SqlCommand
        sqlc = New SqlClient.SqlConnection
    End Sub

    ''' <summary>
    ''' Runs a single UPDATE that stores the shipping address (DIRENVIO) of one sale inside a
    ''' transaction. It returns -1 after a successful commit and 0 on any failure. The caller has to
    ''' test for -1, not for a positive value.
    ''' </summary>
    Public Function MODIFICAR_GIROS(ByVal CODVENTA As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codSucursal As Integer, ByVal detcobranza As DataTable, ByRef dtFormaCobro As DataTable, ByRef dtCheque As DataTable, ByVal dtTarjeta As DataTable, ByVal dtNotaCredito As DataTable, ByVal modalidad As String, ByVal codComprobante As Integer, ByVal numVenta As String, ByVal fechaVenta As Date, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal codMoneda As Long, ByVal vuelto As String, ByVal numCaja As Long, ByVal DIRENVIO As String) As Long
        'abre conx por db     
        ser.Abrir(sqlc)
        ' The transaction name passed here is the one given to Rollback in the Catch block. Both
        ' strings must stay identical for the rollback to refer to this transaction.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarGIROS")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""

            sql = "UPDATE VENTAS SET DIRENVIO = @DIRENVIO  WHERE CODVENTA = " & CODVENTA & " "
            If sql <> "" Then
                cmd.CommandText = sql
                ' If(DIRENVIO, "") turns a Nothing argument into an empty string. A null address
                ' is therefore stored as empty text rather than failing the parameter binding.
                cmd.Parameters.AddWithValue("@DIRENVIO", If(DIRENVIO, ""))
                cmd.ExecuteNonQuery()
            End If


            'ejecutamos todos los metodos     
            myTrans.Commit()
            ' Only reached after Commit succeeds. -1 is this method's success code, matching
            ' MODIFICAR_CABECERA.
            Return -1
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                ' Rollback runs after the error message is shown. If Rollback itself fails with a
                ' SqlException, that second message is shown too. Every path out of the Catch
                ' block returns 0.
                myTrans.Rollback("ModificarGIROS")
            Catch ex1 As SqlClient.SqlException
                MsgBox(ex1.ToString)
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            Return 0
        Finally
            ' Clearing the parameters here keeps @DIRENVIO from staying on the shared cmd, where
            ' it would be sent with the next method's SQL.
            cmd.Parameters.Clear()
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when CAJACIERRE already holds a closing row for this cash register and company
    ''' on the given date. It returns False when there is none. If the query fails, it shows the
    ''' error and falls through to Return Nothing, which a Boolean function delivers as False.
    ''' </summary>
    Public Function ExisteCierre(ByVal numCaja As Long, ByVal codEmpresa As Long, ByVal fechaMovimiento As String, ByVal nivel As Integer) As Boolean
        ser.Abrir(sqlc)
        sql = ""
        ' The date arrives as text and is converted by SQL Server with CAST(@FECHA AS DATETIME).
        ' Whether a string such as dd/mm/yyyy is read as day-first or month-first depends on the
        ' server's date settings, not on the client culture.
        sql = "SELECT CC.NUMCIERRE FROM CAJACIERRE CC " & _
        "WHERE CC.FECCIERRE = CAST(@FECHA AS DATETIME) " & _
        "AND CC.NUMCAJA = " & numCaja & " AND CC.CODEMPRESA = " & codEmpresa & " "
        cmd.Connection = sqlc
        cmd.CommandText = sql
        cmd.Parameters.AddWithValue("@FECHA", If(fechaMovimiento, ""))
        Try
            dr = cmd.ExecuteReader()
            ' Only the existence of rows matters; the NUMCIERRE value itself is never read. The
            ' Finally block still runs after Return, so the reader is closed before the caller
            ' receives the Boolean.
            If dr.HasRows Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            cmd.Parameters.Clear()
            If Not dr Is Nothing Then dr.Close()
            ser.Cerrar(sqlc)
        End Try
        Return Nothing
    End Function
    'MODIFICACION DE VENTAS
    Public Function anular(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, ByVal detalles As DataTable, ByVal detcobranza As DataTable, ByVal codcomprobante As Long, ByVal codempresa As Long, ByVal numero As String, ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fecha As String, ByVal clientes As String, _
    ByVal importes As String, ByVal codusuario As Long, ByVal codingreso As Long) As Boolean

        Dim cantidad As String
        Dim detalle As Integer

        ' Annuls a sale in one transaction: it removes the receipt recorded under codingreso, puts
        ' stock back, drops instalments, marks the sale, frees serialized stock and writes an
        ' audit entry. Any exception rolls everything back and returns False. No message is shown
        ' on that path.
        ser.Abrir(sqlc)
        Dim myTrans As SqlClient.SqlTransaction
        ' The name given here is the one passed to Rollback in the Catch block, so the two strings
        ' have to match.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "AnularVentas")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            '---ELIMINA LOS CHEQUES DE LA VENTA        
            sql = ""
            ' The cheque, credit-note, card and payment-form rows are removed before the
            ' CAJAFACTURASCOBRADAS and CAJAINGRESOS rows they hang from. All six deletes use the
            ' same codingreso. If codingreso matches nothing, each delete simply affects zero
            ' rows.
            sql = "DELETE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = " & codingreso & " "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            '---ELIMINA LA NOTA DE CREDITO DE LA VENTA         
            sql = ""
            sql = "DELETE FROM CAJANOTACREDITO WHERE CODINGRESO = " & codingreso & " "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            '---ELIMINA EL TARJETA DE LA VENTA         
            sql = ""
            sql = "DELETE FROM CAJATARJETAS WHERE CODINGRESO = " & codingreso & " "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            '---ELIMINA LA FORMA DE COBRO DE LA VENTA    
            sql = ""
            sql = "DELETE FROM CAJAFORMACOBRO WHERE CODINGRESO = " & codingreso & " "


            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            'ELIMINA EL DETALLE DE LAS FACTURAS       
            sql = ""
            sql = "DELETE FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = " & codingreso & " "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            '---ELIMINA LA CABECERA DE LA VENTA         
            sql = ""

            ' The receipt header is deleted last, after every child row that carries the same
            ' CODINGRESO has been removed.
            sql = "DELETE FROM CAJAINGRESOS WHERE CODINGRESO = " & codingreso & " "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'ACTUALIZA LA EXISTENCIAS DE LOS PRODUCTOS EN LA CASA MATRIZ*****      
            sql = ""

            ' Builds one batch with one UPDATE per detail row and runs it as a single command
            ' afterwards. When detalles has no rows, sql stays empty and the Trim.Length check
            ' further down skips the call.
            For detalle = 0 To detalles.Rows.Count - 1
                cantidad = detalles.Rows.Item(detalle).Item("cantidad")
                ' Converts the quantity text from dot-thousands, comma-decimal form into a SQL
                ' numeric literal. For example "1.234,50" first becomes "1234,50", then "1234.50",
                ' which is spliced into the UPDATE as CANTIDAD + 1234.50.
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                ' Each row adds its quantity back to PRODUCTOSUCURSAL for that row's CodSucursal
                ' and Codproducto. It does so only when the product's ACTUALIZARSTOCK is 1. A
                ' missing product or a NULL flag becomes 0 through isnull, so that row's stock is
                ' left alone.
                sql = sql & " " & " UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + " & cantidad & " " & " WHERE CODSUCURSAL = " & detalles.Rows.Item(detalle).Item("CodSucursal") & " " & " AND CODPRODUCTO = " & detalles.Rows.Item(detalle).Item("Codproducto") & " " & _
                " AND isnull((SELECT ACTUALIZARSTOCK " & " FROM PRODUCTOS WHERE CODPRODUCTO = " & detalles.Rows.Item(detalle).Item("Codproducto") & " ), 0) = 1 " & vbNewLine


            Next detalle

            ' Checking the trimmed length avoids running an empty command when there were no
            ' detail rows.
            If sql.Trim.Length > 0 Then
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If

            ' detcobranza is only used as a flag here. When it has any rows, every FACTURACOBRAR
            ' instalment of the sale is deleted, whatever the table's contents.
            If detcobranza.Rows.Count > 0 Then
                'elimina las facturas a cobrar 
                sql = ""

                sql = "DELETE FROM FACTURACOBRAR WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If
            sql = ""
            ' The sale row is kept rather than deleted. ESTADO becomes 1 and its link to a pedido
            ' is cleared.
            sql = "UPDATE VENTAS SET ESTADO = 1, CODPEDIDO = NULL WHERE CODVENTA = " & cod_venta & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            '.'nuevo para la devolucion de venta      
            sql = ""
            ' This statement and the next two release the serialized stock tied to the sale. The
            ' sale reference is nulled and ESTADO goes back to 0 in TPYSTOCK, SIMCCARDSTOCK and
            ' EQUIPOSSTOCK, and the SIM card rows also lose their NUMCELULAR.
            sql = "UPDATE TPYSTOCK SET CODVENTA = NULL, ESTADO = 0 WHERE CODVENTA = " & cod_venta & " "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""
            sql = "UPDATE SIMCCARDSTOCK SET CODVENTA = NULL, NUMCELULAR = NULL, ESTADO = 0 WHERE CODVENTA = " & cod_venta & " "

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            sql = ""

            sql = "UPDATE EQUIPOSSTOCK SET CODVENTA = NULL, ESTADO = 0 WHERE CODVENTA = " & cod_venta & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            'ELIMINA LAS ASIGNACIONES HECHAS A LA VENTA EN EL MODULO ASR

            sql = ""
            ' The last step before auditing drops the VENTASASR assignments of the sale. The audit
            ' call that follows describes the annulment and records the number of detail rows.
            sql = "DELETE FROM VENTASASR WHERE CODVENTA = " & cod_venta & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            'realiza el movimiento      
            auditoria.InsertarMovimiento("Ventas", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & " ANULACIÓN DE FACTURAS. ", numero, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fecha, Now.ToShortDateString, "ANULACIÓN DE FACTURAS DEL CLIENTE : " & clientes, importes, detalles.Rows.Count, 0, 0, 1, codusuario, codempresa, cmd)
            'ejecutamos todos los metodos      
            myTrans.Commit()
            ' Reached only after every delete, the stock updates and the audit call have succeeded
            ' inside the transaction.
            Return True
        Catch ex As Exception
            Try
                ' If Rollback also fails with a SqlException, the method still returns False. The
                ' outcome is False either way; only the path differs.
                myTrans.Rollback("AnularVentas")
            Catch ex1 As SqlClient.SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Clears the reprint block on one sale by writing 0 to ESTADOIMPRESION.
    ''' Deshabilitar_Reimpresion writes 1. The read queries apply ISNULL(ESTADOIMPRESION,0), so a
    ''' NULL reads the same as 0. Only cod_venta is used in the statement.
    ''' </summary>
    Public Function AutorizarReimpresion(ByVal cod_venta As Long, ByVal cod_sucursal As Long, ByVal codcomprobante As Long, ByVal codempresa As Long, ByVal codusuario As Long) As Boolean
        Dim estado As Integer = 0
        ser.Abrir(sqlc)
        Dim myTrans As SqlClient.SqlTransaction
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "AutorizarReimpresion")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' estado is concatenated inside quotes, so the server receives the text '0' and
            ' converts it to the column's type.
            sql = "UPDATE VENTAS SET ESTADOIMPRESION = '" & estado & "' WHERE CODVENTA = " & cod_venta & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("AutorizarReimpresion")
            Catch ex1 As SqlClient.SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Changes either the sale date (tipo 0) or the seller (tipo 1) and logs the change, all in one
    ''' transaction. For any other tipo, sql stays empty. ExecuteNonQuery then throws because
    ''' CommandText is not set, the transaction is rolled back and the method returns False.
    ''' </summary>
    Public Function CambiarDatos(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, ByVal codcomprobante As Long, ByVal codempresa As Long, ByVal numero As String, ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fecha As String, ByVal clientes As String, _
   ByVal importes As String, ByVal codusuario As Long, ByVal vendedor As Long, ByVal fechanueva As String, ByVal vendedornuevo As Long, ByVal tipo As Integer) As Boolean
        Dim cambio As String
        ser.Abrir(sqlc)
        Dim myTrans As SqlClient.SqlTransaction
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "Cambiar")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The new date goes in as a text parameter, so SQL Server converts it to the column's
            ' date type. The seller code is a Long and is concatenated directly.
            If tipo = 0 Then
                sql = "UPDATE VENTAS SET FECHAVENTA = @FECHANUEVA WHERE CODVENTA = " & cod_venta & " "
                cmd.Parameters.AddWithValue("@FECHANUEVA", If(fechanueva, ""))
            ElseIf tipo = 1 Then
                sql = "UPDATE VENTAS SET CODVENDEDOR = " & vendedornuevo & " WHERE CODVENTA = " & cod_venta & " "
            End If

            ' The same cmd first runs this update and is then handed to the audit call, still
            ' inside myTrans.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' The parameters are cleared before cmd goes to the audit call, so @FECHANUEVA is not
            ' carried along with it. They are cleared again in Finally for the failure path.
            cmd.Parameters.Clear()
            If tipo = 0 Then
                cambio = "FECHA"
            Else
                cambio = "VENDEDOR"
            End If
            auditoria.InsertarMovimiento("Ventas", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & " CAMBIO DE DATOS EN LA FACTURA - TIPO " & cambio & " ", numero, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), cotizacion1, cotizacion2, fecha, Now.ToShortDateString, "CAMBIO DE DATOS DE FACTURAS DEL CLIENTE : " & clientes, importes, 0, 0, 0, 1, codusuario, codempresa, cmd)
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("Cambiar")
            Catch ex1 As SqlClient.SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Lists the sale codes of a company, leaving out rows whose ESTADO is 5. It refills and
    ''' returns the shared dtCodigo, so a table returned earlier is emptied by the next call. Errors
    ''' are swallowed and leave the table empty or partly filled.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo_empresa As Long, Optional ByVal condicionwhere As String = "") As DataTable
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' The condition text is appended verbatim after the fixed filter. It has to begin with AND
        ' and, in the second form, may use the aliases V and TC. An empty condition selects the
        ' one-column form without the TIPOCOMPROBANTE join.
        If condicionwhere = "" Then
            sql = "SELECT CODVENTA AS CODVENTA FROM VENTAS WHERE CODEMPRESA = " & codigo_empresa & " AND ESTADO <> 5  " & condicionwhere & " "
        Else
            sql = "SELECT V.CODVENTA AS CODVENTA, TC.NUMTIPOCOMPRO AS NUMTIPOCOMPRO FROM VENTAS V INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE WHERE V.CODEMPRESA = " & codigo_empresa & " AND V.ESTADO <> 5  " & condicionwhere & " "
        End If
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlClient.SqlDataAdapter(cmd)
            ' Rows.Clear keeps the columns. After one call with a condition, dtCodigo keeps a
            ' NUMTIPOCOMPRO column, and later calls without a condition leave that column empty.
            da.Fill(dtCodigo)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        ' The returned table is the field itself, not a copy.
        Return dtCodigo
    End Function
    ''' <summary>
    ''' Loads one sale header with its client, currency, seller, branch, document type, user and
    ''' receipt data into the shared dtDescripcion. It selects the same columns as
    ''' DsRecorrerDescripcion, minus ESTADOIMPRESION, the pre-sale seller, TIMBRADO and the pedido
    ''' placeholders.
    ''' </summary>
    Public Function DsRecorrerDescripcion_VIEJO(ByVal codigo_de_busqueda As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' ISNULL(V.NUMCAJA,0) has no alias, so its column in the filled table has no meaningful
        ' name. It can only be read by position. The date comes back as dd/mm/yyyy text through
        ' style 103.
        sql = "SELECT V.CODVENTA, V.CODCLIENTE, V.CODMONEDA, V.CODCOMPROBANTE, V.CODSUCURSAL, " & _
        "ISNULL(V.NUMCAJA,0), CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, V.TOTALEXENTA, V.TOTALGRAVADA, V.TOTALIVA, " & _
        "V.TOTALDESCUENTO, V.COTIZACION1, V.COTIZACION2, V.NUMVENTA,ISNULL(RTRIM(V.NUMVENTATIMBRADO),'') AS NUMVENTATIMBRADO, V.FECGRA, " & _
        "V.TIPOVENTA, V.MODALIDADPAGO, V.CODVENDEDOR, RTRIM(VD.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VD.DESVENDEDOR) AS DESVENDEDOR, " & _
        "RTRIM(C.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(C.APELLIDO)+', ' + RTRIM(C.NOMBRE)) AS NOMBRECLIENTE, " & _
        "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
        "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & _
        "RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, V.PORCENTAJEDESCUENTO, V.ESTADO, ISNULL(RTRIM(V.DIRENVIO), '') AS DIRENVIO, " & _
        "ISNULL((SELECT SUM(CFC.IMPORTE * CFC.COTIZACION1) / CI.COTIZACION1 FROM CAJAFORMACOBRO CFC " & _
        "WHERE CFC.CODINGRESO = CI.CODINGRESO), 0) AS IMPORTECOBRO, " & _
        "ISNULL(CI.VUELTO, 0) AS VUELTO, " & _
        "RTRIM(US.DESUSUARIO)+ ' - ' +  " & _
        "CASE US.NIVELCUENTA " & _
        "   WHEN 1 THEN 'Administrador' " & _
        "   WHEN 2 THEN 'Supervisor' " & _
        "   ELSE 'Operador' END AS DESUSUARIO " & _
        "FROM VENTAS V " & _
        "INNER JOIN CLIENTES C ON V.CODCLIENTE = C.CODCLIENTE " & _
        "INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & _
        "INNER JOIN VENDEDOR VD ON V.CODVENDEDOR = VD.CODVENDEDOR " & _
        "INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & _
        "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
        "INNER JOIN USUARIO US ON V.CODUSUARIO = US.CODUSUARIO " & _
        "LEFT OUTER JOIN CAJAFACTURASCOBRADAS CF ON V.CODVENTA = CF.CODVENTA " & _
        "LEFT OUTER JOIN CAJAINGRESOS CI ON CF.CODINGRESO = CI.CODINGRESO " & _
        "WHERE V.CODVENTA = " & codigo_de_busqueda & " AND V.ESTADO <> 5"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function
    ''' <summary>
    ''' Same query as DsRecorrerDescripcion_VIEJO plus ISNULL(V.ESTADOIMPRESION,0). It also refills
    ''' the shared dtDescripcion and returns that same instance.
    ''' </summary>
    Public Function DsRecorrerDescripcion_ANTES(ByVal codigo_de_busqueda As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT V.CODVENTA, V.CODCLIENTE, V.CODMONEDA, V.CODCOMPROBANTE, V.CODSUCURSAL, " & _
        "ISNULL(V.NUMCAJA,0), CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, V.TOTALEXENTA, V.TOTALGRAVADA, V.TOTALIVA, " & _
        "V.TOTALDESCUENTO, V.COTIZACION1, V.COTIZACION2, V.NUMVENTA,ISNULL(RTRIM(V.NUMVENTATIMBRADO),'') AS NUMVENTATIMBRADO, V.FECGRA, " & _
        "V.TIPOVENTA, V.MODALIDADPAGO, V.CODVENDEDOR, RTRIM(VD.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VD.DESVENDEDOR) AS DESVENDEDOR, " & _
        "RTRIM(C.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(C.APELLIDO)+', ' + RTRIM(C.NOMBRE)) AS NOMBRECLIENTE, " & _
        "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
        "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & _
        "RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, V.PORCENTAJEDESCUENTO, V.ESTADO,ISNULL(V.ESTADOIMPRESION,0) AS ESTADOIMPRESION, ISNULL(RTRIM(V.DIRENVIO), '') AS DIRENVIO, " & _
        "ISNULL((SELECT SUM(CFC.IMPORTE * CFC.COTIZACION1) / CI.COTIZACION1 FROM CAJAFORMACOBRO CFC " & _
        "WHERE CFC.CODINGRESO = CI.CODINGRESO), 0) AS IMPORTECOBRO, " & _
        "ISNULL(CI.VUELTO, 0) AS VUELTO, " & _
        "RTRIM(US.DESUSUARIO)+ ' - ' +  " & _
        "CASE US.NIVELCUENTA " & _
        "   WHEN 1 THEN 'Administrador' " & _
        "   WHEN 2 THEN 'Supervisor' " & _
        "   ELSE 'Operador' END AS DESUSUARIO " & _
        "FROM VENTAS V " & _
        "INNER JOIN CLIENTES C ON V.CODCLIENTE = C.CODCLIENTE " & _
        "INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & _
        "INNER JOIN VENDEDOR VD ON V.CODVENDEDOR = VD.CODVENDEDOR " & _
        "INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & _
        "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
        "INNER JOIN USUARIO US ON V.CODUSUARIO = US.CODUSUARIO " & _
        "LEFT OUTER JOIN CAJAFACTURASCOBRADAS CF ON V.CODVENTA = CF.CODVENTA " & _
        "LEFT OUTER JOIN CAJAINGRESOS CI ON CF.CODINGRESO = CI.CODINGRESO " & _
        "WHERE V.CODVENTA = " & codigo_de_busqueda & " AND V.ESTADO <> 5 "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function
    ''' <summary>
    ''' Loads one sale header for display into the shared dtDescripcion. The INNER JOINs mean a sale
    ''' whose client, currency, seller, branch, document type or user row is missing returns no row
    ''' at all. A sale linked to several receipts through CAJAFACTURASCOBRADAS returns one row per
    ''' receipt.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long) As DataTable
        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' IMPORTECOBRO converts every payment form to the receipt's currency: it sums IMPORTE
        ' times the form's COTIZACION1 and divides by the receipt's COTIZACION1. For example,
        ' forms of 100 at 1 and 10 at 5 on a receipt at 1 give (100 + 50) / 1 = 150. With no
        ' receipt, CI is NULL and ISNULL yields 0.
        sql = "SELECT V.CODVENTA, V.CODCLIENTE, V.CODMONEDA, V.CODCOMPROBANTE, V.CODSUCURSAL, ISNULL(V.NUMCAJA,0), " & vbNewLine & _
"CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, V.TOTALEXENTA, V.TOTALGRAVADA, V.TOTALIVA, V.TOTALDESCUENTO, V.COTIZACION1, " & vbNewLine & _
"V.COTIZACION2, V.NUMVENTA,ISNULL(RTRIM(V.NUMVENTATIMBRADO),'') AS NUMVENTATIMBRADO, V.FECGRA, V.TIPOVENTA, V.MODALIDADPAGO, V.CODVENDEDOR, " & vbNewLine & _
"RTRIM(VD.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VD.DESVENDEDOR) AS DESVENDEDOR, " & vbNewLine & _
"ISNULL(V.CODVENDEDORPREVENTA, 0) AS CODVENDEDORPREVENTA, " & vbNewLine & _
"RTRIM(ISNULL(PV.NUMVENDEDOR, '')) AS NUMVENDEDORPREVENTA, RTRIM(ISNULL(PV.DESVENDEDOR, '')) AS DESVENDEDORPREVENTA, " & vbNewLine & _
"RTRIM(C.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(C.APELLIDO)+', ' + RTRIM(C.NOMBRE)) AS NOMBRECLIENTE, " & vbNewLine & _
"RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & vbNewLine & _
"RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & vbNewLine & _
"RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, V.PORCENTAJEDESCUENTO, V.ESTADO,ISNULL(V.ESTADOIMPRESION,0) AS ESTADOIMPRESION, ISNULL(RTRIM(V.DIRENVIO), '') AS DIRENVIO, " & vbNewLine & _
"ISNULL((SELECT SUM(CFC.IMPORTE * CFC.COTIZACION1) / CI.COTIZACION1 FROM CAJAFORMACOBRO CFC " & vbNewLine & _
"WHERE CFC.CODINGRESO = CI.CODINGRESO), 0) AS IMPORTECOBRO, " & vbNewLine & _
"ISNULL(CI.VUELTO, 0) AS VUELTO, " & vbNewLine & _
"RTRIM(US.DESUSUARIO)+ ' - ' +  " & vbNewLine & _
"CASE US.NIVELCUENTA " & vbNewLine & _
"   WHEN 1 THEN 'Administrador' " & vbNewLine & _
"   WHEN 2 THEN 'Supervisor' " & vbNewLine & _
"   ELSE 'Operador' END AS DESUSUARIO, " & vbNewLine & _
"ISNULL(V.TIMBRADO,'') AS TIMBRADO, " & vbNewLine & _
"/*ISNULL(PD.CODPEDIDO, 0)*/ 0  AS CODPEDIDO,  " & vbNewLine & _
"/*ISNULL('PEDIDO ' + (RTRIM(TCP.NUMTIPOCOMPRO) + ' - Nº ' + RTRIM(PD.NUMPEDIDO)), 'SIN PEDIDO')*/ '' AS NUMPEDIDO " & vbNewLine & _
"FROM VENTAS V INNER JOIN CLIENTES C ON V.CODCLIENTE = C.CODCLIENTE " & vbNewLine & _
"INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & vbNewLine & _
"INNER JOIN VENDEDOR VD ON V.CODVENDEDOR = VD.CODVENDEDOR " & vbNewLine & _
"INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine & _
"INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine & _
"INNER JOIN USUARIO US ON V.CODUSUARIO = US.CODUSUARIO " & vbNewLine & _
"LEFT OUTER JOIN CAJAFACTURASCOBRADAS CF ON V.CODVENTA = CF.CODVENTA " & vbNewLine & _
"LEFT OUTER JOIN CAJAINGRESOS CI ON CF.CODINGRESO = CI.CODINGRESO " & vbNewLine & _
"/*LEFT OUTER JOIN PEDIDO PD ON PD.CODPEDIDO = V.CODPEDIDO " & vbNewLine & _
"LEFT OUTER JOIN TIPOCOMPROBANTE TCP ON TCP.CODCOMPROBANTE = PD.CODCOMPROBANTE*/ " & vbNewLine & _
"LEFT OUTER JOIN VENDEDOR PV ON PV.CODVENDEDOR = V.CODVENDEDORPREVENTA " & vbNewLine & _
"WHERE V.CODVENTA = " & codigo_de_busqueda & " AND V.ESTADO <> 5 "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            ' The user column combines DESUSUARIO with a level label: NIVELCUENTA 1 gives
            ' Administrador, 2 gives Supervisor, and any other value gives Operador. CODPEDIDO and
            ' NUMPEDIDO are always 0 and an empty string, because their expressions are inside SQL
            ' comments.
            da.Fill(dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

    ''' <summary>
    ''' Returns an open reader over the sale's detail lines in LINEANUMERO order, with product, VAT,
    ''' branch, price-priority and client-exempt data. The connection is deliberately left open for
    ''' the reader. The caller owns the reader and must close it. FECHAVCTO and LOTE always come
    ''' back as empty strings.
    ''' </summary>
    Public Function drDetalle(ByVal codigo_venta As Long) As SqlClient.SqlDataReader
        ser.Abrir(sqlc)
        sql = ""
        ' The LEFT JOIN on PRECIOPRIORIDAD keeps lines without a priority: they get 0 and empty
        ' text. The join through VENTAS to CLIENTES supplies CLIENTEEXENTO for every line.
        sql = "SELECT V.CODVENTA, V.CODPRODUCTO, V.CANTIDADVENTA, ISNULL(V.COSTOPROMEDIO,0) AS COSTOPROMEDIO, " & vbNewLine & _
        "V.PRECIOVENTABRUTO, V.PRECIOVENTANETO, ISNULL(V.PRECIOVENTALISTA,0) AS PRECIOVENTALISTA, V.COSTOULTIMO, V.IVA, V.[DESC], V.PORCENCOMI, " & vbNewLine & _
        "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, " & vbNewLine & _
        "P.CODMONEDA, P.CODIVA,P.CODLINEA AS CODLINEA, I.COHEFICIENTE,V.CODSUCURSAL,S.NUMSUCURSAL AS NUMSUCURSAL, " & vbNewLine & _
        "ISNULL(V.CODPRIORIDAD,0) AS CODPRIORIDAD, ISNULL(PP.NUMPRIORIDAD,'') AS NUMPRIORIDAD, ISNULL(PP.DESPRIORIDAD,'') AS DESPRIORIDAD, " & vbNewLine & _
        "ISNULL(RTRIM(V.NUMCELULAR),'') AS NUMCELULAR, " & vbNewLine & _
        "ISNULL(CL.CLIENTEEXENTO,0) AS CLIENTEEXENTO, /*ISNULL(CONVERT(VARCHAR(10),V.FECHAVCTO,103),'')*/ '' AS FECHAVCTO, /*ISNULL(V.LOTE,'')*/ '' AS LOTE " & vbNewLine & _
        "FROM VENTASDETALLE V INNER JOIN PRODUCTOS P ON V.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
        "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & vbNewLine & _
        "INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine & _
        "LEFT OUTER JOIN PRECIOPRIORIDAD PP ON PP.CODPRIORIDAD = V.CODPRIORIDAD " & vbNewLine & _
        "INNER JOIN VENTAS VE ON V.CODVENTA = VE.CODVENTA " & vbNewLine & _
        "INNER JOIN CLIENTES CL ON VE.CODCLIENTE = CL.CODCLIENTE " & vbNewLine & _
        "WHERE V.CODVENTA = " & codigo_venta & " ORDER BY V.LINEANUMERO "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
        ' On a query error the message is shown and the dr field is still returned, so the caller
        ' can get a reader that is not the one for this sale.
        Return dr
    End Function

    Public Function drDetalleAgrupado(ByVal codigo_venta As Long) As SqlClient.SqlDataReader
        ser.Abrir(sqlc)
        sql = ""
        ' Because of the GROUP BY, a product sold at two prices shows only the larger price.
        ' Callers that need each line's own price have to use drDetalle.
        sql = "SELECT MAX(V.CODVENTA) AS CODVENTA, V.CODPRODUCTO, SUM(V.CANTIDADVENTA) AS CANTIDADVENTA,  " & _
        "ISNULL(MAX(V.COSTOPROMEDIO),0) AS COSTOPROMEDIO, MAX(V.PRECIOVENTABRUTO) AS PRECIOVENTABRUTO, " & _
        "MAX(V.PRECIOVENTANETO) AS PRECIOVENTANETO, ISNULL(MAX(V.PRECIOVENTALISTA),0) AS PRECIOVENTALISTA, " & _
        "MAX(V.COSTOULTIMO) AS COSTOULTIMO, MAX(V.IVA) AS IVA, MIN(V.[DESC]) AS [DESC], MAX(V.PORCENCOMI) AS PORCENCOMI, " & _
        "RTRIM(MAX(P.CODIGOBARRA)) AS CODIGOBARRA, ISNULL(RTRIM(MAX(P.DESPRODUCTO)),'') AS DESPRODUCTO, " & _
        "MAX(P.CODMONEDA) AS CODMONEDA, MAX(P.CODIVA) AS CODIVA,MAX(P.CODLINEA) AS CODLINEA, MAX(I.COHEFICIENTE) AS COHEFICIENTE," & _
        "MAX(V.CODSUCURSAL) AS CODSUCURSAL,MAX(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
        "ISNULL(MAX(V.CODPRIORIDAD),0) AS CODPRIORIDAD, ISNULL(MAX(PP.NUMPRIORIDAD),'') AS NUMPRIORIDAD, ISNULL(MAX(PP.DESPRIORIDAD),'') AS DESPRIORIDAD," & _
        "ISNULL(RTRIM(MAX(V.NUMCELULAR)),'') AS NUMCELULAR, " & _
        "ISNULL(MAX(CL.CLIENTEEXENTO),0) AS CLIENTEEXENTO " & _
        "FROM VENTASDETALLE V INNER JOIN PRODUCTOS P ON V.CODPRODUCTO = P.CODPRODUCTO " & _
        "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
        "INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " & _
        "LEFT OUTER JOIN PRECIOPRIORIDAD PP ON PP.CODPRIORIDAD = V.CODPRIORIDAD " & _
        "INNER JOIN VENTAS VE ON V.CODVENTA = VE.CODVENTA " & _
        "INNER JOIN CLIENTES CL ON VE.CODCLIENTE = CL.CODCLIENTE " & _
        "WHERE V.CODVENTA = " & codigo_venta & "  GROUP BY V.CODPRODUCTO ORDER BY MAX(V.LINEANUMERO) "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
        Return dr
    End Function
    ''' <summary>
    ''' Returns one product's master data and descriptions, with its costs converted by the
    ''' company's exchange rate for the product's currency as of the given date. A new DataTable is
    ''' filled on each call, so results from different calls are independent.
    ''' </summary>
    Public Function Productos_Datos(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Long, ByVal codigo_tipolista As Long, ByVal codigo_moneda As Long, ByVal fecha As String) As DataTable
        Dim dts As New DataTable
        dts.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' The CM subquery picks, for each currency, the FACTORVENTA recorded on the latest
        ' FECHAMOVIMIENTO on or before @FECHA for this company. Because the join is INNER, a
        ' product whose currency has no rate on or before that date returns no row at all.
        sql = "DECLARE @EMPRE NUMERIC(9), @SUCU NUMERIC(9), @TIPOLISTA NUMERIC(9), " & vbNewLine & _
         " @MONEDAVENTA NUMERIC(9), @COTIZACION NUMERIC (18,5) " & vbNewLine & _
         " SET @EMPRE = " & codigo_empresa & " " & vbNewLine & _
         " SET @SUCU = " & codigo_sucursal & " " & vbNewLine & _
         " SET @TIPOLISTA = " & codigo_tipolista & " " & vbNewLine & _
         " SET @MONEDAVENTA = " & codigo_moneda & " " & vbNewLine & _
         " /*SET @COTIZACION = (select C.factorventa " & vbNewLine & _
         "                   from cotizacion C " & vbNewLine & _
         "                   where C.fechamovimiento = (select max(fechamovimiento) as Maximo " & vbNewLine & _
         "                                               from cotizacion " & vbNewLine & _
         "                                               where codempresa = C.CODEMPRESA " & vbNewLine & _
         "							                    and codmoneda = C.CODMONEDA " & vbNewLine & _
         "							                    and fechamovimiento <= @FECHA) " & vbNewLine & _
         "                   AND CODEMPRESA = @EMPRE " & vbNewLine & _
         "                   AND codmoneda = @MONEDAVENTA) */" & vbNewLine & _
         " SELECT P.CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, P.CODFAMILIA, P.CODLINEA, P.CODRUBRO, " & vbNewLine & _
         " P.CODIVA, P.CODMEDIDA, P.CODMONEDA, P.CODESTADOPRODUCTO, ISNULL(P.CUENTAMERCADERIA,0)AS CODCUENTAMERCADERIA , " & vbNewLine & _
         " ISNULL(P.CUENTAVENTA,0) AS CODCUENTAVENTA, ISNULL(P.CUENTACOSTO,0) AS CODCUENTACOSTO, " & vbNewLine & _
         " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, P.COSTOANTERIOR * CM.FACTORVENTA AS COSTOANTERIOR, ISNULL(P.STOCKMINIMO,0) AS STOCKMINIMO, " & vbNewLine & _
         " ISNULL(P.STOCKMAXIMO,0) AS STOCKMAXIMO , P.FECHAINGRESO, ISNULL(RTRIM(P.CODIGOORIGINAL),'') AS CODIGOORIGINAL, " & vbNewLine & _
         " ISNULL(P.PORCENCOMI,0) AS PORCENCOMI, " & _
         "    " & vbNewLine & _
         " /* ISNULL(P.ULTIMOCOSTO,0) AS ULTIMOCOSTO,ISNULL(P.COSTOPP,0) AS COSTOPP, */ " & _
         "    " & vbNewLine & vbNewLine & _
         " CASE " & vbNewLine & _
         "   WHEN P.CODLINEANEGOCIO = 2 THEN " & vbNewLine & _
         "     ISNULL((SELECT ISNULL(PS.ULTIMOCOSTOSUC,0) * CM.FACTORVENTA AS ULTIMOCOSTO " & vbNewLine & _
         "     FROM PRODUCTOSUCURSAL PS WHERE P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = @SUCU),0) " & vbNewLine & _
         "   ELSE " & vbNewLine & _
         "     ISNULL(P.ULTIMOCOSTO, 0) *  CM.FACTORVENTA  " & vbNewLine & _
         " END AS ULTIMOCOSTO, " & vbNewLine & _
         " CASE " & vbNewLine & _
         "   WHEN P.CODLINEANEGOCIO = 2 THEN " & vbNewLine & _
         "     ISNULL((SELECT ISNULL(PS.COSTOPPSUC,0) * CM.FACTORVENTA  AS ULTIMOCOSTO " & vbNewLine & _
         "     FROM PRODUCTOSUCURSAL PS WHERE P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = @SUCU),0) " & vbNewLine & _
         "   ELSE " & vbNewLine & _
         "     ISNULL(P.COSTOPP, 0) *  CM.FACTORVENTA  " & vbNewLine & _
         " END AS COSTOPP, " & vbNewLine & _
         " " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(F.NUMFAMILIA) AS NUMFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMFAMILIA, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(F.DESFAMILIA) AS DESFAMILIA FROM FAMILIA F WHERE P.CODFAMILIA = F.CODFAMILIA AND F.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESFAMILIA, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(L.NUMLINEA) AS NUMLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMLINEA, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(L.DESLINEA) AS DESLINEA FROM LINEA L WHERE P.CODLINEA = L.CODLINEA AND L.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESLINEA, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(R.NUMRUBRO) AS NUMRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMRUBRO, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(R.DESRUBRO) AS DESRUBRO FROM RUBRO R WHERE P.CODRUBRO = R.CODRUBRO AND R.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESRUBRO, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(I.NUMIVA) AS NUMIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMIVA, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(I.DESIVA) AS DESIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESIVA, " & vbNewLine & _
         " ISNULL((SELECT ISNULL(I.PORCENTAJEIVA,0) AS PORCENTAJEIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS PORCENTAJEIVA, " & vbNewLine & _
         " ISNULL((SELECT ISNULL(I.COHEFICIENTE,0) AS COHEFICIENTEIVA FROM IVA I WHERE P.CODIVA = I.CODIVA AND I.CODEMPRESA = @EMPRE),0) AS COHEFICIENTEIVA, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(U.NUMMEDIDA) AS NUMMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMEDIDA, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(U.DESMEDIDA) AS DESMEDIDA FROM UNIDADMEDIDA U WHERE P.CODMEDIDA = U.CODMEDIDA AND U.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMEDIDA, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(E.NUMESTADOPRODUCTO) AS NUMESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMESTADOPRODUCTO, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(E.DESESTADOPRODUCTO) AS DESESTADPRODUCTO FROM ESTADOPRODUCTO E WHERE P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO AND E.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESESTADOPRODUCTO, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(D.NUMDESCUENTO) AS NUMDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMDESCUENTO, " & vbNewLine & _
         " ISNULL((SELECT ISNULL(D.PORCENTAJEDESCUENTO,0) AS PORCENTAJEDESCUENTO FROM DESCUENTOPRODUCTO D WHERE P.CODDESCUENTO = D.CODDESCUENTO AND D.CODEMPRESA = @EMPRE),0) AS PORCENTAJEDESCUENTO, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAMER, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA1 FROM PLANCUENTAS PLA WHERE P.CUENTAMERCADERIA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAMER, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTAVTA, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA2 FROM PLANCUENTAS PLA WHERE P.CUENTAVENTA = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTAVTA, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.NUMPLANCUENTA) AS CUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCTACOSTO, " & vbNewLine & _
         " ISNULL(RTRIM(CAST((SELECT RTRIM(PLA.DESPLANCUENTA) AS DESCUENTA3 FROM PLANCUENTAS PLA WHERE P.CUENTACOSTO = PLA.CODPLANCUENTA AND PLA.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCTACOSTO " & vbNewLine & _
         "  /*ISNULL((SELECT ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA " & vbNewLine & _
         "        FROM PRECIO PR, PRECIOPRIORIDAD PP " & vbNewLine & _
         "      WHERE P.CODPRODUCTO = PR.CODPRODUCTO AND PR.CODEMPRESA = @EMPRE " & vbNewLine & _
         "       AND PR.CODSUCURSAL = @SUCU AND PR.CODLISTA = @TIPOLISTA AND PR.CODMONEDA = @MONEDAVENTA " & vbNewLine & _
         "       AND PR.CODPRIORIDAD = PP.CODPRIORIDAD AND PP.ORDEN = 1),0) AS PRECIOVENTA */" & vbNewLine & _
         " FROM PRODUCTOS P " & vbNewLine & _
         " INNER JOIN (select C.CODMONEDA, C.factorventa " & vbNewLine & _
         "               from cotizacion C " & vbNewLine & _
         "               where C.fechamovimiento = (select max(fechamovimiento) as Maximo " & vbNewLine & _
         "                                          from cotizacion " & vbNewLine & _
         "                                          where codempresa = C.CODEMPRESA " & vbNewLine & _
         "				                           and codmoneda = C.CODMONEDA " & vbNewLine & _
         "                                          and fechamovimiento <= @FECHA) " & vbNewLine & _
         "               AND CODEMPRESA = @EMPRE) CM ON CM.CODMONEDA = P.CODMONEDA " & vbNewLine & _
         " WHERE P.CODPRODUCTO = " & codigo_de_producto & " AND P.CODEMPRESA = " & codigo_empresa & ""

        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' The date is bound once as @FECHA and used inside the CM subquery.
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dts)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
        Return dts
    End Function

    ''' <summary>
    ''' Returns an open reader over the sale's FACTURACOBRAR instalments on the shared connection;
    ''' the caller must close it. With no Catch block, query errors propagate to the caller.
    ''' </summary>
    Public Function drfaccob(ByVal codigo_venta As Long) As SqlClient.SqlDataReader
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT F.CODVENTA, F.CODNUMEROCUOTA AS CUOTA, F.IMPORTECUOTA AS IMPORTE, F.FECHAVCTO AS VENCIMIENTO, F.FECGRA FROM FACTURACOBRAR F WHERE F.CODVENTA = " & codigo_venta & " "
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            ' No Catch block, so an exception from ExecuteReader goes straight to the caller with
            ' sqlc still open.
            dr = cmd.ExecuteReader
        Finally
        End Try
        Return dr
    End Function
    ''' <summary>
    ''' Returns an open reader with the stock of one product at one branch. When no PRODUCTOSUCURSAL
    ''' row exists, the reader has no rows at all, so callers must test Read before reading
    ''' CANTIDAD. ISNULL only covers a stored NULL.
    ''' </summary>
    Public Function Producto_Sucursal(ByVal codigo_de_producto As Long, ByVal codigo_sucursal As Long) As SqlClient.SqlDataReader
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT ISNULL(PS.CANTIDAD,0) AS CANTIDAD FROM PRODUCTOSUCURSAL PS WHERE PS.CODPRODUCTO = " & codigo_de_producto & " AND PS.CODSUCURSAL = " & codigo_sucursal & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
        Catch ex As Exception
            ' The original exception is wrapped as a plain Exception carrying the full text of
            ' ex.ToString. Callers therefore cannot catch SqlException by type here.
            Throw New Exception(ex.ToString)
        Finally
        End Try
        Return dr
    End Function
    ''' <summary>
    ''' Returns an open reader with the stock of one product and branch for a specific expiry date
    ''' and lot, from PRODUCTOSUCURSALVENCIMIENTO. Both values are bound as text parameters, so the
    ''' expiry is converted by the server for the comparison.
    ''' </summary>
    Public Function Producto_Sucursal_Vencimiento(ByVal codigo_de_producto As Long, ByVal codigo_sucursal As Long, ByVal vencimiento As String, ByVal lote As String) As SqlClient.SqlDataReader
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT PS.CANTIDAD FROM PRODUCTOSUCURSALVENCIMIENTO PS WHERE PS.CODPRODUCTO = " & codigo_de_producto & "  AND FECHAVCTO = @VENCIMIENTO  AND LOTE = @LOTE AND PS.CODSUCURSAL = " & codigo_sucursal & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@VENCIMIENTO", If(vencimiento, ""))
            cmd.Parameters.AddWithValue("@LOTE", If(lote, ""))
            dr = cmd.ExecuteReader
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            ' Clearing after ExecuteReader does not affect the open reader; the values were
            ' already sent. It keeps @VENCIMIENTO and @LOTE from reaching the next command.
            cmd.Parameters.Clear()
        End Try
        Return dr
    End Function
    ''' <summary>
    ''' Returns the prices, per currency, of one product for one client type and branch. Only the
    ''' price priority whose ORDEN is the smallest in all of PRECIOPRIORIDAD is used. Errors show a
    ''' message and return an empty table.
    ''' </summary>
    Public Function Producto_Precio_Concel(ByVal CodProducto As Long, ByVal TipoCliente As Long, ByVal Sucursal As Long) As DataTable
        Dim dt As New DataTable
        ser.Abrir(sqlc)
        sql = ""
        ' MIN(ORDEN) is taken over the whole PRECIOPRIORIDAD table, with no company filter. If
        ' several priorities share that minimum, all of their prices are returned.
        sql = "SELECT PR.CODMONEDA AS CODMONEDA, ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA FROM PRECIO PR WHERE PR.CODTIPOCLIENTE = " & TipoCliente & "  AND PR.CODSUCURSAL = " & Sucursal & " AND PR.CODPRODUCTO = " & CodProducto & " AND CODPRIORIDAD IN (SELECT CODPRIORIDAD FROM PRECIOPRIORIDAD WHERE ORDEN IN (SELECT MIN(ORDEN) FROM PRECIOPRIORIDAD))"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns every PRECIO row for a product in the company: the rows for one branch when
    ''' codigo_sucursal is non-zero, and every branch when it is 0. NULL promotion prices and list
    ''' codes come back as 0. Missing validity dates are replaced by the fixed literal in the query.
    ''' </summary>
    Public Function Producto_Precio(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long, ByVal codigo_sucursal As Long) As DataTable

        Dim dt As New DataTable
        ser.Abrir(sqlc)
        sql = ""

        ' A branch code of 0 is the switch between the two queries. @SUCU is still declared and
        ' set in the second form, but that form does not filter on it.
        If codigo_sucursal <> 0 Then
            sql = "DECLARE @EMPRE NUMERIC(9), @SUCU NUMERIC(9) " & _
            "SET @EMPRE = " & codigo_empresa & " SET @SUCU = " & codigo_sucursal & " " & _
        "SELECT PR.CODPRODUCTO, PR.CODTIPOCLIENTE, PR.CODPRIORIDAD, PR.CODMONEDA, ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA," & _
        "PR.CODSUCURSAL, ISNULL(PR.PRECIOPROMOCION,0) AS PRECIOPROMOCION, " & _
        " ISNULL(PR.CODLISTA,0) AS CODLISTA, ISNULL(PR.VIGENCIADESDE,'01/01/1900') AS VIGENCIADESDE, " & _
        " ISNULL(PR.VIGENCIAHASTA,'01/01/1900') AS VIGENCIAHASTA " & _
        " FROM PRECIO PR " & _
        "WHERE PR.CODPRODUCTO = " & codigo_de_producto & " AND PR.CODEMPRESA = @EMPRE AND PR.CODSUCURSAL = @SUCU"
        Else
            sql = "DECLARE @EMPRE NUMERIC(9), @SUCU NUMERIC(9) " & _
            "SET @EMPRE = " & codigo_empresa & " SET @SUCU = " & codigo_sucursal & " " & _
            "SELECT PR.CODPRODUCTO, PR.CODTIPOCLIENTE, PR.CODPRIORIDAD, PR.CODMONEDA, ISNULL(PR.PRECIOVENTA,0) AS PRECIOVENTA, " & _
            "PR.CODSUCURSAL, ISNULL(PR.PRECIOPROMOCION,0) AS PRECIOPROMOCION, " & _
            " ISNULL(PR.CODLISTA,0) AS CODLISTA, ISNULL(PR.VIGENCIADESDE,'01/01/1900') AS VIGENCIADESDE, " & _
            " ISNULL(PR.VIGENCIAHASTA,'01/01/1900') AS VIGENCIAHASTA " & _
            " FROM PRECIO PR " & _
            "WHERE PR.CODPRODUCTO = " & codigo_de_producto & " AND PR.CODEMPRESA = @EMPRE "

        End If
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Generic lookup: the code column, the trimmed number column and the trimmed description
    ''' column of any table, limited to the company's rows with ORDEN = 1. The column and table
    ''' names are spliced into the SQL text, so they must be valid identifiers. Errors are swallowed
    ''' and leave an empty table.
    ''' </summary>
    Public Function OrdenPrioridad(ByVal campo_Cod As String, ByVal campo_Num As String, ByVal campo_Des As String, ByVal nombre_tabla As String, ByVal valor_empresa As Long) As DataTable
        Dim dt As New DataTable
        ser.Abrir(sqlc)
        sql = ""
        ' Each trimmed column is re-aliased to its own name, so the filled table's columns keep
        ' the names the caller passed in.
        sql = "SELECT  " & campo_Cod & " , RTRIM(" & campo_Num & ") AS " & campo_Num & " , RTRIM(" & campo_Des & ") AS  " & campo_Des & "  FROM " & nombre_tabla & "  WHERE CODEMPRESA = " & valor_empresa & "  AND ORDEN = 1"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists the stock quantity of one product at each branch, with the branch description, in the
    ''' shared dt field. A NULL quantity reads as 0. Branches with no PRODUCTOSUCURSAL row for the
    ''' product do not appear.
    ''' </summary>
    Public Function Existencia_total_Producto(ByVal codigo_de_producto As Long, ByVal codigo_empresa As Long) As DataTable
        ser.Abrir(sqlc)
        ' dt is shared with CargarOT and CargarASR, which replace it with a new table. Rows.Clear
        ' keeps whatever columns an earlier fill left on the table.
        dt.Rows.Clear()
        sql = ""
        sql = "SELECT S.DESSUCURSAL, ISNULL(PS.CANTIDAD,0) AS CANTIDAD FROM PRODUCTOSUCURSAL PS, SUCURSAL S WHERE PS.CODSUCURSAL = S.CODSUCURSAL AND PS.CODPRODUCTO = " & codigo_de_producto & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

    'NUEVO TRAMIENTO DE RECIBOS************************************    
    Public Function DsRecorrerFormasCobro(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        ' Returns an open reader over the payment forms of one receipt, sorted by CODFORMACOBRO.
        ' DsRecorrerCheque, DsRecorrerTarjeta and DsRecorrerNotaCredito sort on the same key, so
        ' their rows can be matched to these forms in order. All four use the shared connection,
        ' so each reader must be closed before the next call.
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT FC.CODFORMACOBRO AS CODFORMACOBRO, FC.CODFORCOBRO AS CODFORCOBRO, " & _
        "RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, FC.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS MONEDA, " & _
        "FC.IMPORTE AS IMPORTEFORMACOBRO, COTIZACION1 AS COTIZACION1, COTIZACION2 AS COTIZACION2 " & _
        "FROM CAJAFORMACOBRO FC " & _
        "INNER JOIN TIPOFORMACOBRO TF ON FC.CODFORCOBRO = TF.CODFORCOBRO " & _
        "INNER JOIN MONEDA M ON FC.CODMONEDA = M.CODMONEDA " & _
        "WHERE FC.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Cheque rows of one receipt, each with its bank and a dd/mm/yyyy due date. The INNER JOIN to
    ''' BANCO drops cheques whose bank code has no BANCO row.
    ''' </summary>
    Public Function DsRecorrerCheque(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT C.CODFORMACOBRO AS CODFORMACOBRO, C.CODBANCO AS CODBANCO, RTRIM(B.NUMBANCO) AS NUMBANCO, " & _
        "RTRIM(B.DESBANCO)AS DESBANCO, RTRIM(C.NUMCHEQUE) AS NUMCHEQUE, C.CODESTADO AS CODESTADO, RTRIM(C.LIBRADOR) AS LIBRADOR," & _
        "CONVERT(VARCHAR(10), C.FECHAVCTO, 103) AS VENCIMIENTO FROM CAJACHEQUESRECIBIDOS C " & _
        "INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO WHERE C.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Card rows of one receipt with the card type description. The INNER JOIN to TIPOTARJETA drops
    ''' rows whose card type is missing.
    ''' </summary>
    Public Function DsRecorrerTarjeta(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CT.CODFORMACOBRO AS CODFORMACOBRO, CT.CODTARJETA AS CODTARJETA, " & _
        "RTRIM(T.DESTARJETA) AS DESTARJETA, RTRIM(CT.NUMTARJETA) AS NUMTARJETA FROM CAJATARJETAS CT " & _
        "INNER JOIN TIPOTARJETA T ON CT.CODTARJETA = T.CODTARJETA " & _
        "WHERE CT.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
        Return dr
    End Function
    ''' <summary>
    ''' Credit-note rows of one receipt: only the payment-form code and the credit note number.
    ''' </summary>
    Public Function DsRecorrerNotaCredito(ByVal CodigoIngreso As Long) As SqlClient.SqlDataReader
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT NC.CODFORMACOBRO AS CODFORMACOBRO, NC.NUMNOTACREDITO " & _
        "FROM CAJANOTACREDITO NC WHERE CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
        Return dr
    End Function
    ''' <summary>
    ''' Returns a reader whose single row counts the TPYSTOCK items of a product at a branch with
    ''' ESTADO 0 and NUMPTY between the two bounds. It runs on the shared connection, so the caller
    ''' must close the reader before other methods use sqlc.
    ''' </summary>
    Public Function CargarTarjetas(ByVal codproducto As Long, ByVal NumTpyDesde As String, ByVal NumTpyHasta As String, ByVal sucursal As Long) As SqlClient.SqlDataReader
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            sql = "SELECT COUNT(CODTPY) AS CANTIDAD FROM TPYSTOCK WHERE NUMPTY BETWEEN @DESDE AND @HASTA AND CODPRODUCTO =" & codproducto & " AND CODSUCURSAL = " & sucursal & " AND ESTADO = 0 "
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@DESDE", If(NumTpyDesde, ""))
            cmd.Parameters.AddWithValue("@HASTA", If(NumTpyHasta, ""))
            dr = cmd.ExecuteReader
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            cmd.Parameters.Clear()
        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Same count as CargarTarjetas, but on a private connection and command opened just for this
    ''' reader. Because of CommandBehavior.CloseConnection, closing the returned reader also closes
    ''' that connection, and the call does not touch the shared sqlc or cmd.
    ''' </summary>
    Public Function CargarTarjetasValidadas(ByVal codproducto As Long, ByVal NumTpyDesde As String, ByVal NumTpyHasta As String, ByVal sucursal As Long) As SqlClient.SqlDataReader

        Dim sqlc1 As New SqlClient.SqlConnection
        ser.Abrir(sqlc1)
        Dim cmd1 As New SqlClient.SqlCommand
        cmd1.Connection = sqlc1
        Try
            sql = ""
            sql = "SELECT COUNT(CODTPY) AS CANTIDAD FROM TPYSTOCK WHERE NUMPTY BETWEEN @DESDE AND @HASTA AND CODPRODUCTO =" & codproducto & " AND CODSUCURSAL = " & sucursal & " AND ESTADO = 0 "
            cmd1.CommandText = sql
            cmd1.Parameters.AddWithValue("@DESDE", If(NumTpyDesde, ""))
            cmd1.Parameters.AddWithValue("@HASTA", If(NumTpyHasta, ""))
            dr = cmd1.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally

        End Try
        Return dr
    End Function


    ''' <summary>
    ''' Lists the TPY numbers recorded in VENTASSUBDETALLE for one product of one sale, limited to
    ''' NUMPTY between the two bounds. A new named table is returned on each call.
    ''' </summary>
    Public Function CargarRangos(ByVal codventa As Long, ByVal codproducto As Long, ByVal rango1 As String, ByVal rango2 As String) As DataTable
        Dim dts As New DataTable("RangosTpy")
        dts.Rows.Clear()
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            ' Everything after the double dash in this string is a T-SQL comment, so the
            ' TRANSFERENCIASUBDETALLE condition does not filter anything.
            sql = "SELECT T.NUMPTY AS NUMTPY " & _
            "FROM VENTASDETALLE TD,VENTASSUBDETALLE TDD ,TPYSTOCK T " & _
            "WHERE TD.CODVENTA = TDD.CODVENTA AND TD.CODPRODUCTO = TDD.CODPRODUCTO AND TDD.CODTPY = T.CODTPY AND TD.CODVENTA = " & codventa & " AND TD.CODPRODUCTO = " & codproducto & " AND T.NUMPTY BETWEEN @RANGO1 AND @RANGO2 ---AND T.CODTPY NOT IN(SELECT ISNULL(CODTPY,0) FROM TRANSFERENCIASUBDETALLE)"
            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@RANGO1", If(rango1, ""))
            cmd.Parameters.AddWithValue("@RANGO2", If(rango2, ""))
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dts)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
        Return dts
    End Function

    ''' <summary>
    ''' Returns the number ranges stored in VENTASDETALLERANGOS for every product of one sale, with
    ''' the sale number and barcode, ordered by barcode. Each range row carries its own CANTIDAD.
    ''' </summary>
    Public Function CargarRangosGenerados(ByVal codigo As Long) As DataTable
        Dim dts As New DataTable("Rangos")
        dts.Rows.Clear()
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            sql = "SELECT T.NUMVENTA AS NUMVENTA, P.CODIGOBARRA AS CODIGOBARRA, P.CODPRODUCTO AS CODPRODUCTO, TDD.RANGO1 AS RANGO1, TDD.RANGO2 AS RANGO2, TDD.CANTIDAD AS CANTIDAD " & _
            "FROM VENTAS T, VENTASDETALLE TD,PRODUCTOS P, VENTASDETALLERANGOS TDD " & _
            "WHERE T.CODVENTA = TD.CODVENTA And TD.CODPRODUCTO = P.CODPRODUCTO AND TD.CODPRODUCTO = TDD.CODPRODUCTO " & _
            " AND TD.CODVENTA = TDD.CODVENTA AND T.CODVENTA = " & codigo & " ORDER BY P.CODIGOBARRA "
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dts)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dts
    End Function

    ''' <summary>
    ''' One row per equipment unit sold in the sale, each with CANTIDAD 1, taken from
    ''' VENTASSUBDETALLE through EQUIPOSSTOCK. CargarDsn_MODIFICADO returns the same rows plus
    ''' product, branch and equipment codes.
    ''' </summary>
    Public Function CargarDsn(ByVal codventa As Long) As DataTable
        Dim dts As New DataTable("detEsn")
        dts.Rows.Clear()
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            sql = "SELECT E.ESN AS ESN, 1 AS CANTIDAD FROM VENTASDETALLE TD,VENTASSUBDETALLE TDD ,EQUIPOSSTOCK E WHERE TD.CODVENTA = TDD.CODVENTA AND TD.CODPRODUCTO = " & _
            "TDD.CODPRODUCTO AND TDD.CODEQUIPO = E.CODEQUIPO AND TD.CODVENTA = " & codventa & " "
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dts)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dts
    End Function

    ''' <summary>
    ''' One row per SIM card sold in the sale, each with CANTIDAD 1 and its phone number or an empty
    ''' string. The stock column NUMSINCARD is returned under the name NUMSIMCARD.
    ''' </summary>
    Public Function CargarSimCard(ByVal codventa As Long) As DataTable
        Dim dts As New DataTable("SimCard")
        dts.Rows.Clear()
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            sql = "SELECT S.NUMSINCARD AS NUMSIMCARD, " & _
"   1 AS CANTIDAD, ISNULL(S.NUMCELULAR,'') AS NUMTELEFONO " & "FROM VENTASDETALLE TD,VENTASSUBDETALLE TDD ,SIMCCARDSTOCK S WHERE TD.CODVENTA = TDD.CODVENTA AND TD.CODPRODUCTO = TDD.CODPRODUCTO AND TDD.CODSIMCARD = S.CODSIMCARD AND TD.CODVENTA = " & codventa & " "
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dts)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dts
    End Function

    ''' <summary>
    ''' Fills a new table with the sale's detail lines. Quantity is exposed as CANTIDAD and the
    ''' branch as CODSUCURSAL, which are the names anular reads from its detalles table (DataRow
    ''' lookups ignore case). There is no Catch block, so query errors reach the caller after the
    ''' connection is closed.
    ''' </summary>
    Public Function dtDetalle(ByVal codigo_venta As Long) As DataTable

        Dim dt As New DataTable("DETALLE")
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT V.CODVENTA, V.CODPRODUCTO, V.CANTIDADVENTA AS CANTIDAD, ISNULL(V.COSTOPROMEDIO,0) AS COSTOPROMEDIO, V.PRECIOVENTABRUTO, " & _
        "V.PRECIOVENTANETO, V.PRECIOVENTALISTA, V.COSTOULTIMO, V.IVA, V.[DESC], V.PORCENCOMI, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, " & _
        "ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, P.CODMONEDA, P.CODIVA, I.COHEFICIENTE, V.CODSUCURSAL AS CODSUCURSAL " & _
        "FROM VENTASDETALLE V INNER JOIN PRODUCTOS P ON V.CODPRODUCTO = P.CODPRODUCTO INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
        "WHERE V.CODVENTA = " & codigo_venta & ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Same instalment query as drfaccob, but returned as a filled table, so no reader stays open.
    ''' Errors propagate to the caller.
    ''' </summary>
    Public Function dtFacturaCobrar(ByVal codigo_venta As Long) As DataTable
        Dim dt As New DataTable("COBRANZA")
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT F.CODVENTA, F.CODNUMEROCUOTA AS CUOTA, F.IMPORTECUOTA AS IMPORTE, " & _
        "F.FECHAVCTO AS VENCIMIENTO, F.FECGRA FROM FACTURACOBRAR F WHERE F.CODVENTA = " & codigo_venta & " "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Builds the rows of a sales-book export for a date range. A TIPO 1 row with company data
    ''' comes first, followed by TIPO 2 rows for each non-annulled sale and for each purchase
    ''' return. The company is fixed to 1 inside the SQL. Errors propagate to the caller.
    ''' </summary>
    Public Function dtLibroVenta(ByVal fecha_desde As String, ByVal fecha_hasta As String) As DataTable
        Dim dt As New DataTable("COBRANZA")
        ser.Abrir(sqlc)
        sql = ""
        ' PERIODO is the year of @FECHA2 followed by its month padded to two digits. For month 3,
        ' LEN('3') is 1, so REPLICATE adds one '0' and the result is the year followed by '03'.
        ' The header splits the company's tax number into all but its last two characters and a
        ' check digit taken from its last character.
        sql = " DECLARE @TIPOREPORTE INTEGER " & vbNewLine & _
" DECLARE @TIPOINFORMACION INTEGER " & vbNewLine & _
" DECLARE @CODIGOFORMULARIO INTEGER " & vbNewLine & _
" DECLARE @CODEMPRESA INTEGER " & vbNewLine & _
" DECLARE @TRANSACCIONESMENORES NUMERIC(18,5) " & vbNewLine & _
" DECLARE @FECHA1 DATETIME " & vbNewLine & _
" DECLARE @FECHA2 DATETIME " & vbNewLine & _
" DECLARE @CODCOMPROBANTEBOLETA NUMERIC(18) " & vbNewLine & _
" DECLARE @CODCLIENTEGENERAL NUMERIC(18) " & vbNewLine & _
" SET @FECHA1 = CAST(@FECHADESDE AS DATETIME) " & vbNewLine & _
" SET @FECHA2 = CAST(@FECHAHASTA AS DATETIME) " & vbNewLine & _
" SET @TIPOREPORTE = 1 " & vbNewLine & _
" SET @TIPOINFORMACION = 921 " & vbNewLine & _
" SET @CODIGOFORMULARIO = 221 " & vbNewLine & _
" SET @CODEMPRESA = 1 " & vbNewLine & _
" SET @TRANSACCIONESMENORES = 0 " & vbNewLine & _
" SET @CODCOMPROBANTEBOLETA = (SELECT ISNULL(RANGOTICKET,0) FROM VENTASCONFIG WHERE CODEMPRESA = @CODEMPRESA) " & vbNewLine & _
" SET @CODCLIENTEGENERAL = (SELECT ISNULL(CLIENTE,0) FROM VENTASCONFIG WHERE CODEMPRESA = @CODEMPRESA) " & vbNewLine & _
" SELECT 1 AS TIPO, " & vbNewLine & _
" RTRIM(LTRIM(CAST(YEAR(@FECHA2) AS VARCHAR(4)))) + REPLICATE('0', 2 - LEN(RTRIM(LTRIM(CAST(MONTH(@FECHA2) AS VARCHAR(2))))) )" & _
" + RTRIM(LTRIM(CAST(MONTH(@FECHA2) AS VARCHAR(2)))) AS PERIODO, " & vbNewLine & _
" @TIPOREPORTE AS TIPOREPORTE, " & vbNewLine & _
" @TIPOINFORMACION AS TIPOINFORMACION, " & vbNewLine & _
" @CODIGOFORMULARIO  AS CODIGOFORMULARIO, " & vbNewLine & _
" SUBSTRING(RTRIM(LTRIM(RUCCONTRIBUYENTE)),1,LEN(RTRIM(LTRIM(RUCCONTRIBUYENTE))) - 2)  AS RUC, " & vbNewLine & _
" SUBSTRING(RUCCONTRIBUYENTE,LEN(RTRIM(LTRIM(RUCCONTRIBUYENTE))),1) AS DIGITOVERIFICADOR,  " & vbNewLine & _
" SUBSTRING(RTRIM(LTRIM(NOMCONTRIBUYENTE)),0,80) AS NOMBRE, " & vbNewLine & _
" SUBSTRING(RTRIM(LTRIM(RUCREPRESENTANTE)),1,LEN(RTRIM(LTRIM(RUCREPRESENTANTE))) - 2) AS RUCREPRESENTANTELEGAL, " & vbNewLine & _
" SUBSTRING(RUCREPRESENTANTE,LEN(RTRIM(LTRIM(RUCREPRESENTANTE))),1) AS DIGITOVERIFICADORLEGAL, " & vbNewLine & _
" SUBSTRING(RTRIM(LTRIM(NOMREPRESENTANTE)),0,80) AS NOMBREREPRESENTANTELEGAL, " & vbNewLine & _
" ISNULL((SELECT COUNT(*) FROM CONVENTAS CV " & vbNewLine & _
"          INNER JOIN TIPOCOMPROBANTE TC ON CV.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine & _
"          INNER JOIN CLIENTES CC ON CV.CODCLIENTE = CC.CODCLIENTE " & vbNewLine & _
"          WHERE CV.ANULADO = 0 AND CC.RUC <> '' AND (CV.CODCLIENTE <> @CODCLIENTEGENERAL  AND TC.OTROS = 0  ) " & vbNewLine & _
"          AND CV.FECCOMPROBANTE BETWEEN @FECHA1 AND @FECHA2),0) " & vbNewLine & _
" + " & vbNewLine & _
" ISNULL((SELECT COUNT(*) FROM DEVOLUCIONCOMPRA " & vbNewLine & _
"          WHERE FECHADEVOLUCION BETWEEN @FECHA1 AND @FECHA2),0) " & vbNewLine & _
" AS CANTIDADREGISTROS, " & vbNewLine & _
" ISNULL((SELECT LTRIM(RTRIM(STR(SUM((IMPORTEGRABADA+IMPORTEEXENTA)*COTIZACION1),20,0)))  " & vbNewLine & _
"          FROM CONVENTAS V INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = V.CODCOMPROBANTE " & vbNewLine & _
"          WHERE ANULADO = 0 AND FECCOMPROBANTE BETWEEN @FECHA1 AND @FECHA2  AND TC.OTROS = 0  ),0) " & vbNewLine & _
" + " & vbNewLine & _
" ISNULL((SELECT LTRIM(RTRIM(STR(SUM((TOTALDEVOLUCION)* COTIZACION1),20,0)))  " & vbNewLine & _
"          FROM DEVOLUCIONCOMPRA WHERE FECHADEVOLUCION BETWEEN @FECHA1 AND @FECHA2),0) " & vbNewLine & _
" AS MONTOTOTAL, " & vbNewLine & _
" 1 AS TIPOTRANSACCION, " & vbNewLine & _
" 1 AS TIPODOCUMENTO, " & vbNewLine & _
" '' AS NUMVENTA, " & vbNewLine & _
" CONVERT(VARCHAR(10),@FECHA2,103) AS FECHAVENTA, " & vbNewLine & _
" LTRIM(RTRIM(STR(0,18,0))) AS TOTALVENTA10, " & vbNewLine & _
" LTRIM(RTRIM(STR(0,18,0))) AS TOTALIVA10, " & vbNewLine & _
" LTRIM(RTRIM(STR(0,18,0))) AS TOTALVENTA5, " & vbNewLine & _
" LTRIM(RTRIM(STR(0,18,0))) AS TOTALIVA5, " & vbNewLine & _
" LTRIM(RTRIM(STR(0,18,0))) AS IMPORTEEXENTA, " & vbNewLine & _
" '10' AS CONDICIONVENTA " & vbNewLine & _
" ,0 AS CONDICION, 0 AS CANTCUOTAS, '' AS NROTIMBRADO " & vbNewLine & _
" FROM EMPRESA " & vbNewLine & _
" WHERE CODEMPRESA = @CODEMPRESA " & vbNewLine & _
"        UNION ALL " & vbNewLine & _
" SELECT 2 AS TIPO, " & vbNewLine & _
" RTRIM(LTRIM(CAST(YEAR(@FECHA2) AS VARCHAR(4)))) + REPLICATE('0', 2 - LEN(RTRIM(LTRIM(CAST(MONTH(@FECHA2) AS VARCHAR(2))))) )" & _
" + RTRIM(LTRIM(CAST(MONTH(@FECHA2) AS VARCHAR(2)))) AS PERIODO, " & vbNewLine & _
" @TIPOREPORTE AS TIPOREPORTE, " & vbNewLine & _
" @TIPOINFORMACION AS TIPOINFORMACION, " & vbNewLine & _
" @CODIGOFORMULARIO  AS CODIGOFORMULARIO, " & vbNewLine & _
" Case V.EXPORTACION " & vbNewLine & _
"      WHEN 1 THEN '88888801' " & vbNewLine & _
"      ELSE " & vbNewLine & _
"          CASE " & vbNewLine & _
"              WHEN V.CODCLIENTE = @CODCLIENTEGENERAL THEN '44444401' " & vbNewLine & _
"              WHEN LTRIM(RTRIM(CL.RUC)) = '' THEN '44444401' " & vbNewLine & _
"              ELSE " & vbNewLine & _
"                  Case CL.CLIENTEEXENTO " & vbNewLine & _
"                      WHEN 1 THEN '77777701' " & vbNewLine & _
"                      ELSE SUBSTRING(RTRIM(LTRIM(CL.RUC)),1,LEN(RTRIM(LTRIM(CL.RUC))) - 1) " & vbNewLine & _
"                  End " & vbNewLine & _
"          End " & vbNewLine & _
" END AS RUC, " & vbNewLine & _
" Case V.EXPORTACION " & vbNewLine & _
"      WHEN 1 THEN '5' " & vbNewLine & _
"      ELSE " & vbNewLine & _
"          CASE " & vbNewLine & _
"              WHEN V.CODCLIENTE = @CODCLIENTEGENERAL THEN '7' " & vbNewLine & _
"              WHEN LTRIM(RTRIM(CL.RUC)) = '' THEN '7' " & vbNewLine & _
"              ELSE " & vbNewLine & _
"                  Case CL.CLIENTEEXENTO " & vbNewLine & _
"                  WHEN 1 THEN '0' " & vbNewLine & _
"                  ELSE  REPLACE(SUBSTRING(CL.RUC,LEN(RTRIM(LTRIM(CL.RUC))),1),'-','') " & vbNewLine & _
"                  End " & vbNewLine & _
"          End " & vbNewLine & _
" END AS DIGITOVERIFICADOR, " & vbNewLine & _
" Case V.EXPORTACION " & vbNewLine & _
"      WHEN 1 THEN 'Clientes del Exterior' " & vbNewLine & _
"      ELSE  " & vbNewLine & _
"          CASE " & vbNewLine & _
"              WHEN V.CODCLIENTE = @CODCLIENTEGENERAL THEN 'Importes Consolidados' " & vbNewLine & _
"              ELSE " & vbNewLine & _
"                  Case CL.CLIENTEEXENTO " & vbNewLine & _
"                      WHEN 1 THEN 'Ventas a Agentes Diplomáticos' " & vbNewLine & _
"                      ELSE SUBSTRING((LTRIM(RTRIM(CL.APELLIDO)) + ' ' + LTRIM(RTRIM(CL.NOMBRE))),0,80) " & vbNewLine & _
"                  End " & vbNewLine & _
"          End " & vbNewLine & _
" END AS NOMBRE, " & vbNewLine & _
" '' AS RUCREPRESENTANTELEGAL, " & vbNewLine & _
"        '0' AS DIGITOVERIFICADORLEGAL, " & vbNewLine & _
"        '' AS NOMBREREPRESENTANTELEGAL, " & vbNewLine & _
" 0 AS CANTIDADREGISTROS, " & vbNewLine & _
" LTRIM(RTRIM(STR(0,20,0))) AS MONTOTOTAL, " & vbNewLine & _
" ISNULL(V.TIPOTRANSACCION,1) AS TIPOTRANSACCION, " & vbNewLine & _
" CASE " & vbNewLine & _
"      WHEN   V.CODCLIENTE = @CODCLIENTEGENERAL OR CL.RUC = '' THEN 0 " & vbNewLine & _
"      ELSE " & vbNewLine & _
"          case ltrim(rtrim(TC.NUMTIPOCOMPRO)) " & vbNewLine & _
"              when 'NDD' then 2 " & vbNewLine & _
"              else  ISNULL(V.TIPODOCUMENTO,1) " & vbNewLine & _
"          End " & vbNewLine & _
" END AS TIPODOCUMENTO, " & vbNewLine & _
" /*CASE " & vbNewLine & _
" WHEN V.CODCLIENTE = @CODCLIENTEGENERAL  THEN '0'  " & vbNewLine & _
" ELSE dbo.fnNumeroFacturaVenta(V.CODCONVENTAS) " & vbNewLine & _
" END*/ dbo.fnNumeroFacturaVenta(V.CODCONVENTAS)  AS NUMVENTA, " & vbNewLine & _
"" & vbNewLine & _
" CONVERT(VARCHAR(10),V.FECCOMPROBANTE,103) AS FECHAVENTA, " & vbNewLine & _
" ISNULL((SELECT LTRIM(RTRIM(STR(SUM(GRAVADAINF),20,0))) FROM IVA_VENTA IV WHERE IV.CODCONVENTAS = V.CODCONVENTAS AND IV.NUMIVA = '10'),0) AS TOTALVENTA10, " & vbNewLine & _
" ISNULL((SELECT LTRIM(RTRIM(STR(SUM(IVAINF),20,0))) FROM IVA_VENTA IV WHERE IV.CODCONVENTAS = V.CODCONVENTAS AND IV.NUMIVA = '10'),0) AS TOTALIVA10, " & vbNewLine & _
" ISNULL((SELECT LTRIM(RTRIM(STR(SUM(GRAVADAINF),20,0))) FROM IVA_VENTA IV WHERE IV.CODCONVENTAS = V.CODCONVENTAS AND IV.NUMIVA = '5'),0) AS TOTALVENTA5, " & vbNewLine & _
" ISNULL((SELECT LTRIM(RTRIM(STR(SUM(IVAINF),20,0))) FROM IVA_VENTA IV WHERE IV.CODCONVENTAS = V.CODCONVENTAS AND IV.NUMIVA = '5'),0) AS TOTALIVA5, " & vbNewLine & _
" LTRIM(RTRIM(STR(ISNULL(V.IMPORTEEXENTA*V.COTIZACION1,0),18,0))) AS IMPORTEEXENTA , " & vbNewLine & _
" ISNULL(V.MODALIDADPAGO,'10') AS CONDICIONVENTA " & vbNewLine & _
" , CASE VE.MODALIDADPAGO WHEN 0 THEN 1 WHEN 1 THEN 2 END AS CONDICION " & vbNewLine & _
" , (SELECT COUNT(FC.CODVENTA) FROM FACTURACOBRAR FC WHERE FC.CODVENTA = V.CODVENTA) AS CANTCUOTAS " & vbNewLine & _
" , ISNULL(VE.TIMBRADO,'') AS NROTIMBRADO " & vbNewLine & _
" FROM CLIENTES CL INNER JOIN CONVENTAS V ON CL.CODCLIENTE = V.CODCLIENTE " & vbNewLine & _
" INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine & _
" INNER JOIN VENTAS VE ON VE.CODVENTA = V.CODVENTA " & vbNewLine & _
" WHERE V.ANULADO = 0 AND V.FECCOMPROBANTE BETWEEN @FECHA1 AND @FECHA2  AND TC.OTROS = 0  " & vbNewLine & _
" /* DEVOLUCIONES DE COMPRAS */" & vbNewLine & _
"       UNION ALL" & vbNewLine & _
" SELECT 2 AS TIPO, " & vbNewLine & _
" RTRIM(LTRIM(CAST(YEAR(@FECHA2) AS VARCHAR(4)))) + REPLICATE('0', 2 - LEN(RTRIM(LTRIM(CAST(MONTH(@FECHA2) AS VARCHAR(2))))) )" & _
" + RTRIM(LTRIM(CAST(MONTH(@FECHA2) AS VARCHAR(2)))) AS PERIODO, " & vbNewLine & _
" @TIPOREPORTE AS TIPOREPORTE, " & vbNewLine & _
" @TIPOINFORMACION AS TIPOINFORMACION, " & vbNewLine & _
" @CODIGOFORMULARIO  AS CODIGOFORMULARIO,  " & vbNewLine & _
" SUBSTRING(RTRIM(LTRIM(CL.RUC)),1,LEN(RTRIM(LTRIM(CL.RUC))) - 1)  AS RUC, " & vbNewLine & _
" REPLACE(SUBSTRING(CL.RUC,LEN(RTRIM(LTRIM(CL.RUC))),1),'-','')  AS DIGITOVERIFICADOR, " & vbNewLine & _
" SUBSTRING((LTRIM(RTRIM(CL.APELLIDO)) + ' ' + LTRIM(RTRIM(CL.NOMBRE))),0,80)  AS NOMBRE, " & vbNewLine & _
" '' AS RUCREPRESENTANTELEGAL, " & vbNewLine & _
" '0' AS DIGITOVERIFICADORLEGAL, " & vbNewLine & _
" '' AS NOMBREREPRESENTANTELEGAL, " & vbNewLine & _
" 0 AS CANTIDADREGISTROS, " & vbNewLine & _
" LTRIM(RTRIM(STR(0,18,0))) AS MONTOTOTAL, " & vbNewLine & _
" 1 AS TIPOTRANSACCION, " & vbNewLine & _
" 3  AS TIPODOCUMENTO, " & vbNewLine & _
" dbo.fnNumeroFacturaDevolucionCompra(DV.CODDEVOLUCION) AS NUMVENTA, " & vbNewLine & _
" CONVERT(VARCHAR(10),DV.FECHADEVOLUCION,103) AS FECHACOMPRA,  " & vbNewLine & _
" LTRIM(RTRIM(STR((ISNULL((SELECT SUM((DVD.COSTOBRUTO * DVD.CANTIDADDEVUELTA) - (DVD.COSTOBRUTO * DVD.CANTIDADDEVUELTA / I.COHEFICIENTE * I.PORCENTAJEIVA / 100)) " & vbNewLine & _
" FROM DEVOLUCIONCOMPRADETALLE DVD " & vbNewLine & _
" INNER JOIN PRODUCTOS P ON DVD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
" INNER JOIN IVA I ON DVD.IVA = I.PORCENTAJEIVA " & vbNewLine & _
" WHERE DVD.CODDEVOLUCION = DV.CODDEVOLUCION AND DVD.IVA = 10), 0) * DV.COTIZACION1),20,0)))  AS TOTALCOMPRA10, " & vbNewLine & _
" LTRIM(RTRIM(STR((ISNULL((SELECT SUM(DVD.COSTOBRUTO * DVD.CANTIDADDEVUELTA / I.COHEFICIENTE * I.PORCENTAJEIVA / 100) " & vbNewLine & _
" FROM DEVOLUCIONCOMPRADETALLE DVD " & vbNewLine & _
" INNER JOIN PRODUCTOS P ON DVD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
" INNER JOIN IVA I ON DVD.IVA = I.PORCENTAJEIVA " & vbNewLine & _
" WHERE DVD.CODDEVOLUCION = DV.CODDEVOLUCION AND DVD.IVA = 10), 0) * DV.COTIZACION1),20,0))) AS TOTALIVA10, " & vbNewLine & _
" LTRIM(RTRIM(STR((ISNULL((SELECT SUM((DVD.COSTOBRUTO * DVD.CANTIDADDEVUELTA) - (DVD.COSTOBRUTO * DVD.CANTIDADDEVUELTA / I.COHEFICIENTE * I.PORCENTAJEIVA / 100)) " & vbNewLine & _
" FROM DEVOLUCIONCOMPRADETALLE DVD " & vbNewLine & _
" INNER JOIN PRODUCTOS P ON DVD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
" INNER JOIN IVA I ON DVD.IVA = I.PORCENTAJEIVA " & vbNewLine & _
" WHERE DVD.CODDEVOLUCION = DV.CODDEVOLUCION AND DVD.IVA = 5), 0) * DV.COTIZACION1),20,0))) AS TOTALCOMPRA5, " & vbNewLine & _
" LTRIM(RTRIM(STR((ISNULL((SELECT SUM(DVD.COSTOBRUTO * DVD.CANTIDADDEVUELTA / I.COHEFICIENTE * I.PORCENTAJEIVA / 100) " & vbNewLine & _
" FROM DEVOLUCIONCOMPRADETALLE DVD " & vbNewLine & _
" INNER JOIN PRODUCTOS P ON DVD.CODPRODUCTO = P.CODPRODUCTO " & vbNewLine & _
" INNER JOIN IVA I ON DVD.IVA = I.PORCENTAJEIVA " & vbNewLine & _
" WHERE DVD.CODDEVOLUCION = DV.CODDEVOLUCION AND DVD.IVA = 5), 0) * DV.COTIZACION1),20,0))) AS TOTALIVA5, " & vbNewLine & _
" LTRIM(RTRIM(STR(ISNULL(DV.TOTALEXENTA * DV.COTIZACION1,0),20,0))) AS IMPORTEEXENTA, " & vbNewLine & _
" '10' AS CONDICIONVENTA " & vbNewLine & _
" ,1 AS CONDICION, 0 AS CANTCUOTAS, ISNULL(DV.NROTIMBRADO,'') AS NROTIMBRADO " & vbNewLine & _
" FROM DEVOLUCIONCOMPRA DV " & vbNewLine & _
" INNER JOIN SUCURSAL SU ON DV.CODSUCURSAL = SU.CODSUCURSAL " & vbNewLine & _
" INNER JOIN PROVEEDOR CL ON DV.CODPROVEEDOR = CL.CODPROVEEDOR " & vbNewLine & _
" INNER JOIN TIPOCOMPROBANTE TC ON DV.CODCOMPROBANTE = TC.CODCOMPROBANTE " & vbNewLine & _
" INNER JOIN MONEDA M ON DV.CODMONEDA = M.CODMONEDA " & vbNewLine & _
" WHERE DV.FECHADEVOLUCION BETWEEN @FECHA1 AND @FECHA2 " & vbNewLine & _
" AND DV.CODEMPRESA = @CODEMPRESA " & vbNewLine & _
" ORDER BY TIPO   "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            ' CommandTimeout 0 lets this report run with no time limit. The setting stays on the
            ' shared cmd for later methods until DsRecorrerDetalleTipoIngreso replaces cmd with a
            ' new command.
            cmd.CommandTimeout = 0
            cmd.Parameters.AddWithValue("@FECHADESDE", If(fecha_desde, ""))
            cmd.Parameters.AddWithValue("@FECHAHASTA", If(fecha_hasta, ""))
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Finally
            cmd.Parameters.Clear()
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Loads one service order header with its document type, client, branch and technician, by OT
    ''' code and company. Errors are swallowed and give an empty table. dt is replaced with a new
    ''' table here, so tables returned earlier are not cleared.
    ''' </summary>
    Public Function CargarOT(ByVal Codigo As Long, ByVal Codempresa As Long) As DataTable
        dt = New DataTable
        ser.Abrir(sqlc)
        Try
            sql = ""
            ' The company and OT filters sit in the ON clause of the last INNER JOIN rather than
            ' in a WHERE clause. For inner joins, the rows returned are the same.
            sql = " SELECT OT.CODOT, " & _
 " OT.CODCOMPROBANTE AS CODCOMPROBANTE, " & _
 " RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & _
 " RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
 " OT.CODCLIENTE AS CODCLIENTE, " & _
 " RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & _
 " RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE) AS CLIENTE, " & _
 " OT.CODSUCURSAL AS CODSUCURSAL, " & _
 " RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
 " RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
 " OT.CODTECNICO AS CODTECNICO, " & _
 " RTRIM(T.NUMTECNICO) AS NUMTECNICO, " & _
 " RTRIM(T.DESTECNICO) AS DESTECNICO, " & _
 " OT.NUMOT AS NUMOT, " & _
 " CONVERT(VARCHAR(10),OT.FECHAMOVIMIENTO,103) AS FECHAMOVIMIENTO, " & _
 " CONVERT(VARCHAR(10),OT.FECHAPROCESO,103) AS FECHAPROCESO, " & _
 " RTRIM(OT.OBSERVACION) AS OBSERVACION, " & _
 " OT.MARCA AS MARCA, " & _
 " OT.MODELO AS MODELO, " & _
 " OT.ESN AS ESN " & _
 " FROM OTCABECERA OT INNER JOIN TIPOCOMPROBANTE TC ON OT.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
 " INNER JOIN CLIENTES CL ON OT.CODCLIENTE = CL.CODCLIENTE " & _
 " INNER JOIN SUCURSAL S ON OT.CODSUCURSAL = S.CODSUCURSAL " & _
 " INNER JOIN OTTECNICO T ON OT.CODTECNICO = T.CODTECNICO " & _
 " AND OT.CODEMPRESA =  " & Codempresa & "  AND OT.CODOT  =  " & Codigo & " "
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Returns product, barcode and transferred quantity for every line of the transfer whose code
    ''' is passed. dt is replaced with a new table, as in CargarOT.
    ''' </summary>
    Public Function CargarASR(ByVal Codigo As Long, ByVal Codempresa As Long) As DataTable
        dt = New DataTable
        ser.Abrir(sqlc)
        Try
            sql = ""
            sql = "SELECT TD.CODPRODUCTO AS CODPRODUCTO, " & _
            "RTRIM(PR.CODIGOBARRA) AS CODIGOBARRA, " & _
            "TD.CANTIDADTRANFERENCIA AS CANTIDAD " & _
            "FROM TRANSFERENCIASDETALLE TD " & _
            "INNER JOIN PRODUCTOS PR ON TD.CODPRODUCTO = PR.CODPRODUCTO WHERE TD.CODTRANSFERENCIA = " & Codigo & "  "
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns a reader with one row: the total IMPORTE of the OT's labour lines with ESTADO 0, or
    ''' 0 when there are none. It runs on the shared connection, so the caller must close it.
    ''' </summary>
    Public Function ObtenerManoObra(ByVal CodOt As Long) As SqlClient.SqlDataReader
        ser.Abrir(sqlc)
        Try
            sql = ""
            sql = "SELECT ISNULL(SUM(IMPORTE),0) AS IMPORTE FROM OTMANOOBRA WHERE CODOT = " & CodOt & "  AND ESTADO = 0 "
            cmd.Connection = sqlc
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Lists every product and quantity in the material requests linked to one OT. It runs on a
    ''' private connection that closes when the returned reader is closed.
    ''' </summary>
    Public Function ObtenerPedidosMateriales(ByVal CodOt As Long) As SqlClient.SqlDataReader
        Dim cmd1 As New SqlClient.SqlCommand
        Dim sqlc1 As New SqlClient.SqlConnection
        ser.Abrir(sqlc1)
        Try
            sql = ""
            sql = "SELECT PD.CODPRODUCTO AS CODPRODUCTO, " & _
            "PD.CANTIDAD AS CANTIDAD, PC.CODOTPEDIDO AS CODOTPEDIDO " & _
            "FROM OTPEDIDODETALLE PD, OTPEDIDOCABECERA PC WHERE PD.CODOTPEDIDO = PC.CODOTPEDIDO AND PC.CODOT = " & CodOt & "  "
            cmd1.Connection = sqlc1
            cmd1.CommandText = sql
            dr = cmd1.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Lists the company's sales with seller, branch, document type, print state and currency,
    ''' ordered by NUMVENTA. It uses a private connection that closes with the reader.
    ''' </summary>
    Public Function ObtenerFacturas(ByVal condicion As String, ByVal Empcodigo As Long) As SqlClient.SqlDataReader
        Dim cmd1 As New SqlClient.SqlCommand
        Dim sqlc1 As New SqlClient.SqlConnection
        ser.Abrir(sqlc1)
        Try
            sql = ""
            ' condicion is inserted between the company filter and ORDER BY. It must start with
            ' AND, or be empty, and may use the aliases V and VEN.
            sql = "SELECT V.CODVENTA AS CODVENTA, V.NUMVENTA AS NUMVENTA, ISNULL(V.CODVENDEDOR,0) AS CODVENDEDOR, ISNULL(VEN.NUMVENDEDOR, '') AS NUMVENDEDOR, V.CODSUCURSAL AS CODSUCURSAL, V.CODCOMPROBANTE AS CODCOMPROBANTE, ISNULL(V.ESTADOIMPRESION, 0) AS ESTADOIMPRESION, V.CODMONEDA AS CODMONEDA FROM VENTAS V INNER JOIN VENDEDOR VEN ON V.CODVENDEDOR = VEN.CODVENDEDOR WHERE V.CODEMPRESA = " & Empcodigo & " " & condicion & " ORDER BY V.NUMVENTA "
            cmd1.Connection = sqlc1
            cmd1.CommandText = sql
            dr = cmd1.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
        Return dr
    End Function

    ''' <summary>
    ''' Returns a reader over the serial details of one transfer and product. orden selects the
    ''' source: 0 gives number ranges, 1 gives SIM cards, and any other value gives equipment. Each
    ''' source has its own column set, so the caller must read columns to match the orden it passed.
    ''' </summary>
    Public Function ObtenerSubDetalles(ByVal codigo As Long, ByVal orden As Integer, ByVal codproducto As Long) As SqlClient.SqlDataReader
        Dim cmd1 As New SqlClient.SqlCommand
        Dim sqlc1 As New SqlClient.SqlConnection
        ser.Abrir(sqlc1)
        Try
            sql = ""
            If orden = 0 Then
                sql = "SELECT R.CODPRODUCTO AS CODPRODUCTO, R.RANGO1 AS RANGO1, R.RANGO2 AS RANGO2, R.CANTIDAD AS CANTIDAD " & _
                "FROM TRANSFERENCIASDETALLERANGOS R WHERE R.CODTRANSFERENCIA = " & codigo & " AND R.CODPRODUCTO  = " & codproducto & " "
            ElseIf orden = 1 Then
                sql = "SELECT S.CODSIMCARD AS CODSIMCARD, S.NUMSINCARD AS NUMSIMCARD, S.CODSUCURSAL AS CODSUCURSAL, S.CODPRODUCTO  AS CODPRODUCTO FROM SIMCCARDSTOCK S WHERE S.CODTRANSFERENCIA = " & codigo & " AND S.CODPRODUCTO = " & codproducto & " "
            Else
                sql = "SELECT E.CODEQUIPO AS CODEQUIPO, E.ESN AS ESN, E.CODPRODUCTO AS CODPRODUCTO, E.CODSUCURSAL AS CODSUCURSAL FROM EQUIPOSSTOCK E WHERE E.CODTRANSFERENCIA = " & codigo & " AND E.CODPRODUCTO  = " & codproducto & " "
            End If
            cmd1.Connection = sqlc1
            cmd1.CommandText = sql
            dr = cmd1.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
        Return dr
    End Function
    ''' <summary>
    ''' Rewrites a sale's document type, number and client, then logs the change, in one
    ''' transaction. It returns -1 on commit and 0 on any failure, like MODIFICAR_GIROS.
    ''' </summary>
    Public Function MODIFICAR_CABECERA(ByVal CODVENTA As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codSucursal As Integer, ByVal detcobranza As DataTable, ByRef dtFormaCobro As DataTable, ByRef dtCheque As DataTable, ByVal dtTarjeta As DataTable, ByVal dtNotaCredito As DataTable, ByVal modalidad As String, ByVal codComprobante As Integer, ByVal numVenta As String, ByVal fechaVenta As Date, ByVal horaventa As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal codMoneda As Long, ByVal vuelto As String, ByVal numCaja As Long, ByVal codCliente As Long) As Long

        'abre conx por db     
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarCobro")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The same @NUMVENTA value is written to both NUMVENTA and NUMVENTATIMBRADO, so the
            ' two numbers stay equal after this change.
            sql = "UPDATE VENTAS SET CODCOMPROBANTE = " & codComprobante & ", " & vbNewLine & _
            " NUMVENTA = @NUMVENTA, CODCLIENTE = " & codCliente & ", " & vbNewLine & _
            " NUMVENTATIMBRADO = @NUMVENTA  WHERE CODVENTA = " & CODVENTA & " "

            If sql <> "" Then
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@NUMVENTA", If(numVenta, ""))
                cmd.ExecuteNonQuery()
                ' The parameter is removed before cmd is passed to the audit call, so that call
                ' starts from a command with no parameters.
                cmd.Parameters.Clear()
            End If

            'insertamos auditoria   

            auditoria.InsertarMovimiento("Ventas", funcion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codSucursal, codEmpresa), funcion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codComprobante, codEmpresa) & "  ", numVenta, funcion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codMoneda, codEmpresa), cotizacion1, cotizacion2, fechaVenta, Now.ToShortDateString, "", "", "", 0, 1, 0, codUsuario, codEmpresa, cmd)

            'ejecutamos todos los metodos     
            myTrans.Commit()
            Return -1

        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("ModificarCobro")
            Catch ex1 As SqlClient.SqlException
                MsgBox(ex1.ToString)
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            Return 0
        Finally
            cmd.Parameters.Clear()
            sqlc.Close()
            ser.Cerrar(sqlc)
        End Try
    End Function

    Public Function CargarDsn_MODIFICADO(ByVal codventa As Long) As DataTable
        Dim dts As New DataTable("detDsn")
        dts.Rows.Clear()
        ser.Abrir(sqlc)
        cmd.Connection = sqlc
        Try
            sql = ""
            sql = "SELECT E.ESN AS ESN, 1 AS CANTIDAD, TD.CODPRODUCTO, TD.CODSUCURSAL, TDD.CODEQUIPO FROM VENTASDETALLE TD,VENTASSUBDETALLE TDD ,EQUIPOSSTOCK E WHERE TD.CODVENTA = TDD.CODVENTA AND TD.CODPRODUCTO = " & _
            "TDD.CODPRODUCTO AND TDD.CODEQUIPO = E.CODEQUIPO AND TD.CODVENTA = " & codventa & " "
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dts)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dts
    End Function

    ''' <summary>
    ''' Adds one REIMPRESION row for the sale with codUsuario as the authorizing user and a NULL
    ''' reprinting user, in its own transaction. Insertar_reimpresion_venta writes the same row with
    ''' the two user columns swapped. It returns -1 on commit and 0 on failure.
    ''' </summary>
    Public Function Insertar_reimpresion(ByVal codVenta As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codSucursal As Integer, ByVal codComprobante As Integer, ByVal numVenta As String) As Long

        Dim codigo As String = "NULL"
        'abre conx por db     
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarReimpresion")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The new code is the current maximum plus one, or 1 when the table is empty; for
            ' example, a maximum of 41 gives 42. The codigo variable still holds "NULL" here, so
            ' it is spliced into the VALUES list as a SQL NULL.
            sql = "DECLARE @CODIGO AS NUMERIC(18) " & _
            "SET @CODIGO = (SELECT ISNULL(MAX(CODREIMPRESION), 0) + 1 FROM REIMPRESION) " & _
            "INSERT INTO REIMPRESION(CODREIMPRESION, CODSUCURSAL, CODUSUAUTORIZA, CODUSUREIMPRIME, codEmpresa, codVenta,FECGRA)" & _
            "VALUES (@CODIGO, " & codSucursal & ", " & codUsuario & ", " & codigo & ", " & codEmpresa & ",  " & codVenta & ", GETDATE()) "
            cmd.CommandText = sql
            ' The batch contains only DECLARE, SET and INSERT, so the reader has no rows. The
            ' assignment to codigo is skipped, and the reader is closed before Commit, which needs
            ' the connection free.
            dr = cmd.ExecuteReader()
            If dr.HasRows Then
                dr.Read()
                codigo = dr.Item("CODIGO")
            End If
            dr.Close()
            'ejecutamos todos los metodos     
            myTrans.Commit()
            Return -1
        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarReimpresion")
            Catch ex1 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            MsgBox(ex.ToString)
            Return 0
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Same insert as Insertar_reimpresion, but the authorizing user is NULL and codUsuario goes
    ''' into CODUSUREIMPRIME. Both methods use the same transaction name.
    ''' </summary>
    Public Function Insertar_reimpresion_venta(ByVal codVenta As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codSucursal As Integer, ByVal codComprobante As Integer, ByVal numVenta As String) As Long

        Dim codigo As String = "NULL"
        'abre conx por db     
        ser.Abrir(sqlc)
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarReimpresion")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            ' The next code is again computed as MAX(CODREIMPRESION) + 1 inside the transaction.
            ' The literal NULL from codigo fills the authorizing-user column.
            sql = "DECLARE @CODIGO AS NUMERIC(18) " & _
            "SET @CODIGO = (SELECT ISNULL(MAX(CODREIMPRESION), 0) + 1 FROM REIMPRESION) " & _
            "INSERT INTO REIMPRESION(CODREIMPRESION, CODSUCURSAL, CODUSUAUTORIZA, CODUSUREIMPRIME, codEmpresa, codVenta,FECGRA)" & _
            "VALUES (@CODIGO, " & codSucursal & ", " & codigo & ", " & codUsuario & ", " & codEmpresa & ",  " & codVenta & ", GETDATE()) "
            cmd.CommandText = sql
            dr = cmd.ExecuteReader()
            If dr.HasRows Then
                dr.Read()
                codigo = dr.Item("CODIGO")
            End If
            dr.Close()
            'ejecutamos todos los metodos     
            myTrans.Commit()
            Return -1
        Catch ex As Exception
            Try
                myTrans.Rollback("InsertarReimpresion")
            Catch ex1 As Exception
                If Not myTrans.Connection Is Nothing Then
                    Return 0
                End If
            End Try
            MsgBox(ex.ToString)
            Return 0
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Sets ESTADOIMPRESION to 1 for one sale in its own transaction; AutorizarReimpresion sets it
    ''' back to 0. It returns False after any failure, whether or not Rollback succeeds.
    ''' </summary>
    Public Function Deshabilitar_Reimpresion(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, ByVal codcomprobante As Long, ByVal codempresa As Long, ByVal codusuario As Long) As Boolean
        Dim estado As Integer = 1
        ser.Abrir(sqlc)
        Dim myTrans As SqlClient.SqlTransaction
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "Deshabilitar_Reimpresion")
        cmd.Connection = sqlc
        cmd.Transaction = myTrans
        Try
            sql = ""
            sql = "UPDATE VENTAS SET ESTADOIMPRESION = '" & estado & "' WHERE CODVENTA = " & cod_venta & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            myTrans.Commit()
            Return True
        Catch ex As Exception
            Try
                myTrans.Rollback("Deshabilitar_Reimpresion")
            Catch ex1 As SqlClient.SqlException
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Loads one pedido header with its client, currency, seller, branch, document type and price
    ''' list. The local dtDescripcion hides the field of the same name, so each call gets a new
    ''' table. Errors are swallowed and give an empty table.
    ''' </summary>
    Public Function RecorrerDescripcionPedido(ByVal codPedido As Long) As DataTable
        ser.Abrir(sqlc)
        ' The INNER JOIN to TIPOLISTA means a pedido whose CODLISTA has no TIPOLISTA row returns
        ' nothing.
        Dim dtDescripcion As New DataTable("DESCRIPCION")
        sql = ""
        sql = "SELECT P.CODPEDIDO, P.CODCLIENTE, P.CODMONEDA, P.CODCOMPROBANTE, P.CODSUCURSAL, CONVERT(VARCHAR(10), P.FECHAPEDIDO, 103) AS FECHAPEDIDO," & _
            " P.TOTALEXENTA, P.TOTALGRAVADA, P.TOTALIVA, P.TOTALDESCUENTO, P.COTIZACION1, P.COTIZACION2, P.NUMPEDIDO, P.FECGRA, " & _
            "P.TIPOPEDIDO, P.MODALIDADPAGO, P.CODVENDEDOR,  RTRIM(VD.NUMVENDEDOR) AS NUMVENDEDOR, RTRIM(VD.DESVENDEDOR) AS DESVENDEDOR, " & _
            "RTRIM(C.NUMCLIENTE) AS NUMCLIENTE, (RTRIM(C.APELLIDO)+', ' + RTRIM(C.NOMBRE)) AS NOMBRECLIENTE, " & _
            "RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " & _
            "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " & _
            "RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, P.PORCENTAJEDESCUENTO, P.ESTADO, P.TIPOPRECIO, P.DIRENVIO, " & _
            " /* RTRIM(CP.NUMCONDICION) AS NUMCONDICION, P.CODCONDICION, RTRIM(CP.DESCONDICION) AS DESCONDICION, */" & _
            " RTRIM(TL.NUMLISTA) AS NUMLISTA, P.CODLISTA, RTRIM(TL.DESLISTA) AS DESLISTA " & _
            "FROM PEDIDO P INNER JOIN CLIENTES C ON P.CODCLIENTE = C.CODCLIENTE " & _
            "INNER JOIN MONEDA M ON P.CODMONEDA = M.CODMONEDA " & _
            "INNER JOIN VENDEDOR VD ON P.CODVENDEDOR = VD.CODVENDEDOR " & _
            "INNER JOIN SUCURSAL S ON P.CODSUCURSAL = S.CODSUCURSAL " & _
            "INNER JOIN TIPOCOMPROBANTE TC ON P.CODCOMPROBANTE = TC.CODCOMPROBANTE " & _
             " /*INNER JOIN CONDICIONPAGO CP ON P.CODCONDICION = CP.CODCONDICION */" & _
            " INNER JOIN TIPOLISTA TL ON P.CODLISTA = TL.CODLISTA " & _
            " /*INNER JOIN USUARIO U ON U.CODUSUARIO = P.CODUSUARIO */" & _
            " WHERE P.CODPEDIDO = " & codPedido


        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtDescripcion)
        Catch
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion
    End Function

    ''' <summary>
    ''' Fills the shared dtrDetalle with a pedido's lines in LINEANUMERO order, including the VAT
    ''' coefficient and percentage. The line discount appears twice, as DESC and as DESCUENTOLINEA.
    ''' </summary>
    Public Function RecorrerDetallePedido(ByVal codPedido As Long) As DataTable
        ser.Abrir(sqlc)
        dtrDetalle.Rows.Clear()
        sql = ""
        sql = "SELECT V.CODPEDIDO, V.CODPRODUCTO, V.CANTIDADPEDIDO, ISNULL(V.COSTOPROMEDIO,0) AS COSTOPROMEDIO, " & _
                  "V.PRECIOVENTABRUTO, V.PRECIOVENTANETO, V.PRECIOVENTALISTA, V.COSTOULTIMO, V.IVA, V.[DESC], V.PORCENCOMI, " & _
                  "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, " & _
                  "P.CODMONEDA, P.CODIVA, I.COHEFICIENTE, V.[DESC] AS DESCUENTOLINEA, V.LINEANUMERO, I.PORCENTAJEIVA " & _
                  "FROM PEDIDODETALLE V INNER JOIN PRODUCTOS P ON V.CODPRODUCTO = P.CODPRODUCTO " & _
                  "INNER JOIN IVA I ON I.CODIVA = P.CODIVA " & _
                  "WHERE V.CODPEDIDO = " & codPedido & " ORDER BY V.LINEANUMERO"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtrDetalle)
        Catch
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtrDetalle
    End Function

    ''' <summary>
    ''' Lists the expiry dates and lots of a product at a branch that still have a positive
    ''' quantity, refilling the shared dtrDetalleVencimientos.
    ''' </summary>
    Public Function RecorrerDetalleVencimientos(ByVal codproducto As Long, ByVal codsucursal As Long) As DataTable
        ser.Abrir(sqlc)
        dtrDetalleVencimientos.Rows.Clear()
        sql = ""
        ' The date is returned twice. fechavcto is dd/mm/yyyy text for display, and FECHAORDEN
        ' keeps the datetime, so the latest expiry comes first. Sorting on the text would order by
        ' day number first.
        sql = "SELECT ISNULL(PS.CANTIDAD,0) AS CANTIDAD,  CONVERT(varchar, FECHAVCTO, 103) as fechavcto, isnull(lote, '') as lote, FECHAVCTO AS FECHAORDEN  " & vbNewLine & _
            "FROM PRODUCTOSUCURSALVENCIMIENTO PS WHERE PS.CODPRODUCTO = " & codproducto & " " & vbNewLine & _
            "AND PS.CODSUCURSAL = " & codsucursal & " and CANTIDAD > 0  ORDER BY FECHAORDEN DESC "
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtrDetalleVencimientos)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtrDetalleVencimientos
    End Function

    ''' <summary>
    ''' Lists the pending (ESTADO 'P') uncovered pedido lines of a client whose product has stock
    ''' above zero at the branch. Each line gets its prices, cost and discount from the matching
    ''' PEDIDODETALLE line, with 0 when there is none.
    ''' </summary>
    Public Function DsDetallePedidoNoCubierto(ByVal codigoCliente As String, ByVal codigoSucursal As Long, ByVal CodEmpresa As String) As DataTable


        Dim dts As New DataTable("detPedidoNo")
        dts.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' A product with no PRODUCTOSUCURSAL row for the branch makes the stock subquery NULL, and
        ' NULL > 0 is not true, so that line is left out. If a pedido holds the same product on
        ' two lines, the PEDIDODETALLE subqueries return more than one value and SQL Server raises
        ' an error, which this method shows in a message box.
        sql = "
SELECT
0 AS LIN, 
RTRIM(PRO.CODIGOBARRA) AS CODIGOBARRA, 
RTRIM(PRO.DESPRODUCTO) AS DESPRODUCTO, 
PDN.CODPRODUCTO,PDN.CODPEDIDO,
PDN.CANTIDADPEN, PDN.ESTADO, 
CONVERT(DATETIME,PRE.FECHAPEDIDO,103) AS FECHAPEDIDO,
(select PS.CANTIDAD from PRODUCTOSUCURSAL PS where PS.CODPRODUCTO = PRO.CODPRODUCTO and PS.CODSUCURSAL = " & codigoSucursal & ") as CANTIDADDIS,
PRO.CODMONEDA, PRO.CODPRODUCTO, 
I.PORCENTAJEIVA AS IVA, I.COHEFICIENTE,  
ISNULL((SELECT PRECIOVENTABRUTO FROM PEDIDODETALLE PED WHERE PED.CODPEDIDO = PRE.CODPEDIDO AND PED.CODPRODUCTO = PDN.CODPRODUCTO),0) AS PRECIOVENTABRUTO, 
ISNULL((SELECT COSTOULTIMO FROM PEDIDODETALLE PED WHERE PED.CODPEDIDO = PRE.CODPEDIDO AND PED.CODPRODUCTO = PDN.CODPRODUCTO),0) AS COSTOULTIMO, 
ISNULL((SELECT [DESC] FROM PEDIDODETALLE PED WHERE PED.CODPEDIDO = PRE.CODPEDIDO AND PED.CODPRODUCTO = PDN.CODPRODUCTO),0) AS DESCUENTO, 
ISNULL((SELECT PRECIOVENTALISTA FROM PEDIDODETALLE PED WHERE PED.CODPEDIDO = PRE.CODPEDIDO AND PED.CODPRODUCTO = PDN.CODPRODUCTO),0) AS PRECIOVENTALISTA, 
ISNULL((SELECT PORCENCOMI FROM PEDIDODETALLE PED WHERE PED.CODPEDIDO = PRE.CODPEDIDO AND PED.CODPRODUCTO = PDN.CODPRODUCTO),0) AS PORCENCOMI, 
ISNULL((SELECT COSTOPP FROM PRODUCTOS PRO WHERE PDN.CODPRODUCTO = PRO.CODPRODUCTO),0) AS COSTOPP 
FROM PEDIDONOCUBIERTO PDN 
INNER JOIN PRODUCTOS PRO ON PDN.CODPRODUCTO = PRO.CODPRODUCTO 
INNER JOIN PEDIDO PRE ON PDN.CODPEDIDO = PRE.CODPEDIDO
INNER JOIN IVA I ON PRO.CODIVA = I.CODIVA 
WHERE PRE.CODCLIENTE = @CODCLIENTE AND PDN.ESTADO = 'P' 
	   AND (select PS.CANTIDAD from PRODUCTOSUCURSAL PS where PS.CODPRODUCTO = PRO.CODPRODUCTO
							and PS.CODSUCURSAL = " & codigoSucursal & ") > 0
"

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.AddWithValue("@CODCLIENTE", If(codigoCliente, ""))
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dts)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            cmd.Parameters.Clear()
            ser.Cerrar(sqlc)
        End Try
        Return dts
    End Function

    ''' <summary>
    ''' Lists the accounting lines of VENTASTIPOINGRESO for the sale code passed in CodCompra, with
    ''' account, branch, expense type and cost centre. TIPOMOVIMIENTO 0 is labelled DEBE and any
    ''' other value HABER.
    ''' </summary>
    Public Function DsRecorrerDetalleTipoIngreso(ByVal CodCompra As Long) As DataTable
        'abre el objeto
        dtDetalleIngreso = New DataTable("DETALLE")
        dtDetalleIngreso.Rows.Clear()
        ' A local ser hides the shared one. The connection it returns is still stored in the
        ' shared sqlc field.
        Dim ser As New BD.ABD
        sqlc = ser.Abrir
        sql = ""
        sql = " SELECT CG.CODVENTA AS CODVENTA, " & _
  " ISNULL(CG.CODSUCURSAL,0) AS CODSUCURSAL, " & _
  "CG.CODLINEA AS CODLINEA, " & _
  " CG.IMPORTEEXENTA AS IMPORTEEXENTA, " & _
  "CG.IMPORTEGRAVADA AS IMPORTEGRAVADA, " & _
  " PL.CODPLANCUENTA AS CODPLANCUENTA, " & _
  "PL.NUMPLANCUENTA AS NUMPLANCUENTA, " & _
  " RTRIM(PL.DESPLANCUENTA) AS DESPLANCUENTA, " & _
  " ISNULL(TG.CODTIPOGASTODET, 0) AS CODTIPOGASTO, " & _
  " ISNULL(RTRIM(TG.NUMTIPOGASTODET),'') AS NUMTIPOGASTO, " & _
  " ISNULL(RTRIM(S.NUMSUCURSAL),'') AS NUMSUCURSAL, ISNULL(TG.DESTIPOGASTODET, '') AS DESTIPOGASTO, CG.TIPOMOVIMIENTO AS MOVIMIENTO, " & _
  " CASE WHEN CG.TIPOMOVIMIENTO = 0 THEN 'DEBE' ELSE 'HABER' END AS DESMOVIMIENTO, " & _
  " ISNULL(CG.CODCENTRO, 0) AS CODCENTRO, ISNULL(RTRIM(CC.NUMCENTRO),'') AS NUMCENTRO, " & _
  " ISNULL(RTRIM(CC.DESCENTRO),'') AS DESCENTRO " & _
  " FROM VENTASTIPOINGRESO CG " & _
  " INNER JOIN PLANCUENTAS PL ON CG.CODPLANCUENTA = PL.CODPLANCUENTA " & _
  " LEFT OUTER JOIN SUCURSAL S " & _
  " ON CG.CODSUCURSAL = S.CODSUCURSAL " & _
  " LEFT OUTER JOIN TIPOGASTODET TG ON CG.CODTIPOGASTODET = TG.CODTIPOGASTODET " & _
  " LEFT OUTER JOIN CENTROCOSTO CC ON CG.CODCENTRO = CC.CODCENTRO " & _
  " WHERE CG.CODVENTA = " & CodCompra & " "
        Try
            ' cmd is replaced by a new SqlCommand. Every later method on this instance uses this
            ' command, with no transaction, no parameters and the default timeout.
            cmd = New SqlClient.SqlCommand(sql, sqlc)
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtDetalleIngreso)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDetalleIngreso
    End Function
End Class
