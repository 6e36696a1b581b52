' Lists a company's active products, each with its bar code, description and prices.
' Usage: mono example/bin/Debug/net48/Ejemplo.exe COMPANY_CODE
Module Ejemplo

    Sub Main(args As String())
        ' The company code comes from the first argument. With no argument the program throws
        ' IndexOutOfRangeException, and with non-numeric text CLng throws InvalidCastException.
        Dim empresa = CLng(args(0))
        Dim precios As New sentMantenimientoPrecio.sentMantenimientoPrecio
        For Each producto As DataRow In precios.DsRecorrerCodigo(empresa).Rows
            Dim codigo = CLng(producto("CODPRODUCTO"))
            ' Rows(0) expects a description row for every listed product. An empty table makes it
            ' throw IndexOutOfRangeException.
            Dim descripcion = precios.DsRecorrerDescripcion(codigo, empresa).Rows(0)
            Console.WriteLine("{0}  {1}  {2}", codigo, descripcion("CODIGOBARRA"), descripcion("DESPRODUCTO"))
            For Each precio As DataRow In precios.CargarPrecio(codigo, 2, empresa).Rows
                Console.WriteLine("    list {0}, branch {1}, currency {2}: {3}", precio("DESLISTA"), precio("DESSUCURSAL"), precio("DESMONEDA"), precio("PRECIOVENTANETO"))
            Next
        Next
    End Sub

End Module
