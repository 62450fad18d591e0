Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

' Each test calls SentProducto as a program does, against the stand-in of stubs/start.sh, on the data it puts in:
' the schema's tables emptied, then example/Datos.sql (product 1 is the first one registered).
Public Class ProductoTests
    Private ReadOnly producto As New Producto

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so this constructor runs before
    ''' every test and each test starts from the same reset data.
    ''' </summary>
    Public Sub New()
        ' The culture is set to es-AR for new threads and for the current one, so day-first date
        ' strings such as "15/12/2026" and decimal commas are read the same way in every test.
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("es-AR")
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        Dim carpeta = AppDomain.CurrentDomain.BaseDirectory
        ' The table names are taken from each CREATE TABLE in Schema.sql, so a table added to the
        ' schema is emptied without editing this list.
        Dim tablas = Regex.Matches(File.ReadAllText(Path.Combine(carpeta, "Schema.sql")), "CREATE TABLE (\w+)")
        ' The DELETE statements and Datos.sql are joined by line feeds and sent as one batch, so
        ' the seed rows are inserted only after every table has been emptied.
        Valor(String.Join(vbLf, tablas.Cast(Of Match).Select(Function(m) "DELETE FROM " & m.Groups(1).Value)) & vbLf &
              File.ReadAllText(Path.Combine(carpeta, "Datos.sql")))
    End Sub

    Private Shared Function Tabla(sql As String) As DataTable
        Dim dt As New DataTable
        ' Fill opens and closes the connection itself, so Tabla can build the adapter inline and
        ' needs no Using block.
        Call New SqlDataAdapter(sql, ConfigurationManager.ConnectionStrings("SentProducto").ConnectionString).Fill(dt)
        Return dt
    End Function

    Private Shared Function Valor(sql As String) As Object
        Using cnn As New SqlConnection(ConfigurationManager.ConnectionStrings("SentProducto").ConnectionString)
            cnn.Open()
            ' ExecuteScalar returns the first column of the first row, or Nothing when there is no
            ' row, so the same helper serves both setup batches and single-value checks.
            Return New SqlCommand(sql, cnn).ExecuteScalar
        End Using
    End Function

    ' Registers a product as example/ does, with codigo for each of its attributes.
    Private Function Registrar(Optional codigo As String = "1", Optional marca As String = Nothing, Optional imagen As String = "") As Boolean
        ' When marca is Nothing, If falls back to codigo; an explicit empty string is passed
        ' through unchanged. The two CInt arguments require codigo to be numeric.
        Return producto.Insertar_REGISTRANDO("7790001000017", "YM-1000", codigo, codigo, codigo, codigo, codigo, "1", "M", "1",
                                             CInt(codigo), CInt(codigo), "1", 1, 1, "0", "0", "0", "Yerba mate 1 kg", "15/12/2026", 1,
                                             "1500.50", "1400", "0", "", "", "", "01", "01", "01", 1, 1,
                                             codigo, codigo, If(marca, codigo), codigo, codigo, codigo, codigo, "", "", "", "", imagen)
    End Function

    <Fact>
    Public Sub DsRecorrerCodigo_filtra_por_empresa_familia_linea_y_rubro()
        Valor("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODFAMILIA, CODLINEA, CODRUBRO) VALUES (1, 1, 1, 1, 1), (2, 1, 2, 1, 1), (3, 1, 1, 3, 1), (4, 1, 1, 1, 4), (5, 2, 2, 3, 4)")
        Dim codigos = Function(filtro As Byte, codigo As Long) producto.DsRecorrerCodigo(1, filtro, codigo).Rows.Cast(Of DataRow).Select(Function(r) CLng(r("CODPRODUCTO"))).OrderBy(Function(c) c).ToArray
        ' A filter of 0 with code 0 returns every product of company 1, which here means products
        ' 1 through 4.
        Assert.Equal({1L, 2, 3, 4}, codigos(0, 0))
        Assert.Equal({2L}, codigos(1, 2))
        Assert.Equal({3L}, codigos(2, 3))
        Assert.Equal({4L}, codigos(3, 4))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcion_junta_cada_descripcion()
        Assert.True(Registrar())
        Dim fila = producto.DsRecorrerDescripcion(1).Rows(0)
        Assert.Equal("Yerba mate 1 kg 15/12/2026 ALMACEN INFUSIONES YERBAS IVA 21% UNIDAD PESOS ACTIVO GENERAL GENERAL LA SELVA ARGENTINA MEDIANO GOMEZ ANA CONSUMO",
                     String.Join(" ", {"DESPRODUCTO", "FECHAINGRESO", "DESRUBRO", "DESFAMILIA", "DESLINEA", "DESIVA", "DESMEDIDA", "DESMONEDA", "DESESTADOPRODUCTO",
                                       "DESCATEGORIA", "DESSUBCATEGORIA", "DESMARCA", "DESCOLOR", "DESTALLE", "DESPROVEEDOR", "DESSEGMENTO"}.Select(Function(c) fila(c))))
        ' The price with IVA is 1500.50 × 1.21 = 1815.605, using the 21% rate named in DESIVA.
        Assert.Equal(1815.605D, CDec(fila("PRECIOIVA")))
    End Sub

    <Fact>
    Public Sub CargarPrecio_da_neto_y_bruto_con_el_coeficiente_del_iva()
        Assert.True(Registrar())
        Dim precio = producto.CargarPrecio(1, 2, 1).Rows(0)
        Assert.Equal("CONTADO 001-CENTRO PESOS $ - PESOS", String.Join(" ", precio("LISTAPRECIO"), precio("NUMSUCURSAL"), precio("MONEDA"), precio("NUMMONEDA")))
        ' The gross price applies the same coefficient: 2000 × 1.21 = 2420.
        Assert.Equal({2000D, 2420D}, {CDec(precio("PRECIONETO")), CDec(precio("PRECIOBRUTO"))})
        ' A fourth argument returns a different set of columns, including LISTA, DECIMALES and
        ' VENTACREDITO.
        Dim credito = producto.CargarPrecio(1, 2, 1, 1).Rows(0)
        Assert.Equal("1 - CONTADO 2", credito("LISTA") & " " & credito("DECIMALES"))
        Assert.Equal({2000D, 2420D, 2420D}, {CDec(credito("PRECIOVENTA")), CDec(credito("PRECIOBRUTO")), CDec(credito("VENTACREDITO"))})
        Assert.Equal(0, producto.CargarPrecio(1, 2, 2).Rows.Count)
    End Sub

    <Fact>
    Public Sub CargarExistencia_deja_fuera_las_sucursales_sin_stock()
        Valor("INSERT INTO SUCURSAL VALUES (3, '000', 'SUR', NULL) INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD) VALUES (1, 3, 5)")
        Dim filas = producto.CargarExistencia(1, 2, 1).Rows.Cast(Of DataRow)
        Assert.Equal({"000-SUR 5", "001-CENTRO 25"}, filas.Select(Function(r) r("SUCURSAL") & " " & CDec(r("CANTIDAD")).ToString("0")))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionDs_escribe_el_descuento_y_junta_talle_y_color_de_la_empresa()
        Assert.True(Registrar())
        Valor("UPDATE DESCUENTOPRODUCTO SET PORCENTAJEDESCUENTO = 7.5 INSERT INTO TALLE VALUES ('M', 2, 'OTRA EMPRESA')")
        Dim filas = producto.DsRecorrerDescripcionDs(1, 2, 1, 2, 1).Tables(0).Rows
        Assert.Equal(1, filas.Count)
        ' A 7.5 discount comes back as the text " 7.50", with a leading space and two decimals.
        ' The size 'M' inserted for company 2 must not add a second row, which the count of 1
        ' confirms.
        Assert.Equal(" 7.50|P001|GOMEZ, ANA|ARGENTINA|MEDIANO", String.Join("|", {"PORCENTAJEDESCUENTO", "NUMPROVEEDOR", "NOMBREPROVEEDOR", "DESCOLOR", "DESTALLE"}.Select(Function(c) filas(0)(c))))
    End Sub

    <Fact>
    Public Sub Insertar_REGISTRANDO_da_el_codigo_siguiente_cada_atributo_la_imagen_y_la_auditoria()
        Valor("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA) VALUES (7, 2) INSERT INTO PROVEEDOR VALUES (2, 1, 'P002', 'PEREZ', 'LUIS')")
        Dim imagen = Path.GetTempFileName
        File.WriteAllBytes(imagen, {1, 2, 3})
        ' The file is deleted first because CreateDirectory throws if a file already sits at that
        ' path. The Finally block removes the directory so other tests are unaffected.
        File.Delete("C:\LOCO.TXT")
        Directory.CreateDirectory("C:\LOCO.TXT") ' el rastro no se puede grabar: el producto se registra igual
        Try
            Assert.True(Registrar("2", imagen:=imagen))
        Finally
            Directory.Delete("C:\LOCO.TXT")
        End Try
        Dim fila = Tabla("SELECT CODFAMILIA, CODLINEA, CODRUBRO, NUMCOLOR, CODIVA, CODMEDIDA, CODPROVEEDOR, CODCATEGORIA, CODSUBCATEGORIA, CODMARCA, " &
                         "CODEMBALAJE, CODATRIBUTO1PRO, CODATRIBUTO2PRO, CODSEGMENTO FROM PRODUCTOS WHERE CODPRODUCTO = 8").Rows(0)
        ' Registrar("2") sends "2" for each code. The new product gets code 8, one above the
        ' existing 7, even though product 7 belongs to company 2.
        Assert.All(fila.ItemArray, Sub(v) Assert.Equal("2", v.ToString))
        Assert.Equal(New Byte() {1, 2, 3}, Valor("SELECT IMAGEN FROM PRODUCTOS WHERE CODPRODUCTO = 8"))
        Assert.Contains("[Proveedor cod: 2, num: P002, desc: PEREZ LUIS ]", Valor("SELECT DETALLE FROM AUDITORIA WHERE OPERACION = 'Migracion Producto' AND ALTA = 1"))
    End Sub

    <Fact>
    Public Sub Insertar_REGISTRANDO_sin_marca_anota_el_error_y_no_deja_nada()
        Assert.False(Registrar(marca:=""))
        Assert.Equal("(Error en producto Nro: 7790001000017) NO SE PUDO ASIGNAR MARCA" & Environment.NewLine, producto.txt_error)
        ' The two counts are added, so a product row or an audit row left behind makes the sum
        ' non-zero.
        Assert.Equal(0, Valor("SELECT COUNT(*) FROM PRODUCTOS") + Valor("SELECT COUNT(*) FROM AUDITORIA"))
    End Sub

    <Fact>
    Public Sub ActualizarCostoStock_suma_cada_movimiento_desde_el_inventario_hasta_la_fecha()
        Assert.True(Registrar())
        ' The purchase dated 15/12 falls after the 10/12 cutoff passed below. The other movement
        ' tables add sales, adjustments, returns, transfers and services across branches 1 and 2.
        Valor("INSERT INTO COMPRAS VALUES (1, 1, '20/11/2026', 1, NULL), (2, 1, '05/12/2026', 1, NULL), (3, 1, '15/12/2026', 1, NULL) " &
              "INSERT INTO COMPRASDETALLE VALUES (1, 1, 100, 99), (2, 1, 10.5, 12.3456), (3, 1, 1000, 50) " &
              "INSERT INTO VENTAS VALUES (1, '06/12/2026', 0) INSERT INTO VENTASDETALLE VALUES (1, 1, 1, 3) " &
              "INSERT INTO AJUSTE VALUES (1, 1, '06/12/2026', 1), (2, 1, '06/12/2026', 0) INSERT INTO AJUSTEDETALLE VALUES (1, 1, 2), (2, 1, 1) " &
              "INSERT INTO DEVOLUCION VALUES (1, 1, 1, '06/12/2026', 0) INSERT INTO DEVOLUCIONDETALLE VALUES (1, 1, 4) " &
              "INSERT INTO DEVOLUCIONCOMPRA VALUES (1, 1, 1, '06/12/2026') INSERT INTO DEVOLUCIONCOMPRADETALLE VALUES (1, 1, 5) " &
              "INSERT INTO TRANFERENCIA VALUES (1, 1, 1, 2, '06/12/2026', 0), (2, 1, 2, 1, '06/12/2026', 0) INSERT INTO TRANSFERENCIASDETALLE VALUES (1, 1, 6), (2, 1, 7) " &
              "INSERT INTO SERVICIOANTELL VALUES (1, 1, '06/12/2026') INSERT INTO DETALLESERVICIO VALUES (1, 1, 8) INSERT INTO MATERIALADICIONAL VALUES (1, 1, 9)")
        Dim actualizar = Function(condiciones As String) producto.ActualizarCostoStock("10/12/2026", "", "", "", "", "", "", "", "", "", "", "", "", 1, 2, False, False, 1,
                                                                                         "", "", "", condiciones, "", "", False, True, 1, 1)
        ' When the extra condition is appended, the call must return False and change nothing,
        ' which the later assertions rely on.
        Assert.False(actualizar(" AND P.NOHAY = 1"))
        ' Quantities are formatted with InvariantCulture, so the expected strings do not depend on
        ' the thread culture.
        Dim stock = Function() Tabla("SELECT CODSUCURSAL, CANTIDAD FROM PRODUCTOSUCURSAL ORDER BY CODSUCURSAL").Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & CDec(r(1)).ToString("0.##", CultureInfo.InvariantCulture))
        Assert.True(actualizar(""))
        ' The expected cost is the 12.3456 cost of the 05/12 purchase rounded to two decimals. The
        ' 99 and 50 costs do not show in it.
        Assert.Equal(12.35D, CDec(Valor("SELECT COSTOPP FROM PRODUCTOS")))
        Assert.Equal({"1 16.5", "2 -1"}, stock())
        ' Running the update again under a culture with a decimal point must give the same stock,
        ' so quantities such as 10.5 are not misread.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US") ' con punto decimal, el mismo stock
        Assert.True(actualizar(""))
        Assert.Equal({"1 16.5", "2 -1"}, stock())
    End Sub

    <Fact>
    Public Sub existenciasVencimientos_da_los_lotes_de_la_sucursal()
        Valor("INSERT INTO PRODUCTOSUCURSALVENCIMIENTO VALUES (1, 2, '01/01/2027', 'L-9', 3)")
        Dim filas = producto.existenciasVencimientos("1", 1).Tables(0).Rows
        ' The lot inserted for branch 2 is absent, so only the branch-1 lot from the seed data is
        ' listed.
        Assert.Equal("31/03/2027 L-0425 25", String.Join(" ", filas.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1) & " " & CDec(r(2)).ToString("0"))))
    End Sub

    <Fact>
    Public Sub Validar_Tabla_da_el_valor_de_la_empresa_o_nada()
        Dim funcion As New Global.Funcion.Funcion
        Assert.Equal("P001", funcion.Validar_Tabla("numproveedor", "proveedor", "codproveedor", "1", 1))
        ' For a company with no matching row, the call returns an empty string rather than
        ' Nothing.
        Assert.Equal("", funcion.Validar_Tabla("numproveedor", "proveedor", "codproveedor", "1", 2))
    End Sub
End Class
