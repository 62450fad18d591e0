Imports System.Data.SqlClient
Imports System.Management
Imports System.IO
Imports Funcion
''' <summary>
''' Reads and writes product data in a SQL Server database: lookups return product codes, the full
''' product sheet, price lists, per-branch stock and expiry lots; Insertar_REGISTRANDO adds one
''' product inside a transaction; and ActualizarCostoStock recomputes average cost and branch stock.
''' Every method builds its statement into the shared sql field and runs it through the shared cmd
''' or da, so calls on one instance must not overlap. Most methods pass sqlc to ser.Abrir and call
''' ser.Cerrar in Finally, while the two DataSet readers keep the connection that Abrir returns in
''' cnn. Read errors are shown with MsgBox and the method still returns its result; insert failures
''' are appended to txt_error and the insert returns False.
''' </summary>
Public Class Producto
    ''' <summary>
    ''' Used in this class only to look up the supplier number and name that go into the audit text
    ''' written by Insertar_REGISTRANDO.
    ''' </summary>
    Dim funcion As New Funcion.Funcion
    ''' <summary>
    ''' Receives the audit row for each inserted product and is handed cmd, which at that moment
    ''' carries the open InsertarProducto transaction.
    ''' </summary>
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Provides Abrir and Cerrar; every method calls Cerrar in a Finally with the same connection
    ''' it passed to or got from Abrir, so the pair is matched even after an error.
    ''' </summary>
    Dim ser As New BD.ABD
    ''' <summary>
    ''' Connection shared by the DataTable readers, the insert and the cost update; it is created
    ''' empty in New and handed to Abrir on each call.
    ''' </summary>
    Dim sqlc As SqlConnection

    ''' <summary>
    ''' Single command reused by every method; its Connection, CommandText, Transaction,
    ''' CommandTimeout and Parameters carry over between calls, which is why the insert and the cost
    ''' update clear Parameters in their Finally blocks.
    ''' </summary>
    Dim cmd As SqlCommand
    ''' <summary>
    ''' Transaction begun by Insertar_REGISTRANDO under the name InsertarProducto; Commit and both
    ''' rollback paths act on it.
    ''' </summary>
    Dim myTrans As SqlTransaction

    ''' <summary>
    ''' Text of the statement being built; overwritten at the start of every query and at every step
    ''' of the insert, so its value is only meaningful inside the current call.
    ''' </summary>
    Dim sql As String
    ''' <summary>
    ''' Each reader owns one of these named tables and returns the same instance on every call after
    ''' clearing only its rows, so a caller still holding an earlier result sees it refilled.
    ''' </summary>
    Dim dtCodigo As New DataTable("CODIGO")
    Dim dtDescripcion As New DataTable("DESCRIPCION")
    Dim dtListaPrecio As New DataTable("LISTAPRECIO")
    Dim dtExistencia As New DataTable("EXISTENCIA")
    ''' <summary>
    ''' Reader used by the insert and its UPDATE steps; it must be closed before the next command
    ''' runs on the same connection, which each step does right after executing.
    ''' </summary>
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    ''' <summary>
    ''' Image stream and its bytes for the IMAGEN column; the insert's Finally closes the stream if
    ''' the field has been set.
    ''' </summary>
    Dim file As FileStream
    Dim datos As Byte()
    ''' <summary>
    ''' Row index of the loop in ActualizarCostoStock, which iterates with Me.i and so needs it as a
    ''' field.
    ''' </summary>
    Dim i As Integer
    ''' <summary>
    ''' DataSet and connection used by the two DataSet readers, which store the connection returned
    ''' by Abrir here instead of using sqlc.
    ''' </summary>
    Dim ds As DataSet
    Dim cnn As SqlConnection

    ''' <summary>
    ''' Accumulates one line per failed insert step, such as "(Error en producto Nro: 7791234) NO SE
    ''' PUDO ASIGNAR MARCA"; nothing in this class clears it, so messages from successive inserts
    ''' pile up until the caller resets it.
    ''' </summary>
    Public txt_error As String

    ''' <summary>
    ''' Creates the shared command and an empty connection object; no connection is opened until a
    ''' method calls Abrir.
    ''' </summary>
    Public Sub New()
        Me.cmd = New SqlCommand
        Me.sqlc = New SqlConnection
    End Sub
    ''' <summary>
    ''' Returns the product codes of company codigo, narrowed by filtro: 0 none, 1 family, 2 line, 3
    ''' rubro, each compared with codigo_Filtro. For example, filtro 2 with codigo 5 and
    ''' codigo_Filtro 12 runs WHERE CODEMPRESA = 5 AND CODLINEA = 12. Any other filtro leaves sql
    ''' empty, so the command fails, the exception is shown in a MsgBox and the cleared table comes
    ''' back with no rows.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal codigo As Long, ByVal filtro As Byte, ByVal codigo_Filtro As Long) As DataTable
        ' Only rows are cleared; the CODPRODUCTO column created by the first Fill stays in the
        ' schema and is reused.
        Me.dtCodigo.Rows.Clear()
        ' Abrir is called before the Try, so an exception from it reaches the caller directly and
        ' Cerrar is not called for this attempt.
        Me.ser.Abrir(Me.sqlc)
        Me.sql = ""
        Select Case filtro
            Case 0
                Me.sql = "SELECT CODPRODUCTO FROM PRODUCTOS WHERE CODEMPRESA = " & codigo & ""
            Case 1
                Me.sql = "SELECT CODPRODUCTO FROM PRODUCTOS WHERE CODEMPRESA = " & codigo & " AND CODFAMILIA = " & codigo_Filtro

            Case 2
                Me.sql = "SELECT CODPRODUCTO FROM PRODUCTOS WHERE CODEMPRESA = " & codigo & " AND CODLINEA = " & codigo_Filtro

            Case 3
                Me.sql = "SELECT CODPRODUCTO FROM PRODUCTOS WHERE CODEMPRESA = " & codigo & " AND CODRUBRO = " & codigo_Filtro


        End Select
        Try
            Me.cmd.Connection = Me.sqlc
            Me.cmd.CommandText = Me.sql
            ' The adapter uses cmd as its SelectCommand, so it runs with the connection and text
            ' set just above and with whatever Parameters cmd still carries.
            Me.da = New SqlDataAdapter(Me.cmd)
            ' Fill appends the result to dtCodigo; when no product matches, the table is returned
            ' with zero rows rather than Nothing.
            Me.da.Fill(dtCodigo)
        Catch ex As Exception
            ' The error is only displayed; execution continues to Finally and the method still
            ' returns dtCodigo with whatever rows were loaded.
            MsgBox(ex.ToString)
        Finally
            Me.ser.Cerrar(Me.sqlc)
        End Try
        Return Me.dtCodigo
    End Function

    ''' <summary>
    ''' Returns one row with the full product sheet for product codigo: the product's own columns
    ''' plus code, number and description from each related table. The INNER JOINs (rubro, family,
    ''' line, IVA, unit, currency, discount, state) need those rows to exist, so a product missing
    ''' any of them yields an empty table. The LEFT JOINs (supplier, accounts, category,
    ''' subcategory, brand, size, colour, packaging, attributes, segment, business line, cost
    ''' centre) are optional and their columns fall back to 0 or '' through ISNULL.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal codigo As Long) As DataTable
        Me.dtDescripcion.Rows.Clear()
        Me.ser.Abrir(Me.sqlc)
        Me.sql = ""
        ' PRECIOIVA is ULTIMOCOSTO times the IVA row's COHEFICIENTE, e.g. 100 × 1.5 = 150, and 0
        ' when the cost is NULL. FECHAINGRESO uses CONVERT style 103, day/month/year text of 10
        ' characters. Size and colour are matched on their number and on the product's own
        ' CODEMPRESA, so a size defined only for another company is not picked up. PLANCUENTAS is
        ' joined four times (CM, CV, CVP, CC), once for each account column of the product.
        Me.sql = " SELECT P.CODPRODUCTO AS CODPRODUCTO, " & vbCrLf & _
                          " RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.CODIGOORIGINAL) AS CODIGOORIGINAL, " & vbCrLf & _
                          " RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & vbCrLf & _
                          " CONVERT(VARCHAR(10), P.FECHAINGRESO, 103) AS FECHAINGRESO, P.PRODUCTOACTIVO AS PRODUCTOACTIVO, " & vbCrLf & _
                          " ISNULL(P.COSTOANTERIOR, 0) AS COSTOANTERIOR, " & vbCrLf & _
                          " ISNULL(P.ULTIMOCOSTO, 0) AS ULTIMOCOSTO, " & vbCrLf & _
                          " ISNULL(P.COSTOPP, 0) AS COSTOPROMEDIO, " & vbCrLf & _
                          " ISNULL(P.PORCENCOMI, 0) AS PORCENCOMI, " & vbCrLf & _
                          " ISNULL(P.ORDPRE, 0) AS ORDENPRECIO, " & vbCrLf & _
                          " ISNULL(P.STOCKMAXIMO, 0) AS STOCKMAXIMO,ISNULL(P.STOCKMINIMO, 0) AS STOCKMINIMO, " & vbCrLf & _
                          " ISNULL(P.PESOMAXIMO, 0) AS PESOMAXIMO,ISNULL(P.PESOMINIMO, 0) AS PESOMINIMO, " & vbCrLf & _
                          " ISNULL(P.CANTIDADMAYORISTA, 0) AS CANTIDADMAYORISTA, " & vbCrLf & _
                          " ISNULL(PRO.CODPROVEEDOR,0) AS CODPROVEEDOR, " & vbCrLf & _
                          " ISNULL(RTRIM(PRO.NUMPROVEEDOR),'')  AS NUMPROVEEDOR, " & vbCrLf & _
                          " ISNULL(RTRIM(PRO.APELLIDO)+' '+ RTRIM(PRO.NOMBRE),'') AS DESPROVEEDOR, " & vbCrLf & _
                          " ISNULL(P.CUENTAMERCADERIA, 0) AS CUENTAMERCADERIA, " & vbCrLf & _
                          " ISNULL(RTRIM(CM.NUMPLANCUENTA),'') AS NUMPLANCUENTAMERCADERIA, " & vbCrLf & _
                          " ISNULL(RTRIM(CM.DESPLANCUENTA),'') AS DESPLANCUENTAMERCADERIA, " & vbCrLf & _
                          " ISNULL(P.CUENTAVENTA, 0) AS CUENTAVENTA, " & vbCrLf & _
                          " ISNULL(RTRIM(CV.NUMPLANCUENTA),'') AS NUMPLANCUENTAVENTA, " & vbCrLf & _
                          " ISNULL(RTRIM(CV.DESPLANCUENTA),'') AS DESPLANCUENTAVENTA, " & vbCrLf & _
                          " ISNULL(P.CUENTAVENTAPUBLICO, 0) AS CUENTAVENTAPUBLICO, " & vbCrLf & _
                          " ISNULL(RTRIM(CVP.NUMPLANCUENTA),'') AS NUMPLANCUENTAVENTAPUBLICO, " & vbCrLf & _
                          " ISNULL(RTRIM(CVP.DESPLANCUENTA),'') AS DESPLANCUENTAVENTAPUBLICO, " & vbCrLf & _
                          " ISNULL(P.CUENTACOSTO, 0) AS CUENTACOSTO, " & vbCrLf & _
                          " ISNULL(RTRIM(CC.NUMPLANCUENTA),'') AS NUMPLANCUENTACOSTO, " & vbCrLf & _
                          " ISNULL(RTRIM(CC.DESPLANCUENTA),'') AS DESPLANCUENTACOSTO, " & vbCrLf & _
                          " R.CODRUBRO AS CODRUBRO, " & vbCrLf & _
                          " RTRIM(R.NUMRUBRO) AS NUMRUBRO, " & vbCrLf & _
                          " RTRIM(R.DESRUBRO) AS DESRUBRO, " & vbCrLf & _
                          " F.CODFAMILIA AS CODFAMILIA, " & vbCrLf & _
                          " RTRIM(F.NUMFAMILIA) AS NUMFAMILIA, " & vbCrLf & _
                          " RTRIM(F.DESFAMILIA) AS DESFAMILIA, " & vbCrLf & _
                          " L.CODLINEA AS CODLINEA, " & vbCrLf & _
                          " RTRIM(L.NUMLINEA) AS NUMLINEA, " & vbCrLf & _
                          " RTRIM(L.DESLINEA) AS DESLINEA, " & vbCrLf & _
                          " ISNULL(RTRIM(CO.NUMCOLOR), '') AS NUMCOLOR, " & vbCrLf & _
                          " ISNULL(RTRIM(CO.DESCOLOR), '') AS DESCOLOR, " & vbCrLf & _
                          " ISNULL(CO.CODEMPRESA, 0) AS CO_CODEMPRESA, " & vbCrLf & _
                          " ISNULL(RTRIM(TA.NUMTALLE), '') AS NUMTALLE, " & vbCrLf & _
                          " ISNULL(RTRIM(TA.DESTALLE), '') AS DESTALLE, " & vbCrLf & _
                          " ISNULL(TA.CODEMPRESA, 0) AS TA_CODEMPRESA, " & vbCrLf & _
                          " I.CODIVA AS CODIVA, ISNULL(P.ULTIMOCOSTO * I.COHEFICIENTE,0) AS PRECIOIVA, " & vbCrLf & _
                          " RTRIM(I.NUMIVA) AS NUMIVA, " & vbCrLf & _
                          " RTRIM(I.DESIVA) AS DESIVA, " & vbCrLf & _
                          " ME.CODMEDIDA AS CODMEDIDA, " & vbCrLf & _
                          " RTRIM(ME.NUMMEDIDA) AS NUMMEDIDA, " & vbCrLf & _
                          " RTRIM(ME.DESMEDIDA) AS DESMEDIDA, " & vbCrLf & _
                          " MO.CODMONEDA AS CODMONEDA, " & vbCrLf & _
                          " RTRIM(MO.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                          " RTRIM(MO.DESMONEDA) AS DESMONEDA, " & vbCrLf & _
                          " E.CODESTADOPRODUCTO AS CODESTADOPRODUCTO, " & vbCrLf & _
                          " RTRIM(E.NUMESTADOPRODUCTO) AS NUMESTADOPRODUCTO, " & vbCrLf & _
                          " RTRIM(E.DESESTADOPRODUCTO) AS DESESTADOPRODUCTO, " & vbCrLf & _
                          " D.CODDESCUENTO AS CODDESCUENTO, " & vbCrLf & _
                          " RTRIM(D.NUMDESCUENTO) AS NUMDESCUENTO, " & vbCrLf & _
                          " D.PORCENTAJEDESCUENTO AS PORCENTAJEDESCUENTO, " & vbCrLf & _
                          " ISNULL(P.ACTUALIZARSTOCK, 0) AS ACTUALIZARSTOCK, ISNULL(P.GARANTIA, 0) AS GARANTIA, " & vbCrLf & _
                          " ISNULL(IMAGEN, '') AS IMAGEN, " & vbCrLf & _
                          " ISNULL(CP.CODCATEGORIA, 0) AS CODCATEGORIA,  " & vbCrLf & _
                          " RTRIM(ISNULL(CP.NUMCATEGORIA, '')) AS NUMCATEGORIA, " & vbCrLf & _
                          " RTRIM(ISNULL(CP.DESCATEGORIA, '')) AS DESCATEGORIA, " & vbCrLf & _
                          " ISNULL(SC.CODSUBCATEGORIA, 0) AS CODSUBCATEGORIA, " & vbCrLf & _
                          " RTRIM(ISNULL(SC.NUMSUBCATEGORIA, '')) AS NUMSUBCATEGORIA, " & vbCrLf & _
                          " RTRIM(ISNULL(SC.DESSUBCATEGORIA, '')) AS DESSUBCATEGORIA, " & vbCrLf & _
                          " ISNULL(MM.CODMARCA, 0) AS CODMARCA,  " & vbCrLf & _
                          " RTRIM(ISNULL(MM.NUMMARCA, '')) AS NUMMARCA, " & vbCrLf & _
                          "  RTRIM(ISNULL(MM.DESMARCA, '')) AS DESMARCA, " & vbCrLf & _
                          " ISNULL(P.STOCKPAQUETE, 0 ) AS STOCKPAQUETE, " & vbCrLf & _
                          " ISNULL(P.CANTIDAD,0) AS CANTIDADUNIDAD, " & vbCrLf & _
                          " ISNULL(P.PORCENCANTIDAD,0) AS PORCENCANTIDAD, " & vbCrLf & _
                          " ISNULL(RTRIM(P.OBSERVACION),'') AS OBSERVACION, " & vbCrLf & _
                          " ISNULL(EM.CODMEDIDA,0) AS CODEMBALAJE, " & vbCrLf & _
                          " RTRIM(ISNULL(EM.NUMMEDIDA, '')) AS NUMEMBALAJE, " & vbCrLf & _
                          " RTRIM(ISNULL(EM.DESMEDIDA, '')) AS DESEMBALAJE, " & vbCrLf & _
                          " ISNULL(AT1.CODATRIBUTO1PRO,0) AS CODATRIBUTO1PRO, " & vbCrLf & _
                          " ISNULL(RTRIM(AT1.NUMATRIBUTO1PRO),'')  AS NUMATRIBUTO1PRO, " & vbCrLf & _
                          " ISNULL(AT1.DESATRIBUTO1PRO,'') AS DESATRIBUTO1PRO, " & vbCrLf & _
                          " ISNULL(AT2.CODATRIBUTO2PRO,0) AS CODATRIBUTO2PRO, " & vbCrLf & _
                          " ISNULL(RTRIM(AT2.NUMATRIBUTO2PRO),'')  AS NUMATRIBUTO2PRO, " & vbCrLf & _
                          " ISNULL(AT2.DESATRIBUTO2PRO,'') AS DESATRIBUTO2PRO, " & vbCrLf & _
                          " ISNULL(SE.CODSEGMENTO,0) AS CODSEGMENTO, " & vbCrLf & _
                          " ISNULL(RTRIM(SE.NUMSEGMENTO),'')  AS NUMSEGMENTO, " & vbCrLf & _
                          " ISNULL(SE.DESSEGMENTO,'') AS DESSEGMENTO, " & vbCrLf & _
                          " ISNULL(LIN.CODLINEANEGOCIO, 0) AS CODLINEANEGOCIO, " & vbCrLf & _
                          " ISNULL(LIN.NUMLINEANEGOCIO, '') AS NUMLINEANEGOCIO, " & vbCrLf & _
                          " ISNULL(LIN.DESLINEANEGOCIO, '') AS DESLINEANEGOCIO, " & vbCrLf & _
                          " ISNULL(CS.CODCENTRO, 0) AS CODCENTRO, " & vbCrLf & _
                          " ISNULL(CS.NUMCENTRO, '') AS NUMCENTRO, " & vbCrLf & _
                          " ISNULL(CS.DESCENTRO, '') AS DESCENTRO, " & vbCrLf & _
                          " ISNULL(P.EMBALAJEESTADISTICO,0) AS EMBALAJEESTADISTICO, " & vbCrLf & _
                          " ISNULL(P.MANEJAVENC, 0) AS MANEJAVENC, " & vbCrLf & _
                          " ISNULL(P.UNIDADESTADISTICA,0) AS UNIDADESTADISTICA " & vbCrLf & _
                          " FROM PRODUCTOS P INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO " & vbCrLf & _
                          " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " & vbCrLf & _
                          " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " & vbCrLf & _
                          " INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & vbCrLf & _
                          " INNER JOIN UNIDADMEDIDA ME ON P.CODMEDIDA = ME.CODMEDIDA " & vbCrLf & _
                          " LEFT OUTER JOIN UNIDADMEDIDA EM ON P.CODEMBALAJE = EM.CODMEDIDA " & vbCrLf & _
                          " INNER JOIN MONEDA MO ON P.CODMONEDA = MO.CODMONEDA " & vbCrLf & _
                          " INNER JOIN DESCUENTOPRODUCTO D ON P.CODDESCUENTO = D.CODDESCUENTO " & vbCrLf & _
                          " INNER JOIN ESTADOPRODUCTO E ON P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO " & vbCrLf & _
                          " LEFT OUTER JOIN CATEGORIAPRODUCTO CP ON P.CODCATEGORIA = CP.CODCATEGORIA " & vbCrLf & _
                          " LEFT OUTER JOIN SUBCATEGORIAPRODUCTO SC ON P.CODSUBCATEGORIA = SC.CODSUBCATEGORIA " & vbCrLf & _
                          " LEFT OUTER JOIN MARCA MM ON P.CODMARCA = MM.CODMARCA " & vbCrLf & _
                          " LEFT OUTER JOIN TALLE TA ON P.NUMTALLE = TA.NUMTALLE AND TA.CODEMPRESA = P.CODEMPRESA " & vbCrLf & _
                          " LEFT OUTER JOIN COLOR CO ON P.NUMCOLOR = CO.NUMCOLOR AND CO.CODEMPRESA = P.CODEMPRESA " & vbCrLf & _
                          " LEFT OUTER JOIN PROVEEDOR PRO ON P.CODPROVEEDOR = PRO.CODPROVEEDOR " & vbCrLf & _
                          " LEFT OUTER JOIN PLANCUENTAS CM ON P.CUENTAMERCADERIA = CM.CODPLANCUENTA " & vbCrLf & _
                          " LEFT OUTER JOIN PLANCUENTAS CV ON P.CUENTAVENTA = CV.CODPLANCUENTA " & vbCrLf & _
                          " LEFT OUTER JOIN PLANCUENTAS CVP ON P.CUENTAVENTAPUBLICO = CVP.CODPLANCUENTA " & vbCrLf & _
                          " LEFT OUTER JOIN PLANCUENTAS CC ON P.CUENTACOSTO = CC.CODPLANCUENTA " & vbCrLf & _
                          " LEFT OUTER JOIN ATRIBUTO1PRO AT1 ON P.CODATRIBUTO1PRO = AT1.CODATRIBUTO1PRO " & vbCrLf & _
                          " LEFT OUTER JOIN ATRIBUTO2PRO AT2 ON P.CODATRIBUTO2PRO = AT2.CODATRIBUTO2PRO " & vbCrLf & _
                          " LEFT OUTER JOIN SEGMENTO SE ON P.CODSEGMENTO = SE.CODSEGMENTO " & vbCrLf & _
                          " LEFT OUTER JOIN LINEANEGOCIO LIN ON P.CODLINEANEGOCIO = LIN.CODLINEANEGOCIO " & vbCrLf & _
                          " LEFT OUTER JOIN CENTROCOSTO CS ON P.CODCENTRO = CS.CODCENTRO " & vbCrLf & _
                          " WHERE P.CODPRODUCTO = " & codigo & ""
        ' Same execution pattern as the other readers: cmd gets the connection and text, a new
        ' adapter fills the table, errors go to a MsgBox.
        Try
            Me.cmd.Connection = Me.sqlc
            Me.cmd.CommandText = Me.sql
            Me.da = New SqlDataAdapter(Me.cmd)
            ' A product code that does not exist, or that fails an INNER JOIN, leaves
            ' dtDescripcion with no rows; callers must check Rows.Count before reading row 0.
            Me.da.Fill(Me.dtDescripcion)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            Me.ser.Cerrar(Me.sqlc)
        End Try
        Return Me.dtDescripcion
    End Function
    ''' <summary>
    ''' Returns the price rows of one product for one company from PRECIO. opcion 0 (the default)
    ''' gives the full grid with list, branch, currency and priority labels plus net and gross
    ''' price; any other opcion gives a compact list with LISTA, currency, DECIMALES, PRECIOVENTA,
    ''' PRECIOBRUTO, a VENTACREDITO equal to PRECIOBRUTO, and a constant PRECIOCUOTA of 0.00. Gross
    ''' price is PRECIOVENTA times the product's IVA COHEFICIENTE, e.g. 200 × 1.5 = 300.
    ''' </summary>
    Public Function CargarPrecio(ByVal codigo_de_busqueda As Long, ByVal canDecimales As Integer, ByVal empcodigo As Long, Optional ByVal opcion As Integer = 0) As DataTable
        ' Only rows are cleared, so after calls with both opcion values the table holds the
        ' columns of both queries; Fill writes the columns present in the current result and
        ' leaves the others empty.
        Me.dtListaPrecio.Rows.Clear()
        Me.ser.Abrir(Me.sqlc)
        If opcion = 0 Then
            Me.sql = ""
            ' Several expressions such as RTRIM(TC.NUMLISTA) have no alias, so the adapter gives
            ' them generated column names. TIPOLISTA is the only LEFT JOIN: a price without a list
            ' still appears with NULL list columns, while a missing branch, currency, priority,
            ' product or IVA row drops the price entirely.
            Me.sql = "SELECT PR.CODLISTA AS CODTIPOCLIENTE, " & _
                     " RTRIM(TC.NUMLISTA), RTRIM(TC.DESLISTA) AS LISTAPRECIO, " & _
                     " PR.CODSUCURSAL,RTRIM(S.NUMSUCURSAL) + '-' + RTRIM(S.DESSUCURSAL) AS NUMSUCURSAL, " & _
                     " PR.CODMONEDA, RTRIM(M.NUMMONEDA), RTRIM(M.DESMONEDA) AS MONEDA, " & _
                     " RTRIM(TC.NUMLISTA) + ' - ' + RTRIM(TC.DESLISTA) AS NUMTIPOCLIENTE, " & _
                     " RTRIM(M.NUMMONEDA) + ' - ' + RTRIM(M.DESMONEDA) AS NUMMONEDA, " & _
                     " PR.CODPRIORIDAD,RTRIM(PP.NUMPRIORIDAD), RTRIM(PP.DESPRIORIDAD) AS PRIORIDAD, " & _
                     " PR.CODPRODUCTO,RTRIM(PO.CODIGOBARRA) AS CODIGOBARRA,RTRIM(PO.DESPRODUCTO) AS DESPRODUCTO, " & _
                     " PR.CODUSUARIO, PR.CODEMPRESA, PR.PRECIOVENTA AS PRECIOVENTA, " & _
                     " RTRIM(PP.NUMPRIORIDAD) + ' - ' + RTRIM(PP.DESPRIORIDAD) AS NUMPRIORIDAD, " & _
                     " PR.PRECIOVENTA AS PRECIONETO, PR.PRECIOVENTA * I.COHEFICIENTE AS PRECIOBRUTO, " & _
                     " PR.FECGRA, PR.CODLISTA " & _
                     " FROM PRECIO PR  INNER JOIN SUCURSAL S ON PR.CODSUCURSAL = S.CODSUCURSAL " & _
                     " INNER JOIN MONEDA M ON PR.CODMONEDA = M.CODMONEDA " & _
                     " INNER JOIN PRECIOPRIORIDAD PP ON PR.CODPRIORIDAD = PP.CODPRIORIDAD " & _
                     " INNER JOIN PRODUCTOS PO ON PR.CODPRODUCTO  = PO.CODPRODUCTO " & _
                     " INNER JOIN IVA I  ON PO.CODIVA = I.CODIVA  " & _
                     " LEFT OUTER JOIN TIPOLISTA TC ON PR.CODLISTA = TC.CODLISTA " & _
                     " WHERE PR.CODPRODUCTO = " & codigo_de_busqueda & " AND PR.CODEMPRESA = " & empcodigo & " "
        Else
            Me.sql = ""
            ' ISNULL on each half makes a price without a list show as " - " instead of NULL;
            ' DECIMALES is returned for each row together with that row's currency.
            Me.sql = " SELECT ISNULL(RTRIM(TC.NUMLISTA),'') + ' - ' + ISNULL(RTRIM(TC.DESLISTA),'') AS LISTA, " & _
                     " PR.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS MONEDA, M.DECIMALES, " & _
                     " PR.PRECIOVENTA AS PRECIOVENTA, PR.PRECIOVENTA * I.COHEFICIENTE  AS PRECIOBRUTO, " & _
                     " PR.PRECIOVENTA * I.COHEFICIENTE AS VENTACREDITO, " & _
                     " 0.00 as PRECIOCUOTA " & _
                     " FROM PRECIO PR  INNER JOIN MONEDA M ON PR.CODMONEDA = M.CODMONEDA " & _
                     " INNER JOIN PRODUCTOS PO ON PR.CODPRODUCTO  = PO.CODPRODUCTO " & _
                     " INNER JOIN IVA I  ON PO.CODIVA = I.CODIVA  " & _
                     " LEFT OUTER JOIN TIPOLISTA TC ON PR.CODLISTA = TC.CODLISTA " & _
                     " WHERE PR.CODPRODUCTO = " & codigo_de_busqueda & " AND PR.CODEMPRESA = " & empcodigo & " "
        End If

        ' Filled through the shared cmd like the other readers; the caught error is shown and the
        ' table is still returned.
        Try
            Me.cmd.Connection = Me.sqlc
            Me.cmd.CommandText = Me.sql
            Me.da = New SqlDataAdapter(Me.cmd)
            Me.da.Fill(Me.dtListaPrecio)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            Me.ser.Cerrar(Me.sqlc)
        End Try
        Return Me.dtListaPrecio

    End Function
    ''' <summary>
    ''' Returns, for product codigo_de_busqueda, one row per branch whose PRODUCTOSUCURSAL quantity
    ''' is not zero, ordered by branch number. SUCURSAL joins number and description with a hyphen,
    ''' e.g. 01-Centro. Rows whose CANTIDAD is zero or NULL are excluded by the WHERE, while
    ''' negative quantities are listed.
    ''' </summary>
    Public Function CargarExistencia(ByVal codigo_de_busqueda As Long, ByVal canDecimales As Integer, ByVal empcodigo As Long, Optional ByVal opcion As Integer = 0) As DataTable
        Me.dtExistencia.Rows.Clear()
        Me.ser.Abrir(Me.sqlc)
        Me.sql = ""
        Me.sql = " SELECT RTRIM(S.NUMSUCURSAL) + '-' + " & _
                 " RTRIM(S.DESSUCURSAL) AS SUCURSAL, ISNULL(PS.CANTIDAD,0) AS CANTIDAD " & _
                 " FROM PRODUCTOSUCURSAL PS " & _
                 " INNER JOIN SUCURSAL S ON PS.CODSUCURSAL = S.CODSUCURSAL " & _
                 " WHERE PS.CODPRODUCTO = " & codigo_de_busqueda & " AND PS.CANTIDAD <> 0 " & _
                 " ORDER BY S.NUMSUCURSAL "
        ' Same execution pattern as the other readers: the shared cmd with sqlc, a new adapter,
        ' and errors shown in a MsgBox.
        Try
            Me.cmd.Connection = Me.sqlc
            Me.cmd.CommandText = Me.sql
            Me.da = New SqlDataAdapter(Me.cmd)
            Me.da.Fill(Me.dtExistencia)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            Me.ser.Cerrar(Me.sqlc)
        End Try
        Return Me.dtExistencia
    End Function
    ''' <summary>
    ''' Returns a new DataSet whose single table, named Table by the adapter, holds a shorter
    ''' product sheet for codigo_de_busqueda. Unlike DsRecorrerDescripcion it builds a fresh DataSet
    ''' on each call, so results returned earlier are not refilled, and it runs on the connection
    ''' returned by Abrir rather than on sqlc.
    ''' </summary>
    Public Function DsRecorrerDescripcionDs(ByVal codigo_de_busqueda As Long,
                                            ByVal decimales As Integer,
                                            ByVal codigo_empresa As Long,
                                            ByVal candecimales As Integer,
                                            ByVal CodSucursal As Long) As DataSet
        ' Abrir is called here without an argument and its result is kept in cnn; the call sits
        ' before the Try, so a failure propagates to the caller.
        Me.cnn = Me.ser.Abrir
        Me.ds = New DataSet
        Me.sql = ""
        ' Supplier number and name come from correlated subqueries cast to VARCHAR(10) and
        ' VARCHAR(40), so longer values are cut and a product without a supplier shows ''.
        ' PORCENTAJEDESCUENTO is text from STR with width 5 and decimales digits: 12.5 with
        ' decimales 2 gives 12.50, while a value needing more than 5 characters, such as 100.5
        ' with 2 decimals, comes back as asterisks. Size and colour match on the caller's
        ' codigo_empresa, not on the product's company.
        Me.sql = "SELECT " & _
        "P.CODPRODUCTO AS CODPRODUCTO, " & _
        "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, " & _
        "RTRIM(P.CODIGOORIGINAL) AS CODIGOORIGINAL, " & _
        "RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & _
        "ISNULL(P.COSTOANTERIOR, 0) AS COSTOANTERIOR, " & _
        "ISNULL(P.ULTIMOCOSTO, 0) AS ULTIMOCOSTO, " & _
        "ISNULL(P.COSTOPP, 0) AS COSTOPROMEDIO, " & _
        "CONVERT(VARCHAR(10), P.FECHAINGRESO, 103) AS FECHAINGRESO, " & _
        "ISNULL(P.ORDPRE, 0) AS ORDENPRECIO, " & _
        "ISNULL(P.PORCENCOMI, 0) AS PORCENCOMI, " & _
        "ISNULL(P.STOCKMAXIMO, 0) AS STOCKMAXIMO, " & _
        "ISNULL(P.STOCKMINIMO, 0) AS STOCKMINIMO, " & _
        "P.PRODUCTOACTIVO AS PRODUCTOACTIVO, " & _
        "ISNULL(RTRIM(CAST((SELECT RTRIM(PRO.NUMPROVEEDOR) AS NUMPROVEEDOR  FROM PROVEEDOR PRO WHERE P.CODPROVEEDOR = PRO.CODPROVEEDOR) AS VARCHAR(10))),'')  AS NUMPROVEEDOR, " & _
        "ISNULL(rtrim(cast((SELECT RTRIM(RTRIM(PRO.APELLIDO)+', '+ RTRIM(PRO.NOMBRE)) AS NOMBREPROVEEDOR  FROM PROVEEDOR PRO WHERE P.CODPROVEEDOR = PRO.CODPROVEEDOR) AS VARCHAR(40))),'') AS NOMBREPROVEEDOR," & _
        "R.CODRUBRO AS CODRUBRO, " & _
        "RTRIM(R.NUMRUBRO) AS NUMRUBRO, " & _
        "RTRIM(R.DESRUBRO) AS DESRUBRO, " & _
        "F.CODFAMILIA AS CODFAMILIA, " & _
        "RTRIM(F.NUMFAMILIA) AS NUMFAMILIA, " & _
        "RTRIM(F.DESFAMILIA) AS DESFAMILIA, " & _
        "L.CODLINEA AS CODLINEA, " & _
        "RTRIM(L.NUMLINEA) AS NUMLINEA, " & _
        "RTRIM(L.DESLINEA) AS DESLINEA, " & _
        "ISNULL(RTRIM(CO.NUMCOLOR), '') AS NUMCOLOR, " & _
        "ISNULL(RTRIM(CO.DESCOLOR), '') AS DESCOLOR, " & _
        "ISNULL(RTRIM(TA.NUMTALLE), '') AS NUMTALLE, " & _
        "ISNULL(RTRIM(TA.DESTALLE), '') AS DESTALLE, " & _
        "I.CODIVA AS CODIVA, " & _
        "RTRIM(I.NUMIVA) AS NUMIVA, " & _
        "RTRIM(I.DESIVA) AS DESIVA, " & _
        "ME.CODMEDIDA AS CODMEDIDA, " & _
        "RTRIM(ME.NUMMEDIDA) AS NUMMEDIDA, " & _
        "RTRIM(ME.DESMEDIDA) AS DESMEDIDA, " & _
        "MO.CODMONEDA AS CODMONEDA, " & _
        "RTRIM(MO.NUMMONEDA) AS NUMMONEDA, " & _
        "RTRIM(MO.DESMONEDA) AS DESMONEDA, " & _
        "E.CODESTADOPRODUCTO AS CODESTADOPRODUCTO, " & _
        "RTRIM(E.NUMESTADOPRODUCTO) AS NUMESTADOPRODUCTO, " & _
        "RTRIM(E.DESESTADOPRODUCTO) AS DESESTADOPRODUCTO, " & _
        "D.CODDESCUENTO AS CODDESCUENTO, " & _
        "RTRIM(D.NUMDESCUENTO) AS NUMDESCUENTO, " & _
        "STR(D.PORCENTAJEDESCUENTO, 5," & decimales & ") AS PORCENTAJEDESCUENTO, " & _
        " ISNULL(IMAGEN, '') AS IMAGEN " & _
        "FROM " & _
        "PRODUCTOS P INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO " & _
        "INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " & _
        "INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " & _
        "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & _
        "INNER JOIN UNIDADMEDIDA ME ON P.CODMEDIDA = ME.CODMEDIDA " & _
        "INNER JOIN MONEDA MO ON P.CODMONEDA = MO.CODMONEDA " & _
        "INNER JOIN DESCUENTOPRODUCTO D ON P.CODDESCUENTO = D.CODDESCUENTO " & _
        "INNER JOIN ESTADOPRODUCTO E ON P.CODESTADOPRODUCTO = E.CODESTADOPRODUCTO" & _
        " LEFT OUTER JOIN TALLE TA ON P.NUMTALLE = TA.NUMTALLE AND TA.CODEMPRESA = " & codigo_empresa & " " & _
        " LEFT OUTER JOIN COLOR CO ON P.NUMCOLOR = CO.NUMCOLOR AND CO.CODEMPRESA = " & codigo_empresa & " " & _
        " WHERE P.CODPRODUCTO = " & codigo_de_busqueda & ""
        Try
            ' The adapter builds its own command from the text and cnn, so the shared cmd, with
            ' its Parameters and Transaction, plays no part in this query.
            Me.da = New SqlDataAdapter(Me.sql, Me.cnn)
            Me.da.Fill(Me.ds)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            Me.ser.Cerrar(Me.cnn)
        End Try
        ' Returned even after an error, in which case the DataSet may contain no table at all.
        Return Me.ds
    End Function
    ''' <summary>
    ''' Inserts one product inside a transaction named InsertarProducto and returns True only when
    ''' the base row, every classification UPDATE, the image, the audit row and the commit all
    ''' succeed. The base insert writes placeholder 1 into the coded columns and returns the new
    ''' key; each code is then set by its own UPDATE, so a failure is named in txt_error. Any such
    ''' failure rolls back the whole product and returns False. Text arguments equal to the string
    ''' NULL are sent as DBNull.
    ''' </summary>
    Public Function Insertar_REGISTRANDO(ByVal codigoBarra As String, _
                                         ByVal codigoOriginal As String, ByVal codProveedor As String, _
                                         ByVal codFamilia As String, _
                                         ByVal codLinea As String, _
                                         ByVal codRubro As String, _
                                         ByVal numColor As String, _
                                         ByVal co_codEmpresa As String, _
                                         ByVal numtalle As String, _
                                         ByVal ta_codempresa As String, _
                                         ByVal codIva As Integer, _
                                         ByVal codMedida As Integer, _
                                         ByVal codEstadoProducto As String, _
                                         ByVal codMoneda As Integer, _
                                         ByVal codDescuento As Integer, _
                                         ByVal cuentaMercaderia As String, _
                                         ByVal cuentaVenta As String, _
                                         ByVal cuentaCosto As String, _
                                         ByVal desProducto As String, _
                                         ByVal fechaIngreso As String, _
                                         ByVal productoActivo As Integer, _
                                         ByVal ultimoCosto As String, _
                                         ByVal costoAnterior As String, _
                                         ByVal porcenComi As String, _
                                         ByVal stockMinimo As String, _
                                         ByVal stockMaximo As String, _
                                         ByVal ordenListaPrecio As String, _
                                         ByVal numFamilia As String, _
                                         ByVal numLinea As String, _
                                         ByVal numRubro As String, _
                                         ByVal codUsuario As Long, _
                                         ByVal codEmpresa As Long, _
                                         ByVal categoria As String, _
                                         ByVal subcategoria As String,
                                         ByVal marca As String,
                                         ByVal embalaje As String,
                                         ByVal atributo1 As String,
                                         ByVal atributo2 As String,
                                         ByVal segmento As String,
                                         ByVal embalajeestadistico As String,
                                         ByVal unidadestadistica As String,
                                         ByVal volumen As String,
                                         ByVal peso As String,
                                         Optional ByVal direccionImagen As String = "",
                                         Optional ByVal costoPromedio As Long = 1) As Boolean

        ' Key of the new product, read from the SELECT at the end of the insert batch; it stays 0
        ' if that batch returns no row.
        Dim codigo As Long
        ' error_existente means the base insert failed, which skips every UPDATE step; error_grave
        ' is set by any failure, base or update, and triggers the rollback.
        Dim error_existente As Boolean
        Dim error_grave As Boolean

        'VALORES POR DEFECTO

        If productoActivo = -1 Then
            ' A value of -1, the integer value of True in VB, is stored as 1; any other value is
            ' passed through unchanged.
            productoActivo = 1
        End If

        ' Account codes 0 or -1 mean no account: they become the text NULL, which the parameter
        ' loop turns into DBNull. The comparison is numeric, so both "0" and "-1" match.
        If cuentaMercaderia = 0 Or cuentaMercaderia = -1 Then
            cuentaMercaderia = "NULL"
        End If

        If cuentaVenta = 0 Or cuentaVenta = -1 Then
            cuentaVenta = "NULL"
        End If

        If cuentaCosto = 0 Or cuentaCosto = -1 Then
            cuentaCosto = "NULL"
        End If

        ' An empty number becomes the literal text ERROR, not NULL, and is sent that way as
        ' @NUMCOLOR to its UPDATE further down.
        If numColor = "" Then
            numColor = "ERROR"
        End If


        If numtalle = "" Then
            ' Size number and size company go together: an empty value in either one sets both to
            ' NULL, so the insert gets no size number without its company.
            numtalle = "NULL"
            ta_codempresa = "NULL"
        End If

        ' This check runs after the size-number check, so an empty company also discards a size
        ' number that was supplied.
        If ta_codempresa = "" Then
            ta_codempresa = "NULL"
            numtalle = "NULL"
        End If

        ' Like subcategory, brand, line, rubro, packaging, both attributes and segment below, an
        ' empty supplier code is replaced by the text ERROR and sent that way to its UPDATE,
        ' rather than as NULL.
        If codProveedor = "" Then
            codProveedor = "ERROR"
        End If

        ' Empty stock limits, last cost, volume, weight and the two statistical fields become NULL
        ' and are stored as database NULL through their parameters.
        If stockMaximo = "" Then
            stockMaximo = "NULL"
        End If

        If stockMinimo = "" Then
            stockMinimo = "NULL"
        End If

        If ultimoCosto = "" Then
            ultimoCosto = "NULL"
        End If

        If ordenListaPrecio = "" Then
            ' An empty price order defaults to 0 instead of NULL, so ORDPRE gets a number written
            ' for an empty entry.
            ordenListaPrecio = "0"
        End If

        If volumen = "" Then
            volumen = "NULL"
        End If

        If peso = "" Then
            peso = "NULL"
        End If

        ' Category is the only code set by the UPDATE steps that defaults to NULL instead of
        ' ERROR, so an empty category leaves CODCATEGORIA as NULL; the family code has no default
        ' and an empty one is sent as an empty string.
        If categoria = "" Then
            categoria = "NULL"
        End If

        If subcategoria = "" Then
            subcategoria = "ERROR"
        End If

        If marca = "" Then
            marca = "ERROR"
        End If

        If codLinea = "" Then
            codLinea = "ERROR"
        End If

        If codRubro = "" Then
            codRubro = "ERROR"
        End If

        If embalaje = "" Then
            embalaje = "ERROR"
        End If

        If atributo1 = "" Then
            atributo1 = "ERROR"
        End If

        If atributo2 = "" Then
            atributo2 = "ERROR"
        End If

        If segmento = "" Then
            segmento = "ERROR"
        End If

        If embalajeestadistico = "" Then
            embalajeestadistico = "NULL"
        End If

        If unidadestadistica = "" Then
            unidadestadistica = "NULL"
        End If


        ' The connection is opened and the transaction begun before the Try, so a failure at
        ' either point propagates without rollback and without Cerrar.
        Me.ser.Abrir(Me.sqlc)

        ' ReadCommitted transaction named InsertarProducto; the insert, every UPDATE, the image,
        ' the audit row and the commit all run on cmd inside it.
        myTrans = Me.sqlc.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarProducto")
        Me.cmd.Connection = Me.sqlc
        Me.cmd.Transaction = myTrans


        Try
            '*****************************************************************************************************************************************************         
            '*****************************************************************************************************************************************************

            Me.sql = ""

            ' @CODIGO is one more than the highest existing CODPRODUCTO, or 1 on an empty table
            ' through ISNULL(MAX, 0) + 1; for example, with 41 as the highest, the new product
            ' gets 42. The key is computed and used within the same batch, and the final SELECT
            ' hands it back.
            Me.sql = "DECLARE @CODIGO AS NUMERIC(18) " & _
            "SET @CODIGO = (SELECT ISNULL(MAX(CODPRODUCTO), 0) + 1 FROM PRODUCTOS) " & _
            "INSERT INTO PRODUCTOS(" & _
            "ACTUALIZARSTOCK, " & _
            "GARANTIA, " & _
            "CODPRODUCTO, " & _
            "CODRUBRO, " &
            "CODFAMILIA, " &
            "CODLINEA, " &
            "NUMCOLOR, " &
            "COL_CODEMPRESA, " &
            "NUMTALLE, " &
            "TAL_CODEMPRESA, " &
            "CODIVA, " &
            "CODMEDIDA, " &
            "CODMONEDA, " &
            "CODESTADOPRODUCTO, " &
            "CUENTAMERCADERIA, " &
            "CUENTAVENTA, " &
            "CUENTACOSTO, " &
            "CODDESCUENTO, " &
            "CODUSUARIO, " &
            "CODEMPRESA, " &
            "DESPRODUCTO, " &
            "CODIGOBARRA, " &
            "COSTOANTERIOR, " &
            "STOCKMINIMO, " &
            "STOCKMAXIMO, " &
            "FECHAINGRESO, " &
            "CODIGOORIGINAL, " &
            "PRODUCTOACTIVO, " &
            "ULTIMOCOSTO, " &
            "PORCENCOMI, " &
            "FECGRA, " &
            "CODPROVEEDOR, " &
            "ORDPRE, " &
            "COSTOPP," &
            "CONTROLASTOCK, " &
            "CODCATEGORIA, " &
            "CODSUBCATEGORIA, " &
            "CODMARCA, " &
            "CODEMBALAJE, " &
            "CODATRIBUTO1PRO, " &
            "CODATRIBUTO2PRO, " &
            "CODSEGMENTO, " &
            "EMBALAJEESTADISTICO, " &
            "UNIDADESTADISTICA, " &
            "pesominimo, " &
            "pesomaximo " &
            ") " &
            "VALUES (" &
            "1,0, " &
            "@CODIGO, 1, 1, 1, 1, @COL_CODEMPRESA, "

            'IMPORTACION.. como me tiro error al convertir un string a int:  -> conversion de tipo character to int... hice esto:
            If numtalle = "NULL" Then
                ' The text NULL is written bare so SQL receives a null; any other size number goes
                ' in quotes with single quotes doubled, e.g. 4'5 becomes '4''5'.
                Me.sql = Me.sql & "" & numtalle & ", "
            Else
                Me.sql = Me.sql & "'" & Replace(numtalle, "'", "''") & "', "
            End If

            ' Description, barcode, entry date and original code are quoted literals with doubled
            ' single quotes; currency, discount, user, company, active flag and average cost are
            ' plain numbers; the rest are parameters. The eight trailing 1s fill CONTROLASTOCK,
            ' category, subcategory, brand, packaging, both attributes and segment; those codes,
            ' together with rubro, family, line, colour, IVA, unit and supplier, are overwritten
            ' by the UPDATE steps. Volume fills pesominimo and weight fills pesomaximo, and FECGRA
            ' takes the server time.
            Me.sql = Me.sql & _
            "@TAL_CODEMPRESA, 1, 1, " & codMoneda & ", @CODESTADOPRODUCTO, @CUENTAMERCADERIA, @CUENTAVENTA, @CUENTACOSTO, " & codDescuento & ", " & codUsuario & _
            ", " & codEmpresa & ", '" & _
            Replace(desProducto, "'", "''") & "', '" & Replace(codigoBarra, "'", "''") & "', @COSTOANTERIOR, @STOCKMINIMO, @STOCKMAXIMO, '" & Replace(fechaIngreso, "'", "''") & "', '" & Replace(codigoOriginal, "'", "''") & "', " & productoActivo & ", " & _
            "@ULTIMOCOSTO, @PORCENCOMI" & _
            ", GETDATE(), 1, @ORDPRE, " & costoPromedio & ", 1, 1, 1, 1, 1, 1, 1, 1, @EMBALAJEESTADISTICO, @UNIDADESTADISTICA, @PESOMINIMO, @PESOMAXIMO " & _
            " )"


            ' Appended with no separator, which SQL Server accepts; this SELECT makes the batch
            ' return the new key as the single column CODIGO.
            Me.sql = Me.sql & "SELECT @CODIGO AS CODIGO "

            'LOS VALORES QUE LLEGAN COMO TEXTO VAN COMO PARAMETROS DEL INSERT Y DE CADA UPDATE ("NULL" ES NULL)
            For Each parametro In {("@COL_CODEMPRESA", co_codEmpresa), ("@TAL_CODEMPRESA", ta_codempresa), ("@CODESTADOPRODUCTO", codEstadoProducto),
                                   ("@CUENTAMERCADERIA", cuentaMercaderia), ("@CUENTAVENTA", cuentaVenta), ("@CUENTACOSTO", cuentaCosto),
                                   ("@COSTOANTERIOR", costoAnterior), ("@STOCKMINIMO", stockMinimo), ("@STOCKMAXIMO", stockMaximo),
                                   ("@ULTIMOCOSTO", ultimoCosto), ("@PORCENCOMI", porcenComi), ("@ORDPRE", ordenListaPrecio),
                                   ("@EMBALAJEESTADISTICO", embalajeestadistico), ("@UNIDADESTADISTICA", unidadestadistica),
                                   ("@PESOMINIMO", volumen.Replace(",", ".")), ("@PESOMAXIMO", peso.Replace(",", ".")),
                                   ("@CODFAMILIA", codFamilia), ("@CODMARCA", marca), ("@CODLINEA", codLinea), ("@CODRUBRO", codRubro),
                                   ("@CODPROVEEDOR", codProveedor), ("@NUMCOLOR", numColor), ("@CODEMBALAJE", embalaje),
                                   ("@CODATRIBUTO1PRO", atributo1), ("@CODATRIBUTO2PRO", atributo2), ("@CODCATEGORIA", categoria),
                                   ("@CODSUBCATEGORIA", subcategoria), ("@CODSEGMENTO", segmento)}
                ' Every parameter is added once, before any statement runs, and stays on cmd for
                ' the insert and all UPDATE steps, each of which uses only some of them. Values
                ' equal to NULL become DBNull; the others are sent as strings and converted by SQL
                ' Server to the column type, which is why volume and weight first have decimal
                ' commas replaced by points, e.g. 2,5 becomes 2.5.
                Me.cmd.Parameters.AddWithValue(parametro.Item1, If(parametro.Item2 = "NULL", CObj(DBNull.Value), parametro.Item2))
            Next

            'grabar txt.. (solo un rastro: si no se puede grabar, el producto se inserta igual)
            Try
                ' Writes the batch text to a fixed file on drive C through VB file number 1,
                ' overwriting it on each call; any error is swallowed, and FileClose in Finally
                ' releases the number, so the insert goes on regardless.
                FileSystem.FileOpen(1, "C:\LOCO.TXT", OpenMode.Output, OpenAccess.Write)
                FileSystem.WriteLine(1, Me.sql)
            Catch ex As Exception
            Finally
                FileSystem.FileClose(1)
            End Try

            error_existente = False
            error_grave = False

            Try
                Me.cmd.CommandText = Me.sql
                ' ExecuteReader runs the whole batch; its only result set is the SELECT, which is
                ' read once and then closed so the UPDATE steps can use the connection.
                Me.dr = Me.cmd.ExecuteReader
                If Me.dr.HasRows Then
                    Me.dr.Read()
                    codigo = Me.dr("CODIGO")
                    Me.dr.Close()
                End If
            Catch ex As Exception
                ' With no base row there is nothing to update: the message is added to txt_error
                ' and both flags are set, so the UPDATE block is skipped and the rollback follows.
                Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO INSERTAR VALORES GENERICOS" & Environment.NewLine
                error_existente = True
                error_grave = True
            End Try
            'ESTADO ACTUAL
            If Not error_existente Then

                'ASIGNANDO FAMILIA
                Me.sql = "UPDATE PRODUCTOS SET CODFAMILIA = @CODFAMILIA WHERE CODPRODUCTO = " & codigo & " "
                ' Every step below follows this pattern: set the text, run it, close the reader,
                ' and on failure append a named message to txt_error and set error_grave without
                ' stopping. One call can therefore report several failing codes before the single
                ' rollback.
                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    ' The message calls the family DIVISION, so anything matching txt_error text
                    ' must look for that word.
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR DIVISION" & Environment.NewLine
                    error_grave = True
                End Try

                'ASIGNANDO MARCA
                Me.sql = "UPDATE PRODUCTOS SET CODMARCA = @CODMARCA WHERE CODPRODUCTO = " & codigo & " "
                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR MARCA" & Environment.NewLine
                    error_grave = True
                End Try


                'ASIGNANDO LINEA
                Me.sql = "UPDATE PRODUCTOS SET CODLINEA = @CODLINEA WHERE CODPRODUCTO = " & codigo & " "
                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR LINEA" & Environment.NewLine
                    error_grave = True
                End Try

                'ASIGNANDO RUBRO
                Me.sql = "UPDATE PRODUCTOS SET CODRUBRO = @CODRUBRO WHERE CODPRODUCTO = " & codigo & " "
                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    ' The message calls the rubro TIPO.
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR TIPO" & Environment.NewLine
                    error_grave = True
                End Try

                'ASIGNANDO PROVEEDOR
                Me.sql = "UPDATE PRODUCTOS SET CODPROVEEDOR = @CODPROVEEDOR WHERE CODPRODUCTO = " & codigo & " "
                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR PROVEEDOR" & Environment.NewLine
                    error_grave = True
                End Try

                'ASIGNANDO PAIS (UN NUMERO: EN BLANCO NO SE ASIGNA)
                Me.sql = "UPDATE PRODUCTOS SET NUMCOLOR = CAST(@NUMCOLOR AS NUMERIC(18)) WHERE CODPRODUCTO = " & codigo & " "
                ' NUMCOLOR receives the parameter cast to NUMERIC(18); a text that does not
                ' convert makes this step fail and sets error_grave, while the text NULL arrives
                ' as DBNull and casts to NULL.
                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR PAIS" & Environment.NewLine
                    error_grave = True
                End Try

                'ASIGNANDO REGIMEN IVA DEL PRODUCTO
                Me.sql = "UPDATE PRODUCTOS SET CODIVA = " & codIva & " WHERE CODPRODUCTO = " & codigo & " "
                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR REGIMEN" & Environment.NewLine
                    error_grave = True
                End Try

                'ASIGNANDO EMBALAJE
                Me.sql = "UPDATE PRODUCTOS SET CODEMBALAJE = @CODEMBALAJE WHERE CODPRODUCTO = " & codigo & " "

                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR EMBALAJE" & Environment.NewLine
                    error_grave = True
                End Try

                'ASIGNANDO UNIDAD
                Me.sql = "UPDATE PRODUCTOS SET CODMEDIDA = " & codMedida & " WHERE CODPRODUCTO = " & codigo & " "
                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR UNIDAD" & Environment.NewLine
                    error_grave = True
                End Try

                'ASIGNANDO ATRIBUTO 1
                Me.sql = "UPDATE PRODUCTOS SET CODATRIBUTO1PRO = @CODATRIBUTO1PRO WHERE CODPRODUCTO = " & codigo & " "
                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR ATRIBUTO1" & Environment.NewLine
                    error_grave = True
                End Try

                'ASIGNANDO Atributo2
                Me.sql = "UPDATE PRODUCTOS SET CODATRIBUTO2PRO = @CODATRIBUTO2PRO WHERE CODPRODUCTO = " & codigo & " "
                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR ATRIBUTO2" & Environment.NewLine
                    error_grave = True
                End Try

                'ASIGNANDO CATEGORIA
                Me.sql = "UPDATE PRODUCTOS SET CODCATEGORIA = @CODCATEGORIA WHERE CODPRODUCTO = " & codigo & " "
                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    ' The message calls the category ATRIBUTO3.
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR ATRIBUTO3" & Environment.NewLine
                    error_grave = True
                End Try

                'ASIGNANDO SUBCATEGORIA
                Me.sql = "UPDATE PRODUCTOS SET CODSUBCATEGORIA = @CODSUBCATEGORIA WHERE CODPRODUCTO = " & codigo & " "
                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    ' The message calls the subcategory ATRIBUTO4.
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR ATRIBUTO4" & Environment.NewLine
                    error_grave = True
                End Try

                'ASIGNANDO SEGMENTO
                Me.sql = "UPDATE PRODUCTOS SET CODSEGMENTO = @CODSEGMENTO WHERE CODPRODUCTO = " & codigo & " "
                Try
                    Me.cmd.CommandText = Me.sql
                    Me.dr = Me.cmd.ExecuteReader
                    Me.dr.Close()
                Catch ex As Exception
                    Me.txt_error = Me.txt_error & "(Error en producto Nro: " & codigoBarra & ") NO SE PUDO ASIGNAR SEGMENTO" & Environment.NewLine
                    error_grave = True
                End Try


            End If

            '*****************************************************************************************************************************************************

            'DANDO ERRORES
            If error_grave Then
                Try
                    ' Rolls back everything since BeginTransaction, including the base row, so a
                    ' partly classified product is not kept; the Return still runs the outer
                    ' Finally, which clears the parameters and calls Cerrar.
                    myTrans.Rollback("InsertarProducto")
                    Return False
                Catch e As Exception
                    ' If the rollback itself throws, False is returned while the transaction still
                    ' reports a connection.
                    If (myTrans.Connection Is Nothing) Then
                    Else
                        Return False
                    End If
                End Try
            End If

            'IMAGEN
            If Not direccionImagen = "" Then
                ' Reads the whole image file into datos; the array is sized Length - 1 because
                ' ReDim takes the upper bound, so a 2048-byte file gives indices 0 to 2047. A
                ' missing path makes FileMode.Open throw, which lands in the outer Catch and rolls
                ' the product back.
                Me.file = New FileStream(direccionImagen, FileMode.Open)
                ReDim Me.datos(Me.file.Length - 1)
                Me.file.Read(Me.datos, 0, Me.file.Length)
                Me.sql = ""
                Me.sql = "UPDATE PRODUCTOS SET IMAGEN = @IMAGEN WHERE CODPRODUCTO = " & codigo & " "
                Me.cmd.CommandText = Me.sql
                'AGREGAR PARAMETROS
                Me.cmd.Parameters.Add("@IMAGEN", SqlDbType.Image)
                ' @IMAGEN is added alongside the text parameters from the loop; the Finally clears
                ' them all together.
                Me.cmd.Parameters("@IMAGEN").Value = Me.datos
                Me.cmd.ExecuteNonQuery()
                Me.file.Close()
            Else
                Me.sql = ""
                ' With no path given, the IMAGEN column is set to NULL explicitly.
                Me.sql = "UPDATE PRODUCTOS SET IMAGEN = NULL WHERE CODPRODUCTO = " & codigo & " "
                Me.cmd.CommandText = Me.sql
                Me.cmd.ExecuteNonQuery()
            End If

            'GUARDAR REGISTRO DE AUDITORIA DEL PRODUCTO NUEVO
            Me.auditoria.InsertarTabla("Migracion Producto", _
                                       "Codigo de Barra = " & codigoBarra & " " & "Codigo Original = " & codigoOriginal & " ", _
                                       "[" & "Proveedor cod: " & codProveedor & ", num: " & Me.funcion.Validar_Tabla("numproveedor", "proveedor", "codproveedor", codProveedor, codEmpresa) & ", desc: " & Me.funcion.Validar_Tabla("RTRIM(apellido) + ' ' + RTRIM(nombre)", "proveedor", "codproveedor", codProveedor, codEmpresa) & " ]" & _
                                       "Ultimo costo: " & ultimoCosto & " " & _
                                       "Costo promedio: " & costoPromedio & " " & _
                                       "Codigo Familia = " & numFamilia & " " & _
                                       "Codigo Linea =  " & numLinea & " " & _
                                       "Codigo Rubro =  " & numRubro & " " & _
                                       " Descripcion =  " & desProducto & " " _
                                       , 1, 0, 0, codUsuario, codEmpresa, Me.cmd)
            '*****************************************************************************************************************************************************
            '*****************************************************************************************************************************************************
            myTrans.Commit()
            ' Reached only after the audit row has been written through cmd and Commit has
            ' succeeded. The audit text carries barcode, original code, the supplier code with its
            ' number and name from funcion.Validar_Tabla, costs, family, line, rubro and
            ' description.
            Return True
        Catch ex As Exception
            Try
                ' Any exception not handled by a step, from the image, the audit or the commit,
                ' rolls back the named transaction, is shown in a MsgBox and gives False.
                myTrans.Rollback("InsertarProducto")
            Catch e As Exception
                If (myTrans.Connection Is Nothing) Then

                Else
                    Return False
                End If
            End Try
            MsgBox(ex.ToString)
            Return False
        Finally
            ' Runs on every exit, including the early Return False: it closes a leftover image
            ' stream, removes all parameters so the next use of cmd starts empty, and calls
            ' Cerrar.
            If Not Me.file Is Nothing Then Me.file.Close()
            Me.cmd.Parameters.Clear()
            Me.ser.Cerrar(Me.sqlc)
        End Try

    End Function
    ''' <summary>
    ''' Para la actualizacion de costo promedio y stock - rutina optimizada
    ''' </summary>
    Public Function ActualizarCostoStock(ByVal HastaFecha As String, _
                                        ByVal DesSuc1 As String, _
                                        ByVal DesSuc2 As String, _
                                        ByVal DesFami1 As String, _
                                        ByVal DesFami2 As String, _
                                        ByVal DesLin1 As String, _
                                        ByVal DesLin2 As String, _
                                        ByVal DesRub1 As String, _
                                        ByVal DesRub2 As String, _
                                        ByVal DesProd1 As String, _
                                        ByVal DesProd2 As String, _
                                        ByVal MonedaInforme As String, _
                                        ByVal CotizacionMonedaInf As String, _
                                        ByVal codMoneda As Long, _
                                        ByVal canDecimales As Integer, _
                                        ByVal ultimocosto As Boolean, _
                                        ByVal mostrarStockCero As Boolean, _
                                        ByVal CotizafactorIngresado As Decimal, _
                                        ByVal PRODUCTO1 As String, _
                                        ByVal PRODUCTO2 As String, _
                                        ByVal PRODUCTO3 As String, _
                                        ByVal condiciones As String, _
                                        ByVal condicionesSucursal As String, _
                                        ByVal Orden As String, _
                                        ByVal resumen As Boolean, _
                                        ByVal recalcular As Boolean, ByVal grupo As Byte, ByVal empCodigo As Long) As Boolean

        ' For every product of company empCodigo with CONTROLASTOCK = 1, and every branch where it
        ' has a PRODUCTOSUCURSAL row, the query computes the opening stock, the movement sums and
        ' the average cost. The loop then writes the product's COSTOPP and that branch's CANTIDAD.
        Dim codigobarra As String
        Dim cant_com As Decimal
        Dim cant_aju_mas As Decimal
        Dim cant_aju_men As Decimal
        Dim cant_ven As Decimal
        Dim cant_trans_sali As Decimal
        Dim cant_trans_entra As Decimal
        Dim cant_dev As Decimal
        Dim cant_dev_com As Decimal
        Dim cant_ser As Decimal
        Dim cant_serMaterial As Decimal
        Dim stockreal As Decimal
        Dim costopp As Decimal
        Dim cantidadstk As Decimal
        Dim cantidad As String
        Dim cant_total As Decimal

        'PARA LA NUEVA TABLA
        Dim dt_resul_Pr As New DataTable

        ' COSTOPP takes COSTOPROMEDIO times COTIZACION1 from the product's last purchase (highest
        ' CODCOMPRA) dated on or before @HASTAFECHA. Without such a purchase it falls back to the
        ' product's own COSTOPP, or to ULTIMOCOSTO when COSTOPP is 0 or NULL, times a FACTORVENTA
        ' from COTIZACION for its currency, and finally to 0. The value depends only on the
        ' product, so every branch row of one product carries the same cost.
        Me.sql = "SELECT P.CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, " & _
                                        "/* dbo.fnCostosPromedio(" & empCodigo & ",CAST(@HASTAFECHA AS DATETIME),P.CODPRODUCTO, 5) AS COSTOPPRECALCULADO, */ " & _
                                          "RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, PS.CODSUCURSAL, " & _
                                        " ISNULL(RTRIM(PL.NUMPLANCUENTA), '0') AS NUMPLANCUENTA, ISNULL(RTRIM(PL.DESPLANCUENTA), 'CUENTA NO ASIGNADA') AS DESPLANCUENTA, " & _
                                        " (ISNULL((SELECT MAX(CD.COSTOPROMEDIO * C.COTIZACION1) " & _
                                        " FROM COMPRASDETALLE CD, COMPRAS C " & _
                                            " WHERE CD.CODCOMPRA = C.CODCOMPRA " & _
                                            " AND CD.CODPRODUCTO = P.CODPRODUCTO " & _
                                             " AND CD.CODCOMPRA = (SELECT MAX(CDE.CODCOMPRA) FROM COMPRASDETALLE CDE, COMPRAS CO " & _
                                               " WHERE CDE.CODCOMPRA = CO.CODCOMPRA " & _
                                               "  AND CO.FECHACOMPRA <= CAST(@HASTAFECHA AS DATETIME) " & _
                                                 " AND CDE.CODPRODUCTO = P.CODPRODUCTO))," & _
                                        "(ISNULL((SELECT MAX(CASE WHEN PP.COSTOPP = 0 THEN PP.ULTIMOCOSTO " & _
                                            " WHEN PP.COSTOPP IS NULL THEN PP.ULTIMOCOSTO " & _
                                            " ELSE PP.COSTOPP END * CM.FACTORVENTA) " & _
                                        " FROM  PRODUCTOS PP, MONEDA M, COTIZACION CM " & _
                                            " WHERE PP.CODMONEDA = M.CODMONEDA  " & _
                                                " AND M.CODMONEDA = CM.CODMONEDA " & _
                                                " AND PP.CODPRODUCTO = P.CODPRODUCTO " & _
                                                " AND CM.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) " & _
                                                    " FROM PRODUCTOS PR, MONEDA M, COTIZACION CO " & _
                                                    " WHERE PR.CODPRODUCTO = PP.CODPRODUCTO " & _
                                                    " AND PR.CODMONEDA = M.CODMONEDA " & _
                                                    " AND M.CODMONEDA = CO.CODMONEDA " & _
                                                    " AND PR.FECHAPP <= PP.FECHAPP)),0))))  AS COSTOPP, " & _
                                          "P.CODFAMILIA, P.CODLINEA, P.CODRUBRO, " & _
                                           "RTRIM(F.NUMFAMILIA) AS NUMFAMILIA, " & _
                                           "ISNULL(P.ULTIMOCOSTO,0) AS ULTIMOCOSTO, " & _
                                           "ISNULL(RTRIM(CAST((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE M.CODMONEDA = P.CODMONEDA) AS VARCHAR(5))),'') AS MONEDACOSTO1, " & _
                                            "P.CODMONEDA AS MONEDACOSTO, " & _
                                            "ISNULL((SELECT C.FACTORVENTA " & _
                                                        "FROM COTIZACION C " & _
                                                        "WHERE C.FECHAMOVIMIENTO = (SELECT MAX(C.FECHAMOVIMIENTO) AS MAXIMO " & _
                                                                            "FROM COTIZACION C " & _
                                                                            "WHERE C.CODEMPRESA = " & empCodigo & " " & _
                                                                                "AND C.CODMONEDA = P.CODMONEDA " & _
                                                                                "AND C.FECHAMOVIMIENTO <= CAST(@HASTAFECHA AS DATETIME))" & _
                                                                                "AND C.CODEMPRESA =  " & empCodigo & " " & _
                                                                                "AND C.CODMONEDA = P.CODMONEDA), 0) AS COTIZACION, " & _
                                           "RTRIM(F.DESFAMILIA) AS DESFAMILIA, RTRIM(L.NUMLINEA) AS NUMLINEA, RTRIM(L.DESLINEA)AS DESLINEA, RTRIM(R.NUMRUBRO) AS NUMRUBRO, RTRIM(R.DESRUBRO) AS DESRUBRO, P.CODMONEDA, " & _
                                           "REPLICATE('0',10-LEN(F.NUMFAMILIA))+LTRIM(RTRIM(F.NUMFAMILIA)) AS NUMFAMILIAORDEN, " & _
                                           "REPLICATE('0',10-LEN(L.NUMLINEA))+LTRIM(RTRIM(L.NUMLINEA)) AS NUMLINEAORDEN, " & _
                                           "REPLICATE('0',10-LEN(R.NUMRUBRO))+LTRIM(RTRIM(R.NUMRUBRO)) AS NUMRUBROORDEN, " & _
                                           "REPLICATE('0',25-LEN(P.CODIGOBARRA))+LTRIM(RTRIM(P.CODIGOBARRA)) AS CODIGOBARRAORDEN, " & _
                                           "ISNULL(RTRIM(CAST((SELECT RTRIM(C.NUMCOLOR) AS NUMCOLOR FROM COLOR C WHERE C.NUMCOLOR = P.NUMCOLOR AND C.CODEMPRESA = P.COL_CODEMPRESA ) AS VARCHAR(5))),'') AS NUMCOLOR," & _
                                           "ISNULL(RTRIM(CAST((SELECT RTRIM(C.DESCOLOR) AS DESCOLOR FROM COLOR C WHERE C.NUMCOLOR = P.NUMCOLOR AND C.CODEMPRESA = P.COL_CODEMPRESA ) AS VARCHAR(40))),'') AS DESCOLOR, " & _
                                           "ISNULL(RTRIM(CAST((SELECT RTRIM(T.NUMTALLE) AS NUMTALLE FROM TALLE T WHERE T.NUMTALLE = P.NUMTALLE AND T.CODEMPRESA = P.TAL_CODEMPRESA ) AS VARCHAR(5))),'') AS NUMTALLE, " & _
                                           "ISNULL(RTRIM(CAST((SELECT RTRIM(T.DESTALLE) AS DESTALLE FROM TALLE T WHERE T.NUMTALLE = P.NUMTALLE AND T.CODEMPRESA = P.TAL_CODEMPRESA ) AS VARCHAR(40))),'') AS DESTALLE, " & _
                                           "PS.STOCKINICIAL AS CANTIDADSTK, ISNULL(PS.COSTOPPALCIERRE,0) AS CPPALCIERRE, " & _
                                           "ISNULL((SELECT SUM(CD.CANTIDADCOMPRA) " & _
                                                    "FROM COMPRAS C " & _
                                                        "INNER JOIN COMPRASDETALLE CD " & _
                                                            "ON C.CODCOMPRA = CD.CODCOMPRA " & _
                                                                "WHERE C.CODSUCURSAL = PS.CODSUCURSAL " & _
                                                                    "AND CD.CODPRODUCTO = PS.CODPRODUCTO " & _
                                                                    "AND C.FECHACOMPRA >= PS.ULTIMOINVENTARIO " & _
                                                                    "AND C.FECHACOMPRA <= CAST(@HASTAFECHA AS DATETIME) " & _
                                                                    "AND C.ESTADO IS NULL ) , 0) AS COMPRA, " & _
                                           "ISNULL((SELECT SUM(VD.CANTIDADVENTA) " & _
                                                    "FROM VENTAS V " & _
                                                        "INNER JOIN VENTASDETALLE VD " & _
                                                            "ON VD.CODVENTA = V.CODVENTA " & _
                                                                "WHERE V.ESTADO = 0 " & _
                                                                 "AND VD.CODSUCURSAL = PS.CODSUCURSAL " & _
                                                                 "AND VD.CODPRODUCTO = PS.CODPRODUCTO " & _
                                                                 "AND V.FECHAVENTA >= PS.ULTIMOINVENTARIO " & _
                                                                 "AND V.FECHAVENTA <= CAST(@HASTAFECHA AS DATETIME)) , 0)  AS VENTA, " & _
                                           "ISNULL((SELECT SUM(DSA.CANTIDAD) " & _
                                            "FROM SERVICIOANTELL SA " & _
                                                "INNER JOIN DETALLESERVICIO DSA " & _
                                                    "ON SA.CODSERVICIO = DSA.CODSERVICIO " & _
                                                        "WHERE SA.CODSUCURSAL = PS.CODSUCURSAL " & _
                                                            "AND DSA.CODPRODUCTO = PS.CODPRODUCTO " & _
                                                            "AND SA.FECHASERVICIO >= PS.ULTIMOINVENTARIO " & _
                                                            "AND SA.FECHASERVICIO <= CAST(@HASTAFECHA AS DATETIME)) , 0) AS SERVICIO, " & _
                                            "ISNULL((SELECT SUM(DSA.CANTIDAD) " & _
                                            "FROM SERVICIOANTELL SA " & _
                                                "INNER JOIN MATERIALADICIONAL DSA " & _
                                                    "ON SA.CODSERVICIO = DSA.CODSERVICIO " & _
                                                        "WHERE SA.CODSUCURSAL = PS.CODSUCURSAL " & _
                                                            "AND DSA.CODPRODUCTO = PS.CODPRODUCTO " & _
                                                            "AND SA.FECHASERVICIO >= PS.ULTIMOINVENTARIO " & _
                                                            "AND SA.FECHASERVICIO <= CAST(@HASTAFECHA AS DATETIME)) , 0) AS SERVICIOMATERIAL, " & _
                                           "ISNULL((SELECT SUM(AD.CANTIDADAJUSTE) " & _
                                                    "FROM AJUSTE A " & _
                                                        "INNER JOIN AJUSTEDETALLE AD " & _
                                                            "ON AD.CODAJUSTE = A.CODAJUSTE " & _
                                                                "WHERE A.TIPOAJUSTE = 1 " & _
                                                                    "AND A.CODSUCURSAL = PS.CODSUCURSAL " & _
                                                                    "AND AD.CODPRODUCTO = PS.CODPRODUCTO " & _
                                                                    "AND A.FECHAAJUSTE >= PS.ULTIMOINVENTARIO " & _
                                                                    "AND A.FECHAAJUSTE <= CAST(@HASTAFECHA AS DATETIME) ) , 0) AS AJUSTEMAS, " & _
                                           "ISNULL((SELECT SUM(AD.CANTIDADAJUSTE) " & _
                                                    "FROM AJUSTE A " & _
                                                        "INNER JOIN AJUSTEDETALLE AD " & _
                                                            "ON AD.CODAJUSTE = A.CODAJUSTE " & _
                                                                "WHERE A.TIPOAJUSTE = 0 " & _
                                                                    "AND A.CODSUCURSAL = PS.CODSUCURSAL " & _
                                                                    "AND AD.CODPRODUCTO = PS.CODPRODUCTO " & _
                                                                    "AND A.FECHAAJUSTE >= PS.ULTIMOINVENTARIO " & _
                                                                    "AND A.FECHAAJUSTE <= CAST(@HASTAFECHA AS DATETIME) ) , 0)  AS AJUSTEMEN, " & _
                                            "ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA) " & _
                                                    "FROM TRANSFERENCIASDETALLE TD, TRANFERENCIA T " & _
                                                        "WHERE  T.CODEMPRESA = " & empCodigo & " " & _
                                                            "AND T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA " & _
                                                            "AND PS.CODSUCURSAL = T.CODSUCURSAL " & _
                                                            "AND TD.CODPRODUCTO = PS.CODPRODUCTO " & _
                                                            "AND T.FECHATRANSFERENCIA >= PS.ULTIMOINVENTARIO " & _
                                                            "AND T.FECHATRANSFERENCIA <= CAST(@HASTAFECHA AS DATETIME)  AND T.ESTADO = 0 ) , 0) AS TRANSFESALIDA, " & _
                                            "ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA) " & _
                                                    "FROM TRANSFERENCIASDETALLE TD, TRANFERENCIA T " & _
                                                        "WHERE  T.CODEMPRESA = " & empCodigo & " " & _
                                                            "AND T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA " & _
                                                            "AND PS.CODPRODUCTO = TD.CODPRODUCTO " & _
                                                            "AND PS.CODSUCURSAL = T.SUCURSALDESTINO " & _
                                                            "AND T.FECHATRANSFERENCIA >= PS.ULTIMOINVENTARIO AND T.FECHATRANSFERENCIA <= CAST(@HASTAFECHA AS DATETIME)  AND T.ESTADO = 0) , 0) AS TRANSFEENTRADA, " & _
                                            "ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA) " & _
                                                    "FROM DEVOLUCIONDETALLE DD, DEVOLUCION D " & _
                                                        "WHERE D.CODEMPRESA = " & empCodigo & " " & _
                                                            "AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                                                            "AND PS.CODPRODUCTO = DD.CODPRODUCTO " & _
                                                            "AND PS.CODSUCURSAL = D.CODSUCURSAL " & _
                                                            " AND D.FECHADEVOLUCION >= PS.ULTIMOINVENTARIO " & _
                                                            "AND D.FECHADEVOLUCION <= CAST(@HASTAFECHA AS DATETIME) " & _
                                                            "  AND D.ESTADO = 0 ),0)AS DEVOLUCION, " & _
                                            "ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA) " & _
                                                    "FROM DEVOLUCIONCOMPRADETALLE DD, DEVOLUCIONCOMPRA D " & _
                                                        "WHERE D.CODEMPRESA = " & empCodigo & " " & _
                                                            "AND D.CODDEVOLUCION = DD.CODDEVOLUCION " & _
                                                            "AND PS.CODPRODUCTO = DD.CODPRODUCTO " & _
                                                            "AND PS.CODSUCURSAL = D.CODSUCURSAL " & _
                                                            " AND D.FECHADEVOLUCION >= PS.ULTIMOINVENTARIO AND D.FECHADEVOLUCION <= CAST(@HASTAFECHA AS DATETIME) ),0)AS DEVOLUCIONCOMPRA, " & _
                                            "ISNULL((SELECT SS.NUMSUCURSAL FROM SUCURSAL SS WHERE SS.CODSUCURSAL = S.CODSUCURSALPERTENECE), '') AS NUMSUCURSALPERTENECE, " & _
                                            "ISNULL((SELECT SS.DESSUCURSAL FROM SUCURSAL SS WHERE SS.CODSUCURSAL = S.CODSUCURSALPERTENECE), '') AS DESSUCURSALPERTENECE " & _
                                        " FROM PRODUCTOSUCURSAL PS INNER JOIN SUCURSAL S ON S.CODSUCURSAL = PS.CODSUCURSAL " & _
                                        " INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = PS.CODPRODUCTO " & _
                                         " INNER JOIN FAMILIA F ON P.CODFAMILIA = F.CODFAMILIA " & _
                                        " INNER JOIN LINEA L ON P.CODLINEA = L.CODLINEA " & _
                                        " INNER JOIN RUBRO R ON P.CODRUBRO = R.CODRUBRO " & _
                                        " INNER JOIN UNIDADMEDIDA UM ON P.CODMEDIDA = UM.CODMEDIDA " & _
                                        " INNER JOIN MONEDA M ON M.CODMONEDA = P.CODMONEDA " & _
                                        " LEFT OUTER JOIN PLANCUENTAS PL ON P.CUENTAMERCADERIA = PL.CODPLANCUENTA" & _
                                        " WHERE P.CODEMPRESA = " & empCodigo & "  AND P.CONTROLASTOCK = 1 " & condicionesSucursal & " "



        '*************************
        If grupo = 1 Then
            ' condicionesSucursal sits right after CONTROLASTOCK = 1 and condiciones is appended
            ' here, so each must be empty or begin with AND. condiciones is appended only for
            ' grupo 1 to 3: grupo 1 orders by account then branch, 2 by branch, 3 by family then
            ' branch. Any other grupo runs with neither condiciones nor ORDER BY.
            Me.sql = Me.sql & condiciones & " ORDER BY NUMPLANCUENTA, NUMSUCURSAL "
        ElseIf grupo = 2 Then
            Me.sql = Me.sql & condiciones & " ORDER BY NUMSUCURSAL "
        ElseIf grupo = 3 Then
            Me.sql = Me.sql & condiciones & " ORDER BY NUMFAMILIA, NUMSUCURSAL "
        End If
        '*************************

        Try
            Me.ser.Abrir(Me.sqlc)
            Me.cmd.Connection = Me.sqlc
            Me.cmd.CommandText = Me.sql
            ' The cutoff date goes in as a string parameter and is cast to DATETIME inside each
            ' subquery, so the formats it accepts depend on the server's date settings.
            Me.cmd.Parameters.AddWithValue("@HASTAFECHA", HastaFecha)

            ' Timeout in seconds, set on the shared cmd; it stays in effect for later commands run
            ' on this instance.
            Me.cmd.CommandTimeout = 600000000
            Me.da = New SqlDataAdapter(Me.cmd)
            da.Fill(dt_resul_Pr)

            ' Each row is one product in one branch. The movement sums cover ULTIMOINVENTARIO up
            ' to HastaFecha and are 0 when there are none; purchases count only with ESTADO NULL,
            ' while sales, customer returns and transfers count only with ESTADO 0.
            For Me.i = 0 To dt_resul_Pr.Rows.Count - 1
                codigobarra = dt_resul_Pr.Rows.Item(i)("CODIGOBARRA")
                cantidadstk = dt_resul_Pr.Rows.Item(i)("CANTIDADSTK")
                stockreal = dt_resul_Pr.Rows.Item(i)("CANTIDADSTK") 'para el update de stockactual
                cant_com = dt_resul_Pr.Rows.Item(i)("COMPRA")
                cant_aju_mas = dt_resul_Pr.Rows.Item(i)("AJUSTEMAS")
                cant_aju_men = dt_resul_Pr.Rows.Item(i)("AJUSTEMEN")
                cant_ven = dt_resul_Pr.Rows.Item(i)("VENTA")
                cant_trans_sali = dt_resul_Pr.Rows.Item(i)("TRANSFESALIDA")
                cant_trans_entra = dt_resul_Pr.Rows.Item(i)("TRANSFEENTRADA")
                cant_dev = dt_resul_Pr.Rows.Item(i)("DEVOLUCION")
                cant_dev_com = dt_resul_Pr.Rows.Item(i)("DEVOLUCIONCOMPRA")
                cant_ser = dt_resul_Pr.Rows.Item(i)("SERVICIO")
                cant_serMaterial = dt_resul_Pr.Rows.Item(i)("SERVICIOMATERIAL")
                ' Resulting stock = opening + purchases + positive adjustments + customer returns
                ' + incoming transfers − sales − purchase returns − negative adjustments −
                ' outgoing transfers − service items − service materials. For example, 10 + 5 + 2
                ' + 1 + 2 − 4 − 0 − 1 − 3 − 1 − 0 = 11. CANTIDADSTK is not wrapped in ISNULL, so a
                ' NULL opening stock makes the conversion throw and the method returns False.
                cant_total = CDec(dt_resul_Pr.Rows.Item(i)("CANTIDADSTK")) + CDec(dt_resul_Pr.Rows.Item(i)("COMPRA")) + CDec(dt_resul_Pr.Rows.Item(i)("AJUSTEMAS")) - CDec(dt_resul_Pr.Rows.Item(i)("VENTA")) + CDec(dt_resul_Pr.Rows.Item(i)("DEVOLUCION")) - CDec(dt_resul_Pr.Rows.Item(i)("DEVOLUCIONCOMPRA")) - CDec(dt_resul_Pr.Rows.Item(i)("AJUSTEMEN")) - CDec(dt_resul_Pr.Rows.Item(i)("TRANSFESALIDA")) + CDec(dt_resul_Pr.Rows.Item(i)("TRANSFEENTRADA")) - CDec(dt_resul_Pr.Rows.Item(i)("SERVICIO")) - CDec(dt_resul_Pr.Rows.Item(i)("SERVICIOMATERIAL"))
                costopp = dt_resul_Pr.Rows.Item(i)("COSTOPP")
                ' Math.Round on Decimal uses banker's rounding: with canDecimales 2, 12.3456 gives
                ' 12.35 and 12.345 gives 12.34.
                costopp = Math.Round(costopp, canDecimales)
                Me.sql = ""
                ' InvariantCulture puts a point as decimal separator in the literal whatever the
                ' machine's culture; the same product is rewritten once per branch row with the
                ' same value.
                Me.sql = "UPDATE PRODUCTOS SET COSTOPP = " & costopp.ToString(Globalization.CultureInfo.InvariantCulture) & " " & "WHERE CODPRODUCTO =  " & dt_resul_Pr.Rows.Item(i)("CODPRODUCTO") & " "
                Me.cmd.CommandTimeout = 600000000
                Me.cmd.CommandText = Me.sql
                Me.cmd.ExecuteNonQuery()

                ' cant_total becomes text in the current culture and any comma is turned into a
                ' point, e.g. 11,5 becomes 11.5, so the literal parses in SQL.
                cantidad = cant_total
                cantidad = cantidad.Replace(",", ".")

                Me.sql = ""
                ' Each branch row gets its own computed stock, matched on both product and branch.
                Me.sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = " & cantidad & " " & "WHERE CODPRODUCTO =  " & dt_resul_Pr.Rows.Item(i)("CODPRODUCTO") & " and CODSUCURSAL =  " & dt_resul_Pr.Rows.Item(i)("CODSUCURSAL") & ""
                Me.cmd.CommandTimeout = 600000000
                Me.cmd.CommandText = Me.sql
                Me.cmd.ExecuteNonQuery()
            Next

            Return True
        Catch ex As Exception
            ' Any exception ends the loop and returns False with no message. No transaction wraps
            ' the loop, so every COSTOPP and CANTIDAD already updated stays written.
            Return False
        Finally
            ' Removes @HASTAFECHA so the next command run on cmd does not carry it.
            Me.cmd.Parameters.Clear()
            Me.ser.Cerrar(Me.sqlc)
        End Try

    End Function

    ''' <summary>
    ''' Shared, so it needs no instance and touches none of the class fields; it asks WMI for
    ''' network adapters with IP enabled and returns the MacAddress of the first one that has it, or
    ''' an empty string when none does. The adapter order is whatever WMI returns.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        Const QUERY As String = "SELECT * FROM Win32_NetworkAdapterConfiguration " & _
          "where IPEnabled = true"
        Dim moc As ManagementObjectCollection
        With New ManagementObjectSearcher(QUERY)
            moc = .Get
        End With
        Dim mo As ManagementObject
        Dim sMacAddress As String
        For Each mo In moc
            sMacAddress = mo("MacAddress")
            ' Some adapter entries come back with no MacAddress, so only a non-Nothing value ends
            ' the search.
            If Not sMacAddress Is Nothing Then
                Return sMacAddress
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns a new DataSet with the expiry date (day/month/year text), lot and quantity of every
    ''' PRODUCTOSUCURSALVENCIMIENTO row for one product in one branch, zero quantities included. Val
    ''' reads only the leading number of codproducto: 125 stays 125, 12abc gives 12 and a text with
    ''' no leading digits gives 0.
    ''' </summary>
    Function existenciasVencimientos(ByVal codproducto As String, ByVal codsucursal As Long) As DataSet
        ' Same connection pattern as DsRecorrerDescripcionDs: Abrir's return value goes into cnn
        ' before the Try, and Cerrar receives it in Finally.
        Me.cnn = Me.ser.Abrir
        Me.ds = New DataSet
        Me.sql = ""
        Me.sql = "SELECT CONVERT(VARCHAR(10), FECHAVCTO, 103) AS FECHAVCTO, LOTE AS LOTE, CANTIDAD AS CANTIDAD " & vbCrLf & _
                 " FROM PRODUCTOSUCURSALVENCIMIENTO  " & vbCrLf & _
                 " WHERE CODPRODUCTO = " & Val(codproducto) & " AND CODSUCURSAL = " & codsucursal
        Try
            Me.da = New SqlDataAdapter(Me.sql, Me.cnn)
            Me.da.Fill(Me.ds)
        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            Me.ser.Cerrar(Me.cnn)
        End Try
        ' Returned even when the query failed, in which case the error has been shown and the
        ' DataSet may hold no table.
        Return Me.ds
    End Function

End Class
