' Each test runs the jobs of Empresa on a new, empty database of the SQL Server stand-in.
Public Class EmpresaPruebas
    Dim empresa As New Empresa

    Public Sub New()
        CultureInfo.CurrentCulture = New CultureInfo("es-PY")
        Dim puerto = ServidorSql.Servidor.Iniciar(0, IO.Path.Combine(AppContext.BaseDirectory, "EMPRESA.sql"))
        ' Max Pool Size=1 lets the client hold only one connection, so a call that kept its
        ' connection open would make the next one wait for a free connection and fail.
        Environment.SetEnvironmentVariable("SENTEMPRESA_CONEXION", "Server=127.0.0.1," & puerto & ";User ID=sa;Password=sa;Max Pool Size=1")
    End Sub

    Private Function Nueva(ByVal nomfantasia As String) As Integer
        ' The first argument, 99, does not become the code: on the new, empty database the first
        ' call returns 1 and the second 2.
        Return empresa.Insertar(99, "ana", nomfantasia, "Contribuyente", "80012345-6", "Representante", "1234567", _
            "Descripcion", "Palma 123", "021 123456", "info@empresa.com.py", "RP-1", 1)
    End Function

    Private Function Codigos() As Long()
        Return empresa.DsRecorrerCodigo().Tables(0).Rows.Cast(Of DataRow)().Select(Function(f) CLng(f(0))).ToArray()
    End Function

    <Fact>
    Public Sub InsertarDaElMaximoMas1YDsRecorrerCodigoLosLista()
        Assert.Equal(1, Nueva("Uno"))
        Assert.Equal(2, Nueva("Dos"))
        Assert.Equal({1L, 2L}, Codigos())
        ' FECGRA is read with CDate, which follows the current culture, so the culture is switched
        ' to en-US before the row is fetched; the date must fall within the last minute.
        CultureInfo.CurrentCulture = New CultureInfo("en-US")
        Dim fila = empresa.DsRecorrerDescripcion(Nueva("Tres")).Tables(0).Rows(0)
        Assert.InRange(CDate(fila("FECGRA")), Now.AddMinutes(-1), Now)
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionDaLosCamposSinEspacioYSinImagen()
        Dim fila = empresa.DsRecorrerDescripcion(Nueva("Uno")).Tables(0).Rows(0)
        Assert.Equal("Uno", CStr(fila("NOMFANTASIA")))
        Assert.Equal("Contribuyente", CStr(fila("NOMCONTRIBUYENTE")))
        Assert.Equal("1234567", CStr(fila("RUCREPRESENTANTE")))
        Assert.Equal(1, CInt(fila("RETENTOR")))
        ' A new row holds an empty image, not a null one.
        Assert.Empty(CType(fila("IMAGEN"), IEnumerable))
    End Sub

    <Fact>
    Public Sub ModificarCambiaLosCamposYGuardaElMembrete()
        Dim codigo = Nueva("Uno")
        CultureInfo.CurrentCulture = New CultureInfo("en-US")
        Dim imagen = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(imagen, {137, 80, 78, 71, 0, 255})
        Assert.True(empresa.Modificar(codigo, 7, "Otra", "Contribuyente 2", "80099999-1", "Rep 2", "7654321", _
            "Desc 2", "Mcal. Lopez 1", "021 999", "otra@empresa.com.py", "RP-2", 0, imagen))
        Dim fila = empresa.DsRecorrerDescripcion(codigo).Tables(0).Rows(0)
        Assert.Equal("7", CStr(fila("USUGRA")))
        Assert.Equal("Otra", CStr(fila("NOMFANTASIA")))
        Assert.Equal("Contribuyente 2", CStr(fila("NOMCONTRIBUYENTE")))
        Assert.Equal(0, CInt(fila("RETENTOR")))
        Assert.InRange(CDate(fila("FECGRA")), Now.AddMinutes(-1), Now)
        Assert.Equal(IO.File.ReadAllBytes(imagen), CType(fila("IMAGEN"), Byte()))
        ' A path that does not exist makes Modificar return False rather than throw.
        Assert.False(empresa.Modificar(codigo, 7, "Otra", "", "", "", "", "", "", "", "", "", 0, imagen & ".no"))
    End Sub

    <Fact>
    Public Sub EliminarQuitaLaFilaYFallaSinClave()
        Nueva("Uno")
        Nueva("Dos")
        ' A key with a trailing space still deletes code 1, and code 2 stays.
        Assert.True(empresa.Eliminar("1 "))
        Assert.Equal({2L}, Codigos())
        Assert.False(empresa.Eliminar(Nothing))
    End Sub

    <Fact>
    Public Sub TodosLasEmpresasOrdenaPorNombre()
        Nueva("Zeta")
        Nueva("Alfa")
        Dim dr = empresa.TodosLasEmpresas()
        Dim leidas As New List(Of String)
        While dr.Read()
            leidas.Add(dr("Codigo") & " " & dr("Descripcion"))
        End While
        dr.Close()
        ' Alfa, inserted second with code 2, comes before Zeta: rows go by name, not by code.
        Assert.Equal({"2 Alfa", "1 Zeta"}, leidas)
        ' A second call after Close has to get the single pooled connection again, so it fails if
        ' the first reader's connection was not released.
        empresa.TodosLasEmpresas().Close()
    End Sub
End Class
