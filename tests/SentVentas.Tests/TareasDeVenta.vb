' Sobre los datos de muestra (sql/datos.sql): ventas 1-3 solo se leen; 4 se anula; 5 se anula sin cuotas y se modifica.
Public Class TareasDeVenta
    ''' <summary>
    ''' xUnit builds a new class instance for each Fact, so every test gets its own Ventas object;
    ''' the database rows it changes are shared, though.
    ''' </summary>
    Private ReadOnly ventas As New SentVentas.Ventas

    <Fact>
    Public Sub Recorrer_y_abrir_una_venta()
        Assert.Equal(5, ventas.DsRecorrerCodigo(1).Rows.Count)
        ' The second argument is raw SQL added to the query, so it must start with " AND " and use
        ' the alias V for the sales table.
        Dim filtrada = ventas.DsRecorrerCodigo(1, " AND V.CODVENTA = 2")
        Assert.Equal("FAC", filtrada.Rows(0)("NUMTIPOCOMPRO"))
        Assert.Equal(1, filtrada.Rows.Count)
        Dim cabecera = ventas.DsRecorrerDescripcion(2).Rows(0)
        ' The expected text depends on FECHAVENTA coming out as day/month/year when it is joined
        ' with the customer and user names.
        Assert.Equal("16/12/2026 CLIENTE, GENERAL ADMIN - Administrador", cabecera("FECHAVENTA") & " " & cabecera("NOMBRECLIENTE") & " " & cabecera("DESUSUARIO"))
        Assert.Equal(1160000D, CDec(cabecera("IMPORTECOBRO")))
        ' Here the filter comes first and the number second, the reverse of DsRecorrerCodigo.
        ' Since "< 3" keeps sales 1 and 2, Rows(1) being 0000002 also checks that the rows are
        ' ordered by sale.
        Dim facturas = Leer(ventas.ObtenerFacturas(" AND V.CODVENTA < 3", 1))
        Assert.Equal("001-001-0000002", facturas.Rows(1)("NUMVENTA"))
        Assert.Equal(2, facturas.Rows.Count)
    End Sub

    <Fact>
    Public Sub Lineas_de_una_venta()
        Dim lineas = Leer(ventas.drDetalle(1))
        Assert.Equal("CELULAR MODELO X1|AURICULAR IMPORTADO", lineas.Rows(0)("DESPRODUCTO") & "|" & lineas.Rows(1)("DESPRODUCTO"))
        Dim agrupadas = Leer(ventas.drDetalleAgrupado(3))
        Assert.Equal(4, agrupadas.Rows.Count)
        Assert.Equal(3D, CDec(agrupadas.Select("CODPRODUCTO = 3")(0)("CANTIDADVENTA")))
        ' dtDetalle names its quantity column CANTIDAD, while drDetalleAgrupado uses
        ' CANTIDADVENTA.
        Assert.Equal(5D, CDec(ventas.dtDetalle(2).Select("CODPRODUCTO = 2")(0)("CANTIDAD")))
    End Sub

    <Fact>
    Public Sub Cuotas_de_una_venta()
        Dim cuotas = ventas.dtFacturaCobrar(1)
        Assert.Equal(2, cuotas.Rows.Count)
        ' VB date literals are always month/day/year, so this is 15 February 2027 whatever the
        ' culture.
        Assert.Equal(#2/15/2027#, CDate(cuotas.Select("CUOTA = 2")(0)("VENCIMIENTO")))
        ' Rows(0) relies on the order in which dtFacturaCobrar returns the installments.
        Assert.Equal(623500D, CDec(cuotas.Rows(0)("IMPORTE")))
    End Sub

    <Fact>
    Public Sub Asientos_de_una_venta()
        ' Account 4 sits on the debit side and account 2 on the credit side of the same entry.
        Dim asientos = ventas.DsRecorrerDetalleTipoIngreso(1)
        Assert.Equal("DEBE", asientos.Select("CODPLANCUENTA = 4")(0)("DESMOVIMIENTO"))
        Assert.Equal("HABER", asientos.Select("CODPLANCUENTA = 2")(0)("DESMOVIMIENTO"))
    End Sub

    <Fact>
    Public Sub Formas_de_cobro_de_un_recibo()
        ' The empty filter makes Compute add up every row. The total, 1160000, is the same as
        ' IMPORTECOBRO for sale 2 above.
        Assert.Equal(1160000D, CDec(Leer(ventas.DsRecorrerFormasCobro(1)).Compute("SUM(IMPORTEFORMACOBRO)", "")))
        ' NUMCHEQUE keeps its leading zeros, so it is compared as text.
        Dim cheque = Leer(ventas.DsRecorrerCheque(1)).Rows(0)
        Assert.Equal("00012345 20/12/2026", cheque("NUMCHEQUE") & " " & cheque("VENCIMIENTO"))
        Assert.Equal("VISA", Leer(ventas.DsRecorrerTarjeta(1)).Rows(0)("DESTARJETA"))
        Assert.Equal("001-001-0000005", Leer(ventas.DsRecorrerNotaCredito(1)).Rows(0)("NUMNOTACREDITO"))
    End Sub

    <Fact>
    Public Sub Anular_una_venta()
        ' Detail and installment tables are read before the sale is cancelled. The amount is
        ' passed as formatted text, "2.233.000", and the 2 in second place is the CODSUCURSAL
        ' checked below.
        Assert.True(ventas.anular(4, 2, ventas.dtDetalle(4), ventas.dtFacturaCobrar(4), 1, 1, "001-002-0000004", 1, "1", "1", "18/12/2026", "GONZALEZ, MARIA", "2.233.000", 1, 2))
        ' Cancelling sale 4 must leave no row for receipt 2 in any of these six cash tables.
        For Each tabla In {"CAJACHEQUESRECIBIDOS", "CAJANOTACREDITO", "CAJATARJETAS", "CAJAFORMACOBRO", "CAJAFACTURASCOBRADAS", "CAJAINGRESOS"}
            Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM " & tabla & " WHERE CODINGRESO = 2")))
        Next
        'el celular mueve stock (5 + 2), la tarjeta no
        Assert.Equal(7D, CDec(Valor("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 1 AND CODSUCURSAL = 2")))
        Assert.Equal(0D, CDec(Valor("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 2 AND CODSUCURSAL = 2")))
        Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM FACTURACOBRAR WHERE CODVENTA = 4")))
        ' A cancelled sale has ESTADO 1 and must not be linked to an order.
        Assert.Equal(1D, CDec(Valor("SELECT ESTADO FROM VENTAS WHERE CODVENTA = 4 AND CODPEDIDO IS NULL")))
        ' The three stock tables together must hold three items back in the free state: ESTADO 0,
        ' no sale, and for SIM cards no phone number.
        Assert.Equal(3L, Valor("SELECT (SELECT COUNT(*) FROM TPYSTOCK WHERE CODTPY = 6 AND ESTADO = 0 AND CODVENTA IS NULL) + " &
                                "(SELECT COUNT(*) FROM SIMCCARDSTOCK WHERE CODSIMCARD = 3 AND ESTADO = 0 AND CODVENTA IS NULL AND NUMCELULAR IS NULL) + " &
                                "(SELECT COUNT(*) FROM EQUIPOSSTOCK WHERE CODEQUIPO = 3 AND ESTADO = 0 AND CODVENTA IS NULL)"))
        Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM VENTASASR WHERE CODVENTA = 4")))
        ' The audit row stores the amount as the number 2233000 taken from "2.233.000".
        ' CANTIDADITEMS is 2, one for each detail line of sale 4.
        Assert.Equal(1L, Valor("SELECT COUNT(*) FROM AUDITORIA WHERE NUMERO = '001-002-0000004' AND SUCURSAL = 'SUCURSAL CENTRO' " &
                               "AND MONEDA = 'GUARANIES' AND IMPORTE = 2233000 AND CANTIDADITEMS = 2 AND INDICADOR3 = 1"))
    End Sub

    <Fact>
    Public Sub Anular_que_falla_a_mitad_no_deja_nada_y_sin_cuotas_anula()
        'una cantidad ilegible hace fallar las existencias después de borrar el recibo 1: todo vuelve atrás
        Dim detalles As New DataTable
        detalles.Columns.Add("cantidad")
        detalles.Columns.Add("CodSucursal")
        detalles.Columns.Add("Codproducto")
        detalles.Rows.Add("uno", 1, 1)
        ' The installments table is empty and the detail table holds the unreadable quantity, so
        ' the call returns False.
        Assert.False(ventas.anular(2, 1, detalles, New DataTable, 1, 1, "001-001-0000002", 1, "1", "1", "16/12/2026", "CLIENTE, GENERAL", "1.155.000", 1, 1))
        ' Receipt 1 still has its four payment rows, showing that the earlier delete was rolled
        ' back.
        Assert.Equal(4L, CLng(Valor("SELECT COUNT(*) FROM CAJAFORMACOBRO WHERE CODINGRESO = 1")))
        Assert.Equal(0D, CDec(Valor("SELECT ESTADO FROM VENTAS WHERE CODVENTA = 2")))
        Assert.Equal(0L, CLng(Valor("SELECT COUNT(*) FROM AUDITORIA WHERE NUMERO = '001-001-0000002'")))
        'la venta 5 no tiene cuotas
        Dim cuotas = ventas.dtFacturaCobrar(5)
        Assert.Equal(0, cuotas.Rows.Count)
        ' An empty installments table is accepted, and the sale is still cancelled.
        Assert.True(ventas.anular(5, 2, ventas.dtDetalle(5), cuotas, 1, 1, "001-002-0000005", 1, "1", "1", "18/12/2026", "CLIENTE, GENERAL", "23.000", 1, 0))
        Assert.Equal(1D, CDec(Valor("SELECT ESTADO FROM VENTAS WHERE CODVENTA = 5")))
    End Sub

    <Fact>
    Public Sub Modificar_envio_cabecera_fecha_y_vendedor()
        ' The last argument is the delivery address, and the method reports success as -1.
        Assert.Equal(-1L, CLng(ventas.MODIFICAR_GIROS(5, 1, 1, 2, Nothing, Nothing, Nothing, Nothing, Nothing, "0", 1, "001-002-0000005", #12/18/2026#, "1", "1", 1, "0", 1, "CALLE PALMA 10")))
        Assert.Equal("CALLE PALMA 10", Valor("SELECT DIRENVIO FROM VENTAS WHERE CODVENTA = 5"))
        Assert.Equal(-1L, CLng(ventas.MODIFICAR_GIROS(5, 1, 1, 2, Nothing, Nothing, Nothing, Nothing, Nothing, "0", 1, "001-002-0000005", #12/18/2026#, "1", "1", 1, "0", 1, Nothing)))
        ' Passing Nothing as the address stores an empty string, not NULL.
        Assert.Equal("", Valor("SELECT DIRENVIO FROM VENTAS WHERE CODVENTA = 5"))
        ' MODIFICAR_CABECERA also takes a time, and its last argument becomes CODCLIENTE.
        Assert.Equal(-1L, CLng(ventas.MODIFICAR_CABECERA(5, 1, 1, 2, Nothing, Nothing, Nothing, Nothing, Nothing, "0", 1, "001-002-0000099", #12/18/2026#, "10:00", "1", "1", 1, "0", 1, 3)))
        ' The one number passed is written to both NUMVENTA and NUMVENTATIMBRADO.
        Assert.Equal("001-002-0000099 001-002-0000099 3", Valor("SELECT NUMVENTA + ' ' + NUMVENTATIMBRADO + ' ' + CAST(CODCLIENTE AS VARCHAR(10)) FROM VENTAS WHERE CODVENTA = 5"))
        ' Style 103 reads '18/12/2026' as day/month, which matches the #12/18/2026# literal passed
        ' above.
        Assert.Equal(1L, CLng(Valor("SELECT COUNT(*) FROM AUDITORIA WHERE NUMERO = '001-002-0000099' AND FECHADOCUMENTO = CONVERT(DATETIME, '18/12/2026', 103) AND INDICADOR2 = 1")))
        ' The two calls differ only in the last argument. Together they change both the sale date
        ' and the seller, and each writes its own audit row.
        Assert.True(ventas.CambiarDatos(5, 2, 1, 1, "001-002-0000098", 1, "1", "1", "18/12/2026", "CLIENTE", "23.000", 1, 1, "20/12/2026", 2, 0))
        Assert.True(ventas.CambiarDatos(5, 2, 1, 1, "001-002-0000098", 1, "1", "1", "18/12/2026", "CLIENTE", "23.000", 1, 1, "20/12/2026", 2, 1))
        Assert.Equal("20/12/2026 2", Valor("SELECT CONVERT(VARCHAR(10), FECHAVENTA, 103) + ' ' + CAST(CODVENDEDOR AS VARCHAR(10)) FROM VENTAS WHERE CODVENTA = 5"))
        Assert.Equal(2L, CLng(Valor("SELECT COUNT(*) FROM AUDITORIA WHERE NUMERO = '001-002-0000098' AND IMPORTE = 23000 AND (OPERACION LIKE '%TIPO FECHA%' OR OPERACION LIKE '%TIPO VENDEDOR%')")))
    End Sub

    <Fact>
    Public Sub Control_de_reimpresion()
        Assert.True(ventas.AutorizarReimpresion(5, 2, 1, 1, 1))
        ' Authorizing a reprint sets ESTADOIMPRESION to 0, and disabling it sets it back to 1.
        Assert.Equal(0D, CDec(Valor("SELECT ESTADOIMPRESION FROM VENTAS WHERE CODVENTA = 5")))
        Assert.True(ventas.Deshabilitar_Reimpresion(5, 2, 1, 1, 1))
        Assert.Equal(1D, CDec(Valor("SELECT ESTADOIMPRESION FROM VENTAS WHERE CODVENTA = 5")))
        Assert.Equal(-1L, CLng(ventas.Insertar_reimpresion(5, 7, 1, 2, 1, "001-002-0000005")))
        Assert.Equal(-1L, CLng(ventas.Insertar_reimpresion_venta(5, 8, 1, 2, 1, "001-002-0000005")))
        ' The two insert methods write separate rows: one holds only the authorizing user (7), the
        ' other only the reprinting user (8).
        Assert.Equal(2L, Valor("SELECT COUNT(DISTINCT CODREIMPRESION) FROM REIMPRESION WHERE CODVENTA = 5 AND " &
                               "((CODUSUAUTORIZA = 7 AND CODUSUREIMPRIME IS NULL) OR (CODUSUREIMPRIME = 8 AND CODUSUAUTORIZA IS NULL))"))
    End Sub

    <Fact>
    Public Sub Cierre_de_caja_de_un_dia()
        ' Both calls use the same arguments except the day, given as dd/MM/yyyy text; only
        ' 14/12/2026 has a closing.
        Assert.True(ventas.ExisteCierre(1, 1, "14/12/2026", 1))
        Assert.False(ventas.ExisteCierre(1, 1, "15/12/2026", 1))
    End Sub
End Class
