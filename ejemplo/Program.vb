''' <summary>
''' Console sample for the sales class. Given a sale code, it prints the sale header and one
''' tab-separated line per detail row. With a second argument, it annuls the sale using header
''' fields and that argument, then prints the result and the state read back.
''' </summary>
Module Program
    'uso: mono Ejemplo.exe CODVENTA [CODINGRESO]
    Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            Console.WriteLine("uso: Ejemplo.exe CODVENTA [CODINGRESO]")
            Return
        End If
        Dim cod As Long = CLng(args(0))
        Dim ventas As New SentVentas.Ventas

        Dim cabecera As DataTable = ventas.DsRecorrerDescripcion(cod)
        ' An unknown code stops here, so the header row is read only when it exists.
        If cabecera.Rows.Count = 0 Then
            Console.WriteLine("No existe la venta " & cod)
            Return
        End If
        Dim c As DataRow = cabecera.Rows(0)
        Console.WriteLine("Venta " & c("NUMVENTA") & " del " & c("FECHAVENTA") & " - " & c("NOMBRECLIENTE") & " - " & c("DESMONEDA") & " - ESTADO " & c("ESTADO"))

        Dim detalle As DataTable = ventas.dtDetalle(cod)
        For Each fila As DataRow In detalle.Rows
            Console.WriteLine(fila("CODIGOBARRA") & vbTab & fila("DESPRODUCTO") & vbTab & fila("CANTIDAD") & vbTab & fila("PRECIOVENTANETO"))
        Next

        If args.Length > 1 Then
            Dim resultado As Boolean = ventas.anular(cod, c("CODSUCURSAL"), detalle, ventas.dtFacturaCobrar(cod), c("CODCOMPROBANTE"), 1, c("NUMVENTA"), c("CODMONEDA"), c("COTIZACION1"), c("COTIZACION2"), c("FECHAVENTA"), c("NOMBRECLIENTE"), CStr(c("TOTALGRAVADA") + c("TOTALEXENTA")), 1, CLng(args(1)))
            Console.WriteLine("Anulada: " & resultado)
            ' The header is queried again, so the printed state is the one anular left in the
            ' database.
            Console.WriteLine("ESTADO: " & ventas.DsRecorrerDescripcion(cod).Rows(0)("ESTADO"))
        End If
    End Sub
End Module
