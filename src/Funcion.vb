' The program's shared helpers, with the members that Cobranzas calls.
Namespace Funcion
    Public Class Funcion
        ' The highest value of a column in a table, 0 when the table has no rows.
        Public Function Maximo(ByVal Campo As String, ByVal Tabla As String) As Long
            Dim ser As New BD.ABD
            Dim cnn As SqlConnection = ser.Abrir
            Try
                Dim valor As Object = New SqlCommand("SELECT MAX(" & Campo & ") FROM " & Tabla, cnn).ExecuteScalar()
                If IsDBNull(valor) OrElse valor Is Nothing Then Return 0
                Return CLng(valor)
            Finally
                ser.Cerrar(cnn)
            End Try
        End Function
    End Class

    Public Class Cadenas
    End Class
End Namespace
