' Sobre los datos de muestra (sql/datos.sql), que estas pruebas solo leen.
Public Class TareasDeProducto
    Private ReadOnly ventas As New SentVentas.Ventas

    <Fact>
    Public Sub Datos_existencias_y_lotes_de_un_producto()
        'el producto 3 cuesta 8 dólares: cotización 7300 desde el 10/12/2026, 7000 desde el 01/12/2026
        Assert.Equal(58400D, CDec(ventas.Productos_Datos(3, 1, 1, 1, 1, "15/12/2026").Rows(0)("ULTIMOCOSTO")))
        Assert.Equal(56000D, CDec(ventas.Productos_Datos(3, 1, 1, 1, 1, "05/12/2026").Rows(0)("ULTIMOCOSTO")))
        'el producto 4 (línea de negocio 2) toma el costo de la sucursal
        Assert.Equal(15000D, CDec(ventas.Productos_Datos(4, 1, 1, 1, 1, "15/12/2026").Rows(0)("ULTIMOCOSTO")))
        Assert.Equal(20D, CDec(Leer(ventas.Producto_Sucursal(3, 1)).Rows(0)("CANTIDAD")))
        Assert.Equal(20D, CDec(Leer(ventas.Producto_Sucursal_Vencimiento(3, 1, "31/12/2027", "L001")).Rows(0)("CANTIDAD")))
        Dim lotes = ventas.RecorrerDetalleVencimientos(3, 1)
        Assert.Equal("31/12/2027 L001", lotes.Rows(0)("fechavcto") & " " & lotes.Rows(0)("lote"))
        Assert.Equal(1, lotes.Rows.Count)
        Assert.Equal(4D, CDec(ventas.Existencia_total_Producto(3, 1).Select("DESSUCURSAL = 'SUCURSAL CENTRO'")(0)("CANTIDAD")))
    End Sub

    <Fact>
    Public Sub Precios()
        'la sucursal 1 tiene dos precios del producto 1; la sucursal 0 trae también el de la sucursal 2
        Dim una = ventas.Producto_Precio(1, 1, 1)
        Assert.Equal(2, una.Select("CODSUCURSAL = 1").Length)
        Assert.Equal(2, una.Rows.Count)
        Assert.Equal(3, ventas.Producto_Precio(1, 1, 0).Rows.Count)
        Assert.Equal(1100000D, CDec(ventas.Producto_Precio_Concel(1, 1, 1).Rows(0)("PRECIOVENTA")))
        Assert.Equal("P1", ventas.OrdenPrioridad("CODPRIORIDAD", "NUMPRIORIDAD", "DESPRIORIDAD", "PRECIOPRIORIDAD", 1).Rows(0)("NUMPRIORIDAD"))
    End Sub

    <Fact>
    Public Sub Tarjetas_chips_y_equipos_de_una_venta()
        'de las tarjetas 1000-1004 de la sucursal 1 quedan libres 1003 y 1004
        Assert.Equal(2L, CLng(Leer(ventas.CargarTarjetas(2, "1000", "1004", 1)).Rows(0)("CANTIDAD")))
        Assert.Equal(3, ventas.CargarRangos(3, 2, "1000", "1004").Rows.Count)
        Dim rango = ventas.CargarRangosGenerados(3).Rows(0)
        Assert.Equal("1000-1002", rango("RANGO1") & "-" & rango("RANGO2"))
        Assert.Equal("ESN0000001", ventas.CargarDsn(3).Rows(0)("ESN"))
        Assert.Equal("0981123456", ventas.CargarSimCard(3).Rows(0)("NUMTELEFONO"))
    End Sub

    <Fact>
    Public Sub Ordenes_de_trabajo()
        Dim orden = ventas.CargarOT(1, 1).Rows(0)
        Assert.Equal("GONZALEZ MARIA PEDRO VERA", orden("CLIENTE") & " " & orden("DESTECNICO"))
        Assert.Equal(150000D, CDec(Leer(ventas.ObtenerManoObra(1)).Rows(0)("IMPORTE")))
        Assert.Equal(2, Leer(ventas.ObtenerPedidosMateriales(1)).Rows.Count)
    End Sub

    <Fact>
    Public Sub Transferencias_ASR()
        Assert.Equal(2, ventas.CargarASR(1, 1).Rows.Count)
        Assert.Equal("8959501000000000022", Leer(ventas.ObtenerSubDetalles(1, 0, 4)).Rows(0)("RANGO1"))
        Assert.Equal("8959501000000000022", Leer(ventas.ObtenerSubDetalles(1, 1, 4)).Rows(0)("NUMSIMCARD"))
        Assert.Equal("ESN0000002", Leer(ventas.ObtenerSubDetalles(1, 2, 1)).Rows(0)("ESN"))
    End Sub

    <Fact>
    Public Sub Pedidos_de_clientes()
        'la cabecera de una venta abierta antes en el mismo objeto queda como estaba
        Dim venta = ventas.DsRecorrerDescripcion(2)
        Dim pedido = ventas.RecorrerDescripcionPedido(1).Rows(0)
        Assert.Equal("001-001-0000002", venta.Rows(0)("NUMVENTA"))
        Assert.False(pedido.Table.Columns.Contains("NUMVENTA"))
        Assert.Equal("GONZALEZ, MARIA LISTA GENERAL", pedido("NOMBRECLIENTE") & " " & pedido("DESLISTA"))
        Assert.Equal(2, ventas.RecorrerDetallePedido(1).Rows.Count)
        'pendiente solo el producto 1 (el 3 está cubierto), con su existencia en la sucursal 1
        Dim pendientes = ventas.DsDetallePedidoNoCubierto("2", 1, "1")
        Assert.Equal(1, pendientes.Rows.Count)
        Assert.Equal(10D, CDec(pendientes.Rows(0)("CANTIDADDIS")))
    End Sub

    <Fact>
    Public Sub Libro_de_ventas()
        Dim libro = ventas.dtLibroVenta("01/12/2026", "31/12/2026")
        Assert.Equal("80012345 6 2", libro.Rows(0)("RUC") & " " & libro.Rows(0)("DIGITOVERIFICADOR") & " " & libro.Rows(0)("CANTIDADREGISTROS"))
        Dim venta = libro.Select("NUMVENTA = '001-001-0000001'")(0)
        Assert.Equal("1000000 100000 140000 7000", venta("TOTALVENTA10") & " " & venta("TOTALIVA10") & " " & venta("TOTALVENTA5") & " " & venta("TOTALIVA5"))
        'la venta 3 está anulada; la devolución de compra 1 va como documento 3
        Assert.Empty(libro.Select("NUMVENTA = '001-001-0000003'"))
        Assert.Equal("890000", libro.Select("TIPODOCUMENTO = 3")(0)("TOTALVENTA10"))
        Assert.Equal(4, libro.Rows.Count)
    End Sub
End Class
