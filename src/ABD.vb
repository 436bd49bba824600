Namespace Global.BD
    ''' <summary>
    ''' Opens and closes the library's connections with the connection string named "Conexion" in
    ''' the host program's App.config.
    ''' </summary>
    Public Class ABD

        Public Sub Abrir(ByVal conexion As SqlConnection)
            ' Ultimo leaves the connection open for its reader; the next call keeps an open connection as it is.
            If conexion.State = ConnectionState.Closed Then
                conexion.ConnectionString = ConfigurationManager.ConnectionStrings("Conexion").ConnectionString
                conexion.Open()
            End If
        End Sub

        Public Sub Cerrar(ByVal conexion As SqlConnection)
            conexion.Close()
        End Sub
    End Class
End Namespace
