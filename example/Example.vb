' Registers one product with SentProducto, then prints its record, prices, stock per branch and lots.
Module Example
    ''' <summary>
    ''' Prints one line per row with the listed columns joined by " | "; a name the table lacks
    ''' throws, and a DBNull value prints as an empty string.
    ''' </summary>
    Sub Mostrar(titulo As String, tabla As DataTable, ParamArray columnas As String())
        Console.WriteLine(titulo)
        For Each fila As DataRow In tabla.Rows
            Console.WriteLine("  " & String.Join(" | ", columnas.Select(Function(c) c & ": " & fila(c).ToString)))
        Next
    End Sub

    Sub Main()
        Dim producto As New SentProducto.Producto
        Dim registrado = producto.Insertar_REGISTRANDO("7790001000017", "YM-1000", "1", "1", "1", "1", "1", "1", "M", "1",
                                                      1, 1, "1", 1, 1, "0", "0", "0", "Yerba mate 1 kg", "15/12/2026", 1,
                                                      "1500.50", "1400", "0", "", "", "", "01", "01", "01", 1, 1,
                                                      "1", "1", "1", "1", "1", "1", "1", "", "", "", "")
        ' The result and txt_error are printed side by side, whatever the result is.
        Console.WriteLine("Insertar_REGISTRANDO: " & registrado & " " & producto.txt_error)
        Dim codigos = producto.DsRecorrerCodigo(1, 0, 0)
        ' Takes CODPRODUCTO from the last row of that table; an empty table makes the index -1 and
        ' throws.
        Dim codigo As Long = codigos.Rows(codigos.Rows.Count - 1)("CODPRODUCTO")
        ' The same codigo feeds every later query, so each section printed below is read for that
        ' one code.
        Mostrar("Producto:", producto.DsRecorrerDescripcion(codigo), "CODPRODUCTO", "DESPRODUCTO", "DESRUBRO", "DESFAMILIA", "DESIVA", "PRECIOIVA", "DESMARCA", "DESPROVEEDOR")
        Mostrar("Precios:", producto.CargarPrecio(codigo, 2, 1), "LISTAPRECIO", "NUMSUCURSAL", "MONEDA", "PRECIONETO", "PRECIOBRUTO")
        Mostrar("Existencia:", producto.CargarExistencia(codigo, 2, 1), "SUCURSAL", "CANTIDAD")
        Mostrar("Lotes:", producto.existenciasVencimientos(codigo, 1).Tables(0), "FECHAVCTO", "LOTE", "CANTIDAD")
    End Sub
End Module
