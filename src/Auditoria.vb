Imports System.Data.SqlClient

Namespace Global.SentAuditoria

    Public Class Auditoria

        ''' <summary>
        ''' Writes one audit row through cmd, on its connection and transaction, with the date of the write.
        ''' alta, modificacion and baja flag an insert, an update and a delete.
        ''' </summary>
        Public Sub InsertarTabla(ByVal tabla As String, ByVal registro As String, ByVal detalle As String, ByVal alta As Integer, ByVal modificacion As Integer, ByVal baja As Integer, ByVal usuario As Long, ByVal empresa As Long, ByVal cmd As SqlCommand)
            cmd.CommandText = "INSERT INTO AUDITORIA (TABLA, REGISTRO, DETALLE, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA, FECHA) " & _
                "VALUES (@Tabla, @Registro, @Detalle, @Alta, @Modificacion, @Baja, @CodUsuario, @CodEmpresa, GETDATE())"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Tabla", tabla)
            cmd.Parameters.AddWithValue("@Registro", registro)
            cmd.Parameters.AddWithValue("@Detalle", detalle)
            cmd.Parameters.AddWithValue("@Alta", alta)
            cmd.Parameters.AddWithValue("@Modificacion", modificacion)
            cmd.Parameters.AddWithValue("@Baja", baja)
            cmd.Parameters.AddWithValue("@CodUsuario", usuario)
            cmd.Parameters.AddWithValue("@CodEmpresa", empresa)
            cmd.ExecuteNonQuery()
        End Sub

    End Class

End Namespace
