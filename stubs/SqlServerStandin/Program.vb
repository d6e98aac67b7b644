' Sustituto de SQL Server (stub) para correr SentVentas donde no hay SQL Server: un servidor TDS pequeño
' que atiende a SqlClient y pasa cada sentencia, traducida de T-SQL, a un PostgreSQL real que hace el trabajo.
' Ajustes: STANDIN_PORT (puerto en 127.0.0.1; 14330) y STANDIN_PG (conexión de Npgsql a PostgreSQL).
' Argumentos: guiones T-SQL (lotes separados por líneas GO) que se ejecutan, traducidos, al iniciar.
Module Program
    Sub Main(args As String())
        Dim puerto = CInt(If(Environment.GetEnvironmentVariable("STANDIN_PORT"), "14330"))
        Dim conexion = If(Environment.GetEnvironmentVariable("STANDIN_PG"), "Host=127.0.0.1;Port=54329;Username=postgres")
        Using pg As New NpgsqlConnection(conexion)
            pg.Open()
            Using cmd As New NpgsqlCommand(Traductor.Preparacion, pg)
                cmd.ExecuteNonQuery()
            End Using
            For Each guion In args
                For Each lote In Regex.Split(File.ReadAllText(guion), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    For Each sentencia In Traductor.Traducir(lote, Nothing)
                        Using cmd As New NpgsqlCommand(sentencia, pg)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                Next
            Next
        End Using
        Dim escucha As New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Console.WriteLine("Sustituto de SQL Server en 127.0.0.1," & puerto)
        Do
            Dim sesion As New Sesion(escucha.AcceptTcpClient(), conexion)
            Call New Threading.Thread(AddressOf sesion.Atender).Start()
        Loop
    End Sub
End Module
