' The connection layer of the accounting program: opens and closes its SQL Server connections.
Namespace BD
    Public Class ABD
        ' The connection string comes from this environment variable (see README.md).
        Public Const Variable As String = "SENTCOBRANZAS_CONNECTION"

        Public Function Abrir() As SqlConnection
            Dim cnn As New SqlConnection(Environment.GetEnvironmentVariable(Variable))
            cnn.Open()
            Return cnn
        End Function

        Public Sub Cerrar(ByVal cnn As SqlConnection)
            If cnn IsNot Nothing Then cnn.Close()
        End Sub
    End Class
End Namespace
