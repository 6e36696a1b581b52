Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

' Runs against the SQL Server stand-in started with src/schema.sql. Each test uses a company code of its own.
Public Class PreciosTests

    Private Shared Function Consultar(sql As String, ParamArray valores As Object()) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("sentMantenimientoPrecio").ConnectionString)
            Dim da As New SqlDataAdapter(sql, cn)
            For i = 0 To valores.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' The bar code and description are stored with two trailing spaces. This lets the tests check
    ''' that the library returns them trimmed, as "BAR5" and "Producto 8". CODIVA is always 1, the
    ''' IVA row that the grid test inserts.
    ''' </summary>
    Private Shared Sub Producto(empresa As Long, producto As Long, linea As Integer, activo As Integer)
        Consultar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODIGOBARRA, DESPRODUCTO, CODLINEANEGOCIO, PRODUCTOACTIVO, CODIVA) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                  producto, empresa, "BAR" & producto & "  ", "Producto " & producto & "  ", linea, activo, 1L)
    End Sub

    Private Shared Sub Precio(empresa As Long, producto As Long, sucursal As Long, lista As Long, moneda As Long, prioridad As Long, tipoCliente As Long, venta As Double)
        Consultar("INSERT INTO PRECIO (CODEMPRESA, CODPRODUCTO, CODSUCURSAL, CODLISTA, CODMONEDA, CODPRIORIDAD, CODTIPOCLIENTE, PRECIOVENTA) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                  empresa, producto, sucursal, lista, moneda, prioridad, tipoCliente, venta)
    End Sub

    ''' <summary>
    ''' The codes are sorted so that the assertions do not depend on the order in which rows come
    ''' back.
    ''' </summary>
    Private Shared Function Codigos(dt As DataTable) As Long()
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("CODPRODUCTO"))).OrderBy(Function(c) c).ToArray()
    End Function

    <Fact>
    Public Sub EliminarTodoBorraLosPreciosDeLaEmpresaYAudita()
        Producto(11, 5, 2, 1)
        Precio(11, 5, 1, 1, 1, 1, 1, 10)
        Precio(11, 5, 1, 2, 1, 1, 1, 20)
        ' This is the same product under company 12. It must survive, because the deletion is
        ' limited to company 11.
        Precio(12, 5, 1, 1, 1, 1, 1, 30)
        Dim sent As New sentMantenimientoPrecio

        ' The arguments are product 5, user 7 and company 11. The user shows up as CODUSUARIO "7"
        ' in the audit row.
        Assert.True(sent.EliminarTodo(5, 7, 11))

        Assert.False(sent.ExistePrecio("5", 11))
        Assert.True(sent.ExistePrecio("5", 12))
        Dim auditoria = Consultar("SELECT * FROM AUDITORIA WHERE CODEMPRESA = @p0", 11L)
        Assert.Equal(1, auditoria.Rows.Count)
        ' There is one audit row for the whole deletion, flagged as a delete (BAJA 1). Its
        ' REGISTRO uses the trimmed bar code.
        Assert.Equal({"Precios", "Producto: BAR5", "Todas las listas que tiene el producto", "0", "0", "1", "7"},
                     {"TABLA", "REGISTRO", "DETALLE", "ALTA", "MODIFICACION", "BAJA", "CODUSUARIO"}.Select(Function(c) auditoria.Rows(0)(c).ToString()))
    End Sub

    <Fact>
    Public Sub EliminarTodoDeshaceElBorradoCuandoFallaLaAuditoria()
        Producto(13, 5, 2, 1)
        Precio(13, 5, 1, 1, 1, 1, 1, 10)
        ' Without AUDITORIA the audit insert fails. EliminarTodo must then return False and undo
        ' the price deletion, which the final ExistePrecio check confirms.
        Consultar("DROP TABLE AUDITORIA")
        Try
            Assert.False(New sentMantenimientoPrecio().EliminarTodo(5, 7, 13))
        Finally
            ' The table is rebuilt from the schema script, four folders above the test run
            ' directory. The pattern stops at the first semicolon, so only the CREATE TABLE
            ' AUDITORIA statement runs.
            Consultar(Regex.Match(File.ReadAllText("../../../../src/schema.sql"), "CREATE TABLE AUDITORIA[^;]*").Value)
        End Try
        Assert.True(New sentMantenimientoPrecio().ExistePrecio("5", 13))
    End Sub

    <Fact>
    Public Sub LosListadosGeneralYDeTelefoniaSeparanPorLineaYDejanFueraLosInactivos()
        Producto(14, 1, 1, 1)
        Producto(14, 2, 2, 1)
        Producto(14, 3, 3, 1)
        Producto(14, 4, 2, 0)
        Producto(14, 5, 1, 0)
        Dim sent As New sentMantenimientoPrecio
        Assert.Equal({2L, 3L}, Codigos(sent.DsRecorrerCodigo(14)))
        Assert.Equal({1L, 3L}, Codigos(sent.DsRecorrerCodigoTelefonia(14)))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionDaCodigoDeBarraYDescripcionSinEspacios()
        Producto(16, 8, 2, 1)
        Dim fila = New sentMantenimientoPrecio().DsRecorrerDescripcion(8, 16).Rows.Cast(Of DataRow).Single()
        ' The row holds exactly the code, the bar code and the description, in that order, with
        ' trailing spaces removed.
        Assert.Equal({"8", "BAR8", "Producto 8"}, fila.ItemArray.Select(Function(v) v.ToString()))
    End Sub

    <Fact>
    Public Sub ExistePrecio()
        Precio(17, 5, 1, 1, 1, 1, 1, 10)
        Dim sent As New sentMantenimientoPrecio
        Assert.True(sent.ExistePrecio("5", 17))
        Assert.False(sent.ExistePrecio("6", 17))
        ' A null product code must give False rather than throw.
        Assert.False(sent.ExistePrecio(Nothing, 17))
    End Sub

    <Fact>
    Public Sub ExisteDetallePrecioPideLaLista()
        Precio(18, 5, 2, 3, 4, 5, 6, 10)
        Dim sent As New sentMantenimientoPrecio
        Assert.True(sent.ExisteDetallePrecio("5", 2, 18, 3, 4, 0, 5, 6))
        ' Only the fourth argument changes, from list 3 to list 9, and that alone turns the answer
        ' to False.
        Assert.False(sent.ExisteDetallePrecio("5", 2, 18, 9, 4, 0, 5, 6))
    End Sub

    <Fact>
    Public Sub ExisteDetallePrecioTelefoniaNoPideLaLista()
        Precio(19, 5, 2, 3, 4, 5, 6, 10)
        Dim sent As New sentMantenimientoPrecio
        Assert.True(sent.ExisteDetallePrecioTelefonia("5", 2, 19, 6, 4, 5))
        ' Only the fifth argument changes, from currency 4 to 9. The list is not an argument here,
        ' and the stored list 3 is never given.
        Assert.False(sent.ExisteDetallePrecioTelefonia("5", 2, 19, 6, 9, 5))
    End Sub

    <Fact>
    Public Sub CargarPrecioDaLaGrillaConDescripcionesYFechas()
        Producto(20, 205, 2, 1)
        Consultar("INSERT INTO SUCURSAL VALUES (201, 'S1 ', 'Centro ')")
        Consultar("INSERT INTO MONEDA VALUES (201, 'M1', 'Pesos', 1)")
        Consultar("INSERT INTO TIPOLISTA (CODLISTA, CODEMPRESA, NUMLISTA, DESLISTA) VALUES (201, 20, 'L1', 'Base '), (202, 20, 'L2', 'Mayorista')")
        Consultar("INSERT INTO PRECIOPRIORIDAD VALUES (201, 'P1', 'Normal')")
        Consultar("INSERT INTO TIPOCLIENTE VALUES (201, 'T1', 'Final')")
        Consultar("INSERT INTO IVA VALUES (1, 1.21)")
        ' The sale price is 110 and the base list is 201. CODLISTABASE resolves to "Base" as
        ' DESLISTA1. REDONDEO, PRECIOPROMOCION, VIGENCIAHASTA and CANTIDADDESDE are left unset and
        ' come back as 0 or 01/01/1900.
        Consultar("INSERT INTO PRECIO (CODEMPRESA, CODPRODUCTO, CODSUCURSAL, CODLISTA, CODMONEDA, CODPRIORIDAD, CODTIPOCLIENTE, CODLISTABASE, PRECIOVENTA, PORCENTAJE, VIGENCIADESDE, CANTIDADHASTA) VALUES (20, 205, 201, 202, 201, 201, 201, 201, @p0, 10, @p1, 5)",
                  110.0, New Date(2026, 3, 25))
        Dim fila = New sentMantenimientoPrecio().CargarPrecio(205, 2, 20).Rows.Cast(Of DataRow).Single()
        ' "S1 ", "Centro " and "Base " must come back trimmed. PRECIOVENTANETO stays 110 while
        ' COHEFICIENTE carries the 1.21 of the IVA row. Invariant culture keeps 1.21 formatted
        ' with a dot.
        Assert.Equal({"Mayorista", "S1", "Centro", "Pesos", "Normal", "Final", "BAR205", "110", "1.21", "Base", "10", "0", "0", "25/03/2026", "01/01/1900", "0", "5"},
                     {"DESLISTA", "NUMSUCURSAL", "DESSUCURSAL", "DESMONEDA", "DESPRIORIDAD", "DESTIPOCLIENTE", "CODIGOBARRA", "PRECIOVENTANETO", "COHEFICIENTE", "DESLISTA1", "PORCENTAJE", "REDONDEO", "PRECIOPROMOCION", "VIGENCIADESDE", "VIGENCIAHASTA", "CANTIDADDESDE", "CANTIDADHASTA"}.Select(Function(c) Convert.ToString(fila(c), Globalization.CultureInfo.InvariantCulture)))
    End Sub

    <Fact>
    Public Sub CargarPrecioTelefoniaDaElPrecioConLosDecimalesDeLaMoneda()
        Producto(21, 215, 1, 1)
        Consultar("INSERT INTO SUCURSAL VALUES (211, 'S1', 'Centro')")
        Consultar("INSERT INTO MONEDA VALUES (211, 'M0', 'Sin decimales', 0), (212, 'M1', 'Con decimales', 1)")
        Consultar("INSERT INTO PRECIOPRIORIDAD VALUES (211, 'P1', 'Normal')")
        Consultar("INSERT INTO TIPOCLIENTE VALUES (211, 'T1', 'Final')")
        Precio(21, 215, 211, 1, 211, 211, 211, 1234.567)
        Precio(21, 215, 211, 1, 212, 211, 211, 1234.567)
        Dim precios = New sentMantenimientoPrecio().CargarPrecioTelefonia(215, 2, 21).Rows.Cast(Of DataRow).OrderBy(Function(r) r("CODMONEDA")).Select(Function(r) r("PRECIOVENTA"))
        ' A currency whose last column is 0 gives no decimals, and one with 1 gives two. So
        ' 1234.567 becomes "1235" and "1234,57", right-aligned to ten characters with a comma as
        ' separator.
        Assert.Equal({"      1235", "   1234,57"}, precios)
    End Sub

    <Fact>
    Public Sub RetornaCodListaDependientesDaLasListasBasadasDirectamente()
        ' Lists 2 and 3 are built directly on list 1 in company 22. List 4 is built on list 2, and
        ' list 5 belongs to company 23, so both must be left out.
        Consultar("INSERT INTO TIPOLISTA (CODLISTA, CODEMPRESA, CODLISTABASE, PORCENTAJE, CODMONEDA, REDONDEO) VALUES (2, 22, 1, 15, 3, 1), (3, 22, 1, NULL, NULL, NULL), (4, 22, 2, 5, 3, 1), (5, 23, 1, 5, 3, 1)")
        Dim listas = New sentMantenimientoPrecio().RetornaCodListaDependientes(1, 22).Rows.Cast(Of DataRow).OrderBy(Function(r) r("CODLISTA"))
        ' List 3's NULL percentage, currency and rounding must come back as 0.
        Assert.Equal({"2 15 3 1", "3 0 0 0"}, listas.Select(Function(r) String.Join(" ", r.ItemArray)))
    End Sub

    <Fact>
    Public Sub VerificaExistenciaDaElPrecioOCero()
        Precio(24, 5, 2, 3, 4, 1, 1, 12.5)
        Dim sent As New sentMantenimientoPrecio
        ' The price is expected as CStr(12.5) in the current culture. A missing price, here for
        ' branch 9, gives "0".
        Assert.Equal(CStr(12.5), sent.VerificaExistencia(3, 4, 2, 5, 24))
        Assert.Equal("0", sent.VerificaExistencia(3, 4, 9, 5, 24))
    End Sub

End Class
