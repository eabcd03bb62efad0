' Stand-in for Microsoft SQL Server, for the tests and the example: it speaks the part of TDS that Mono's
' System.Data.SqlClient uses and runs each statement, turned into SQLite's dialect, on an SQLite database
' held in memory (Mono.Data.Sqlite). Dates are kept as text 'yyyy-mm-dd hh:mm:ss'. Start: ServidorSql PORT SCRIPT...
Public Module Servidor

    Private bd As SqliteConnection
    Private ReadOnly Opciones As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private ReadOnly Colacion As Byte() = {9, 4, &HD0, 0, &H34}

    Sub Main(ByVal args As String())
        Iniciar(CInt(args(0)), args.Skip(1).ToArray())
        Console.WriteLine("ServidorSql en 127.0.0.1," & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    'Crea la base en memoria, corre los scripts y atiende a cada cliente en un hilo propio
    Public Sub Iniciar(ByVal puerto As Integer, ByVal scripts As String())
        bd = New SqliteConnection("Data Source=:memory:")
        bd.Open()
        For Each script In scripts
            Using cmd As New SqliteCommand(File.ReadAllText(script), bd)
                cmd.ExecuteNonQuery()
            End Using
        Next
        Dim escucha As New TcpListener(IPAddress.Loopback, puerto)
        escucha.Start()
        Dim hilo As New Thread(Sub()
                                   Do
                                       Dim cliente As New Thread(AddressOf Atender) With {.IsBackground = True}
                                       cliente.Start(escucha.AcceptTcpClient())
                                   Loop
                               End Sub) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Private Sub Atender(ByVal conexion As Object)
        Using cliente As TcpClient = conexion, red As Stream = cliente.GetStream()
            Dim tipo As Byte, cuerpo = Leer(red, tipo)
            While cuerpo IsNot Nothing
                ' Packet types other than prelogin, login, SQL batch and RPC get no reply here,
                ' whereas SQL Server answers an attention packet with a DONE token.
                Select Case tipo
                    Case &H12 : Enviar(red, Prelogin())
                    Case &H10 : Enviar(red, Login())
                    Case &H1 : Enviar(red, Responder(Encoding.Unicode.GetString(cuerpo).Substring(BitConverter.ToInt32(cuerpo, 0) \ 2), Variables()))
                    Case &H3 : Enviar(red, Rpc(cuerpo))
                End Select
                cuerpo = Leer(red, tipo)
            End While
        End Using
    End Sub

    'Junta los paquetes de un mensaje; Nothing cuando el cliente cierra
    Private Function Leer(ByVal red As Stream, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream, cabecera(7) As Byte
        Do
            If Not LeerTodo(red, cabecera) Then Return Nothing
            tipo = cabecera(0)
            Dim datos(cabecera(2) * 256 + cabecera(3) - 9) As Byte
            If Not LeerTodo(red, datos) Then Return Nothing
            mensaje.Write(datos, 0, datos.Length)
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    Private Function LeerTodo(ByVal red As Stream, ByVal datos As Byte()) As Boolean
        Dim n = 0
        Try
            While n < datos.Length
                Dim leidos = red.Read(datos, n, datos.Length - n)
                If leidos = 0 Then Return False
                n += leidos
            End While
        Catch ex As IOException
            Return False
        End Try
        Return True
    End Function

    Private Sub Enviar(ByVal red As Stream, ByVal cuerpo As Byte())
        Dim i = 0, ultimo = False
        Do
            Dim n = Math.Min(7992, cuerpo.Length - i)
            ultimo = i + n = cuerpo.Length
            red.Write(New Byte() {4, If(ultimo, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 0, 0}, 0, 8)
            red.Write(cuerpo, i, n)
            i += n
        Loop Until ultimo
    End Sub

    Private Function Prelogin() As Byte()
        ' The encryption option is 2, meaning encryption not supported, so the session stays
        ' unencrypted, whereas SQL Server can negotiate TLS.
        Dim opciones = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim tabla As New List(Of Byte), datos As New List(Of Byte)
        For i = 0 To opciones.Length - 1
            tabla.AddRange(New Byte() {i, 0, 26 + datos.Count, 0, opciones(i).Length})
            datos.AddRange(opciones(i))
        Next
        tabla.Add(&HFF)
        tabla.AddRange(datos)
        Return tabla.ToArray()
    End Function

    Private Function Login() As Byte()
        Dim m As New MemoryStream, w As New BinaryWriter(m), nombre = Encoding.Unicode.GetBytes("ServidorSql")
        ' Any login is accepted without checking user or password, unlike SQL Server, which
        ' refuses unknown logins with an error.
        w.Write(CByte(&HAD)) : w.Write(CShort(10 + nombre.Length))
        w.Write(New Byte() {1, &H74, 0, 0, 4, nombre.Length \ 2}) : w.Write(nombre) : w.Write(New Byte() {1, 0, 0, 0})
        w.Write(New Byte() {&HE3, 8, 0, 7, 5}) : w.Write(Colacion) : w.Write(CByte(0))
        Fin(w, 0, 0)
        Return m.ToArray()
    End Function

    Private Sub Fin(ByVal w As BinaryWriter, ByVal estado As Short, ByVal filas As Long)
        w.Write(CByte(&HFD)) : w.Write(estado) : w.Write(CShort(0)) : w.Write(filas)
    End Sub

    Private Function Variables() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Function

    'sp_executesql: la sentencia, sus declaraciones y un valor NVARCHAR por parametro
    Private Function Rpc(ByVal cuerpo As Byte()) As Byte()
        ' The procedure identity and option flags are skipped unread, and every parameter is read
        ' as NVARCHAR, whereas SQL Server runs the named procedure and accepts any parameter type.
        Dim i = BitConverter.ToInt32(cuerpo, 0) + 6, valores As New List(Of String), vars = Variables()
        While i < cuerpo.Length
            Dim nombre = Encoding.Unicode.GetString(cuerpo, i + 1, cuerpo(i) * 2)
            i += 1 + cuerpo(i) * 2 + 9
            Dim largo As Integer = BitConverter.ToUInt16(cuerpo, i)
            Dim valor = If(largo = &HFFFF, Nothing, Encoding.Unicode.GetString(cuerpo, i + 2, largo))
            i += 2 + If(largo = &HFFFF, 0, largo)
            valores.Add(valor)
            If valores.Count > 2 Then vars(nombre) = If(valor Is Nothing, "NULL", "'" & valor.Replace("'", "''") & "'")
        End While
        Return Responder(valores(0), vars)
    End Function

    Private Function Responder(ByVal sql As String, ByVal vars As Dictionary(Of String, String)) As Byte()
        Dim m As New MemoryStream, w As New BinaryWriter(m)
        Try
            SyncLock bd
                Using cmd As New SqliteCommand(Traducir(sql, vars), bd), lector = cmd.ExecuteReader()
                    If lector.FieldCount = 0 Then Fin(w, &H10, Math.Max(0, lector.RecordsAffected)) Else Filas(w, lector)
                End Using
            End SyncLock
        Catch ex As Exception
            m.SetLength(0)
            Dim texto = Encoding.Unicode.GetBytes(ex.Message)
            ' Only date conversion failures get SQL Server's number 241; every other failure is
            ' sent as error 50000, state 1, severity 16, carrying SQLite's message, whereas SQL
            ' Server gives each error its own number and severity.
            w.Write(CByte(&HAA)) : w.Write(CShort(14 + texto.Length)) : w.Write(If(TypeOf ex Is FormatException, 241, 50000))
            w.Write(New Byte() {1, 16}) : w.Write(CShort(ex.Message.Length)) : w.Write(texto) : w.Write(CShort(0)) : w.Write(0)
            Fin(w, 2, 0)
        End Try
        Return m.ToArray()
    End Function

    'Cada columna va como bigint, float, datetime o nvarchar, segun sus valores
    Private Sub Filas(ByVal w As BinaryWriter, ByVal lector As SqliteDataReader)
        Dim filas As New List(Of Object()), tipos(lector.FieldCount - 1) As Byte
        While lector.Read()
            Dim fila(lector.FieldCount - 1) As Object
            lector.GetValues(fila)
            filas.Add(fila)
        End While
        w.Write(CByte(&H81)) : w.Write(CShort(tipos.Length))
        For c = 0 To tipos.Length - 1
            ' Column types come from the returned values, not from the declared types that SQL
            ' Server sends, so a column with no non-null values, or with mixed values, goes as
            ' nvarchar.
            Dim columna = c, valores = filas.Select(Function(f) f(columna)).Where(Function(v) Not IsDBNull(v)).ToList()
            tipos(c) = &HE7
            If valores.Count = 0 Then
            ElseIf valores.All(Function(v) TypeOf v Is Date OrElse Regex.IsMatch(v.ToString(), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$")) Then
                tipos(c) = &H6F
            ElseIf valores.All(Function(v) TypeOf v IsNot String AndAlso IsNumeric(v)) Then
                tipos(c) = If(valores.All(Function(v) CDbl(v) = Math.Floor(CDbl(v))), &H26, &H6D)
            End If
            w.Write(0) : w.Write(CShort(1)) : w.Write(tipos(c))
            If tipos(c) = &HE7 Then w.Write(CShort(8000)) : w.Write(Colacion) Else w.Write(CByte(8))
            Dim nombre = lector.GetName(c)
            w.Write(CByte(nombre.Length)) : w.Write(Encoding.Unicode.GetBytes(nombre))
        Next
        For Each fila In filas
            w.Write(CByte(&HD1))
            For c = 0 To tipos.Length - 1
                Dim v = fila(c)
                If tipos(c) = &HE7 Then
                    Dim texto = If(IsDBNull(v), Nothing, Encoding.Unicode.GetBytes(Convert.ToString(v, CultureInfo.InvariantCulture)))
                    w.Write(CShort(If(texto Is Nothing, -1, texto.Length)))
                    If texto IsNot Nothing Then w.Write(texto)
                ElseIf IsDBNull(v) Then
                    w.Write(CByte(0))
                Else
                    w.Write(CByte(8))
                    If tipos(c) = &H26 Then w.Write(CLng(v))
                    If tipos(c) = &H6D Then w.Write(CDbl(v))
                    If tipos(c) = &H6F Then
                        Dim d As Date = If(TypeOf v Is Date, v, Date.ParseExact(v, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
                        w.Write((d.Date - #1/1/1900#).Days) : w.Write(CInt(d.TimeOfDay.TotalSeconds * 300))
                    End If
                End If
            Next
        Next
        Fin(w, &H10, filas.Count)
    End Sub

    'Lleva el T-SQL que manda Pagare al dialecto de SQLite
    Public Function Traducir(ByVal sql As String, ByVal vars As Dictionary(Of String, String)) As String
        Dim asignacion = "\bSET\s+(@\w+)\s*=\s*(.*?)\s*(?=\bSET\b|\bSELECT\b)"
        sql = Regex.Replace(sql, "\bDECLARE\b.*?(?=\bSET\b)", "", Opciones)
        For Each m As Match In Regex.Matches(sql, asignacion, Opciones)
            vars(m.Groups(1).Value) = m.Groups(2).Value
        Next
        sql = Regex.Replace(sql, asignacion, "", Opciones)
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", Opciones)
        sql = Regex.Replace(sql, "\bCONVERT\s*\(\s*VARCHAR\s*\(\d+\)\s*,\s*([^,]+?)\s*,\s*103\s*\)", "strftime('%d/%m/%Y', $1)", Opciones)
        sql = Regex.Replace(sql, "(?<==\s*)MAX\s*\([^()]*\)|MAX\s*\([^()]*\)(?=\s*=)", "(SELECT $0)", Opciones)
        sql = Regex.Replace(sql, "\+(?=\s*')|(?<='\s*)\+", "||")
        sql = Regex.Replace(sql, "@\w+", Function(m) vars(m.Value))
        Return Regex.Replace(sql, "\bCAST\s*\(\s*'([^']*)'\s+AS\s+DATETIME\s*\)", AddressOf Fecha, Opciones)
    End Function

    Private Function Fecha(ByVal m As Match) As String
        Dim d As Date
        If Not Date.TryParse(m.Groups(1).Value, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            Throw New FormatException("Conversion failed when converting date and/or time from character string.")
        End If
        Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
    End Function

End Module
