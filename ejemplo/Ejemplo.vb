' A caller of SentEmpresa. Usage: Ejemplo <image file>; SENTEMPRESA_CONEXION names the database.
Public Class Ejemplo
    Public Shared Sub Main(ByVal args() As String)
        ' Set before any call, so the whole run, Empresa's work included, formats and parses with
        ' the es-PY culture on this thread.
        CultureInfo.CurrentCulture = New CultureInfo("es-PY")
        Dim empresa As New Empresa
        ' The value returned by Insertar is the code used afterwards to modify, read and delete
        ' this row.
        Dim uno = empresa.Insertar(0, "ana", "Ferreteria Central", "Juan Perez", "80012345-6", "Juan Perez", "1234567", _
            "Ferreteria", "Palma 123, Asuncion", "021 123456", "ventas@central.com.py", "RP-100", 1)
        Dim dos = empresa.Insertar(0, "ana", "Almacen del Este", "Maria Gomez", "80054321-0", "Maria Gomez", "7654321", _
            "Almacen", "Ruta 7, Ciudad del Este", "061 654321", "info@almacen.com.py", "RP-200", 0)
        Console.WriteLine("Insertar: " & uno & ", " & dos)
        ' args(0), the image file, is read while the arguments are built, so a run without it
        ' throws before Modificar is called.
        Console.WriteLine("Modificar(" & dos & "): " & empresa.Modificar(dos, 2, "Almacen del Este SA", "Maria Gomez", "80054321-0", _
            "Pedro Gomez", "2345678", "Almacen mayorista", "Ruta 7 km 5, Ciudad del Este", "061 654321", "info@almacen.com.py", "RP-200", 1, args(0)))
        Console.WriteLine("DsRecorrerCodigo: " & Codigos(empresa))
        Console.WriteLine("DsRecorrerDescripcion(" & dos & "):")
        Dim fila = empresa.DsRecorrerDescripcion(dos).Tables(0).Rows(0)
        For Each columna As DataColumn In fila.Table.Columns
            Dim valor = fila(columna)
            ' Byte arrays, such as an image column, print as their length rather than their
            ' contents.
            Console.WriteLine("  " & columna.ColumnName & " = " & If(TypeOf valor Is Byte(), valor.Length & " bytes", valor))
        Next
        Console.WriteLine("TodosLasEmpresas:")
        Dim dr = empresa.TodosLasEmpresas()
        While dr.Read()
            Console.WriteLine("  " & dr("Codigo") & " " & dr("Descripcion"))
        End While
        dr.Close()
        Console.WriteLine("Eliminar(" & uno & "): " & empresa.Eliminar(CStr(uno)))
        Console.WriteLine("DsRecorrerCodigo: " & Codigos(empresa))
    End Sub

    Private Shared Function Codigos(ByVal empresa As Empresa) As String
        Return String.Join(", ", empresa.DsRecorrerCodigo().Tables(0).Rows.Cast(Of DataRow)().Select(Function(f) f(0)))
    End Function
End Class
