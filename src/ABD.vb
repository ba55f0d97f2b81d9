Namespace BD
    ''' <summary>
    ''' Opens the connection to the database named by the environment variable SENTEMPRESA_CONEXION.
    ''' </summary>
    Public Class ABD
        Public Function Abrir() As SqlConnection
            Dim cnn As New SqlConnection(Environment.GetEnvironmentVariable("SENTEMPRESA_CONEXION"))
            cnn.Open()
            Return cnn
        End Function
    End Class
End Namespace
