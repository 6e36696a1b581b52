' Reads, checks and deletes product price data in the PRECIO table and its lookup tables on SQL
' Server. Every query method opens a connection through ser.Abrir and closes it in a Finally
' through ser.Cerrar. Most methods share the instance fields sqlc, cmd, da, dt, dtCodigo and
' dtDescripcion, so a returned table is the same object the next call of that method clears and
' refills; callers must copy rows they keep. RetornaCodListaDependientes and VerificaExistencia
' use their own connection and command pair (sqlc1/cmd1 and sqlc2/cmd2), so they leave the command
' text and parameters of cmd unchanged. Only EliminarTodo writes, inside a transaction that also
' passes the command to an audit call.
Imports System.Data.SqlClient
Imports Funcion.Funcion
Imports SentAuditoria


Public Class sentMantenimientoPrecio


    ''' <summary>
    ''' Used only to build the audit description in EliminarTodo.
    ''' </summary>
    Dim funcion As New Funcion.Funcion
    Dim Auditoria As New SentAuditoria.Auditoria

    ''' <summary>
    ''' Opens and closes every connection below through Abrir and Cerrar; no method here opens or
    ''' closes a connection directly.
    ''' </summary>
    Dim ser As New BD.ABD
    ''' <summary>
    ''' With As New on a list of names, each name gets its own instance, so these are three separate
    ''' connections, one per command below.
    ''' </summary>
    Dim sqlc, sqlc1, sqlc2 As New SqlConnection
    Dim cmd, cmd1, cmd2 As New SqlCommand
    ''' <summary>
    ''' Set only by EliminarTodo; it is replaced on each call.
    ''' </summary>
    Dim myTrans As SqlTransaction
    Private sql As String
    Private sql1 As String
    Private sql2 As String
    ''' <summary>
    ''' dtCodigo, dtDescripcion and dt live as long as the instance. Their callers clear only the
    ''' rows, so columns added by an earlier Fill stay on the table.
    ''' </summary>
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim ds As DataSet
    Dim dt As New DataTable("RESULTADO")

    ''' <summary>
    ''' Deletes every price row of one product in one company and records an audit entry. It returns
    ''' True only after the commit; every caught failure returns False.
    ''' </summary>
    Function EliminarTodo(ByVal CodProducto As Long, ByVal codigo_usuario As Long, ByVal Codigo_Empresa As Long) As Boolean

        ser.Abrir(sqlc)
        ' The transaction name is reused by Rollback below; passing the same name rolls back the
        ' whole transaction.
        myTrans = sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarTodosPrecios")
        cmd.Connection = sqlc
        ' The command must be enlisted before it runs on a connection with an open transaction, or
        ' SqlClient refuses to execute it.
        cmd.Transaction = myTrans
        Try
            sql = ""
            Me.sql = "DELETE FROM PRECIO WHERE CODPRODUCTO=@CodProducto AND CODEMPRESA=" & _
                "@CodEmpresa "
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodProducto", CodProducto)
            cmd.Parameters.AddWithValue("@CodEmpresa", Codigo_Empresa)
            cmd.ExecuteNonQuery()
            ' Clears the delete parameters so the command handed to the audit call carries none of
            ' them.
            cmd.Parameters.Clear()

            ' incio Auditoria
            Auditoria.InsertarTabla("Precios", "Producto: " + funcion.Descripcion_Tabla("CODIGOBARRA", "PRODUCTOS", "CODPRODUCTO", CodProducto, Codigo_Empresa), "Todas las listas que tiene el producto", 0, 0, 1, codigo_usuario, Codigo_Empresa, cmd)
            ' fin Auditoria
            myTrans.Commit()
            Return True
        Catch ex As Exception
            ' Only a SqlException from the rollback is caught here; both of its branches end in
            ' False like the normal failure path.
            Try
                myTrans.Rollback("EliminarTodosPrecios")
            Catch ex2 As SqlException
                If Not myTrans.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Returns the CODPRODUCTO of active products whose CODLINEANEGOCIO is 2 or 3. Exceptions are
    ''' swallowed, so a failure yields the cleared (or partly filled) table rather than an error.
    ''' </summary>
    Function DsRecorrerCodigo(ByVal Codigo_Empresa As Long) As DataTable

        ' dtCodigo is shared with DsRecorrerCodigoTelefonia, so calling either one empties a table
        ' the other returned.
        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODPRODUCTO FROM PRODUCTOS WHERE CODEMPRESA = @CodEmpresa AND PRODUCTOACTIVO = 1 and CODLINEANEGOCIO IN (2, 3)"
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodEmpresa", Codigo_Empresa)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtCodigo

    End Function
    ''' <summary>
    ''' Same as DsRecorrerCodigo but for CODLINEANEGOCIO 1 or 3. A product with code 3 appears in
    ''' the results of both methods.
    ''' </summary>
    Function DsRecorrerCodigoTelefonia(ByVal Codigo_Empresa As Long) As DataTable

        dtCodigo.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        sql = "SELECT CODPRODUCTO FROM PRODUCTOS WHERE CODEMPRESA = @CodEmpresa AND PRODUCTOACTIVO = 1 and CODLINEANEGOCIO IN (1, 3)"
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodEmpresa", Codigo_Empresa)
            da = New SqlDataAdapter(cmd)
            da.Fill(dtCodigo)
        Catch ex As Exception

        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtCodigo

    End Function
    ''' <summary>
    ''' Fills the shared dtDescripcion with the code, trimmed barcode and trimmed description of the
    ''' given product in the given company. Errors are swallowed and leave the table empty.
    ''' </summary>
    Function DsRecorrerDescripcion(ByVal codigo_de_busqueda As Long, ByVal empcodigo As Long) As DataTable

        dtDescripcion.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        Me.sql = "SELECT CODPRODUCTO, RTRIM(CODIGOBARRA) AS CODIGOBARRA, RTRIM(DESPRODUCTO) AS DESPRODUCTO " & _
                 "FROM  PRODUCTOS " & _
                 "WHERE CODPRODUCTO = @CodProducto AND CODEMPRESA = @CodEmpresa" & _
                 ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = Me.sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodProducto", codigo_de_busqueda)
            cmd.Parameters.AddWithValue("@CodEmpresa", empcodigo)
            da = New SqlDataAdapter(Me.cmd)
            da.Fill(dtDescripcion)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dtDescripcion

    End Function

    ''' <summary>
    ''' Reports whether the company has at least one price row for the product. The SQL CASE returns
    ''' the text 'True' or 'False', which is compared as a string below.
    ''' </summary>
    Function ExistePrecio(ByVal Codigo_Producto As String, ByVal Codigo_Empresa As Long) As Boolean
        ser.Abrir(sqlc)
        sql = ""
        ' The count subquery is written twice, once per CASE branch; a count is never negative, so
        ' the first branch only matches 0.
        Me.sql = "select case when (SELECT count(*) as cantidad FROM PRECIO where codempresa = @CodEmpresa and codproducto = @CodProducto) <= 0  then 'False' when (SELECT count(*) as cantidad FROM PRECIO where codempresa = @CodEmpresa and codproducto = @CodProducto) > 0  then 'True' end as Existe "
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodEmpresa", Codigo_Empresa)
            ' A Nothing product code is sent as an empty string, since AddWithValue with Nothing
            ' would leave the parameter without a value.
            cmd.Parameters.AddWithValue("@CodProducto", If(Codigo_Producto, ""))
            ' An exception here has no Catch, so it propagates to the caller after the outer
            ' Finally closes the connection.
            dr = cmd.ExecuteReader
            ' If reading fails, the empty Catch falls through to End Function, which returns the
            ' Boolean default False.
            Try
                dr.Read()
                If dr.Item("Existe") = "True" Then
                    Return True
                    
                Else
                    Return False
                   
                End If
                
            Catch ex As Exception

            Finally
                ' The reader is closed before the outer Finally closes its connection.
                dr.Close()
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Like ExistePrecio, but it counts rows matching seven columns: company, product, branch,
    ''' list, currency, priority and client type. Its failure handling is the same: a read error
    ''' yields False and an execute error propagates.
    ''' </summary>
    Function ExisteDetallePrecio(ByVal Codigo_Producto As String, ByVal Codigo_Sucursal As Long, ByVal Codigo_Empresa As Long, _
                                 ByVal CodLista As Long, ByVal Codigo_Moneda As Long, ByVal CodTipoListaBase As Long, ByVal CodPrioridad As Long, _
                                 ByVal codTipoCliente As Long) As Boolean
        ser.Abrir(sqlc)
        sql = ""
        Me.sql = "select case when (SELECT count(*) as cantidad FROM PRECIO where codempresa = @CodEmpresa and CODPRODUCTO = @CodProducto and codsucursal = @CodSucursal and codlista = @CodLista and codmoneda = @CodMoneda and codprioridad = @CodPrioridad and codtipocliente = @CodTipoCliente) <= 0  then 'False' when (SELECT count(*) as cantidad FROM PRECIO where codempresa = @CodEmpresa and CODPRODUCTO = @CodProducto and codsucursal = @CodSucursal and codlista = @CodLista and codmoneda = @CodMoneda and codprioridad = @CodPrioridad and codtipocliente = @CodTipoCliente) > 0  then 'True' end as Existe "
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodEmpresa", Codigo_Empresa)
            cmd.Parameters.AddWithValue("@CodProducto", If(Codigo_Producto, ""))
            cmd.Parameters.AddWithValue("@CodSucursal", Codigo_Sucursal)
            cmd.Parameters.AddWithValue("@CodLista", CodLista)
            cmd.Parameters.AddWithValue("@CodMoneda", Codigo_Moneda)
            cmd.Parameters.AddWithValue("@CodPrioridad", CodPrioridad)
            cmd.Parameters.AddWithValue("@CodTipoCliente", codTipoCliente)
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                If dr.Item("Existe") = "True" Then
                    Return True

                Else
                    Return False

                End If

            Catch ex As Exception

            Finally
                dr.Close()
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function
    ''' <summary>
    ''' Like ExisteDetallePrecio without the list column: it matches company, product, branch,
    ''' priority, client type and currency. The two subqueries list their conditions in a different
    ''' order, but they test the same set.
    ''' </summary>
    Function ExisteDetallePrecioTelefonia(ByVal Codigo_Producto As String, ByVal Codigo_Sucursal As Long, ByVal Codigo_Empresa As Long, _
                                          ByVal Codigo_TipoCliente As Long, ByVal Codigo_Moneda As Long, ByVal Codigo_Prioridad As Long) As Boolean
        ser.Abrir(sqlc)
        sql = ""
        Me.sql = "select case when (SELECT count(*) as cantidad FROM PRECIO where codempresa = @CodEmpresa and CODPRODUCTO = @CodProducto and codsucursal = @CodSucursal and codprioridad = @CodPrioridad and codtipocliente = @CodTipoCliente and codmoneda = @CodMoneda) <= 0  then 'False' when (SELECT count(*) as cantidad FROM PRECIO where codempresa = @CodEmpresa and CODPRODUCTO = @CodProducto and codsucursal = @CodSucursal and codtipocliente = @CodTipoCliente and codprioridad = @CodPrioridad and codmoneda = @CodMoneda) > 0  then 'True' end as Existe "
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodEmpresa", Codigo_Empresa)
            cmd.Parameters.AddWithValue("@CodProducto", If(Codigo_Producto, ""))
            cmd.Parameters.AddWithValue("@CodSucursal", Codigo_Sucursal)
            cmd.Parameters.AddWithValue("@CodPrioridad", Codigo_Prioridad)
            cmd.Parameters.AddWithValue("@CodTipoCliente", Codigo_TipoCliente)
            cmd.Parameters.AddWithValue("@CodMoneda", Codigo_Moneda)
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                If dr.Item("Existe") = "True" Then
                    Return True

                Else
                    Return False

                End If

            Catch ex As Exception

            Finally
                dr.Close()
            End Try
        Finally
            ser.Cerrar(sqlc)
        End Try
    End Function

    ''' <summary>
    ''' Returns the price rows of one product in one company, with the client type, branch,
    ''' currency, priority and product codes and descriptions. It reuses the shared dt, which
    ''' CargarPrecio also fills.
    ''' </summary>
    Function CargarPrecioTelefonia(ByVal codigo_de_busqueda As Long, ByVal canDecimales As Integer, ByVal empcodigo As Long) As DataTable

        dt.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' The joins are written as WHERE equalities, so a price row with no match in any of the
        ' five lookup tables is left out. The price comes back as text. For example, PRECIOVENTA
        ' 1234.5 with DECIMALES 1 and @Decimales 2 gives STR '   1234.50', returned as '
        ' 1234,50'. With DECIMALES 0 it gives '      1235'. Any other DECIMALES value matches no
        ' WHEN, so the column is NULL.
        Me.sql = "SELECT " & _
                 "PR.CODTIPOCLIENTE, RTRIM(TC.NUMTIPOCLIENTE) AS NUMTIPOCLIENTE, RTRIM(TC.DESTIPOCLIENTE) AS DESTIPOCLIENTE, " & _
                 "PR.CODSUCURSAL,RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL,RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & _
                 "PR.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA,  RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                 "PR.CODPRIORIDAD,RTRIM(PP.NUMPRIORIDAD) AS NUMPRIORIDAD,RTRIM(PP.DESPRIORIDAD) AS DESPRIORIDAD, " & _
                 "PR.CODPRODUCTO,RTRIM(PO.CODIGOBARRA) AS CODIGOBARRA,RTRIM(PO.DESPRODUCTO) AS DESPRODUCTO, " & _
                 "PR.CODUSUARIO, PR.CODEMPRESA, " & _
                 "REPLACE(CASE M.DECIMALES WHEN 0 THEN STR(PR.PRECIOVENTA, 10, 0) WHEN 1 THEN STR(PR.PRECIOVENTA, 10, @Decimales) END, '.', ',') AS PRECIOVENTA, " & _
                 "PR.FECGRA " & _
                 "FROM PRECIO PR, SUCURSAL S, MONEDA M, TIPOCLIENTE TC, PRECIOPRIORIDAD PP, PRODUCTOS PO " & _
                 "WHERE PR.CODPRODUCTO = @CodProducto AND PR.CODEMPRESA = @CodEmpresa" & _
                 " AND PR.CODTIPOCLIENTE = TC.CODTIPOCLIENTE AND PR.CODMONEDA = M.CODMONEDA  " & _
                 "AND PR.CODPRODUCTO = PO.CODPRODUCTO  AND PR.CODSUCURSAL = S.CODSUCURSAL AND PR.CODPRIORIDAD = PP.CODPRIORIDAD"
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Decimales", canDecimales)
            cmd.Parameters.AddWithValue("@CodProducto", codigo_de_busqueda)
            cmd.Parameters.AddWithValue("@CodEmpresa", empcodigo)
            da = New SqlDataAdapter(Me.cmd)
            da.Fill(dt)
        Catch ex As Exception
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt

    End Function

    ''' <summary>
    ''' Returns the full price detail of one product in one company into the shared dt. On error it
    ''' shows the exception text in a message box and returns whatever rows were filled.
    ''' </summary>
    Function CargarPrecio(ByVal codigo_de_busqueda As Long, ByVal canDecimales As Integer, ByVal empcodigo As Long) As DataTable
       
        dt.Rows.Clear()
        ser.Abrir(sqlc)
        sql = ""
        ' Only SUCURSAL is an inner join, so a price row is kept even when its currency, list,
        ' priority, product, VAT or client type has no match; those columns then come back NULL.
        ' TIPOLISTA is joined twice: TC on the row's own list, LB on CODLISTABASE for
        ' NUMLISTA1/DESLISTA1. Both gross price columns are the constant 0.00000 and are not
        ' computed by this query. Missing validity dates become 1900-01-01 and are formatted with
        ' style 103 as dd/mm/yyyy, giving '01/01/1900'.
        Me.sql = "SELECT PR.CODLISTA, RTRIM(TC.NUMLISTA) AS NUMLISTA, " & vbNewLine & _
"RTRIM(TC.DESLISTA) AS DESLISTA, " & vbNewLine & _
"PR.CODSUCURSAL,RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL,RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, " & vbNewLine & _
"PR.CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA,  RTRIM(M.DESMONEDA) AS DESMONEDA, " & vbNewLine & _
"PR.CODPRIORIDAD, RTRIM(PP.NUMPRIORIDAD) AS NUMPRIORIDAD, RTRIM(PP.DESPRIORIDAD) AS DESPRIORIDAD, " & vbNewLine & _
"PR.CODTIPOCLIENTE, RTRIM(TCL.NUMTIPOCLIENTE) AS NUMTIPOCLIENTE, RTRIM(TCL.DESTIPOCLIENTE) AS DESTIPOCLIENTE, " & vbNewLine & _
"PR.CODPRODUCTO, RTRIM(PO.CODIGOBARRA) AS CODIGOBARRA, RTRIM(PO.DESPRODUCTO) AS DESPRODUCTO, " & vbNewLine & _
"PR.CODUSUARIO, PR.CODEMPRESA, " & vbNewLine & _
"PR.PRECIOVENTA AS PRECIOVENTANETO, " & vbNewLine & _
"0.00000 AS PRECIOVENTABRUTO, " & vbNewLine & _
"0.00000 AS PRECIOVENTABRUTOPROMOCION, " & vbNewLine & _
"I.COHEFICIENTE AS COHEFICIENTE, " & vbNewLine & _
"PR.FECGRA, M.DECIMALES, RTRIM(LB.NUMLISTA) AS NUMLISTA1, ISNULL(RTRIM(LB.DESLISTA),'') AS DESLISTA1, " & vbNewLine & _
"PR.PORCENTAJE, ISNULL(PR.REDONDEO,0) AS REDONDEO, " & vbNewLine & _
"ISNULL(PR.PRECIOPROMOCION,0) AS PRECIOPROMOCION, " & vbNewLine & _
"CONVERT(VARCHAR(10), ISNULL(PR.VIGENCIADESDE,'01/01/1900'), 103) AS VIGENCIADESDE, " & vbNewLine & _
"CONVERT(VARCHAR(10), ISNULL(PR.VIGENCIAHASTA,'01/01/1900'), 103) AS VIGENCIAHASTA, " & vbNewLine & _
"ISNULL(PR.CANTIDADDESDE, 0) AS CANTIDADDESDE, ISNULL(PR.CANTIDADHASTA, 0) AS CANTIDADHASTA " & vbNewLine & _
"FROM PRECIO PR INNER JOIN SUCURSAL S ON PR.CODSUCURSAL = S.CODSUCURSAL " & vbNewLine & _
"LEFT OUTER JOIN MONEDA M ON PR.CODMONEDA = M.CODMONEDA " & vbNewLine & _
"LEFT OUTER JOIN TIPOLISTA TC ON PR.CODLISTA = TC.CODLISTA " & vbNewLine & _
"LEFT OUTER JOIN PRECIOPRIORIDAD PP ON PR.CODPRIORIDAD = PP.CODPRIORIDAD " & vbNewLine & _
"LEFT OUTER JOIN PRODUCTOS PO ON PR.CODPRODUCTO = PO.CODPRODUCTO " & vbNewLine & _
"LEFT OUTER JOIN IVA I ON PO.CODIVA = I.CODIVA " & vbNewLine & _
"LEFT OUTER JOIN TIPOLISTA LB ON PR.CODLISTABASE = LB.CODLISTA " & vbNewLine & _
"LEFT OUTER JOIN TIPOCLIENTE TCL ON TCL.CODTIPOCLIENTE = PR.CODTIPOCLIENTE " & vbNewLine & _
"WHERE PR.CODPRODUCTO = @CodProducto AND PR.CODEMPRESA = @CodEmpresa" & _
        ""
        Try
            cmd.Connection = sqlc
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CodProducto", codigo_de_busqueda)
            cmd.Parameters.AddWithValue("@CodEmpresa", empcodigo)
            da = New SqlDataAdapter(Me.cmd)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try
        Return dt

    End Function
    ''' <summary>
    ''' Lists the TIPOLISTA rows of the company whose CODLISTABASE is the given list, with their
    ''' percentage, currency and rounding. Nulls are returned as 0.
    ''' </summary>
    Function RetornaCodListaDependientes(ByVal codlista As Long, ByVal empCodigo As Long) As DataTable
        ' This local table hides the dt field, so each call returns a new table that no other
        ' method clears.
        Dim dt As New DataTable
        sql1 = ""
        Me.sql1 = "SELECT ISNULL(TL.CODLISTA,0) AS CODLISTA, " & _
                 "ISNULL(TL.PORCENTAJE,0) AS PORCENTAJE, " & _
                 "ISNULL(TL.CODMONEDA,0) AS CODMONEDA, " & _
                 "ISNULL(TL.REDONDEO,0) AS REDONDEO " & _
                 " FROM TIPOLISTA TL " & _
                 "WHERE TL.CODEMPRESA = @CodEmpresa AND TL.CODLISTABASE = @CodLista" & _
                 " "
        Try
            ser.Abrir(sqlc1)
            cmd1.Connection = sqlc1
            cmd1.CommandText = sql1
            cmd1.Parameters.Clear()
            cmd1.Parameters.AddWithValue("@CodEmpresa", empCodigo)
            cmd1.Parameters.AddWithValue("@CodLista", codlista)
            ' The adapter goes into the shared da field, but it is only used within this call.
            da = New SqlDataAdapter(Me.cmd1)
            da.Fill(dt)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc1)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns the PRECIOVENTA of the first PRECIO row matching company, currency, list, product
    ''' and branch, or 0 when none matches or an error occurs. The function is declared As String,
    ''' so both results are converted implicitly. For example, 0 becomes "0", and a Decimal price is
    ''' converted using the current culture.
    ''' </summary>
    Function VerificaExistencia(ByVal codlista As Long, ByVal codmoneda As Long, ByVal codsucursal As Long, ByVal codproducto As Long, ByVal codempresa As Long) As String
        Dim dt As New DataTable
        sql2 = ""
        ' Priority and client type are not filtered, so several rows can match. Only the first row
        ' the adapter returns is used, and the query sets no order.
        Me.sql2 = "SELECT ISNULL(PRECIOVENTA,0) AS PRECIOVENTA " & _
                 " FROM PRECIO " & _
                 "WHERE CODEMPRESA = @CodEmpresa AND CODMONEDA = @CodMoneda AND CODLISTA = @CodLista" & _
                 "  AND CODPRODUCTO = @CodProducto AND CODSUCURSAL = @CodSucursal" & _
                 " "
        Try
            ser.Abrir(sqlc2)
            cmd2.Connection = sqlc2
            cmd2.CommandText = sql2
            cmd2.Parameters.Clear()
            cmd2.Parameters.AddWithValue("@CodEmpresa", codempresa)
            cmd2.Parameters.AddWithValue("@CodMoneda", codmoneda)
            cmd2.Parameters.AddWithValue("@CodLista", codlista)
            cmd2.Parameters.AddWithValue("@CodProducto", codproducto)
            cmd2.Parameters.AddWithValue("@CodSucursal", codsucursal)
            da = New SqlDataAdapter(Me.cmd2)
            da.Fill(dt)
            Try
                If dt.Rows.Count = 0 Then
                    ' Reaches the Finally before returning, so sqlc2 is closed on this path too.
                    Return 0
                Else
                    Return dt.Rows(0)("PRECIOVENTA")
                End If
            Catch ex As Exception
                MsgBox(ex.ToString)
                Return 0
            End Try
          

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc2)
        End Try
        ' Reached only after the outer Catch has shown the error.
        Return 0
    End Function
    ''' <summary>
    ''' Runs a WMI query over adapters with IPEnabled true. It returns the first non-null MacAddress
    ''' it finds, or an empty string when none has one. It needs a reference to System.Management.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        Dim wmiQuery As String = "SELECT * FROM Win32_NetworkAdapterConfiguration where IPEnabled = true"
        For Each objAdapter As System.Management.ManagementObject In New System.Management.ManagementObjectSearcher(wmiQuery).Get
            Dim strMacAddress As String = CType(objAdapter("MacAddress"), String)
            If strMacAddress IsNot Nothing Then
                Return strMacAddress
            End If
        Next
        Return ""
    End Function
End Class
