''' <summary>
''' Recálculo del costo promedio y transferencias de stock (F9 a F14), con los valores esperados
''' sacados a mano de la fórmula de cada método.
''' </summary>
Public Class CostoPromedioPruebas
    Implements IDisposable

    ''' <summary>
    ''' Every test calls into this one Funcion instance. xUnit creates a new CostoPromedioPruebas
    ''' for each Fact, so f and d start fresh in every test.
    ''' </summary>
    Private ReadOnly f As New Funcion.Funcion
    Private ReadOnly d As New Dialogos

    ''' <summary>
    ''' xUnit calls Dispose once after each Fact, on the instance it created for that test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        d.Dispose()
    End Sub

    ''' <summary>El producto 1, en guaraníes, con stock en la sucursal 1; cotizaciones desde el 01/01/2026.</summary>
    Private Shared Sub Base(Optional ByVal stockInicial As Decimal = 0)
        ' The list names every table the tests below write to. StockNegativoPrimerCostoYOtraMoneda
        ' calls Base three times in one test and inserts compra 1 again each time, so it depends
        ' on Vaciar leaving these tables without the previous scenario's rows.
        Vaciar("SUCURSAL", "PRODUCTOS", "PRODUCTOSUCURSAL", "MONEDA", "COTIZACION", "COMPRAS", "COMPRASDETALLE", "VENTAS", "VENTASDETALLE", "AJUSTE", "AJUSTEDETALLE",
               "DEVOLUCION", "DEVOLUCIONDETALLE", "COSTOPROMEDIO", "TRANFERENCIA", "TRANSFERENCIASDETALLE", "TIPOCOMPROBANTE",
               "FAMILIA", "LINEA", "RUBRO", "PRODUCCIONPOLLO", "PRODUCCIONPOLLODETALLE",
               "ORDENPRODUCCION", "ORDENPRODUCCIONDETALLE", "ORDENPRODUCCIONMATERIAPRIMA", "PRODUCCIONINGRESOPRODUCTO", "PRODUCCIONINGRESOPRODUCTODET",
               "ORDENPRODUCCIONDERIVADO", "ORDENPRODUCCIONDERIVADODETALLE", "ORDENPRODUCCIONDERIVADOMATERIAPRIMA", "PRODUCCIONDERIVADOINGRESOPRODUCTO", "PRODUCCIONDERIVADOINGRESOPRODUCTODET",
               "PRODUCCIONMATADERO", "PRODUCCIONMATADEROSALIDA", "PRODUCCIONMATADEROINGRESO")
        ' The rows go in as a single batch, with dates as dd/MM/yyyy literals, the same form the
        ' assertions cast to DATETIME. Product 1 starts with CANTIDAD 0 and only STOCKINICIAL set,
        ' so stock on hand before the first movement comes from stockInicial alone.
        Sql("INSERT INTO SUCURSAL (CODSUCURSAL, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL) VALUES (1, 1, '001', 'CASA CENTRAL')
             INSERT INTO SUCURSAL (CODSUCURSAL, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL) VALUES (2, 1, '002', 'DEPOSITO')
             INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA, PRIORIDAD, DECIMALES) VALUES (1, 1, '1', 'GUARANIES', 1, 0)
             INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA, PRIORIDAD, DECIMALES) VALUES (2, 1, '2', 'DOLARES', 0, 2)
             INSERT INTO COTIZACION (CODEMPRESA, CODMONEDA, FECHAMOVIMIENTO, FACTORVENTA, FACTORCOBRO) VALUES (1, 1, '01/01/2026', 1, 1)
             INSERT INTO COTIZACION (CODEMPRESA, CODMONEDA, FECHAMOVIMIENTO, FACTORVENTA, FACTORCOBRO) VALUES (1, 2, '01/01/2026', 7000, 7000)
             INSERT INTO FAMILIA (CODFAMILIA) VALUES (1) INSERT INTO LINEA (CODLINEA) VALUES (1) INSERT INTO RUBRO (CODRUBRO) VALUES (1)
             INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, DESCOMPROBANTE, NUMTIPOCOMPRO) VALUES (1, 'AJUSTE', 'AJ')
             INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODMONEDA, CODFAMILIA, CODLINEA, CODRUBRO, CODIGOBARRA, DESPRODUCTO, ACTUALIZARSTOCK) VALUES (1, 1, 1, 1, 1, 1, '7840001', 'YERBA MATE', 1)
             INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO) VALUES (1, 1, 0, " & stockInicial & ", '01/01/2026')")
    End Sub

    ''' <summary>
    ''' Inserts a compra header in sucursal 1 with one detail line for product 1. moneda and
    ''' cotizacion default to guaraníes at rate 1. NUMCOMPRA is C followed by codigo, so codigo has
    ''' to be unique within a scenario.
    ''' </summary>
    Private Shared Sub Compra(ByVal codigo As Integer, ByVal fecha As String, ByVal cantidad As Decimal, ByVal costo As Decimal, Optional ByVal moneda As Integer = 1, Optional ByVal cotizacion As Decimal = 1)
        Sql("INSERT INTO COMPRAS (CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODMONEDA, NUMCOMPRA, FECHACOMPRA, COTIZACION1) VALUES (" & codigo & ", 1, 1, " & moneda & ", 'C" & codigo & "', '" & fecha & "', " & cotizacion & ")
             INSERT INTO COMPRASDETALLE (CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOUNITARIO) VALUES (" & codigo & ", 1, " & cantidad & ", " & costo & ")")
    End Sub

    ''' <summary>
    ''' A venta of product 1 in sucursal 1 with ESTADO 0. No cost columns are given, so
    ''' COSTOPROMEDIO and COSTOULTIMO are left for ActualizarCostoVenta to fill.
    ''' </summary>
    Private Shared Sub Venta(ByVal codigo As Integer, ByVal fecha As String, ByVal cantidad As Decimal)
        Sql("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, NUMVENTA, FECHAVENTA, ESTADO) VALUES (" & codigo & ", 1, 1, 'V" & codigo & "', '" & fecha & "', 0)
             INSERT INTO VENTASDETALLE (CODVENTA, CODPRODUCTO, CANTIDADVENTA) VALUES (" & codigo & ", 1, " & cantidad & ")")
    End Sub

    ''' <summary>
    ''' Seeds an average-cost row directly, so a cost is in force from fecha on with no compra
    ''' behind it.
    ''' </summary>
    Private Shared Sub Costo(ByVal fecha As String, ByVal costo As Decimal)
        Sql("INSERT INTO COSTOPROMEDIO (CODPRODUCTO, CODSUCURSAL, CODEMPRESA, COSTOPROMEDIO, FECHA) VALUES (1, 1, 1, " & costo & ", '" & fecha & "')")
    End Sub

    ''' <summary>
    ''' One ajuste of product 1, in guaraníes at rate 1, under comprobante 1. costo is the detail's
    ''' starting COSTOPROMEDIO: ajuste 1 in CostoDeLosAjustes starts at 8000 and the others start at
    ''' 0.
    ''' </summary>
    Private Shared Sub Ajuste(ByVal codigo As Integer, ByVal fecha As String, ByVal tipo As Integer, ByVal cantidad As Decimal, ByVal costo As Decimal)
        Sql("INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODMONEDA, NUMAJUSTE, FECHAAJUSTE, TIPOAJUSTE, COTIZACION1) VALUES (" & codigo & ", 1, 1, 1, 1, 'A" & codigo & "', '" & fecha & "', " & tipo & ", 1)
             INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO) VALUES (" & codigo & ", 1, " & cantidad & ", " & costo & ")")
    End Sub

    ''' <summary>
    ''' Converts each value returned by Sql to Decimal in row order. The query's ORDER BY therefore
    ''' fixes the order that is compared against the expected arrays.
    ''' </summary>
    Private Shared Function Costos(ByVal consulta As String) As Decimal()
        Return Sql(consulta).Select(Function(v) CDec(v)).ToArray()
    End Function

    <Fact>
    Public Sub CompraRecalculaElCostoPromedio()
        Base()
        Compra(1, "05/02/2026", 50, 12000)
        Compra(2, "10/02/2026", 30, 14000)
        ' The two compras fall on different days, so each gets its own average. The first is
        ' averaged over zero stock; the second over the 50 units left by the first.
        Assert.True(f.ActualizarCostoPromedioCompra(1, 1, 0, 0, ""))
        ' Primera compra, sin stock: su costo. Segunda: (50 x 12000 + 30 x 14000) / 80 = 12750.
        Assert.Equal({12000D, 12750D}, Costos("SELECT COSTOPROMEDIO FROM COSTOPROMEDIO ORDER BY FECHA"))
        ' Each detail line stores the average that results after its own compra.
        Assert.Equal({12000D, 12750D}, Costos("SELECT COSTOPROMEDIO FROM COMPRASDETALLE ORDER BY CODCOMPRA"))
        ' COSTOPROMEDIOMAESTRO keeps the average in force before the compra: nothing before compra
        ' 1, and 12000 before compra 2.
        Assert.Equal({0D, 12000D}, Costos("SELECT COSTOPROMEDIOMAESTRO FROM COMPRASDETALLE ORDER BY CODCOMPRA"))
        ' The product's COSTOPP ends at the most recent average.
        Assert.Equal(12750D, CDec(Valor("SELECT COSTOPP FROM PRODUCTOS")))
        ' Otra vez, con el costo ya grabado en la fecha de cada compra: los mismos costos.
        Assert.True(f.ActualizarCostoPromedioCompra(1, 1, 0, 0, ""))
        Assert.Equal({12000D, 12750D}, Costos("SELECT COSTOPROMEDIO FROM COSTOPROMEDIO ORDER BY FECHA"))
        Assert.Equal(0, d.Cantidad)
    End Sub

    <Fact>
    Public Sub StockNegativoPrimerCostoYOtraMoneda()
        ' Primer costo: sin costo anterior ni compra, el stock inicial entra a costo 0.
        Base(100)
        Compra(1, "05/02/2026", 50, 12000)
        Assert.True(f.ActualizarCostoPromedioCompra(1, 1, 0, 0, ""))
        ' Stock inicial of 100 at cost 0 plus 50 bought at 12000 gives (100 x 0 + 50 x 12000) /
        ' 150 = 4000.
        Assert.Equal(4000D, CDec(Valor("SELECT COSTOPP FROM PRODUCTOS")))

        ' Stock negativo antes de la compra: el costo nuevo es el de la compra.
        Base()
        Compra(1, "05/02/2026", 50, 12000)
        ' Buying 50 and selling 80 leaves -30 before compra 2 on 10/02. The earlier 12000 is
        ' therefore not blended in, and 14000 is taken whole.
        Venta(1, "06/02/2026", 80)
        Compra(2, "10/02/2026", 30, 14000)
        Assert.True(f.ActualizarCostoPromedioCompra(1, 1, 0, 0, ""))
        Assert.Equal({12000D, 14000D}, Costos("SELECT COSTOPROMEDIO FROM COSTOPROMEDIO ORDER BY FECHA"))

        ' Una compra del mismo día en otra moneda toma el costo por la cotización de la moneda del producto (1) / la suya.
        Base()
        Compra(1, "05/02/2026", 50, 12000)
        Compra(2, "05/02/2026", 10, 2, moneda:=2, cotizacion:=7000)
        ' The last argument is a SQL fragment on alias C added to the compra selection.
        ' Restricting it to currency 1 leaves compra 2 out of the recalculation, yet compra 2
        ' still receives the same-day average converted into its own currency.
        Assert.True(f.ActualizarCostoPromedioCompra(1, 1, 0, 0, " AND C.CODMONEDA = 1"))
        ' 12000 x 1 / 7000, rounded to five decimals, is 1.71429.
        Assert.Equal({12000D, Math.Round(12000D * 1 / 7000, 5)}, Costos("SELECT COSTOPROMEDIO FROM COMPRASDETALLE ORDER BY CODCOMPRA"))
    End Sub

    <Fact>
    Public Sub ElCostoSeCopiaAVentasDevolucionesYTransferencias()
        Base()
        Costo("05/02/2026", 12000)
        Costo("10/02/2026", 12750)
        Venta(1, "01/02/2026", 1)
        Venta(2, "06/02/2026", 2)
        Sql("INSERT INTO DEVOLUCION (CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, NUMDEVOLUCION, FECHADEVOLUCION) VALUES (1, 1, 1, 'D1', '11/02/2026')
             INSERT INTO DEVOLUCIONDETALLE (CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA) VALUES (1, 1, 1)
             INSERT INTO TRANFERENCIA (CODTRANSFERENCIA, CODEMPRESA, CODSUCURSAL, SUCURSALDESTINO, FECHATRANSFERENCIA, NUMTRANSFERENCIA) VALUES (1, 1, 1, 2, '12/02/2026', 1)
             INSERT INTO TRANSFERENCIASDETALLE (CODTRANSFERENCIA, CODPRODUCTO, CANTIDADTRANFERENCIA) VALUES (1, 1, 5)")

        ' Venta 1 on 01/02 comes before both cost rows (05/02 and 10/02). Venta 2 on 06/02 falls
        ' between them, so both ventas end at 12000.
        Assert.True(f.ActualizarCostoVenta(1, 1, "", 0, 0))
        ' La venta anterior a todo costo toma el siguiente; la otra, el último hasta su fecha.
        Assert.Equal({12000D, 12000D}, Costos("SELECT COSTOPROMEDIO FROM VENTASDETALLE ORDER BY CODVENTA"))
        ' COSTOULTIMO receives the same value as COSTOPROMEDIO on each venta line.
        Assert.Equal({12000D, 12000D}, Costos("SELECT COSTOULTIMO FROM VENTASDETALLE ORDER BY CODVENTA"))
        Assert.True(f.ActualizarCostoDevolucionVenta(1, 1, "", 0, 0))
        ' The devolución on 11/02 comes after the 10/02 row, so both of its cost columns take
        ' 12750.
        Assert.Equal({12750D, 12750D}, Costos("SELECT COSTOPROMEDIO FROM DEVOLUCIONDETALLE UNION ALL SELECT COSTOULTIMO FROM DEVOLUCIONDETALLE"))
        ' Unlike the venta and devolución methods, this one takes no sucursal argument. The
        ' transferencia dated 12/02 also lands on 12750.
        Assert.True(f.ActualizarCostoPromedioTransferenciasBalanceados(1, "", 0, 0))
        Assert.Equal(12750D, CDec(Valor("SELECT COSTOPROMEDIO FROM TRANSFERENCIASDETALLE")))
        Assert.Equal(0, d.Cantidad)
    End Sub

    <Fact>
    Public Sub CostoDeLosAjustes()
        Base()
        ' Ajuste 1, dated 2007, is the only empresa 1 ajuste in the initial period. Ajustes 2 and
        ' 3 are in 2026 and carry cost 0 until they are filled.
        Ajuste(1, "15/06/2007", 1, 100, 8000)
        Ajuste(2, "01/02/2026", 0, 4, 0)
        Costo("05/02/2026", 12000)
        Ajuste(3, "06/02/2026", 1, 10, 0)
        ' Ajuste 4 is also initial but belongs to empresa 2, with cost 9500. COSTOPP ending at
        ' 8000 rather than 9500 shows it is not picked up for empresa 1.
        Sql("INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODMONEDA, NUMAJUSTE, FECHAAJUSTE, TIPOAJUSTE, COTIZACION1) VALUES (4, 2, 1, 1, 1, 'A4', '20/06/2007', 1, 1)
             INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO) VALUES (4, 1, 5, 9500)")

        ' Ajustes iniciales (hasta el 31/12/2007) de la empresa: su costo pasa al producto y al costo promedio.
        Assert.True(f.ActualizarCostoPromedioAjusteInicial(1, 1, 0, 0, ""))
        Assert.Equal(8000D, CDec(Valor("SELECT COSTOPP FROM PRODUCTOS")))
        Assert.Equal({8000D}, Costos("SELECT COSTOPROMEDIO FROM COSTOPROMEDIO WHERE FECHA = CAST('15/06/2007' AS DATETIME)"))

        ' Los demás toman el costo promedio hasta su fecha; el total es costo x cantidad.
        Assert.True(f.ActualizarCostoPromedioAjustePositivoNegativo(1, 1, 0, 0, ""))
        ' Ajuste 2 on 01/02/2026 comes before the 05/02 row, so the latest cost up to its date is
        ' the 8000 from 2007. Ajuste 3 on 06/02 gets 12000.
        Assert.Equal({8000D, 12000D}, Costos("SELECT COSTOPROMEDIO FROM AJUSTEDETALLE WHERE CODAJUSTE IN (2, 3) ORDER BY CODAJUSTE"))
        ' Totals: 4 x 8000 = 32000 and 10 x 12000 = 120000.
        Assert.Equal({32000D, 120000D}, Costos("SELECT TOTALCOSTOAJUSTE FROM AJUSTE WHERE CODAJUSTE IN (2, 3) ORDER BY CODAJUSTE"))

        ' Un ajuste de una producción de pollos toma el costo de esa producción.
        Sql("INSERT INTO PRODUCCIONPOLLO (CODPRODUCCION, CODEMPRESA, CODSUCURSAL, CODMONEDA, FECHAINICIO, COTIZACION1) VALUES (1, 1, 1, 1, '06/02/2026', 1)
             INSERT INTO PRODUCCIONPOLLODETALLE (CODPRODUCCION, CODPRODUCTO, LINEANUMERO, COSTO, CODAJUSTE) VALUES (1, 1, 100, 13000, 3)")
        ' The pollo production detail points at ajuste 3 through CODAJUSTE. Its 13000 replaces the
        ' 12000 taken from the average, and the total becomes 10 x 13000.
        Assert.True(f.ActualizarCostoPromedioAjustes(1, "", 0))
        Assert.Equal(13000D, CDec(Valor("SELECT COSTOPROMEDIO FROM AJUSTEDETALLE WHERE CODAJUSTE = 3")))
        Assert.Equal(130000D, CDec(Valor("SELECT TOTALCOSTOAJUSTE FROM AJUSTE WHERE CODAJUSTE = 3")))
        ' Un ajuste en dólares de una producción en guaraníes: 14000 x 1 / 7000.
        Sql("UPDATE AJUSTE SET CODMONEDA = 2, COTIZACION1 = 7000 WHERE CODAJUSTE = 3 UPDATE PRODUCCIONPOLLODETALLE SET COSTO = 14000")
        Assert.True(f.ActualizarCostoPromedioAjustes(1, "", 0))
        Assert.Equal(2D, CDec(Valor("SELECT COSTOPROMEDIO FROM AJUSTEDETALLE WHERE CODAJUSTE = 3")))

        ' The second argument is a SQL filter on FECHA. Every cost row after 01/01/2026 is
        ' deleted, leaving only the 2007 row of 8000.
        Assert.True(f.EliminarCostoPromedio(1, " AND FECHA > CAST('01/01/2026' AS DATETIME)"))
        Assert.Equal({8000D}, Costos("SELECT COSTOPROMEDIO FROM COSTOPROMEDIO"))
        Assert.Equal(0, d.Cantidad)
    End Sub

    ''' <summary>Orden 1 del 05/02: 10 del producto 1 con 4 del insumo 2 (costo promedio 500) y 10 del 3 (sin stock, COSTOPP 300).</summary>
    Private Shared Sub Produccion(ByVal derivado As String)
        ' derivado is spliced into each table name, so the same rows land in either the
        ' ORDENPRODUCCION family or the ORDENPRODUCCIONDERIVADO family. Product 3 has
        ' ACTUALIZARSTOCK 0 and no COSTOPROMEDIO row; its 300 appears only in COSTOPP.
        Sql("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODMONEDA, CODIGOBARRA, DESPRODUCTO, ACTUALIZARSTOCK) VALUES (2, 1, 1, '7840002', 'HARINA', 1)
             INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODMONEDA, CODIGOBARRA, DESPRODUCTO, ACTUALIZARSTOCK, COSTOPP) VALUES (3, 1, 1, '7840003', 'AGUA', 0, 300)
             INSERT INTO COSTOPROMEDIO (CODPRODUCTO, CODSUCURSAL, CODEMPRESA, COSTOPROMEDIO, FECHA) VALUES (2, 1, 1, 500, '01/02/2026')
             INSERT INTO ORDENPRODUCCION" & derivado & " (CODORDENPRODUCCION, CODEMPRESA, CODSUCURSAL, CODMONEDA, FECHAOP, COTIZACION1) VALUES (1, 1, 1, 1, '05/02/2026', 1)
             INSERT INTO ORDENPRODUCCION" & derivado & "DETALLE (CODORDENPRODUCCION, CODPRODUCTO, CANTIDAD) VALUES (1, 1, 10)
             INSERT INTO ORDENPRODUCCION" & derivado & "MATERIAPRIMA (CODORDENPRODUCCION, CODPRODUCTO, CODPRODUCTOMATERIAPRIMA, CODSUCURSAL, CANTIDAD) VALUES (1, 1, 2, 1, 4)
             INSERT INTO ORDENPRODUCCION" & derivado & "MATERIAPRIMA (CODORDENPRODUCCION, CODPRODUCTO, CODPRODUCTOMATERIAPRIMA, CODSUCURSAL, CANTIDAD) VALUES (1, 1, 3, 1, 10)
             INSERT INTO PRODUCCION" & derivado & "INGRESOPRODUCTO (CODINGRESOPROTER, CODSUCURSAL, CODMONEDA, FECHACOMPROBANTE, COTIZACION1) VALUES (1, 1, 1, '05/02/2026', 1)
             INSERT INTO PRODUCCION" & derivado & "INGRESOPRODUCTODET (CODINGRESOPROTER, CODORDENPRODUCCION, CODPRODUCTO, CANTIDAD) VALUES (1, 1, 1, 10)")
    End Sub

    <Fact>
    Public Sub OrdenesEIngresosDeProduccion()
        ' The loop runs the scenario once per table family. Base at the top of each pass clears
        ' the previous family's rows along with everything else.
        For Each derivado In {"", "DERIVADO"}
            Base()
            Produccion(derivado)
            If derivado = "" Then
                Assert.True(f.ActualizarCostoPromedioOrdenProduccion(1, 1, ""))
            Else
                Assert.True(f.ActualizarCostoPromedioOrdenProduccionDerivado(1, 1, ""))
            End If
            ' Insumos a su costo; el producto, (4 x 500 + 10 x 300) / 10 = 500, también en su ingreso.
            Assert.Equal({500D, 300D}, Costos("SELECT COSTO FROM ORDENPRODUCCION" & derivado & "MATERIAPRIMA ORDER BY CODPRODUCTOMATERIAPRIMA"))
            ' The order's unit cost is the insumo total divided by the 10 units produced. The
            ' ingreso line for that order receives the same value.
            Assert.Equal(500D, CDec(Valor("SELECT COSTO FROM ORDENPRODUCCION" & derivado & "DETALLE")))
            Assert.Equal(500D, CDec(Valor("SELECT COSTO FROM PRODUCCION" & derivado & "INGRESOPRODUCTODET")))

            ' Con 20 en stock a 800 antes del ingreso: (20 x 800 + 10 x 500) / 30 = 700.
            Costo("01/02/2026", 800)
            ' STOCKINICIAL 20 together with the 800 row dated 01/02 puts 20 units at 800 ahead of
            ' the 05/02 ingreso: (16000 + 5000) / 30 = 700.
            Sql("UPDATE PRODUCTOSUCURSAL SET STOCKINICIAL = 20")
            If derivado = "" Then
                Assert.True(f.ActualizarCostoPromedioIngresoProduccion(1, 1, "", 0, 0))
            Else
                Assert.True(f.ActualizarCostoPromedioIngresoProduccionDerivado(1, 1, "", 0, 0))
            End If
            Assert.Equal(700D, CDec(Valor("SELECT COSTOPP FROM PRODUCTOS WHERE CODPRODUCTO = 1")))
            ' The seeded 800 row stays, and the ingreso adds a 700 row at its own date.
            Assert.Equal({800D, 700D}, Costos("SELECT COSTOPROMEDIO FROM COSTOPROMEDIO WHERE CODPRODUCTO = 1 ORDER BY FECHA"))
        Next
        Assert.Equal(0, d.Cantidad)
    End Sub

    <Fact>
    Public Sub UnIngresoConStockNegativoAvisaYTomaSuCosto()
        Base()
        Produccion("")
        ' Selling 5 on 02/02 with no stock leaves -5 before the 05/02 ingreso.
        Venta(1, "02/02/2026", 5)
        ' No order recalculation runs in this test, so the ingreso line's cost is set by hand to
        ' 650.
        Sql("UPDATE PRODUCCIONINGRESOPRODUCTODET SET COSTO = 650")
        Assert.True(f.ActualizarCostoPromedioIngresoProduccion(1, 1, "", 0, 0))
        ' This is the only test that expects Cantidad to reach 1 after the call.
        Assert.Equal(1, d.Cantidad)
        ' Because stock before the ingreso is negative, the average is not blended, and COSTOPP
        ' takes the ingreso's 650 as is.
        Assert.Equal(650D, CDec(Valor("SELECT COSTOPP FROM PRODUCTOS WHERE CODPRODUCTO = 1")))
        ' Primer costo del producto: también queda al primero del mes.
        Assert.Equal({650D, 650D}, Costos("SELECT COSTOPROMEDIO FROM COSTOPROMEDIO WHERE CODPRODUCTO = 1 ORDER BY FECHA"))
    End Sub

    ''' <summary>
    ''' Builds one string per transfer line: number, date in dd/mm/yyyy (CONVERT style 103),
    ''' origin&gt;destination, line number, and gross/net quantity. Comprobante 42 and the preloaded
    ''' transfers 1 and 2 are excluded, so only rows created by the method under test appear.
    ''' </summary>
    Private Shared Function Transferencias() As String()
        Return Sql("SELECT RTRIM(T.NUMTRANSFERENCIA) + ' ' + CONVERT(VARCHAR(10), T.FECHATRANSFERENCIA, 103) + ' ' + RTRIM(T.CODSUCURSAL) + '>' + RTRIM(T.SUCURSALDESTINO) + ' ' + RTRIM(D.LINEANUMERO) + ':' + RTRIM(D.CANTIDADBRUTA) + '/' + RTRIM(D.CANTIDADTRANFERENCIA) " &
                   "FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE D ON D.CODTRANSFERENCIA = T.CODTRANSFERENCIA WHERE T.CODCOMPROBANTE <> 42 AND T.CODTRANSFERENCIA > 2 ORDER BY T.CODTRANSFERENCIA, D.LINEANUMERO").Select(Function(v) CStr(v)).ToArray()
    End Function

    <Fact>
    Public Sub TransferenciasPorNegativosCubrenCadaDia()
        ' Sucursal 1 holds 100 of product 1 as STOCKINICIAL. Sucursal 2 holds none of product 1
        ' and 1 of product 2, and both ventas are in sucursal 2.
        Base(100)
        Sql("UPDATE PRODUCTOS SET CUENTAMERCADERIA = 10
             INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODMONEDA, CODIGOBARRA, DESPRODUCTO, ACTUALIZARSTOCK, CUENTAMERCADERIA) VALUES (2, 1, 1, '7840002', 'AZUCAR', 1, 10)
             INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO) VALUES (1, 2, 0, 0, '01/01/2026')
             INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO) VALUES (2, 2, 0, 1, '01/01/2026')
             INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, NUMVENTA, FECHAVENTA, ESTADO) VALUES (1, 1, 2, 'V1', '02/02/2026', 0)
             INSERT INTO VENTASDETALLE (CODVENTA, CODPRODUCTO, CANTIDADVENTA) VALUES (1, 1, 3.5)
             INSERT INTO VENTASDETALLE (CODVENTA, CODPRODUCTO, CANTIDADVENTA) VALUES (1, 2, 1)
             INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, NUMVENTA, FECHAVENTA, ESTADO) VALUES (2, 1, 2, 'V2', '03/02/2026', 0)
             INSERT INTO VENTASDETALLE (CODVENTA, CODPRODUCTO, CANTIDADVENTA) VALUES (2, 1, 2)
             INSERT INTO VENTASDETALLE (CODVENTA, CODPRODUCTO, CANTIDADVENTA) VALUES (2, 2, 4)
             INSERT INTO TRANFERENCIA (CODTRANSFERENCIA, CODEMPRESA, CODCOMPROBANTE, NUMTRANSFERENCIA, FECHATRANSFERENCIA) VALUES (1, 1, 42, 5, '01/01/2025')
             INSERT INTO TRANFERENCIA (CODTRANSFERENCIA, CODEMPRESA, CODCOMPROBANTE, NUMTRANSFERENCIA, FECHATRANSFERENCIA) VALUES (2, 1, 43, 6, '01/01/2025')")

        ' Con una cultura que escribe el decimal con punto, las cantidades no cambian.
        Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
        ' The culture switch wraps only the call under test, so 3.5 has to reach the database
        ' unchanged whichever separator the thread's culture uses.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            ' Sucursal 2 traced over the 01/02 to 03/02 range: on 02/02 product 1 is at -3.5 and
            ' product 2 at 1 - 1 = 0, so only product 1 is short. On 03/02 product 1 falls to -2
            ' after the first transfer and product 2 to -4, giving two lines.
            Assert.True(f.InsertarTransferenciasPorNegativos(1, 1, 2, 43, "01/02/2026", "03/02/2026", 1, "1", "1", 1, 1, "127.0.0.1", 0, 0, 10))
        Finally
            ' Finally restores the previous culture even if the call throws, so the tests that
            ' follow on this thread run under it.
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try

        ' El número sigue al último del comprobante 42 (5); el 6 ya está tomado. Cada día con
        ' negativos en el destino tiene su transferencia, con una línea por producto en falta.
        Assert.Equal({"7 02/02/2026 1>2 1:3.50000/3.50000", "8 03/02/2026 1>2 1:2.00000/2.00000", "8 03/02/2026 1>2 2:4.00000/4.00000"}, Transferencias())
        ' CANTIDAD moves only by the transferred amounts. Sucursal 1 loses 3.5 + 2 of product 1
        ' and 4 of product 2, and sucursal 2 gains them. Product 2 ends with a sucursal 1 row that
        ' no insert here created.
        Assert.Equal({-5.5D, 5.5D, -4D, 4D}, Costos("SELECT CANTIDAD FROM PRODUCTOSUCURSAL ORDER BY CODPRODUCTO, CODSUCURSAL"))
        Assert.Equal(0, d.Cantidad)
    End Sub

    <Fact>
    Public Sub TransferenciasPorProduccionDelMatadero()
        Base()
        Sql("UPDATE PRODUCTOS SET CUENTAMERCADERIA = 10
             INSERT INTO TRANFERENCIA (CODTRANSFERENCIA, CODEMPRESA, CODCOMPROBANTE, NUMTRANSFERENCIA, FECHATRANSFERENCIA) VALUES (2, 1, 44, 8, '01/01/2025')
             INSERT INTO PRODUCCIONMATADERO (CODPRODUCCION, CODEMPRESA, CODSUCURSAL, CODMONEDA, NUMPRODUCCION, FECHAPRODUCCION) VALUES (1, 1, 1, 1, 8, '02/02/2026')
             INSERT INTO PRODUCCIONMATADEROSALIDA (CODPRODUCCION, CODPRODUCTO, CANTIDAD) VALUES (1, 1, 5)
             INSERT INTO PRODUCCIONMATADERO (CODPRODUCCION, CODEMPRESA, CODSUCURSAL, CODMONEDA, NUMPRODUCCION, FECHAPRODUCCION) VALUES (2, 1, 1, 1, 9, '03/02/2026')
             INSERT INTO PRODUCCIONMATADEROSALIDA (CODPRODUCCION, CODPRODUCTO, CANTIDAD) VALUES (2, 1, 12.25)")

        ' Transfer number 8 already exists under comprobante 44, matching producción 8. Only
        ' producción 9, with 12.25 units on 03/02, is moved, and its NUMPRODUCCION is used as the
        ' transfer number.
        Assert.True(f.InsertarTransferenciasPorProduccion(1, 1, 2, 44, "01/02/2026", "28/02/2026", 1, "1", "1", 1, 1, "127.0.0.1", 0, 0, 10, ""))

        ' La producción 8 ya tiene su transferencia; la 9 se transfiere con su número.
        Assert.Equal({"9 03/02/2026 1>2 1:12.25000/12.25000"}, Transferencias())
        ' Only the 12.25 units move between sucursales; the 5 units of producción 8 change no
        ' CANTIDAD.
        Assert.Equal({-12.25D, 12.25D}, Costos("SELECT CANTIDAD FROM PRODUCTOSUCURSAL ORDER BY CODSUCURSAL"))
    End Sub

    <Fact>
    Public Sub CostosDePollosYDelMatadero()
        Base()
        ' Pollitos (10), pollos (11), alimento (12); del matadero salen pechuga (20) y alas (21).
        Sql("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODMONEDA, DESPRODUCTO, ACTUALIZARSTOCK) VALUES (10, 1, 1, 'POLLITO', 1)
             INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODMONEDA, DESPRODUCTO, ACTUALIZARSTOCK) VALUES (11, 1, 1, 'POLLO', 1)
             INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODMONEDA, DESPRODUCTO, ACTUALIZARSTOCK) VALUES (12, 1, 1, 'ALIMENTO', 1)
             INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODMONEDA, DESPRODUCTO, ACTUALIZARSTOCK) VALUES (20, 1, 1, 'PECHUGA', 1)
             INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODMONEDA, DESPRODUCTO, ACTUALIZARSTOCK) VALUES (21, 1, 1, 'ALAS', 1)
             INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO) VALUES (20, 1, 0, 0, '01/01/2026')
             INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO) VALUES (21, 1, 0, 0, '01/01/2026')
             INSERT INTO PRODUCCIONPOLLO (CODPRODUCCION, CODEMPRESA, CODSUCURSAL, CODMONEDA, FECHAINICIO, COTIZACION1) VALUES (1, 1, 1, 1, '01/02/2026', 1)
             INSERT INTO PRODUCCIONPOLLODETALLE (CODPRODUCCION, CODPRODUCTO, LINEANUMERO, FECHA, CANTIDAD, COSTO, CODCOMPRA) VALUES (1, 10, 7, '01/02/2026', 1000, 3000, 1)
             INSERT INTO PRODUCCIONPOLLODETALLE (CODPRODUCCION, CODPRODUCTO, LINEANUMERO, FECHA, CANTIDAD, COSTO, CODCOMPRA) VALUES (1, 12, 8, '05/02/2026', 500, 2000, 2)
             INSERT INTO PRODUCCIONPOLLODETALLE (CODPRODUCCION, CODPRODUCTO, LINEANUMERO, FECHA, CANTIDAD, CODTRANSFERENCIA) VALUES (1, 11, 9, '10/02/2026', 950, 1)
             INSERT INTO TRANFERENCIA (CODTRANSFERENCIA, CODEMPRESA, CODSUCURSAL, SUCURSALDESTINO, CODMONEDA, FECHATRANSFERENCIA, NUMTRANSFERENCIA, COTIZACION1) VALUES (1, 1, 1, 1, 1, '10/02/2026', 1, 1)
             INSERT INTO TRANSFERENCIASDETALLE (CODTRANSFERENCIA, CODPRODUCTO, CANTIDADTRANFERENCIA, COSTOPROMEDIO) VALUES (1, 11, 950, 0)
             INSERT INTO PRODUCCIONMATADERO (CODPRODUCCION, CODEMPRESA, CODSUCURSAL, CODMONEDA, NUMPRODUCCION, FECHAPRODUCCION, COTIZACION1) VALUES (1, 1, 1, 1, 1, '10/02/2026', 1)
             INSERT INTO PRODUCCIONMATADEROINGRESO (CODPRODUCCION, CODPRODUCTO, CODTRANSFERENCIA, CANTIDAD) VALUES (1, 11, 1, 950)
             INSERT INTO PRODUCCIONMATADEROINGRESO (CODPRODUCCION, CODPRODUCTO, CODCOMPRA, PESO, CANTIDAD, COSTO) VALUES (1, 12, 5, 100, 1, 10)
             INSERT INTO PRODUCCIONMATADEROSALIDA (CODPRODUCCION, CODPRODUCTO, CANTIDAD, PRECIO) VALUES (1, 20, 500, 20000)
             INSERT INTO PRODUCCIONMATADEROSALIDA (CODPRODUCCION, CODPRODUCTO, CANTIDAD, PRECIO) VALUES (1, 21, 500, 5000)")

        ' El costo de la producción suma los pollitos (3000) y el alimento por pollito (500 x 2000 / 1000).
        Assert.True(f.ActualizarCostoPromedioProduccionPollo(1, 1, 10, 11, ""))
        ' Pollitos enter at 3000 each. The alimento line adds 500 x 2000 spread over 1000
        ' pollitos, which is 1000 per pollito, for a total of 4000.
        Assert.Equal(4000D, CDec(Valor("SELECT COSTOACTUAL FROM PRODUCCIONPOLLO")))
        ' LINEANUMERO started as 7, 8 and 9 and is renumbered from 1 in date order.
        Assert.Equal({1D, 2D, 3D}, Costos("SELECT LINEANUMERO FROM PRODUCCIONPOLLODETALLE ORDER BY FECHA"))
        ' The pollo line, linked to transfer 1, takes the production's cost.
        Assert.Equal(4000D, CDec(Valor("SELECT COSTO FROM PRODUCCIONPOLLODETALLE WHERE CODTRANSFERENCIA = 1")))
        Assert.Equal({3000D, 4000D, 4000D}, Costos("SELECT COSTOPROMEDIO FROM COSTOPROMEDIO ORDER BY FECHA"))

        ' Los pollos llegan al matadero a ese costo.
        Assert.True(f.ActualizarCostoPromedioTransferenciaMatadero(1, 1, 11, "", 0))
        ' The matadero ingreso line tied to transfer 1 receives the pollo cost computed above.
        Assert.Equal(4000D, CDec(Valor("SELECT COSTO FROM PRODUCCIONMATADEROINGRESO WHERE CODTRANSFERENCIA = 1")))

        ' 100 x 10 + 950 x 4000 = 3.801.000 repartido por precio: 80 % a la pechuga, 20 % a las alas.
        ' Una producción posterior todavía sin salidas no cambia nada.
        Sql("INSERT INTO PRODUCCIONMATADERO (CODPRODUCCION, CODEMPRESA, CODSUCURSAL, CODMONEDA, NUMPRODUCCION, FECHAPRODUCCION, COTIZACION1) VALUES (2, 1, 1, 1, 2, '11/02/2026', 1)")
        ' The ingreso line of product 12 counts by PESO 100, not CANTIDAD 1, giving 100 x 10 + 950
        ' x 4000 = 3801000. The salidas are worth 500 x 20000 and 500 x 5000, a 10000000 to
        ' 2500000 split.
        Assert.True(f.ActualizarCostoPromedioMatadero(1, 1, "", 10, 11))
        ' Pechuga gets 3801000 x 0.8 = 3040800, and 3040800 / 500 = 6081.6. Alas get 760200, and
        ' 760200 / 500 = 1520.4.
        Assert.Equal({6081.6D, 1520.4D}, Costos("SELECT COSTO FROM PRODUCCIONMATADEROSALIDA ORDER BY CODPRODUCTO"))
        ' COSTOPP of each salida product takes the same unit cost as its salida line.
        Assert.Equal({6081.6D, 1520.4D}, Costos("SELECT COSTOPP FROM PRODUCTOS WHERE CODPRODUCTO IN (20, 21) ORDER BY CODPRODUCTO"))
        Assert.Equal(0, d.Cantidad)
    End Sub

End Class
