Namespace Global.Funcion
    Public Class Funcion

        Dim ser As New BD.ABD

        ''' <summary>
        ''' The value of Columna in Tabla for the row of the company whose Campo is Codigo, or an
        ''' empty string when there is none. It runs on a connection of its own.
        ''' </summary>
        Public Function Descripcion_Tabla(ByVal Columna As String, ByVal Tabla As String, ByVal Campo As String, ByVal Codigo As Long, ByVal Codigo_Empresa As Long) As String
            Dim sqlc As New SqlConnection
            Dim cmd As New SqlCommand("SELECT " & Columna & " FROM " & Tabla & " WHERE " & Campo & " = @CODIGO AND CODEMPRESA = @CODEMPRESA", sqlc)
            cmd.Parameters.AddWithValue("@CODIGO", CStr(Codigo))
            cmd.Parameters.AddWithValue("@CODEMPRESA", CStr(Codigo_Empresa))
            ser.Abrir(sqlc)
            Try
                Dim valor As Object = cmd.ExecuteScalar()
                If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
                Return RTrim(valor.ToString())
            Finally
                ser.Cerrar(sqlc)
            End Try
        End Function
    End Class
End Namespace
