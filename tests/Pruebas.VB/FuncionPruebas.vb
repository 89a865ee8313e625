Imports System.IO

''' <summary>
''' La librería común del ERP, como la llama otro programa: New Funcion.Funcion(), contra el esquema
''' por el reemplazo de SQL Server, sobre datos que inserta cada prueba.
''' </summary>
Public Class FuncionPruebas
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new test-class instance per test, so each test gets its own library object
    ''' and its own message responder.
    ''' </summary>
    Private ReadOnly f As New Funcion.Funcion
    ' Cada cuadro de mensaje de la librería se responde y se cuenta.
    Private ReadOnly d As New Dialogos

    ''' <summary>
    ''' xUnit calls Dispose after each test; setting the flag ends the responder thread so it stops
    ''' answering boxes opened by later tests.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        d.Dispose()
    End Sub

    ''' <summary>
    ''' Empties every table the tests read, then inserts a fixed set: two branches, guaraníes (no
    ''' decimals, priority 1) and dollars (two decimals), two dollar rates dated 01/12 and 10/12
    ''' read day-first, one product with barcode 7840001 and 100 initial units in branch 1, and one
    ''' electronic and one plain voucher type. Calling it again mid-test resets all of this.
    ''' </summary>
    Private Shared Sub Maestros()
        Vaciar("SUCURSAL", "PRODUCTOS", "PRODUCTOSUCURSAL", "MONEDA", "COTIZACION", "CONFIGURACION", "COMPRAS", "COMPRASDETALLE", "VENTAS", "VENTASDETALLE", "AJUSTE", "AJUSTEDETALLE", "DEVOLUCION", "DEVOLUCIONDETALLE", "TIPOCOMPROBANTE")
        Sql("INSERT INTO SUCURSAL (CODSUCURSAL, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL) VALUES (1, 1, '001', 'CASA CENTRAL')
             INSERT INTO SUCURSAL (CODSUCURSAL, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL) VALUES (2, 1, '002', 'DEPOSITO')
             INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA, SIMBOLO, PRIORIDAD, DECIMALES) VALUES (1, 1, '1', 'GUARANIES', 'Gs', 1, 0)
             INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA, SIMBOLO, PRIORIDAD, DECIMALES) VALUES (2, 1, '2', 'DOLARES', 'US$', 0, 2)
             INSERT INTO CONFIGURACION (CODEMPRESA, MONEDA1, MONEDA2) VALUES (1, 1, 2)
             INSERT INTO COTIZACION (CODEMPRESA, CODMONEDA, FECHAMOVIMIENTO, FACTORVENTA, FACTORCOBRO) VALUES (1, 1, '01/01/2026', 1, 1)
             INSERT INTO COTIZACION (CODEMPRESA, CODMONEDA, FECHAMOVIMIENTO, FACTORVENTA, FACTORCOBRO) VALUES (1, 2, '01/12/2026', 7000, 6900)
             INSERT INTO COTIZACION (CODEMPRESA, CODMONEDA, FECHAMOVIMIENTO, FACTORVENTA, FACTORCOBRO) VALUES (1, 2, '10/12/2026', 7500, 7400)
             INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, CODMONEDA, CODIGOBARRA, DESPRODUCTO, ULTIMOCOSTO, COSTOPP) VALUES (1, 1, 1, '7840001', 'YERBA MATE', 10000, 9000)
             INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO) VALUES (1, 1, 0, 100, '01/01/2026')
             INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, DESCOMPROBANTE, ELECTRONICO) VALUES (1, 'FACTURA ELECTRONICA', 1)
             INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, DESCOMPROBANTE, ELECTRONICO) VALUES (2, 'FACTURA', NULL)")
    End Sub

    ''' <summary>Compras (+), ventas (-), ajustes (+ y -) y devoluciones (+) del producto 1 en la sucursal 1.</summary>
    Private Shared Sub Movimientos()
        ' Every movement is for product 1 in branch 1; sale V2 has ESTADO 1 and 1000 units, large
        ' enough that counting it by mistake would be obvious in any stock total.
        Sql("INSERT INTO COMPRAS (CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODMONEDA, NUMCOMPRA, FECHACOMPRA, COTIZACION1) VALUES (1, 1, 1, 1, 'C1', '05/02/2026', 1)
             INSERT INTO COMPRASDETALLE (CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOUNITARIO, COSTOPROMEDIO) VALUES (1, 1, 50, 12000, 10666.66667)
             INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, ESTADO) VALUES (1, 1, 1, 2, 'V1', '10/02/2026', 0)
             INSERT INTO VENTASDETALLE (CODVENTA, CODPRODUCTO, CANTIDADVENTA) VALUES (1, 1, 30)
             INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, ESTADO) VALUES (2, 1, 1, 2, 'V2', '20/02/2026', 1)
             INSERT INTO VENTASDETALLE (CODVENTA, CODPRODUCTO, CANTIDADVENTA) VALUES (2, 1, 1000)
             INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODMONEDA, NUMAJUSTE, FECHAAJUSTE, TIPOAJUSTE, COTIZACION1) VALUES (1, 1, 1, 1, 'A1', '12/02/2026', 1, 1)
             INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE) VALUES (1, 1, 7)
             INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODMONEDA, NUMAJUSTE, FECHAAJUSTE, TIPOAJUSTE, COTIZACION1) VALUES (2, 1, 1, 1, 'A2', '15/02/2026', 0, 1)
             INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE) VALUES (2, 1, 2)
             INSERT INTO DEVOLUCION (CODDEVOLUCION, CODEMPRESA, CODSUCURSAL, CODCLIENTE, NUMDEVOLUCION, FECHADEVOLUCION) VALUES (1, 1, 1, 1, 'D1', '01/03/2026')
             INSERT INTO DEVOLUCIONDETALLE (CODDEVOLUCION, CODPRODUCTO, CANTIDADDEVUELTA) VALUES (1, 1, 4)")
    End Sub

    ''' <summary>
    ''' Checks the raw SQL helpers return row counts, scalars, tables and server dates, and that
    ''' failures raise message boxes counted by the responder.
    ''' </summary>
    <Fact>
    Public Sub EjecutaSql()
        Maestros()
            ' ExecuteNonQuery returns the number of affected rows, one here.
            Assert.Equal(1, f.ExecuteNonQuery("UPDATE PRODUCTOS SET DESPRODUCTO = 'YERBA' WHERE CODPRODUCTO = 1"))
            Assert.Equal("YERBA", f.ExecuteScalar("SELECT DESPRODUCTO FROM PRODUCTOS WHERE CODPRODUCTO = 1"))
            Assert.True(f.Insertar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, DESPRODUCTO) VALUES (2, 1, 'AZUCAR')"))
            Dim dt = f.TraerDataTable("SELECT CODPRODUCTO, DESPRODUCTO FROM PRODUCTOS ORDER BY CODPRODUCTO")
            ' ORDER BY CODPRODUCTO fixes the row order, so YERBA (code 1) comes before AZUCAR
            ' (code 2).
            Assert.Equal({"YERBA", "AZUCAR"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("DESPRODUCTO")))
            ' The code column comes back as a numeric type, compared here as Decimal.
            Assert.Equal(2D, CDec(dt.Rows(1)("CODPRODUCTO")))
            Assert.Equal(Date.Today, CDate(f.ExecuteScalar("SELECT CAST(GETDATE() AS DATETIME)")).Date)
            ' No message box so far: every call above succeeded.
            Assert.Equal(0, d.Cantidad)

            ' Un error se informa con un mensaje; Insertar deshace su transacción.
            Assert.False(f.Insertar("INSERT INTO PRODUCTOS (CODPRODUCTO, CODEMPRESA, DESPRODUCTO) VALUES (3, 1, 'SAL') INSERT INTO NOEXISTE VALUES (1)"))
            ' Read through the test's own connection, so a null here means the first INSERT of the
            ' failed batch was really rolled back.
            Assert.Null(Valor("SELECT DESPRODUCTO FROM PRODUCTOS WHERE CODPRODUCTO = 3"))
            ' A query on a missing column returns an empty string rather than throwing.
            Assert.Equal("", f.ExecuteScalar("SELECT NADA FROM PRODUCTOS"))
            ' The counter started at zero, so the two failing calls together opened exactly one
            ' message box.
            Assert.Equal(1, d.Cantidad)
    End Sub

    <Fact>
    Public Sub ElIntervaloSaleDeElriVo()
        Dim xml As New Xml.XmlDocument
        xml.Load(Path.Combine(New Funcion.Sistema().DLLPath, "ElriVo.xml"))
        ' The INTERVALO value under the Usuario section of ElriVo.xml, next to the library, must
        ' equal what obtenerIntervalo returns as an integer.
        Assert.Equal(CInt(xml.SelectSingleNode("configuration/Usuario/add[@key='INTERVALO']/@value").Value), f.obtenerIntervalo())
    End Sub

    <Fact>
    Public Sub BuscaValores()
        Maestros()
        ' EMPRESA is not emptied by Maestros, so the existing company 1 row is updated with the
        ' RUC that GetRucEmpresa must return.
        Sql("UPDATE EMPRESA SET RUCCONTRIBUYENTE = '80012345-6' WHERE CODEMPRESA = 1")
        Assert.Equal("YERBA MATE", f.Descripcion_Tabla("DESPRODUCTO", "PRODUCTOS", "CODIGOBARRA", "7840001", 1))
        ' Validar_Tabla returns the matching code, or 0 when no row matches the value.
        Assert.Equal(1L, f.Validar_Tabla("CODPRODUCTO", "PRODUCTOS", "CODIGOBARRA", "7840001", "1"))
        Assert.Equal(0L, f.Validar_Tabla("CODPRODUCTO", "PRODUCTOS", "CODIGOBARRA", "no existe", "1"))
        ' Maximo gives the highest CODSUCURSAL, 2 after Maestros.
        Assert.Equal(2L, f.Maximo("CODSUCURSAL", "SUCURSAL"))
        Assert.Equal("80012345-6", f.GetRucEmpresa("1"))
        ' TraeImporte returns the numeric column as Decimal, 10000 for the product's last cost.
        Assert.Equal(10000D, f.TraeImporte("ULTIMOCOSTO", "PRODUCTOS", "CODPRODUCTO", "1", "1"))
        ' El truco '---' deja fuera del SQL el resto de la condición.
        Assert.Equal("9000.00000", f.Descripcion_Tabla("COSTOPP", "PRODUCTOS", "CODPRODUCTO = 1 ---", "", 0))
    End Sub

    <Fact>
    Public Sub ListasParaPantallas()
        Maestros()
        ' The Nombre column joins NUMSUCURSAL and DESSUCURSAL with a space.
        Assert.Equal({"001 CASA CENTRAL", "002 DEPOSITO"}, f.Sucursal(1).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Nombre")))
        Assert.Equal("EMPRESA", f.Empresa().Tables(0).Rows(0)("NOMBRE"))
        ' True because MONEDA has a row with PRIORIDAD set, guaraníes here.
        Assert.True(f.ExistePrioridad("MONEDA", "CODMONEDA", 1))
        ' Tarjetas, procesadoras y tipos de pago, con "NO ASIGNADO" (código 0) primero.
        Vaciar("TIPOTARJETADE", "PROCESADORATARJETA", "TIPOPAGODE")
        ' Code 2 is inserted before code 1 in each table, so the expected order proves the lists
        ' are sorted by code, not by insertion.
        Sql("INSERT INTO TIPOTARJETADE (CODTIPOTARJETADE, DESTIPOTARJETADE) VALUES (2, 'DEBITO') INSERT INTO TIPOTARJETADE (CODTIPOTARJETADE, DESTIPOTARJETADE) VALUES (1, 'CREDITO')
             INSERT INTO PROCESADORATARJETA (CODPROCESADORATARJETA, DESPROCESADORATARJETA) VALUES (2, 'DEBITO') INSERT INTO PROCESADORATARJETA (CODPROCESADORATARJETA, DESPROCESADORATARJETA) VALUES (1, 'CREDITO')
             INSERT INTO TIPOPAGODE (CODTIPOPAGODE, DESTIPOPAGODE) VALUES (2, 'DEBITO') INSERT INTO TIPOPAGODE (CODTIPOPAGODE, DESTIPOPAGODE) VALUES (1, 'CREDITO')")
        ' All three lists share the same shape: the NO ASIGNADO row, then rows by code.
        For Each lista In {f.TarjetaDE(), f.Procesadora(), f.TipoPagoDE()}
            Assert.Equal({"NO ASIGNADO", "CREDITO", "DEBITO"}, lista.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Nombre")))
        Next
    End Sub

    <Fact>
    Public Sub MonedasYCotizaciones()
        Maestros()
        Assert.Equal("GUARANIES", f.Moneda_Predeterminada(1).Tables(0).Rows(0)("DESMONEDA"))
        ' The rate date 05/12 falls between the rows of 01/12 and 10/12, so the 01/12 rates (7000
        ' sale, 6900 purchase) apply.
        Dim cot = f.Moneda_Cotizacion(1, 1, "05/12/2026").Tables(0).Rows(0)
        Assert.Equal("DOLARES", cot("Desmoneda2"))
        Assert.Equal(7000D, CDec(cot("Cotizacion2Venta")))
        Assert.Equal(6900D, CDec(cot("Cotizacion2Compra")))
        ' Diez dólares al último tipo de cambio, en guaraníes.
        Assert.Equal(75000D, f.calcular_precio("10", 2, 1, "1"))
        ' False because the main currency (MONEDA1 = 1) has DECIMALES 0.
        Assert.False(f.DecimalPrincipal(1))
    End Sub

    <Fact>
    Public Sub PeriodoContable()
        Vaciar("CONPARAMETRO")
        ' Dates are written day-first, as in Maestros.
        Sql("INSERT INTO CONPARAMETRO (CODEMPRESA, INICIO, FIN) VALUES (1, '01/01/2026', '31/12/2026')")
        Assert.Equal(#1/1/2026#, CDate(f.Periodo_Fecha_Inicio(1)))
        Assert.Equal(#12/31/2026#, CDate(f.Periodo_Fecha_Fin(1)))
        ' The last day of the period counts as inside; the next day does not.
        Assert.True(f.FechaEnPeriodo("31/12/2026", 1))
        Assert.False(f.FechaEnPeriodo("01/01/2027", 1))
    End Sub

    <Fact>
    Public Sub UsuariosSistemasYPermisos()
        Vaciar("USUARIO", "SISTEMAS", "MODULOS", "MODULOUSUARIO")
        Sql("INSERT INTO USUARIO (CODUSUARIO, CODEMPRESA, DESUSUARIO, PASSUSUARIO, NIVELCUENTA) VALUES (5, 1, 'ANA', 'clave', 1)")
        ' usuario returns an open reader whose codigo column holds the user's code, 5.
        Using dr = f.usuario("ANA", "clave", 1)
            Assert.True(dr.Read())
            Assert.Equal(5D, CDec(dr("codigo")))
        End Using
            Assert.True(f.InsertarSistemas(5, 1, "01", "VENTAS"))
            Assert.True(f.SistemasExiste("VENTAS", 1))
            Assert.False(f.SistemasExiste("COMPRAS", 1))
            ' The system code is generated on insert, so it is read back before use.
            Dim sistema As Long = Valor("SELECT CODSISTEMAS FROM SISTEMAS")
            Assert.True(f.InsertarModulo(7, sistema, "FACTURAR", 5, 1))
            Assert.True(f.ModulosExiste(7, sistema, 1))
            ' Los permisos se cambian solo en el módulo de la empresa.
            Sql("INSERT INTO MODULOS (CODMODULO, CODSISTEMAS, CODEMPRESA, DESMODULO, USUARIO) VALUES (7, " & sistema & ", 2, 'FACTURAR', 5)")
            ' The module row copied into company 2 with the same codes must stay untouched.
            Assert.True(f.ModificarModulos(7, sistema, 5, 1, 0, 0, 0, 0, 0, 0, 0, 0, 1))
            ' Only company 1's row ends with [SELECT] = 1 after the change.
            Assert.Equal({1D}, Sql("SELECT CODEMPRESA FROM MODULOS WHERE [SELECT] = 1").Select(Function(v) CDec(v)))
            Assert.Equal(0, d.Cantidad)
        Sql("UPDATE SISTEMAS SET FECHAACTUALIZACION = '15/11/2026 10:30'")
        Using dr = f.FechaSistema(sistema, 1)
            Assert.True(dr.Read())
            ' The time part 10:30 is dropped; Of Object compares the boxed Date as read from the
            ' reader.
            Assert.Equal(Of Object)(#11/15/2026#, dr("FECHA"))
        End Using
        ' Un usuario cuyo único permiso es DESC entra en la opción.
        Sql("INSERT INTO MODULOUSUARIO (CODMODULO, CODUSUARIO, CODEMPRESA, [SELECT], [INSERT], [UPDATE], [DELETE], [PRINT], [DESC], VENCIDAS, LIMITECREDITO, ANULAR) VALUES (7, 5, 1, 0, 0, 0, 0, 0, 1, 0, 0, 0)")
        ' Entrar_OpciondeMenu returns the module code when the user has any permission on it, 0
        ' otherwise, as the next call shows.
        Assert.Equal(7L, f.Entrar_OpciondeMenu(5, "FACTURAR", 1, "01"))
        Sql("UPDATE MODULOUSUARIO SET [DESC] = 0")
        Assert.Equal(0L, f.Entrar_OpciondeMenu(5, "FACTURAR", 1, "01"))
    End Sub

    <Fact>
    Public Sub StockDeUnProductoAUnaFecha()
        Maestros()
        Movimientos()
        ' 100 iniciales + 50 comprados - 30 vendidos + 7 - 2 ajustados + 4 devueltos; la venta anulada no cuenta.
        Assert.Equal(129D, f.StockActual(1, "001", "001", "31/12/2026", "7840001"))
        ' Antes del 15/02 (excluida): sin el ajuste negativo ni la devolución.
        Assert.Equal(127D, f.CalcularStockAntesFecha(1, "15/02/2026", 1, 0, 0))
        ' Desde el 10/02 (excluida) hasta el 01/03 (incluida): 7 - 2 + 4.
        Assert.Equal(9D, f.CalcularStockDesdeFecha(1, "10/02/2026", "01/03/2026", 1, 0, 0))
        ' Sin fechas: hasta el 01/01/1900, sin movimientos.
        Assert.Equal(100D, f.CalcularStockDesdeFecha(1, "", "", 1, 0, 0))
        ' No query raised a message box across the four stock calculations.
        Assert.Equal(0, d.Cantidad)
    End Sub

    <Fact>
    Public Sub CostoPromedioSinGrabar()
        Maestros()
        ' COSTOPPALCIERRE 9000 is the cost of the 100 initial units that the purchase of 50 at
        ' 12100 is averaged against.
        Sql("UPDATE PRODUCTOSUCURSAL SET COSTOPPALCIERRE = 9000
             INSERT INTO COMPRAS (CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODMONEDA, NUMCOMPRA, FECHACOMPRA, COTIZACION1) VALUES (1, 1, 1, 2, 1, 'C1', '05/02/2026', 1)
             INSERT INTO COMPRASDETALLE (CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOUNITARIO, COSTOPROMEDIO) VALUES (1, 1, 50, 12100, 10666.66667)")
        ' (100 x 9000 + 50 x 12100) / 150 = 10033,33, sin decimales en guaraníes.
        Assert.Equal(10033D, f.CostoPromedio(1, "31/12/2026", 1, 0))
        ' Antes de la compra, el costo al cierre.
        Assert.Equal(9000D, f.CostoPromedio(1, "01/02/2026", 1, 0))
        ' An empty date gives the same 9000 as a date before the purchase.
        Assert.Equal(9000D, f.CostoPromedio(1, "", 1, 0))
        ' No purchase or adjustment before 01/02 exists yet, so the previous cost is 0.
        Assert.Equal(0D, f.CalcularCostoAnterior(1, "01/02/2026", 1, 1))
        ' The purchase line's COSTOPROMEDIO (10666.66667) is taken, not its COSTOUNITARIO of
        ' 12100.
        Assert.Equal(10666.66667D, f.CalcularCostoAnterior(1, "01/03/2026", 1, 1))
        ' En otra moneda: por la cotización de la compra y dividido por la de la nueva.
        Assert.Equal(10666.66667D * 1 / 7000, f.CalcularCostoAnterior(1, "01/03/2026", 2, 7000))
        ' Una compra en dólares, a su cotización con decimales.
        Sql("INSERT INTO COMPRAS (CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODMONEDA, NUMCOMPRA, FECHACOMPRA, COTIZACION1) VALUES (2, 1, 1, 2, 2, 'C2', '10/02/2026', 7450.60)
             INSERT INTO COMPRASDETALLE (CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOUNITARIO, COSTOPROMEDIO) VALUES (2, 1, 1, 2.5, 2.5)")
        ' The dollar purchase of 10/02 is now the latest before 01/03: 2.5 × 7450.60 = 18626.5
        ' guaraníes.
        Assert.Equal(18626.5D, f.CalcularCostoAnterior(1, "01/03/2026", 1, 1))
        ' Sin compra anterior, el costo del último ajuste positivo.
        Sql("INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODMONEDA, NUMAJUSTE, FECHAAJUSTE, TIPOAJUSTE, COTIZACION1) VALUES (1, 1, 1, 1, 'A1', '10/01/2026', 1, 1)
             INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO) VALUES (1, 1, 1, 500)
             INSERT INTO AJUSTE (CODAJUSTE, CODEMPRESA, CODSUCURSAL, CODMONEDA, NUMAJUSTE, FECHAAJUSTE, TIPOAJUSTE, COTIZACION1) VALUES (2, 1, 1, 1, 'A2', '20/01/2026', 1, 1)
             INSERT INTO AJUSTEDETALLE (CODAJUSTE, CODPRODUCTO, CANTIDADAJUSTE, COSTOPROMEDIO) VALUES (2, 1, 1, 700)")
        ' Both adjustments precede 01/02 and the purchases come later; the newer one (20/01, cost
        ' 700) wins over the 10/01 one at 500.
        Assert.Equal(700D, f.CalcularCostoAnterior(1, "01/02/2026", 1, 1))
        Assert.Equal(0, d.Cantidad)
    End Sub

    <Fact>
    Public Sub CostoPromedioSigueLosMovimientosPorFecha()
        ' Sin stock: compras de 10 a 1000 (05/03) y de 10 a 1300 (10/03), y una venta de 5 (15/03).
        Maestros()
        Sql("UPDATE PRODUCTOSUCURSAL SET STOCKINICIAL = 0
             INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, ESTADO) VALUES (1, 1, 1, 2, 'V1', '15/03/2026', 0)
             INSERT INTO VENTASDETALLE (CODVENTA, CODPRODUCTO, CANTIDADVENTA) VALUES (1, 1, 5)
             INSERT INTO COMPRAS (CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODMONEDA, NUMCOMPRA, FECHACOMPRA, COTIZACION1) VALUES (1, 1, 1, 2, 1, 'C1', '05/03/2026', 1)
             INSERT INTO COMPRASDETALLE (CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOUNITARIO) VALUES (1, 1, 10, 1000)
             INSERT INTO COMPRAS (CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODMONEDA, NUMCOMPRA, FECHACOMPRA, COTIZACION1) VALUES (2, 1, 1, 2, 1, 'C2', '10/03/2026', 1)
             INSERT INTO COMPRASDETALLE (CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOUNITARIO) VALUES (2, 1, 10, 1300)")
        ' (10 × 1000 + 10 × 1300) / 20 = 1150; the sale of 5 leaves the average unchanged.
        Assert.Equal(1150D, f.CostoPromedio(1, "31/12/2026", 1, 0))
        ' Sin cotización de la moneda del producto hasta la compra: el costo queda como está.
        Sql("UPDATE COTIZACION SET FECHAMOVIMIENTO = '01/06/2026' WHERE CODMONEDA = 1")
        ' Moving the only guaraní rate to after the purchases still gives 1150.
        Assert.Equal(1150D, f.CostoPromedio(1, "31/12/2026", 1, 0))

        ' 10 en stock al costo de cierre de 9000: la venta de 4 (04/03) sale a ese costo antes de la compra de 10 a 12000 (06/03).
        Maestros()
        ' El producto también está en la sucursal 2: cada movimiento cuenta una vez.
        Sql("UPDATE PRODUCTOSUCURSAL SET STOCKINICIAL = 10, COSTOPPALCIERRE = 9000
             INSERT INTO PRODUCTOSUCURSAL (CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, ULTIMOINVENTARIO, COSTOPPALCIERRE) VALUES (1, 2, 0, 10, '01/01/2026', 9000)
             INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA, FECHAVENTA, ESTADO) VALUES (1, 1, 1, 2, 'V1', '04/03/2026', 0)
             INSERT INTO VENTASDETALLE (CODVENTA, CODPRODUCTO, CANTIDADVENTA) VALUES (1, 1, 4)
             INSERT INTO COMPRAS (CODCOMPRA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, CODMONEDA, NUMCOMPRA, FECHACOMPRA, COTIZACION1) VALUES (1, 1, 1, 2, 1, 'C1', '06/03/2026', 1)
             INSERT INTO COMPRASDETALLE (CODCOMPRA, CODPRODUCTO, CANTIDADCOMPRA, COSTOUNITARIO) VALUES (1, 1, 10, 12000)")
        ' (6 × 9000 + 10 × 12000) / 16 = 174000 / 16 = 10875, where 6 is the 10 initial units of
        ' branch 1 minus the sale of 4; branch 2's initial units are not added.
        Assert.Equal(10875D, f.CostoPromedio(1, "31/12/2026", 1, 0))
        ' None of the cost calculations in either scenario opened a message box.
        Assert.Equal(0, d.Cantidad)
    End Sub

    <Fact>
    Public Sub FiltrosDeInformes()
        Maestros()
        Dim desde As New TextBox With {.Text = "9"}
        Dim hasta As New TextBox With {.Text = "10"}
        ' "0" means the range is valid.
        Assert.Equal("0", f.validacion_rango_informe(desde, hasta))
        Assert.True(f.validated_rango_informe(desde, hasta))
        desde.Text = "11"
        ' From 11 to 10 is reversed: the message comes back and the Hasta box is cleared, as the
        ' next assertion shows.
        Assert.Equal("El Hasta no puede ser menor al desde. Favor Verifique....", f.validacion_rango_informe(desde, hasta))
        Assert.Equal("", hasta.Text)

        ' Rango de sucursales por número, ordenado con ceros a la izquierda.
        desde.Text = "2" : hasta.Text = "2"
        ' The returned text is appended to a query that already has a WHERE, so it must start with
        ' a connector; typing 2 still matches NUMSUCURSAL '002'.
        Dim condicion = f.armar_condiciones_informe("WHERE CODEMPRESA = 1", "NUMSUCURSAL", desde, hasta)
        Assert.Equal({"DEPOSITO"}, f.TraerDataTable("SELECT DESSUCURSAL FROM SUCURSAL " & condicion).Rows.Cast(Of DataRow).Select(Function(r) r(0)))

        ' Por código: el Tag de cada caja toma el código de la sucursal de ese número.
        desde.Text = "002" : hasta.Text = "001"
        ' codigo_rango looks up the branch by number and stores its code in the box's Tag.
        f.codigo_rango(desde, "CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "1")
        f.codigo_rango(hasta, "CODSUCURSAL", "SUCURSAL", "NUMSUCURSAL", "1")
        Assert.Equal("2", desde.Tag)
        ' By code, desde is 2 and hasta is 1, so the range is reversed even though the typed
        ' numbers read 002 to 001.
        Assert.Equal("El Hasta no puede ser menor al desde. Favor Verifique....", f.validacion_rango_informe_por_COD(desde, hasta))
    End Sub

    <Fact>
    Public Sub SueldosScriptYArchivos()
        Vaciar("SUELDOCONFIG")
        Sql("INSERT INTO SUELDOCONFIG (CODEMPRESA, DIASLABORALES, MOVI7) VALUES (1, 26, 3)")
        Dim sueldo = f.Sueldo(1).Rows(0)
        ' HORASLABORALES and IPS were not inserted yet come back as 8 and 0; SUELDO shows the
        ' MOVI7 value of 3.
        Assert.Equal({8D, 26D, 3D, 0D}, {CDec(sueldo("HORASLABORALES")), CDec(sueldo("DIASLABORALES")), CDec(sueldo("SUELDO")), CDec(sueldo("IPS"))})

        ' SCRIPT.SQL se ejecuta solo si el usuario lo confirma, y después se borra.
        Dim script = Path.Combine(New Funcion.Sistema().DLLPath, "SCRIPT.SQL")
        File.WriteAllText(script, "UPDATE SUELDOCONFIG SET HORASLABORALES = 6")
        ' Stops the class-wide responder, which answers OK, so only the answer given to Responder
        ' reaches the confirmation box.
        d.Dispose()
        ' Declined: the script is not run and the file stays.
        Responder(DialogResult.No, Sub() Assert.False(f.EjecutarScript()))
        Assert.True(File.Exists(script))
        ' Accepted: the script runs and the file is deleted.
        Responder(DialogResult.Yes, Sub() Assert.True(f.EjecutarScript()))
        Assert.False(File.Exists(script))
        Assert.Equal(6D, CDec(Valor("SELECT HORASLABORALES FROM SUELDOCONFIG")))
        ' With no SCRIPT.SQL left, EjecutarScript returns False.
        Assert.False(f.EjecutarScript())

        f.Conectar()
        Dim log = Path.GetTempFileName()
        f.escribirenarchivo("primera", log)
        f.escribirenarchivo("segunda", log)
        ' escribirenarchivo appends, so both texts appear in call order; lines starting with an
        ' underscore are left out of the comparison.
        Assert.Equal({"primera", "segunda"}, File.ReadAllLines(log).Where(Function(l) Not l.StartsWith("_")))
    End Sub

    <Fact>
    Public Sub AyudasDeFacturacionElectronica()
        CargarComprobantes()
        Maestros()
        ' One pending row per voucher kind, in the order factura, nota de crédito, remisión, nota
        ' de entrega, with CODGIO 1 to 4.
        Dim pendientes = f.obtenercomprobantespendientesderespuesta()
        Assert.Equal({"FACTURA 1 " & CdcFactura, "NOTACREDITO 2 " & CdcNotaCredito, "REMISION 3 " & CdcRemision, "NOTAENTREGA 4 " & CdcNotaEntrega},
                     pendientes.Rows.Cast(Of DataRow).Select(Function(r) r("TIPOCOMPROBANTE") & " " & r("CODGIO") & " " & r("CDC")))
        Assert.True(f.comprobarVistaPendienteRespuesta("1", "Factura"))
        Assert.False(f.comprobarVistaPendienteRespuesta("3", "Factura"))
        ' Voucher type 1 has ELECTRONICO = 1; type 2 has NULL and is not electronic.
        Assert.True(f.verificarelectronico(1))
        Assert.False(f.verificarelectronico(2))
        ' The CDC is split into eleven groups of four characters, each followed by a space.
        Assert.Equal("0180 0000 0010 0100 1000 0001 2202 6121 6100 0000 0011 ", f.cdcpartir(CdcFactura))
        ' Input too short to split yields an empty string.
        Assert.Equal("", f.cdcpartir("123"))
        ' generar returns image bytes; decoding them checks the QR was drawn at the requested 200
        ' × 200 size.
        Dim qr = f.generar("https://ekuatia.set.gov.py/consultas/qr?" & CdcFactura, New Size(200, 200))
        Using imagen = Image.FromStream(New MemoryStream(qr))
            Assert.Equal(New Size(200, 200), imagen.Size)
        End Using
    End Sub

    <Fact>
    Public Sub FechasNumerosYTexto()
        ' Integers end with a trailing space and use "Y" between tens and units.
        Assert.Equal("CIENTO VEINTE Y TRES MIL CUATROCIENTOS CINCUENTA Y SEIS ", Funcion.Funcion.NumeroaLetras(123456))
        ' Cents are written as "CON n/100" after the words.
        Assert.Equal("UN MIL QUINIENTOS CON 50/100", Funcion.Funcion.NumeroaLetras(1500.5D))
        Assert.Equal("Setiembre", f.textomes(9))
        ' MMddyyyy swaps day and month of a day-first date string.
        Assert.Equal("12/31/2026", f.MMddyyyy("31/12/2026"))
        Assert.True(f.IsValidEmail("juan@cliente.com.py"))
        Assert.False(f.IsValidEmail("juan@cliente"))
        ' 1234.567 is cut to one decimal, not rounded, giving 1.234,5 with a dot for thousands and
        ' a comma for decimals.
        Assert.Equal("1.234,5", f.AjusteDecimalesString(1234.567D, 1))
        Assert.Equal("1,15", f.AjusteDecimalesString(1.15D, 2))
    End Sub

    <Fact>
    Public Sub RutasDelSistema()
        Dim s As New Funcion.Sistema
        ' Inside the test run, the library's own DLL is Funcion.dll.
        Assert.Equal("Funcion.dll", s.DLLName())
        ' DLLPath is the base directory with no trailing separator; passing True appends a
        ' backslash.
        Assert.Equal(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar), s.DLLPath())
        Assert.Equal(s.DLLPath() & "\", s.DLLPath(True))
        ' AppExeName reports the test assembly, since it is the one hosting the run.
        Assert.Equal("Pruebas.VB.dll", s.AppExeName())
    End Sub

End Class
