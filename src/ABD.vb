Imports System.Configuration
Imports System.Data.SqlClient

Namespace Global.BD

    ''' <summary>
    ''' Opens and closes the connections of the library with the connection string named
    ''' "sentMantenimientoPrecio" in the calling program's configuration file.
    ''' </summary>
    Public Class ABD

        Public Sub Abrir(ByVal cn As SqlConnection)
            If cn.State <> ConnectionState.Open Then
                cn.ConnectionString = ConfigurationManager.ConnectionStrings("sentMantenimientoPrecio").ConnectionString
                cn.Open()
            End If
        End Sub

        Public Sub Cerrar(ByVal cn As SqlConnection)
            cn.Close()
        End Sub

    End Class

End Namespace
