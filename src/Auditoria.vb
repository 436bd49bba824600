Namespace Global.SentAuditoria
    Public Class Auditoria

        ''' <summary>
        ''' Writes one AUDITORIA row through the caller's command, so it runs inside the caller's
        ''' transaction. Its exceptions reach the caller, whose Catch rolls the change back.
        ''' </summary>
        Public Sub InsertarTabla(ByVal Tabla As String, ByVal Clave As String, ByVal Detalle As String, _
                                 ByVal Inserta As Integer, ByVal Modifica As Integer, ByVal Elimina As Integer, _
                                 ByVal Codigo_Usuario As Long, ByVal Codigo_Empresa As Long, ByVal cmd As SqlCommand)
            cmd.CommandText = "INSERT INTO AUDITORIA(TABLA, CLAVE, DETALLE, INSERTA, MODIFICA, ELIMINA, CODUSUARIO, CODEMPRESA, FECHA) " & _
                "VALUES (@TABLA, @CLAVE, @DETALLE, @INSERTA, @MODIFICA, @ELIMINA, @CODUSUARIO, @CODEMPRESA, CURRENT_TIMESTAMP)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@TABLA", Tabla)
            cmd.Parameters.AddWithValue("@CLAVE", Clave)
            cmd.Parameters.AddWithValue("@DETALLE", Detalle)
            cmd.Parameters.AddWithValue("@INSERTA", CStr(Inserta))
            cmd.Parameters.AddWithValue("@MODIFICA", CStr(Modifica))
            cmd.Parameters.AddWithValue("@ELIMINA", CStr(Elimina))
            cmd.Parameters.AddWithValue("@CODUSUARIO", CStr(Codigo_Usuario))
            cmd.Parameters.AddWithValue("@CODEMPRESA", CStr(Codigo_Empresa))
            cmd.ExecuteNonQuery()
        End Sub
    End Class
End Namespace
