Imports System.IO

''' <summary>Productos y stock (J28-J34): Recalcular precios, % por rubro / proveedor, histórico de stock, planillas Excel.</summary>
Public Class ProductosTests

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts from a prepared database
    ''' plus a second branch "Sur" with Id 2. The tests use it next to branch 1.
    ''' </summary>
    Public Sub New()
        BaseDePrueba.Preparar()
        BaseDatos.EjecutarSQL("INSERT INTO Sucursales (Id, Nombre) VALUES (2, 'Sur')")
    End Sub

    <Fact>
    Public Sub RecalcularPreciosAplicaElPorcentajeDeCadaSucursalSobreElCostoBien()
        ' The supplier's 20 turns cost 100 into `CostoBien` 120 (100 × 1.20). Branch 1 at 30%
        ' gives 120 × 1.30 = 156. Branch 2, with 0%, is expected to end at 99, the product's
        ' `PrecioEfectivo`, and not at a price derived from cost.
        BaseDatos.EjecutarSQL("INSERT INTO Proveedores (Nombre, ResultadoFormulaPorcentaje) VALUES ('Prov', 20)")
        Dim p = NuevoProducto("Recalculo", 100D, 99D, "(SELECT Id FROM Proveedores WHERE Nombre='Prov')")
        Lista(p, 1, 30D, 0D) : Lista(p, 2, 0D, 0D)
        Using f As New frmPrincipal()
            CerrandoDialogos(Sub() Invocar(f, "RecalcularPreciosTodos", "Producto", "Productos"), DialogResult.Yes)
        End Using
        Assert.Equal(120D, Valor("SELECT CostoBien FROM Productos WHERE Id=" & p))
        Assert.Equal(156D, Valor("SELECT PrecioVenta FROM ProductoStockSucursal WHERE SucursalId=1 AND ProductoId=" & p))
        Assert.Equal(99D, Valor("SELECT PrecioVenta FROM ProductoStockSucursal WHERE SucursalId=2 AND ProductoId=" & p))
    End Sub

    <Fact>
    Public Sub PorcentajePorProductoCambiaSoloLaListaElegidaYLosQueTienenCosto()
        ' One product has cost 100 and the other cost 0. Both start at 10% and price 50 in both
        ' branches, so any change shows up against these values.
        Dim conCosto = NuevoProducto("Ajuste uno", 100D, 0D, "NULL"), sinCosto = NuevoProducto("Ajuste dos", 0D, 0D, "NULL")
        For Each p In {conCosto, sinCosto}
            Lista(p, 1, 10D, 50D) : Lista(p, 2, 10D, 50D)
        Next
        Dim vista As New List(Of String)
        Using f As New frmPrincipal()
            ConDialogo(Sub() Invocar(f, "AbrirAjusteMasivoProductos", "Producto"),
                       Sub(d)
                           ' The bulk button's parent holds exactly one `TextBox`, which takes the
                           ' percentage. The only other `TextBox` in the dialog gets "Ajuste", a
                           ' text both descriptions start with. `Single` throws if the layout
                           ' gains another box.
                           Dim todas = Todos(Of Button)(d).First(Function(b) b.Text = "Aplicar a todas las filas")
                           Dim paraTodas = todas.Parent.Controls.OfType(Of TextBox)().Single()
                           Todos(Of TextBox)(d).Single(Function(t) t IsNot paraTodas).Text = "Ajuste"
                           paraTodas.Text = "50"
                           todas.PerformClick()
                           ' The preview is captured before anything is written. The product with
                           ' cost shows 100 × 1.50 = 150, formatted as "$ " plus N2 in the current
                           ' culture. The costless one shows "sin costo".
                           For Each r As DataGridViewRow In Todos(Of DataGridView)(d).Single().Rows
                               vista.Add(r.Cells("Producto").Value & "=" & r.Cells("Precio").Value)
                           Next
                           ' `ConDialogo` keeps answering message boxes with Yes while this button
                           ' writes to the database. The dialog is then closed so the action can
                           ' return.
                           Todos(Of Button)(d).First(Function(b) b.Text = "Aplicar todo a la base").PerformClick()
                           d.Close()
                       End Sub)
        End Using
        Assert.Equal({"Ajuste dos=sin costo", "Ajuste uno=$ " & 150D.ToString("N2")}, vista.ToArray())
        ' Only branch 1 of the product with cost changes, to price 150 and percentage 50. Branch 2
        ' keeps 50 + 50 = 100 across both products, and the costless product keeps 50 in branch 1.
        Assert.Equal(150D, Valor("SELECT PrecioVenta FROM ProductoStockSucursal WHERE SucursalId=1 AND ProductoId=" & conCosto))
        Assert.Equal(50D, Valor("SELECT Porcentaje FROM ProductoStockSucursal WHERE SucursalId=1 AND ProductoId=" & conCosto))
        Assert.Equal(100D, Valor("SELECT SUM(PrecioVenta) FROM ProductoStockSucursal WHERE SucursalId=2 AND ProductoId IN (" & conCosto & "," & sinCosto & ")"))
        Assert.Equal(50D, Valor("SELECT PrecioVenta FROM ProductoStockSucursal WHERE SucursalId=1 AND ProductoId=" & sinCosto))
    End Sub

    <Fact>
    Public Sub ExcelSeLeeConElLectorDelImportador()
        Dim ruta = Path.Combine(Path.GetTempPath(), "ProductosTests.xlsx")
        ' There are 28 columns, so the last cell sits past column Z. Cell values are boxed
        ' integers 1 to 28, except a text with the XML special characters <, > and &, a decimal,
        ' and a non-ASCII text in the last cell.
        Dim encabezados = Enumerable.Range(1, 28).Select(Function(i) "Col" & i).ToList()
        Dim fila = Enumerable.Range(1, 28).Select(Function(i) CObj(i)).ToArray()
        fila(0) = "Alimento <perro> & gato" : fila(1) = 12.5D : fila(27) = "última"
        ExcelXlsx.Guardar(ruta, "AFIP / ARCA", encabezados, New List(Of Object()) From {fila})
        Using f As New frmImportarListaProveedor()
            Dim hojas = DirectCast(Invocar(f, "LeerXlsx", ruta), Dictionary(Of String, List(Of List(Of Object))))
            ' The sheet written as "AFIP / ARCA" is read back with the slash dropped and both
            ' spaces kept. The header row plus the data row make two rows, and the integer 3 comes
            ' back as a `Decimal`.
            Dim filas = hojas("AFIP  ARCA")
            Assert.Equal(2, filas.Count)
            Assert.Equal("Col28", filas(0)(27))
            Assert.Equal(New Object() {"Alimento <perro> & gato", 12.5D, 3D}, filas(1).Take(3).ToArray())
            Assert.Equal("última", filas(1)(27))
        End Using
    End Sub

    <Fact>
    Public Sub ImportarListaLeePesosDecimalesYNoTomaProductosDeOtroProveedor()
        ' Supplier 1 owns code 46. `DetectarRoyal` must keep a numeric weight 2.5 as is and turn
        ' "500 GR" into 0.5 (500 / 1000). `CompletarProductoExistente`, called with 2 as the test
        ' calls it throughout, must not match supplier 1's product, so the item stays in state
        ' "Crear".
        BaseDatos.EjecutarSQL("INSERT INTO Proveedores (Id, Nombre) VALUES (1, 'Uno'), (2, 'Dos')")
        BaseDatos.EjecutarSQL("INSERT INTO Productos (Codigo, Descripcion, ProveedorId) VALUES ('46', 'Propio', 1)")
        Using f As New frmImportarListaProveedor()
            Dim item = Invocar(f, "DetectarRoyal", New List(Of Object) From {"46", "Adulto", 2.5D, 100D, "", "", "", 150D}, 2, "")
            Assert.Equal(2.5D, item.Peso)
            Assert.Equal(0.5D, Invocar(f, "DetectarRoyal", New List(Of Object) From {"47", "Cachorro", "500 GR", 100D, "", "", "", 150D}, 2, "").Peso)
            Invocar(f, "CompletarProductoExistente", item, 2)
            Assert.Equal("Crear", item.Estado)
        End Using
    End Sub

    <Fact>
    Public Sub IngresoSoloPreciosNoMueveStockYUnaDevolucionRestaDelTotal()
        Dim p = NuevoProducto("Ingresado", 100D, 0D, "NULL")
        BaseDatos.EjecutarSQL("UPDATE Productos SET StockActual=5 WHERE Id=" & p)
        ' The product starts with stock 5 both globally and in branch 1, so both the price-only
        ' entry and the return can be checked against it.
        BaseDatos.EjecutarSQL("INSERT INTO ProductoStockSucursal (ProductoId, SucursalId, StockActual) VALUES (" & p & ", 1, 5)")
        Dim ingresar = Sub(cantidad As Decimal, soloPrecios As Boolean)
                           Using f As New frmIngresoMercaderia()
                               f.Show()
                               Application.DoEvents()
                               ' The items of `_productos` are typed `Object`, so `x.Id` is
                               ' resolved by late binding.
                               Dim prod = DirectCast(Campo(f, "_productos"), IEnumerable).Cast(Of Object)().First(Function(x) x.Id = p)
                               Invocar(f, "AgregarProductoIng", prod, cantidad, False)
                               CerrandoDialogos(Sub() Invocar(f, "Registrar", soloPrecios))
                           End Using
                       End Sub
        ' A price-only registration of 3 must leave stock at 5. The later -2 entry is a return:
        ' stock goes 5 - 2 = 3, and the entry total is -2 × cost 100 = -200.
        ingresar(3D, True)
        Assert.Equal(5D, Valor("SELECT StockActual FROM Productos WHERE Id=" & p))
        ingresar(-2D, False)
        Assert.Equal(3D, Valor("SELECT StockActual FROM Productos WHERE Id=" & p))
        Assert.Equal(-200D, Valor("SELECT Total FROM Ingresos"))
    End Sub

    <Fact>
    Public Sub HistorialFiltraPorFechasTipoSucursalYTexto()
        Dim p = NuevoProducto("Historial", 0D, 0D, "NULL"), otro = NuevoProducto("Otro", 0D, 0D, "NULL")
        ' VB date literals are month first, so these are January, February and March 10. Three
        ' movements belong to `p` and one to `otro`, whose row must never show up in `p`'s
        ' history.
        Movimiento(p, 1, "Entrada", "Ingreso mercadería", Nothing, #1/10/2024 10:00#)
        Movimiento(p, 1, "Salida", "Venta", 5, #2/10/2024 10:00#)
        Movimiento(p, 2, "Salida", "Movimiento a otro producto", Nothing, #3/10/2024 10:00#)
        Movimiento(otro, 1, "Entrada", "Ingreso mercadería", Nothing, #2/10/2024 11:00#)
        Dim detalles = Function(t As DataTable) String.Join(",", t.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Detalle"))))
        ' The unfiltered history lists newest first: March, February, January.
        Assert.Equal("Movimiento a otro producto,Venta,Ingreso mercadería", detalles(ModuloStockHistorial.ObtenerHistorial(p, Nothing, Nothing, Nothing, Nothing)))
        ' The range runs from February 10 to March 10 at midnight. The March movement at 10:00
        ' that day is left out, while February 10 at 10:00 is kept.
        Assert.Equal("Venta", detalles(ModuloStockHistorial.ObtenerHistorial(p, #2/10/2024#, #3/10/2024#, Nothing, Nothing)))
        Assert.Equal("Venta", detalles(ModuloStockHistorial.ObtenerHistorial(p, Nothing, Nothing, "Venta", Nothing)))
        ' Filtering by "Salida" keeps both outgoing movements. Filtering by "Venta" before it kept
        ' only the one with a sale.
        Assert.Equal("Movimiento a otro producto,Venta", detalles(ModuloStockHistorial.ObtenerHistorial(p, Nothing, Nothing, "Salida", Nothing)))
        Dim sur = ModuloStockHistorial.ObtenerHistorial(p, Nothing, Nothing, Nothing, 2)
        ' Branch 2 is filtered by Id, and the row's Sucursal column carries the name inserted by
        ' the constructor.
        Assert.Equal("Sur", sur.Rows.Cast(Of DataRow)().Single()("Sucursal"))
        Dim todas = ModuloStockHistorial.ObtenerHistorial(p, Nothing, Nothing, Nothing, Nothing).Rows.Cast(Of DataRow)()
        ' "ingreso" matches "Ingreso mercadería", so the text search ignores case. It does not
        ' match "Movimiento a otro producto" or "Venta".
        Assert.Equal({"Ingreso mercadería"}, todas.Where(Function(r) ModuloStockHistorial.CoincideBusqueda(r, "ingreso")).Select(Function(r) CStr(r("Detalle"))))
    End Sub

    <Fact>
    Public Sub FraccionarUnaBolsaAnotaElStockAnteriorYElNuevo()
        BaseDatos.EjecutarSQL("INSERT INTO Productos (Codigo, Descripcion, Costo, Peso, StockActual, Fraccionable) VALUES ('B', 'Bolsa', 1000, 10, 2, 1)")
        Dim bolsa = CInt(Valor("SELECT Id FROM Productos WHERE Codigo='B'"))
        ' `Lista` writes no stock, so the branch row's stock is set to 2 afterwards to match the
        ' product's own stock.
        Lista(bolsa, 1, 0D, 0D)
        BaseDatos.EjecutarSQL("UPDATE ProductoStockSucursal SET StockActual=2 WHERE ProductoId=" & bolsa)
        Dim origen = BaseDatos.ObtenerTabla("SELECT Id, Descripcion, Costo, CategoriaId, ProveedorId, TieneVencimiento, FechaVencimiento FROM Productos WHERE Id=" & bolsa).DefaultView(0)
        Using f As New frmFraccionamiento()
            Invocar(f, "EjecutarFraccionamiento", origen, 1, 10D, 1D, "", 200D)
        End Using
        ' The Stock tab values a past date by undoing StockNuevo - StockAnterior of later movements.
        Dim movs = BaseDatos.ObtenerTabla("SELECT Tipo, StockAnterior, StockNuevo FROM MovimientosStock ORDER BY Id").Rows.Cast(Of DataRow)()
        ' Opening one bag takes the bag from 2 to 1, and the entry goes from 0 to 10, the bag's
        ' `Peso`.
        Assert.Equal({"Salida 2>1", "Entrada 0>10"}, movs.Select(Function(r) $"{r("Tipo")} {r("StockAnterior")}>{r("StockNuevo")}").ToArray())
    End Sub

    <Fact>
    Public Sub MoverStockCreaLaFilaDeOtraSucursalSinDuplicarElStock()
        Dim p = NuevoProducto("Movido", 100D, 0D, "NULL")
        BaseDatos.EjecutarSQL("UPDATE Productos SET StockActual=10 WHERE Id=" & p)
        BaseDatos.EjecutarSQL("INSERT INTO ProductoStockSucursal (ProductoId, SucursalId, StockActual) VALUES (" & p & ", 1, 10)")
        Using f As New frmMoverStock()
            ' The branch 2 row must be created with no stock of its own. The sum over all branches
            ' therefore stays at branch 1's 10.
            Invocar(f, "AsegurarFila", p, 2)
        End Using
        Assert.Equal(10D, Valor("SELECT SUM(StockActual) FROM ProductoStockSucursal WHERE ProductoId=" & p))
    End Sub

    Private Shared Function NuevoProducto(descripcion As String, costo As Decimal, precioEfectivo As Decimal, proveedorSql As String) As Integer
        ' The description doubles as `Codigo`, so the new Id is read back by `Codigo`.
        ' `proveedorSql` is pasted into the SQL as an expression, which lets callers pass "NULL"
        ' or a subquery.
        BaseDatos.EjecutarSQL("INSERT INTO Productos (Codigo, Descripcion, Costo, PrecioEfectivo, ProveedorId) VALUES (@C, @C, @Co, @P, " & proveedorSql & ")",
                              BaseDatos.Param("@C", descripcion), BaseDatos.Param("@Co", costo), BaseDatos.Param("@P", precioEfectivo))
        Return Convert.ToInt32(BaseDatos.ObtenerValor("SELECT Id FROM Productos WHERE Codigo=@C", BaseDatos.Param("@C", descripcion)))
    End Function

    Private Shared Sub Lista(productoId As Integer, sucursalId As Integer, porcentaje As Decimal, precio As Decimal)
        ' Only percentage and price are set here. Tests that need stock update the row afterwards.
        BaseDatos.EjecutarSQL("INSERT INTO ProductoStockSucursal (ProductoId, SucursalId, Porcentaje, PrecioVenta) VALUES (@P, @S, @Pc, @Pr)",
                              BaseDatos.Param("@P", productoId), BaseDatos.Param("@S", sucursalId), BaseDatos.Param("@Pc", porcentaje), BaseDatos.Param("@Pr", precio))
    End Sub

    Private Shared Sub Movimiento(productoId As Integer, sucursalId As Integer, tipo As String, motivo As String, ventaId As Object, fecha As Date)
        ' Every movement has quantity 1 and stock 0 to 0. Only branch, type, reason, sale and date
        ' vary, which are what the history filters look at. `ventaId` is an `Object` so `Nothing`
        ' can be passed.
        BaseDatos.EjecutarSQL("INSERT INTO MovimientosStock (ProductoId, SucursalId, Tipo, Cantidad, StockAnterior, StockNuevo, Motivo, VentaId, Fecha) VALUES (@P, @S, @T, 1, 0, 0, @M, @V, @F)",
                              BaseDatos.Param("@P", productoId), BaseDatos.Param("@S", sucursalId), BaseDatos.Param("@T", tipo), BaseDatos.Param("@M", motivo),
                              BaseDatos.Param("@V", ventaId), BaseDatos.Param("@F", fecha))
    End Sub

    Private Shared Function Valor(sql As String) As Decimal
        ' `Convert.ToDecimal` throws on `DBNull`, so every query passed here must return a value.
        Return Convert.ToDecimal(BaseDatos.ObtenerValor(sql))
    End Function

    ''' <summary>Corre accion; cuando su diálogo (el que tiene grilla) ya muestra filas, le aplica enDialogo; los cuadros de mensaje se responden con Sí.</summary>
    Private Shared Sub ConDialogo(accion As Action, enDialogo As Action(Of Form))
        Dim atendido = False
        ConTimer(Sub(tmr)
                     ' Each tick takes the last visible modal form. A form with no grid counts as
                     ' a message box and gets Yes. The grid dialog is handed to `enDialogo` once,
                     ' after its rows exist.
                     Dim arriba = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                     If arriba Is Nothing Then Exit Sub
                     Dim grilla = arriba.Controls.OfType(Of DataGridView)().FirstOrDefault()
                     If grilla Is Nothing Then
                         arriba.DialogResult = DialogResult.Yes
                     ElseIf Not atendido AndAlso grilla.Rows.Count > 0 Then
                         atendido = True
                         ' `BeginInvoke` makes `enDialogo` run after the callback returns, from
                         ' the dialog's message loop. The timer is never stopped, so message boxes
                         ' raised while `enDialogo` works are still answered.
                         arriba.BeginInvoke(Sub() enDialogo(arriba))
                     End If
                 End Sub, accion)
    End Sub

    Private Shared Function Todos(Of T As Control)(raiz As Control) As List(Of T)
        ' The walk is depth-first: each control is added before its own descendants, so `First`
        ' returns the earliest match in that order.
        Dim lista As New List(Of T)
        For Each c As Control In raiz.Controls
            If TypeOf c Is T Then lista.Add(DirectCast(c, T))
            lista.AddRange(Todos(Of T)(c))
        Next
        Return lista
    End Function

End Class
