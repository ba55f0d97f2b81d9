Imports System.Data.SqlClient
Public Class Empresa
    ''' <summary>
    ''' Supplies connections; no method calls Open, so Abrir is expected to return one already open.
    ''' </summary>
    Dim ser As New BD.ABD
    Dim sentFuncion As New Funcion.Funcion
    Dim sql As String
    Dim cmd As SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlConnection
    Dim fecha As DateTime
    ''' <summary>
    ''' Set from the local clock on each insert or update and written to FECGRA.
    ''' </summary>
    Dim Fecha_y_hora_de_la_actualizacion_del_sistema As DateTime
    ''' <summary>
    ''' Used only by Modificar, together with datos, to load the letterhead image file.
    ''' </summary>
    Dim file As System.IO.FileStream
    Dim datos() As Byte

    Public Function Insertar(ByVal codEmpresa As Integer,ByVal usugra As String, ByVal nomfantasia As String, _
    ByVal nomcontribuyente As String, ByVal ruccontribuyente As String, _
    ByVal nomrepresentante As String, ByVal rucrepresentante As String, ByVal desempresa As String, _
    ByVal direccion As String, ByVal telefono As String, ByVal email As String, ByVal numregpatronal As String, _
    ByVal retentor As Integer) As Integer
        ' Opened outside the Try, so a failure to connect reaches the caller instead of returning
        ' 0.
        cnn = ser.Abrir()
        ' The codEmpresa passed in is ignored. The value from MaximoMas1 is the one inserted and
        ' returned.
        Try
            ' The next code is computed on the same connection just before the insert; any
            ' exception from here on returns 0, so callers can read 0 as failure.
            codEmpresa = sentFuncion.MaximoMas1("CODEMPRESA", "EMPRESA", cnn)
            ' FECGRA is sent as a DateTime parameter, so neither the culture nor the server's date
            ' format can swap day and month.
            Fecha_y_hora_de_la_actualizacion_del_sistema = Now()
            sql = ""
            sql = "INSERT INTO Empresa(CODEMPRESA, USUGRA, NOMFANTASIA, NOMCONTRIBUYENTE, RUCCONTRIBUYENTE, NOMREPRESENTANTE, RUCREPRESENTANTE, " & _
            " DESEMPRESA, DIRECCION, TELEFONO, EMAIL, NUMREGPATRONAL, RETENTOR, FECGRA) " & _
            " VALUES (" & _
            "@CODEMPRESA, @USUGRA, @NOMFANTASIA, " & _
            " @NOMCONTRIBUYENTE, @RUCCONTRIBUYENTE, " & _
            " @NOMREPRESENTANTE, @RUCREPRESENTANTE, @DESEMPRESA, @DIRECCION," & _
            " @TELEFONO, @EMAIL, @NUMREGPATRONAL, @RETENTOR, @FECGRA )"
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            ' If() turns a Nothing string into an empty one, so the column gets an empty string
            ' instead of a parameter with no value.
            cmd.Parameters.AddWithValue("@USUGRA", If(usugra, ""))
            cmd.Parameters.AddWithValue("@NOMFANTASIA", If(nomfantasia, ""))
            ' These four fields get a trailing space instead; concatenation also turns Nothing
            ' into a single space, and DsRecorrerDescripcion strips it with RTRIM, so "ABC" is
            ' stored as "ABC " and read back as "ABC".
            cmd.Parameters.AddWithValue("@NOMCONTRIBUYENTE", nomcontribuyente & " ")
            cmd.Parameters.AddWithValue("@RUCCONTRIBUYENTE", ruccontribuyente & " ")
            cmd.Parameters.AddWithValue("@NOMREPRESENTANTE", nomrepresentante & " ")
            cmd.Parameters.AddWithValue("@RUCREPRESENTANTE", rucrepresentante & " ")
            cmd.Parameters.AddWithValue("@DESEMPRESA", If(desempresa, ""))
            cmd.Parameters.AddWithValue("@DIRECCION", If(direccion, ""))
            cmd.Parameters.AddWithValue("@TELEFONO", If(telefono, ""))
            cmd.Parameters.AddWithValue("@EMAIL", If(email, ""))
            cmd.Parameters.AddWithValue("@NUMREGPATRONAL", If(numregpatronal, ""))
            cmd.Parameters.AddWithValue("@RETENTOR", retentor)
            cmd.Parameters.AddWithValue("@FECGRA", Fecha_y_hora_de_la_actualizacion_del_sistema)
            cmd.ExecuteNonQuery()
            Return codEmpresa
        Catch
            Return 0
        Finally
            cnn.Close()
        End Try
    End Function
    ''' <summary>
    ''' True only means the DELETE raised no error, which includes a code that matches no row; a
    ''' Nothing argument fails at Trim inside the Try and returns False.
    ''' </summary>
    Public Function Eliminar(ByVal valor_de_la_clave_primaria As String) As Boolean
        cnn = ser.Abrir()
        sql = ""
        Try
            sql = "DELETE FROM EMPRESA WHERE codempresa = @CODEMPRESA"
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@CODEMPRESA", valor_de_la_clave_primaria.Trim)
            cmd.ExecuteNonQuery()
        Catch
            Return False
        Finally
            cnn.Close()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Updates every column by code, then, when direccionimagen names a file, stores that file's
    ''' bytes as MEMBRETE in a second statement.
    ''' </summary>
    Public Function Modificar(ByVal codEmpresa As Integer, ByVal usugra As Integer, ByVal nomfantasia As String, _
    ByVal nomcontribuyente As String, ByVal ruccontribuyente As String, _
    ByVal nomrepresentante As String, ByVal rucrepresentante As String, ByVal desempresa As String, _
    ByVal direccion As String, ByVal telefono As String, ByVal email As String, ByVal numregpatronal As String, _
    ByVal retentor As Integer, ByVal direccionimagen As String) As Boolean
        cnn = ser.Abrir()

        Try
            Fecha_y_hora_de_la_actualizacion_del_sistema = Now()
            sql = ""
            sql = "UPDATE Empresa SET " & _
            "USUGRA=@USUGRA, NOMFANTASIA = @NOMFANTASIA" & _
            ", NOMCONTRIBUYENTE = @NOMCONTRIBUYENTE, " & _
            " RUCCONTRIBUYENTE = @RUCCONTRIBUYENTE, " & _
            " NOMREPRESENTANTE = @NOMREPRESENTANTE, " & _
            " RUCREPRESENTANTE = @RUCREPRESENTANTE, " & _
            " DESEMPRESA = @DESEMPRESA, DIRECCION = @DIRECCION" & _
            ", TELEFONO =@TELEFONO, EMAIL=@EMAIL, NUMREGPATRONAL = @NUMREGPATRONAL" & _
            ", RETENTOR = @RETENTOR, FECGRA = @FECGRA" & _
            " WHERE CODEMPRESA=@CODEMPRESA"
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@USUGRA", usugra)
            cmd.Parameters.AddWithValue("@NOMFANTASIA", If(nomfantasia, ""))
            cmd.Parameters.AddWithValue("@NOMCONTRIBUYENTE", nomcontribuyente & " ")
            cmd.Parameters.AddWithValue("@RUCCONTRIBUYENTE", ruccontribuyente & " ")
            cmd.Parameters.AddWithValue("@NOMREPRESENTANTE", nomrepresentante & " ")
            cmd.Parameters.AddWithValue("@RUCREPRESENTANTE", rucrepresentante & " ")
            cmd.Parameters.AddWithValue("@DESEMPRESA", If(desempresa, ""))
            cmd.Parameters.AddWithValue("@DIRECCION", If(direccion, ""))
            cmd.Parameters.AddWithValue("@TELEFONO", If(telefono, ""))
            cmd.Parameters.AddWithValue("@EMAIL", If(email, ""))
            cmd.Parameters.AddWithValue("@NUMREGPATRONAL", If(numregpatronal, ""))
            cmd.Parameters.AddWithValue("@RETENTOR", retentor)
            cmd.Parameters.AddWithValue("@FECGRA", Fecha_y_hora_de_la_actualizacion_del_sistema)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            cmd.ExecuteNonQuery()

            ' In VB a Nothing string compares equal to "", so both Nothing and an empty path skip
            ' the image and leave MEMBRETE as it was.
            If direccionimagen <> "" Then
                file = New System.IO.FileStream(direccionimagen, IO.FileMode.Open, IO.FileAccess.Read)
                ' Sizes the buffer to the whole file: a 2048-byte file gives upper bound 2047,
                ' which is 2048 elements, filled by one Read.
                ReDim datos(CInt(file.Length) - 1)
                file.Read(datos, 0, CInt(file.Length))
                sql = ""
                sql = "UPDATE EMPRESA SET MEMBRETE = @IMAGEN WHERE CODEMPRESA='" & codEmpresa & "'" & vbCrLf

                ' The command is reused, so the earlier parameters stay attached; this statement
                ' only uses @IMAGEN and the code written into its text.
                cmd.CommandText = sql
                cmd.Parameters.Add("@IMAGEN", SqlDbType.Image)
                cmd.Parameters("@IMAGEN").Value = datos
                cmd.ExecuteNonQuery()
            End If

        Catch
            ' Also reached when the image step fails after the field UPDATE has already executed,
            ' so False does not mean the row is unchanged.
            Return False
        Finally
            If file IsNot Nothing Then file.Close()
            cnn.Close()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns a one-table DataSet of every code; with no Catch, a query error reaches the caller
    ''' after Finally closes the connection.
    ''' </summary>
    Public Function DsRecorrerCodigo() As DataSet
        cnn = ser.Abrir()
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT CODEMPRESA FROM EMPRESA", cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Fills one table with the company's fields, trailing spaces trimmed; an unknown code gives a
    ''' table with zero rows, and ISNULL gives an empty IMAGEN when there is no letterhead.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long) As DataSet
        cnn = ser.Abrir()
        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT USUGRA, RTRIM(NOMFANTASIA) as NOMFANTASIA, RTRIM(NOMCONTRIBUYENTE) AS NOMCONTRIBUYENTE, " & _
        " RTRIM(RUCCONTRIBUYENTE) AS RUCCONTRIBUYENTE, RTRIM(NOMREPRESENTANTE) AS NOMREPRESENTANTE, " & _
        " RTRIM(RUCREPRESENTANTE) AS RUCREPRESENTANTE, " & _
        " RTRIM(DESEMPRESA) AS DESEMPRESA, " & _
        " RTRIM(DIRECCION) AS DIRECCION, RTRIM(TELEFONO) AS TELEFONO, RTRIM(EMAIL) AS EMAIL, " & _
        " RTRIM(NUMREGPATRONAL) AS NUMREGPATRONAL, RETENTOR, FECGRA, ISNULL(MEMBRETE,'') AS IMAGEN " & _
        " FROM EMPRESA WHERE CODEMPRESA = " & _
        codigo_de_busqueda & "", cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Returns an open reader of code and name pairs sorted by name; the caller must close it, and
    ''' CloseConnection makes that also close the connection.
    ''' </summary>
    Public Function TodosLasEmpresas() As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "SELECT CODEMPRESA AS Codigo, rtrim(NOMFANTASIA) AS Descripcion FROM EMPRESA ORDER BY NOMFANTASIA"
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch
            ' The reader was never handed out on failure, so the connection is closed here before
            ' the exception is rethrown.
            cnn.Close()
            Throw
        Finally

        End Try
    End Function

End Class
