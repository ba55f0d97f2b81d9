' Stand-in for SQL Server, for the tests and the example only: it speaks the part of TDS 7.4 that
' System.Data.SqlClient uses for the jobs of Empresa, on 127.0.0.1, and runs each statement on an
' in-memory SQLite database made from the schema script. Usage: ServidorSql <port> <schema script>
Public Class Servidor
    Dim bd As SqliteConnection

    Public Shared Sub Main(ByVal args() As String)
        Iniciar(CInt(args(0)), args(1))
        Console.WriteLine("ServidorSql listening on 127.0.0.1," & args(0))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ' Creates the database and serves it on the port (0: any free one); returns the port.
    Public Shared Function Iniciar(ByVal puerto As Integer, ByVal esquema As String) As Integer
        Dim s As New Servidor With {.bd = New SqliteConnection("Data Source=:memory:")}
        s.bd.Open()
        Dim c = s.bd.CreateCommand()
        c.CommandText = File.ReadAllText(esquema)
        c.ExecuteNonQuery()
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Dim hilo As New Thread(Sub() s.Aceptar(oyente)) With {.IsBackground = True}
        hilo.Start()
        Return CType(oyente.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Aceptar(ByVal oyente As TcpListener)
        Do
            Dim h As New Thread(AddressOf Atender) With {.IsBackground = True}
            h.Start(oyente.AcceptTcpClient())
        Loop
    End Sub

    ' Reads each message (one or more packets) and answers it, until the client leaves.
    Private Sub Atender(ByVal cliente As Object)
        Dim red As NetworkStream = cliente.GetStream()
        Try
            Do
                Dim cab(7) As Byte, mensaje As New MemoryStream
                Do
                    red.ReadExactly(cab, 0, 8)
                    Dim datos(cab(2) * 256 + cab(3) - 9) As Byte
                    red.ReadExactly(datos, 0, datos.Length)
                    mensaje.Write(datos, 0, datos.Length)
                Loop Until (cab(1) And 1) = 1
                mensaje.Position = 0
                Dim respuesta As New MemoryStream
                Responder(cab(0), New BinaryReader(mensaje, Encoding.Unicode), New BinaryWriter(respuesta, Encoding.Unicode))
                Dim salida = respuesta.ToArray(), p = 0, id = 1
                Do
                    Dim n = Math.Min(4088, salida.Length - p)
                    red.Write(New Byte() {4, If(p + n = salida.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}, 0, 8)
                    red.Write(salida, p, n)
                    p += n : id += 1
                Loop While p < salida.Length
            Loop
        Catch
            cliente.Close()
        End Try
    End Sub

    Private Sub Responder(ByVal tipo As Byte, ByVal r As BinaryReader, ByVal w As BinaryWriter)
        Select Case tipo
            Case &H12 ' PRELOGIN: VERSION, and ENCRYPTION not supported
                w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
            Case &H10 ' LOGIN7: collation, LOGINACK, DONE
                ' Any LOGIN7 is accepted and acknowledged; user and password are never checked,
                ' unlike SQL Server.
                w.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD, 32, 0, 1, &H74, 0, 0, 4, 11})
                w.Write("ServidorSql".ToCharArray())
                w.Write(New Byte() {16, 0, 0, 0})
                Hecho(w, 0, 0)
            Case 1 ' SQL batch
                r.ReadBytes(r.ReadInt32() - 4)
                Ejecutar(w, New String(r.ReadChars(CInt(r.BaseStream.Length - r.BaseStream.Position) \ 2)), New List(Of SqliteParameter))
            Case 3 ' RPC sp_executesql: statement, declarations, then the named parameters
                r.ReadBytes(r.ReadInt32() + 2)
                Dim sql As String = Nothing, pars As New List(Of SqliteParameter)
                While r.BaseStream.Position < r.BaseStream.Length
                    Dim nombre = New String(r.ReadChars(r.ReadByte())), v As Object = Nothing, n As Integer
                    r.ReadByte()
                    Select Case r.ReadByte()
                        Case &H26
                            r.ReadByte()
                            n = r.ReadByte()
                            If n = 4 Then v = r.ReadInt32() Else If n = 8 Then v = r.ReadInt64()
                        Case &HE7
                            r.ReadBytes(7)
                            n = r.ReadUInt16()
                            If n <> &HFFFF Then v = New String(r.ReadChars(n \ 2))
                        Case &H6F
                            r.ReadByte()
                            If r.ReadByte() = 8 Then v = New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(r.ReadInt32() / 0.3)
                        Case &H22
                            r.ReadInt32()
                            n = r.ReadInt32()
                            If n <> -1 Then v = r.ReadBytes(n)
                        Case Else
                            Throw New IOException("type not supported")
                    End Select
                    If sql Is Nothing Then sql = v Else If nombre <> "" Then pars.Add(New SqliteParameter(nombre, If(v, DBNull.Value)))
                End While
                Ejecutar(w, sql, pars)
        End Select
    End Sub

    ' Runs the statement on SQLite and writes its columns and rows, or the error, and DONE.
    Private Sub Ejecutar(ByVal w As BinaryWriter, ByVal sql As String, ByVal pars As List(Of SqliteParameter))
        Dim filas As New List(Of Object()), nombres As New List(Of String), cuenta As Integer
        Try
            SyncLock bd
                Using c = bd.CreateCommand()
                    ' Only ISNULL is rewritten; any other T-SQL that SQLite lacks fails here, even
                    ' where SQL Server would run it.
                    c.CommandText = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
                    c.Parameters.AddRange(pars)
                    Using lector = c.ExecuteReader()
                        For i = 0 To lector.FieldCount - 1
                            nombres.Add(lector.GetName(i))
                        Next
                        While lector.Read()
                            Dim fila(nombres.Count - 1) As Object
                            lector.GetValues(fila)
                            filas.Add(fila)
                        End While
                        cuenta = If(nombres.Count > 0, filas.Count, lector.RecordsAffected)
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            Dim m = ex.Message
            ' Every failure goes out as error 50000, state 1, severity 16 with SQLite's text, not
            ' the number and message SQL Server would give.
            w.Write(CByte(&HAA)) : w.Write(CShort(14 + 2 * m.Length)) : w.Write(50000) : w.Write(New Byte() {1, 16})
            w.Write(CShort(m.Length)) : w.Write(m.ToCharArray()) : w.Write(New Byte() {0, 0, 1, 0, 0, 0})
            Hecho(w, 2, 0)
            Return
        End Try
        If nombres.Count > 0 Then
            ' Integers go as INTN(8), bytes as VARBINARY(max), the rest as NVARCHAR(max).
            Dim tipos(nombres.Count - 1) As Byte
            w.Write(CByte(&H81)) : w.Write(CShort(nombres.Count))
            For i = 0 To nombres.Count - 1
                ' Unlike SQL Server, an int column comes back as bigint, as does a column holding
                ' only nulls, and floating values come back as text.
                tipos(i) = &H26
                For Each f In filas
                    If TypeOf f(i) Is Byte() Then
                        tipos(i) = &HA5
                    ElseIf tipos(i) = &H26 AndAlso Not TypeOf f(i) Is Long AndAlso Not IsDBNull(f(i)) Then
                        tipos(i) = &HE7
                    End If
                Next
                w.Write(0) : w.Write(CShort(1)) : w.Write(tipos(i))
                If tipos(i) = &H26 Then w.Write(CByte(8)) Else w.Write(CShort(-1))
                If tipos(i) = &HE7 Then w.Write(New Byte() {9, 4, &HD0, 0, &H34})
                w.Write(CByte(nombres(i).Length)) : w.Write(nombres(i).ToCharArray())
            Next
            For Each f In filas
                w.Write(CByte(&HD1))
                For i = 0 To nombres.Count - 1
                    If tipos(i) = &H26 Then
                        If IsDBNull(f(i)) Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CLng(f(i)))
                    ElseIf IsDBNull(f(i)) Then
                        w.Write(-1L)
                    Else
                        Dim b() As Byte = If(TypeOf f(i) Is Byte(), f(i), Encoding.Unicode.GetBytes(Convert.ToString(f(i), CultureInfo.InvariantCulture)))
                        w.Write(CLng(b.Length))
                        If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                        w.Write(0)
                    End If
                Next
            Next
        End If
        Hecho(w, &H10, cuenta)
    End Sub

    Private Shared Sub Hecho(ByVal w As BinaryWriter, ByVal estado As Short, ByVal filas As Long)
        w.Write(CByte(&HFD)) : w.Write(estado) : w.Write(CShort(0)) : w.Write(filas)
    End Sub
End Class
