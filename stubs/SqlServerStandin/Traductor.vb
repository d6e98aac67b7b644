' Parte del sustituto de SQL Server (stubs/): traduce a PostgreSQL los lotes T-SQL que envía el proyecto.
Public Module Traductor
    ' Lo que PostgreSQL necesita para la traducción; se crea al iniciar.
    Public ReadOnly Preparacion As String = "SET datestyle TO 'ISO, DMY';
CREATE SCHEMA IF NOT EXISTS dbo;
CREATE OR REPLACE FUNCTION isnull(a text, b text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(a, b)';
CREATE OR REPLACE FUNCTION isnull(a text, b numeric) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(a, b::text)';
CREATE OR REPLACE FUNCTION isnull(a numeric, b numeric) RETURNS numeric LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(a, b)';
CREATE OR REPLACE FUNCTION isnull(a timestamp, b timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(a, b)';
CREATE OR REPLACE FUNCTION len(a text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim(a))';
CREATE OR REPLACE FUNCTION str(a numeric, l integer, d integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT lpad(round(a, d)::text, l)';
CREATE OR REPLACE FUNCTION replicate(a text, n integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT repeat(a, n)';
CREATE OR REPLACE FUNCTION year(a timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM a)::integer';
CREATE OR REPLACE FUNCTION month(a timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(month FROM a)::integer';
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql AS 'SELECT localtimestamp(3)';
DO $$ BEGIN CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat); EXCEPTION WHEN duplicate_function THEN NULL; END $$;"

    Private Const Opciones As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    ' Un lote T-SQL (con los valores de sp_executesql, o Nothing) da las sentencias de PostgreSQL, en orden.
    Public Function Traducir(lote As String, parametros As Dictionary(Of String, String)) As List(Of String)
        Dim literales As New List(Of String)
        Dim texto = Proteger(lote, literales)
        If parametros IsNot Nothing Then
            ' Parameter values are pasted into the statement as quoted string literals, numbers
            ' included, and left for PostgreSQL to coerce. SQL Server binds them as typed values
            ' instead.
            texto = Regex.Replace(texto, "@\w+", Function(m) If(parametros.ContainsKey(m.Value), Literal(parametros(m.Value), literales), m.Value))
        End If
        Dim salida As New List(Of String)
        Dim funcion = Regex.Match(texto, "^\s*CREATE\s+FUNCTION\s+([\w.]+)\s*\((.*?)\)\s*RETURNS\s+(.+?)\s+AS\s+BEGIN\s+RETURN\s*(.*)\bEND\s*$", Opciones)
        If funcion.Success Then
            Dim cuerpo = funcion.Groups(4).Value, tipos As New List(Of String)
            For Each p In PartirComas(funcion.Groups(2).Value)
                Dim d = Regex.Match(p.Trim, "^(@\w+)\s+(.+)$", Opciones)
                tipos.Add(d.Groups(2).Value)
                cuerpo = Regex.Replace(cuerpo, d.Groups(1).Value & "\b", "$$" & tipos.Count, RegexOptions.IgnoreCase)
            Next
            salida.Add(Terminar("CREATE OR REPLACE FUNCTION " & funcion.Groups(1).Value & "(" & String.Join(", ", tipos) & ") RETURNS " &
                                funcion.Groups(3).Value & " LANGUAGE sql AS $f$ SELECT " & cuerpo & " $f$", literales))
            Return salida
        End If
        Dim tiposVariables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim variables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each parte In Partir(texto)
            Dim declaracion = Regex.Match(parte, "^DECLARE\s+(.*)$", Opciones)
            Dim asignacion = Regex.Match(parte, "^SET\s+(@\w+)\s*=\s*(.*)$", Opciones)
            If declaracion.Success Then
                For Each d In PartirComas(declaracion.Groups(1).Value)
                    Dim v = Regex.Match(d.Trim, "^(@\w+)\s+(?:AS\s+)?(.+)$", Opciones)
                    tiposVariables(v.Groups(1).Value) = v.Groups(2).Value.Trim
                    variables(v.Groups(1).Value) = "CAST(NULL AS " & v.Groups(2).Value.Trim & ")"
                Next
            ElseIf asignacion.Success Then
                Dim nombre = asignacion.Groups(1).Value
                ' A SET does not run where it stands. Its expression, cast to the declared type,
                ' is pasted into every later use of the variable, so a subquery such as SELECT
                ' MAX(...) + 1 is evaluated at each use, whereas SQL Server evaluates it once.
                variables(nombre) = "CAST((" & Sustituir(asignacion.Groups(2).Value.Trim, variables) & ") AS " & tiposVariables(nombre) & ")"
            Else
                salida.Add(Terminar(Sustituir(parte, variables), literales))
            End If
        Next
        Return salida
    End Function

    ' Quita los comentarios y cambia cada literal de texto por una marca, para que nada lo toque.
    Private Function Proteger(sql As String, literales As List(Of String)) As String
        Dim sb As New StringBuilder, i = 0
        While i < sql.Length
            If sql(i) = "'"c Then
                Dim j = i + 1
                Do
                    j = sql.IndexOf("'"c, j)
                    If j < 0 Then j = sql.Length - 1 : Exit Do
                    If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then j += 2 Else Exit Do
                Loop
                sb.Append(Marca(sql.Substring(i, j + 1 - i), literales))
                i = j + 1
            ElseIf String.CompareOrdinal(sql, i, "--", 0, 2) = 0 Then
                i = sql.IndexOf(vbLf, i)
                If i < 0 Then i = sql.Length
            ElseIf String.CompareOrdinal(sql, i, "/*", 0, 2) = 0 Then
                Dim f = sql.IndexOf("*/", i + 2)
                i = If(f < 0, sql.Length, f + 2)
                sb.Append(" "c)
            Else
                sb.Append(sql(i))
                i += 1
            End If
        End While
        Return sb.ToString
    End Function

    Private Function Marca(literal As String, literales As List(Of String)) As String
        literales.Add(literal)
        Return ChrW(1) & (literales.Count - 1) & ChrW(2)
    End Function

    Private Function Literal(valor As String, literales As List(Of String)) As String
        Return If(valor Is Nothing, "NULL", Marca("'" & valor.Replace("'", "''") & "'", literales))
    End Function

    ' Parte el lote donde empieza una sentencia: UPDATE, INSERT, DELETE, DECLARE, SET @ o un SELECT que no sigue a UNION.
    Private Function Partir(texto As String) As List(Of String)
        Dim cortes As New List(Of Integer) From {0}
        For Each m As Match In Regex.Matches(texto, "\b(?:UPDATE|INSERT|DELETE|DECLARE|SELECT)\b|\bSET(?=\s+@)", RegexOptions.IgnoreCase)
            Dim antes = texto.Substring(0, m.Index)
            If antes.Count(Function(c) c = "("c) = antes.Count(Function(c) c = ")"c) AndAlso
               Not Regex.IsMatch(antes, "\bUNION(\s+ALL)?\s*$", RegexOptions.IgnoreCase) Then cortes.Add(m.Index)
        Next
        cortes.Add(texto.Length)
        Dim partes As New List(Of String)
        For k = 0 To cortes.Count - 2
            Dim parte = texto.Substring(cortes(k), cortes(k + 1) - cortes(k)).Trim
            If parte <> "" Then partes.Add(parte)
        Next
        Return partes
    End Function

    Private Function PartirComas(texto As String) As List(Of String)
        Dim partes As New List(Of String), nivel = 0, inicio = 0
        For i = 0 To texto.Length - 1
            If texto(i) = "("c Then nivel += 1
            If texto(i) = ")"c Then nivel -= 1
            If texto(i) = ","c AndAlso nivel = 0 Then partes.Add(texto.Substring(inicio, i - inicio)) : inicio = i + 1
        Next
        partes.Add(texto.Substring(inicio))
        Return partes
    End Function

    Private Function Sustituir(texto As String, variables As Dictionary(Of String, String)) As String
        Return Regex.Replace(texto, "@\w+", Function(m) If(variables.ContainsKey(m.Value), variables(m.Value), m.Value))
    End Function

    ' CONVERT, DATETIME y [nombre] a su forma de PostgreSQL; después vuelven los literales.
    Private Function Terminar(sentencia As String, literales As List(Of String)) As String
        Dim convertir = Regex.Matches(sentencia, "\bCONVERT\s*\(", RegexOptions.IgnoreCase)
        For k = convertir.Count - 1 To 0 Step -1
            Dim inicio = convertir(k).Index + convertir(k).Length, fin = inicio, nivel = 1
            While nivel > 0
                If sentencia(fin) = "("c Then nivel += 1
                If sentencia(fin) = ")"c Then nivel -= 1
                fin += 1
            End While
            Dim args = PartirComas(sentencia.Substring(inicio, fin - 1 - inicio))
            ' Only the first two CONVERT arguments are used: a style code is ignored, and any
            ' VARCHAR target gives DD/MM/YYYY, while SQL Server formats according to the style.
            Dim nuevo = If(args(0).Trim.StartsWith("VARCHAR", StringComparison.OrdinalIgnoreCase),
                           "to_char(" & args(1) & ", 'DD/MM/YYYY')", "CAST(" & args(1) & " AS " & args(0) & ")")
            sentencia = sentencia.Substring(0, convertir(k).Index) & nuevo & sentencia.Substring(fin)
        Next
        sentencia = Regex.Replace(sentencia, "\bDATETIME\b", "timestamp", RegexOptions.IgnoreCase)
        sentencia = Regex.Replace(sentencia, "\[(\w+)\]", Function(m) """" & m.Groups(1).Value.ToLowerInvariant & """")
        Return Regex.Replace(sentencia, ChrW(1) & "(\d+)" & ChrW(2), Function(m) literales(CInt(m.Groups(1).Value)))
    End Function
End Module
