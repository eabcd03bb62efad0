Namespace BD

    Public Class ABD

        'Abre una conexion nueva con la cadena "BD" del archivo de configuracion
        Public Function Abrir() As SqlConnection
            Dim cnn As New SqlConnection(ConfigurationManager.ConnectionStrings("BD").ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        Public Sub Cerrar(ByVal cnn As SqlConnection)
            cnn.Close()
        End Sub

    End Class

End Namespace
