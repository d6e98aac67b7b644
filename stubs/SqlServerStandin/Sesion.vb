' Parte del sustituto de SQL Server (stubs/): atiende por TDS a una conexión de SqlClient,
' con una conexión propia a PostgreSQL.
Public Class Sesion
    Private ReadOnly red As NetworkStream
    Private ReadOnly pg As NpgsqlConnection
    Private transaccion As Long
    Private numeroPaquete As Byte
    Private Shared ReadOnly Colacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Const TamanoPaquete = 4096

    Public Sub New(cliente As TcpClient, conexion As String)
        red = cliente.GetStream()
        pg = New NpgsqlConnection(conexion)
    End Sub

    Public Sub Atender()
        Try
            Do
                Dim tipo, estado As Byte
                Dim datos = Leer(tipo, estado)
                If datos Is Nothing Then Exit Do
                ' A reset-connection flag only rolls back the open transaction here. SQL Server's
                ' reset also clears the rest of the session state, such as temporary tables and
                ' SET options.
                If (estado And &H8) <> 0 AndAlso transaccion <> 0 Then Ejecutar("ROLLBACK") : transaccion = 0
                Select Case tipo
                    Case &H12 : Enviar(Prelogin())
                    Case &H10 : Login()
                    Case &H1
                        Dim inicio = BitConverter.ToInt32(datos, 0)
                        Lote(Encoding.Unicode.GetString(datos, inicio, datos.Length - inicio), Nothing)
                    Case &H3 : Rpc(datos)
                    Case &HE : GestionarTransaccion(datos)
                    Case &H6 : Enviar(Done(New BinaryWriter(New MemoryStream), &HFD, &H20, 0, 0))
                End Select
            Loop
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            red.Close()
            pg.Dispose()
        End Try
    End Sub

    ' Un mensaje entero del cliente: los paquetes hasta el que lleva el bit 0x01.
    Private Function Leer(ByRef tipo As Byte, ByRef estado As Byte) As Byte()
        Dim mensaje As New MemoryStream, cabecera(7) As Byte, ultimo As Boolean
        Do
            If Not LeerTodo(cabecera) Then Return Nothing
            If mensaje.Length = 0 Then tipo = cabecera(0) : estado = cabecera(1)
            Dim cuerpo((cabecera(2) * 256 + cabecera(3)) - 9) As Byte
            If Not LeerTodo(cuerpo) Then Return Nothing
            mensaje.Write(cuerpo, 0, cuerpo.Length)
            ultimo = (cabecera(1) And 1) <> 0
        Loop Until ultimo
        Return mensaje.ToArray
    End Function

    Private Function LeerTodo(buffer As Byte()) As Boolean
        Dim leidos = 0
        While leidos < buffer.Length
            Dim n = red.Read(buffer, leidos, buffer.Length - leidos)
            If n = 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    ' Envía una respuesta (tipo 0x04) en paquetes.
    Private Sub Enviar(w As BinaryWriter)
        Dim datos = CType(w.BaseStream, MemoryStream).ToArray
        Dim inicio = 0
        Do
            Dim n = Math.Min(TamanoPaquete - 8, datos.Length - inicio)
            Dim fin = inicio + n = datos.Length
            numeroPaquete = CByte((numeroPaquete + 1) Mod 256)
            Dim paquete As Byte() = {4, CByte(If(fin, 1, 0)), CByte((n + 8) \ 256), CByte((n + 8) Mod 256), 0, 0, numeroPaquete, 0}
            red.Write(paquete, 0, 8)
            red.Write(datos, inicio, n)
            inicio += n
            If fin Then Exit Do
        Loop
    End Sub

    Private Function Prelogin() As BinaryWriter
        Dim w As New BinaryWriter(New MemoryStream)
        Dim opciones = {(0, 6), (1, 1), (2, 1), (3, 4), (4, 1)}
        Dim posicion = opciones.Length * 5 + 1
        For Each o In opciones
            w.Write(CByte(o.Item1)) : w.Write(CByte(posicion \ 256)) : w.Write(CByte(posicion Mod 256))
            w.Write(CByte(0)) : w.Write(CByte(o.Item2))
            posicion += o.Item2
        Next
        w.Write(CByte(&HFF))
        w.Write(New Byte() {15, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
        Return w
    End Function

    ''' <summary>
    ''' Any login is accepted: the LOGIN7 data is never read, so user, password and requested
    ''' database are ignored, and the reply always names the database ventas. SQL Server checks the
    ''' credentials and switches to the database asked for.
    ''' </summary>
    Private Sub Login()
        pg.Open()
        Ejecutar("SET datestyle TO 'ISO, DMY'")
        Dim w As New BinaryWriter(New MemoryStream)
        Cambio(w, 1, Encoding.Unicode.GetBytes("ventas"), Encoding.Unicode.GetBytes("master"), 2)
        Cambio(w, 7, Colacion, {}, 1)
        Cambio(w, 4, Encoding.Unicode.GetBytes(CStr(TamanoPaquete)), Encoding.Unicode.GetBytes(CStr(TamanoPaquete)), 2)
        Dim nombre = Encoding.Unicode.GetBytes("SqlServerStandin")
        w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + 1 + nombre.Length + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(nombre.Length \ 2)})
        w.Write(nombre)
        w.Write(New Byte() {15, 0, 7, &HD0})
        Enviar(Done(w, &HFD, 0, 0, 0))
    End Sub

    ' ENVCHANGE: valores con su largo en caracteres (unidad 2) o en bytes (unidad 1).
    Private Sub Cambio(w As BinaryWriter, tipo As Byte, nuevo As Byte(), viejo As Byte(), unidad As Integer)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + nuevo.Length + viejo.Length)) : w.Write(tipo)
        w.Write(CByte(nuevo.Length \ unidad)) : w.Write(nuevo)
        w.Write(CByte(viejo.Length \ unidad)) : w.Write(viejo)
    End Sub

    Private Function Done(w As BinaryWriter, token As Byte, estado As Integer, comando As Integer, filas As Long) As BinaryWriter
        w.Write(token) : w.Write(CUShort(estado)) : w.Write(CUShort(comando)) : w.Write(filas)
        Return w
    End Function

    Private Sub Ejecutar(sql As String)
        Using cmd As New NpgsqlCommand(sql, pg)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Comienzo (5), confirmación (7) o reversión (8) de una transacción.
    Private Sub GestionarTransaccion(datos As Byte())
        Dim w As New BinaryWriter(New MemoryStream)
        Dim pedido = BitConverter.ToUInt16(datos, BitConverter.ToInt32(datos, 0))
        If pedido = 5 Then
            Ejecutar("BEGIN")
            transaccion += 1
            Cambio(w, 8, BitConverter.GetBytes(transaccion), {}, 1)
        Else
            Ejecutar(If(pedido = 7, "COMMIT", "ROLLBACK"))
            Cambio(w, CByte(If(pedido = 7, 9, 10)), {}, BitConverter.GetBytes(transaccion), 1)
        End If
        Enviar(Done(w, &HFD, 0, 0, 0))
    End Sub

    ' sp_executesql: la sentencia, su declaración y los valores con nombre.
    Private Sub Rpc(datos As Byte())
        Dim p = BitConverter.ToInt32(datos, 0) + 6
        Dim valores As New List(Of String)
        Dim parametros As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        While p < datos.Length
            Dim nombre = Encoding.Unicode.GetString(datos, p + 1, datos(p) * 2)
            p += 1 + datos(p) * 2 + 1
            Dim tipo = datos(p), valor As String = Nothing, largo As Integer
            Select Case tipo
                Case &HE7
                    Dim maximo = BitConverter.ToUInt16(datos, p + 1)
                    p += 8
                    If maximo <> &HFFFF Then
                        largo = BitConverter.ToUInt16(datos, p)
                        If largo <> &HFFFF Then valor = Encoding.Unicode.GetString(datos, p + 2, largo) Else largo = 0
                        p += 2 + largo
                    ElseIf BitConverter.ToInt64(datos, p) = -1 Then
                        p += 8
                    Else
                        Dim texto As New MemoryStream
                        p += 8
                        Do
                            largo = BitConverter.ToInt32(datos, p)
                            texto.Write(datos, p + 4, largo)
                            p += 4 + largo
                        Loop Until largo = 0
                        valor = Encoding.Unicode.GetString(texto.ToArray)
                    End If
                Case &H63
                    largo = BitConverter.ToInt32(datos, p + 10)
                    valor = Encoding.Unicode.GetString(datos, p + 14, largo)
                    p += 14 + largo
                Case &H26
                    largo = datos(p + 2)
                    If largo = 1 Then valor = CStr(datos(p + 3))
                    If largo = 2 Then valor = CStr(BitConverter.ToInt16(datos, p + 3))
                    If largo = 4 Then valor = CStr(BitConverter.ToInt32(datos, p + 3))
                    If largo = 8 Then valor = CStr(BitConverter.ToInt64(datos, p + 3))
                    p += 3 + largo
                Case Else
                    Throw New NotSupportedException("Tipo de parámetro " & tipo)
            End Select
            If nombre = "" Then valores.Add(valor) Else parametros(nombre) = valor
        End While
        Lote(valores(0), parametros)
    End Sub

    ' Ejecuta un lote; cada sentencia da sus filas y su DONE (DONEINPROC dentro de sp_executesql).
    Private Sub Lote(sql As String, parametros As Dictionary(Of String, String))
        Dim w As New BinaryWriter(New MemoryStream)
        Dim rpc = parametros IsNot Nothing, token = CByte(If(rpc, &HFF, &HFD))
        Try
            Dim sentencias = Traductor.Traducir(sql, parametros)
            For i = 0 To sentencias.Count - 1
                Using cmd As New NpgsqlCommand(sentencias(i), pg), lector = cmd.ExecuteReader()
                    Dim consulta = lector.FieldCount > 0
                    Dim filas = If(consulta, Resultado(w, lector), 0)
                    lector.Close()
                    If Not consulta Then filas = Math.Max(lector.RecordsAffected, 0)
                    Dim comando = Array.IndexOf({"SELECT", "", "INSERT", "DELETE", "UPDATE"}, sentencias(i).Split(" "c)(0).ToUpperInvariant)
                    Done(w, token, &H10 Or If(rpc OrElse i < sentencias.Count - 1, 1, 0), If(comando < 0, 0, &HC1 + comando), filas)
                End Using
            Next
            If rpc Then
                w.Write(CByte(&H79)) : w.Write(0)
                Done(w, &HFE, 0, 0, 0)
            ElseIf sentencias.Count = 0 Then
                Done(w, &HFD, 0, 0, 0)
            End If
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message & vbLf & sql)
            Dim mensaje = Encoding.Unicode.GetBytes(ex.Message)
            ' Every failure is reported as error 50000, state 1, class 16, with PostgreSQL's
            ' message text, where SQL Server gives the real error number and severity.
            w.Write(CByte(&HAA)) : w.Write(CUShort(4 + 1 + 1 + 2 + mensaje.Length + 1 + 1 + 4))
            w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
            w.Write(CUShort(mensaje.Length \ 2)) : w.Write(mensaje)
            w.Write(CByte(0)) : w.Write(CByte(0)) : w.Write(1)
            Done(w, CByte(If(rpc, &HFE, &HFD)), &H2, 0, 0)
        End Try
        Enviar(w)
    End Sub

    ' COLMETADATA y una fila (ROW) por fila de PostgreSQL; devuelve cuántas.
    Private Function Resultado(w As BinaryWriter, lector As NpgsqlDataReader) As Long
        Dim n = lector.FieldCount, filas As New List(Of Object())
        Dim escalas(n - 1) As Integer
        While lector.Read()
            Dim fila(n - 1) As Object
            For c = 0 To n - 1
                If lector.IsDBNull(c) Then Continue For
                If lector.GetFieldType(c) = GetType(Decimal) Then
                    Dim d As Decimal
                    Try
                        d = lector.GetDecimal(c)
                    Catch ex As OverflowException
                        d = CDec(lector.GetDouble(c))
                    End Try
                    escalas(c) = Math.Max(escalas(c), (Decimal.GetBits(d)(3) >> 16) And &HFF)
                    fila(c) = d
                Else
                    fila(c) = lector.GetValue(c)
                End If
            Next
            filas.Add(fila)
        End While
        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For c = 0 To n - 1
            w.Write(0) : w.Write(CUShort(9))
            Select Case Type.GetTypeCode(lector.GetFieldType(c))
                Case TypeCode.Int16, TypeCode.Int32 : w.Write(New Byte() {&H26, 4})
                Case TypeCode.Int64 : w.Write(New Byte() {&H26, 8})
                ' Decimal columns always claim precision 38, with the largest scale seen in the
                ' returned rows (0 when there are none), instead of the column's declared type as
                ' SQL Server reports it.
                Case TypeCode.Decimal : w.Write(New Byte() {&H6A, 17, 38, CByte(escalas(c))})
                Case TypeCode.Double, TypeCode.Single : w.Write(New Byte() {&H6D, 8})
                Case TypeCode.DateTime : w.Write(New Byte() {&H6F, 8})
                Case TypeCode.Boolean : w.Write(New Byte() {&H68, 1})
                ' Every other type, text included, is described as nvarchar of at most 8000 bytes
                ' with one fixed collation.
                Case Else : w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Colacion)
            End Select
            Dim nombre = lector.GetName(c).ToUpperInvariant
            w.Write(CByte(nombre.Length)) : w.Write(Encoding.Unicode.GetBytes(nombre))
        Next
        For Each fila In filas
            w.Write(CByte(&HD1))
            For c = 0 To n - 1
                Valor(w, fila(c), lector.GetFieldType(c), escalas(c))
            Next
        Next
        Return filas.Count
    End Function

    Private Sub Valor(w As BinaryWriter, v As Object, tipo As Type, escala As Integer)
        Select Case Type.GetTypeCode(tipo)
            Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Decimal, TypeCode.Double, TypeCode.Single, TypeCode.DateTime, TypeCode.Boolean
                If v Is Nothing Then w.Write(CByte(0)) : Return
        End Select
        Select Case Type.GetTypeCode(tipo)
            Case TypeCode.Int16, TypeCode.Int32 : w.Write(CByte(4)) : w.Write(CInt(v))
            Case TypeCode.Int64 : w.Write(CByte(8)) : w.Write(CLng(v))
            Case TypeCode.Decimal
                Dim d = CDec(v)
                Dim entero = Numerics.BigInteger.Parse(Math.Abs(d).ToString("F" & escala, Globalization.CultureInfo.InvariantCulture).Replace(".", ""))
                Dim bytes(15) As Byte
                Array.Copy(entero.ToByteArray, bytes, Math.Min(16, entero.ToByteArray.Length))
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(bytes)
            Case TypeCode.Double, TypeCode.Single : w.Write(CByte(8)) : w.Write(CDbl(v))
            Case TypeCode.DateTime
                Dim f = CDate(v)
                w.Write(CByte(8)) : w.Write((f.Date - New Date(1900, 1, 1)).Days) : w.Write(CUInt(Math.Round(f.TimeOfDay.TotalMilliseconds * 0.3)))
            Case TypeCode.Boolean : w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case Else
                If v Is Nothing Then w.Write(CUShort(&HFFFF)) : Return
                Dim texto = Encoding.Unicode.GetBytes(v.ToString)
                w.Write(CUShort(texto.Length)) : w.Write(texto)
        End Select
    End Sub
End Class
