Namespace Funcion
    Public Class Funcion
        ''' <summary>
        ''' The highest value of the column in the table plus 1, or 1 when the table is empty. The
        ''' connection stays open.
        ''' </summary>
        Public Function MaximoMas1(ByVal campo As String, ByVal tabla As String, ByVal cnn As SqlConnection) As Integer
            Dim cmd As New SqlCommand("SELECT ISNULL(MAX(" & campo & "), 0) + 1 FROM " & tabla, cnn)
            Return CInt(cmd.ExecuteScalar())
        End Function
    End Class
End Namespace
