Imports System.Data.SqlClient

Namespace Global.Funcion

    Public Class Funcion

        ''' <summary>
        ''' The trimmed value of column campo in the row of tabla whose campoCodigo is codigo and whose
        ''' CODEMPRESA is empresa; "" when there is none. It uses a connection of its own.
        ''' </summary>
        Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As Long, ByVal empresa As Long) As String
            Dim ser As New BD.ABD
            Dim sqlc As New SqlConnection
            ser.Abrir(sqlc)
            Try
                Dim cmd As New SqlCommand("SELECT RTRIM(" & campo & ") FROM " & tabla & " WHERE " & campoCodigo & " = @Codigo AND CODEMPRESA = @CodEmpresa", sqlc)
                cmd.Parameters.AddWithValue("@Codigo", codigo)
                cmd.Parameters.AddWithValue("@CodEmpresa", empresa)
                Dim valor As Object = cmd.ExecuteScalar()
                If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
                Return valor.ToString()
            Finally
                ser.Cerrar(sqlc)
            End Try
        End Function

    End Class

End Namespace
