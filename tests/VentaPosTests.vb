''' <summary>Punto de venta (frmVentaPos): Cobrar graba la venta, sus líneas y el stock; favoritos.</summary>
Public Class VentaPosTests
    Implements IDisposable

    Private ReadOnly _f As frmVentaPos

    Public Sub New()
        BaseDePrueba.Preparar()
        ' Product 101 costs 1000 with stock 10 and is the only favourite. Product 102 costs 500
        ' with stock 5. Service 201 costs 300, controls its stock and has 4. Client 301 is Pérez,
        ' Ana.
        BaseDatos.EjecutarSQL("INSERT INTO Productos (Id,Codigo,Descripcion,PrecioEfectivo,Costo,StockActual,Favorito) VALUES (101,'A','Alimento perro',1000,600,10,1), (102,'B','Bozal',500,200,5,0)")
        BaseDatos.EjecutarSQL("INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual) VALUES (101,1,10), (102,1,5)")
        BaseDatos.EjecutarSQL("INSERT INTO Servicios (Id,Nombre,Tipo,PrecioBase,ControlaStock,StockActual) VALUES (201,'Pipeta','Farmacia',300,1,4)")
        BaseDatos.EjecutarSQL("INSERT INTO Clientes (Id,Nombre,Apellido) VALUES (301,'Ana','Pérez')")
        _f = New frmVentaPos()
        _f.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form is closed before it is disposed, so each test's window goes away even when an
        ' assertion failed.
        _f.Close()
        _f.Dispose()
    End Sub

    Private Sub Agregar(descripcion As String)
        ' The product is matched by description suffix, and the first match wins.
        ' `Agregar("Pipeta")` finds service 201 through the same list, so `_productos` holds
        ' services too. `Descripcion` is late-bound on `Object`.
        Dim p = DirectCast(Campo(_f, "_productos"), IEnumerable).Cast(Of Object)().First(Function(x) x.Descripcion.ToString().EndsWith(descripcion))
        Invocar(_f, "AgregarProducto", p)
    End Sub

    Private Sub ElegirForma(nombre As String)
        Dim fp = DirectCast(Campo(_f, "_formasPago"), IEnumerable).Cast(Of Object)().First(Function(x) x.Nombre = nombre)
        Invocar(_f, "SeleccionarFormaPago", fp)
    End Sub

    Private Sub Cobrar()
        ' `Cobrar` is called with False, and any dialogs it opens are closed by
        ' `CerrandoDialogos`.
        CerrandoDialogos(Sub() Invocar(_f, "Cobrar", False))
    End Sub

    ''' <summary>Corre accion; cuando se abre el cuadro modal con ese título, le aplica responder.</summary>
    Private Shared Sub Respondiendo(titulo As String, responder As Action(Of Form), accion As Action)
        ConTimer(Sub(tmr)
                     ' The title must match exactly. The timer stops before `responder` runs, so
                     ' each dialog is answered once.
                     Dim d = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Modal AndAlso x.Text = titulo)
                     If d Is Nothing Then Return
                     tmr.Stop()
                     responder(d)
                 End Sub, accion)
    End Sub

    Private Function Valor(sql As String) As Object
        Return BaseDatos.ObtenerValor(sql)
    End Function

    <Fact>
    Public Sub VentaEnEfectivoConCambioGrabaLineasYMueveStock()
        ' The total works out as 2 × 1000 + 300 − 500 for the returned Bozal = 1800.
        Agregar("Alimento perro") : Agregar("Alimento perro") : Agregar("Pipeta")
        ' "↩ Cambio": el cliente devuelve un Bozal; se elige en el cuadro y se confirma con Agregar.
        Respondiendo("Cambio de mercadería", Sub(d)
                                                 d.Controls.OfType(Of TextBox)().First().Text = "Bozal"
                                                 Dim pnl = d.Controls.OfType(Of Panel)().First(Function(x) x.Controls.OfType(Of Button)().Any())
                                                 ' Only the panel that holds buttons is searched, so
                                                 ' the "Agregar" click hits the dialog's own button.
                                                 pnl.Controls.OfType(Of Button)().First(Function(b) b.Text = "Agregar").PerformClick()
                                             End Sub, Sub() Invocar(_f, "AgregarCambio"))
        ElegirForma("Efectivo")
        Cobrar()

        Dim v = BaseDatos.ObtenerTabla("SELECT * FROM Ventas").Rows.Cast(Of DataRow)().Single()
        Assert.Equal(1800D, Convert.ToDecimal(v("Total")))
        Assert.Equal("Efectivo", v("FormaPago"))
        ' No client was typed, so the sale is recorded for "Consumidor Final" with nothing on
        ' account.
        Assert.Equal("Consumidor Final", v("ClienteManual"))
        Assert.Equal(0D, Convert.ToDecimal(v("MontoCtaCte")))
        Assert.Equal("Confirmada", v("Estado"))
        Dim cambio = BaseDatos.ObtenerTabla("SELECT Cantidad, PrecioUnitario, Subtotal FROM DetalleVentas WHERE ProductoId=102").Rows(0)
        ' The returned Bozal is a line of −1 × 500 = −500.
        Assert.Equal({-1D, 500D, -500D}, {Convert.ToDecimal(cambio(0)), Convert.ToDecimal(cambio(1)), Convert.ToDecimal(cambio(2))})
        ' Adding Alimento perro twice gives one line of quantity 2. With the Pipeta and the Bozal
        ' that makes three lines.
        Assert.Equal(3L, Valor("SELECT COUNT(*) FROM DetalleVentas WHERE VentaId=" & v("Id").ToString()))
        ' Stock goes 10 − 2 = 8 both in the branch table and in Productos, and the Bozal rises
        ' from 5 to 6.
        Assert.Equal(8L, Valor("SELECT StockActual FROM ProductoStockSucursal WHERE ProductoId=101"))
        Assert.Equal(8L, Valor("SELECT StockActual FROM Productos WHERE Id=101"))
        Assert.Equal(6L, Valor("SELECT StockActual FROM Productos WHERE Id=102"))
        ' Ordering by `ProductoId` puts the sale of 101 (2, from 10 to 8) before the entry of 102
        ' (1, from 5 to 6).
        Assert.Equal("Salida 2 10 8|Entrada 1 5 6", Valor("SELECT group_concat(Tipo || ' ' || Cantidad || ' ' || StockAnterior || ' ' || StockNuevo, '|') FROM (SELECT * FROM MovimientosStock WHERE VentaId IS NOT NULL ORDER BY ProductoId)"))
        ' The service's own stock goes 4 − 1 = 3, with one Salida linked to the sale.
        Assert.Equal(3L, Valor("SELECT StockActual FROM Servicios WHERE Id=201"))
        Assert.Equal(1L, Valor("SELECT COUNT(*) FROM MovimientosServicio WHERE VentaId IS NOT NULL AND Tipo='Salida'"))
    End Sub

    <Fact>
    Public Sub VentaACuentaCorrienteQuedaComoDeudaDelCliente()
        ' The client is typed as "Apellido, Nombre" and must resolve to Id 301.
        DirectCast(Campo(_f, "txtCliente"), TextBox).Text = "Pérez, Ana"
        Agregar("Alimento perro")
        ElegirForma("Cuenta corriente")
        Cobrar()
        Assert.Equal(301L, Valor("SELECT ClienteId FROM Ventas"))
        Assert.Equal(1000D, Convert.ToDecimal(Valor("SELECT SUM(MontoCtaCte) FROM Ventas WHERE ClienteId=301")))
    End Sub

    <Fact>
    Public Sub VentaEnDosMediosGuardaAmbosYSoloLaParteACuenta()
        DirectCast(Campo(_f, "txtCliente"), TextBox).Text = "Pérez, Ana"
        Agregar("Alimento perro")
        ' The mixed payment is 600 by card plus 400 on account, making the total of 1000. Only the
        ' 400 counts as `MontoCtaCte`, and `FormaPago` names both amounts.
        Invocar(_f, "ToggleMixto")
        DirectCast(Campo(_f, "cboMixtoA"), ComboBox).SelectedItem = "Tarjeta"
        DirectCast(Campo(_f, "numMixtoA"), NumericUpDown).Value = 600
        DirectCast(Campo(_f, "cboMixtoB"), ComboBox).SelectedItem = "Cuenta corriente"
        DirectCast(Campo(_f, "numMixtoB"), NumericUpDown).Value = 400
        Cobrar()
        Dim v = BaseDatos.ObtenerTabla("SELECT FormaPago, MontoCtaCte, Total FROM Ventas").Rows(0)
        Assert.StartsWith("Tarjeta $", v("FormaPago").ToString())
        Assert.Contains(" + Cuenta corriente $", v("FormaPago").ToString())
        Assert.Equal(400D, Convert.ToDecimal(v("MontoCtaCte")))
        Assert.Equal(1000D, Convert.ToDecimal(v("Total")))
    End Sub

    <Fact>
    Public Sub DevolucionDeUnaVentaAcreditaEnLaCuentaYReponeStock()
        DirectCast(Campo(_f, "txtCliente"), TextBox).Text = "Pérez, Ana"
        Agregar("Alimento perro") : Agregar("Alimento perro")
        ElegirForma("Cuenta corriente")
        ' The sale of two on account leaves 2000 owed. Returning one credits 1000, so the sum
        ' falls to 1000, and stock goes 10 − 2 + 1 = 9.
        Cobrar()
        Using d As New frmDevolucion(False)
            d.Show()
            ' The client is chosen through the search dialog's own `Seleccionar` while
            ' `ElegirCliente` waits on it.
            Respondiendo("Buscar cliente / mascota", Sub(b) Invocar(b, "Seleccionar"), Sub() Invocar(d, "ElegirCliente"))
            DirectCast(Campo(d, "dgvItems"), DataGridView).Rows(0).Cells("Devolver").Value = 1
            ' One unit of the first line is returned, and the confirmation is answered Yes.
            CerrandoDialogos(Sub() Invocar(d, "RegistrarDevolucion", False), DialogResult.Yes)
        End Using
        Assert.Equal(1000D, Convert.ToDecimal(Valor("SELECT SUM(MontoCtaCte) FROM Ventas WHERE ClienteId=301")))
        Assert.Equal(9L, Valor("SELECT StockActual FROM ProductoStockSucursal WHERE ProductoId=101"))
        Assert.Equal(9L, Valor("SELECT StockActual FROM Productos WHERE Id=101"))
        ' A price typed with a thousands dot, as in consumer mode, keeps its size.
        Assert.Equal(1500D, CDec(Invocar(GetType(frmDevolucion), "ParsearPrecio", "1.500")))
        ' La misma venta vuelta a elegir ofrece devolver solo lo que queda.
        Using d As New frmDevolucion(False)
            d.Show()
            Respondiendo("Buscar cliente / mascota", Sub(b) Invocar(b, "Seleccionar"), Sub() Invocar(d, "ElegirCliente"))
            ' Two sold minus one already returned leaves 1 to offer.
            Assert.Equal(1, DirectCast(Campo(d, "dgvItems"), DataGridView).Rows(0).Cells("Vendida").Value)
        End Using
    End Sub

    <Fact>
    Public Sub ElComprobanteImpresoLlevaLoQueMuestraLaPantalla()
        Agregar("Alimento perro")
        ElegirForma("Efectivo")
        Cobrar()
        Using f As New frmFacturaVenta(Convert.ToInt32(Valor("SELECT MAX(Id) FROM Ventas")), False, True), hoja As New Bitmap(850, 1100), g = Graphics.FromImage(hoja)
            f.Show()
            Application.DoEvents()
            g.Clear(Color.White)
            ' The margins span the whole page. The white fill just before makes a blank print give
            ' no dark points at all.
            Invocar(f, "ImprimirPagina", Nothing, New Printing.PrintPageEventArgs(g, New Rectangle(0, 0, 850, 1100), New Rectangle(0, 0, 850, 1100), Nothing))
            ' Las bandas azules y el texto del comprobante dejan puntos oscuros; una hoja en blanco, ninguno.
            Dim oscuros = Enumerable.Range(0, 850 \ 5).Sum(Function(x) Enumerable.Range(0, 1100 \ 5).Count(Function(y) hoja.GetPixel(x * 5, y * 5).GetBrightness() < 0.4F))
            Assert.True(oscuros > 300, "puntos oscuros: " & oscuros)
        End Using
    End Sub

    <Fact>
    Public Sub UnaVentaConAjusteSeAbreParaVer()
        Agregar("Bozal")
        DirectCast(Campo(_f, "cboTipoDescuento"), ComboBox).SelectedItem = "$"
        ' A "$" discount of −100 acts as a surcharge, so the Bozal's 500 becomes 600.
        DirectCast(Campo(_f, "numDescuento"), NumericUpDown).Value = -100
        ElegirForma("Efectivo")
        Cobrar()
        Assert.Equal(600D, Convert.ToDecimal(Valor("SELECT Total FROM Ventas")))
        Using v As New frmVenta(Convert.ToInt32(Valor("SELECT MAX(Id) FROM Ventas")))
            ' The viewing form must show that same total, formatted as "$ " plus N2 in the current
            ' culture, without being shown.
            Assert.Equal("$ " & 600D.ToString("N2"), DirectCast(Campo(v, "lblTotal"), Label).Text)
        End Using
    End Sub

    <Fact>
    Public Sub CambiarLaFormaDePagoConservaLasObservaciones()
        Agregar("Bozal")
        ElegirForma("Efectivo")
        Cobrar()
        ' The note is written straight to the database after the sale. Saving in `frmCambiarPago`
        ' must keep it and add exactly one payment history row.
        BaseDatos.EjecutarSQL("UPDATE Ventas SET Observaciones='Entregar martes'")
        Using d As New frmCambiarPago(Convert.ToInt32(Valor("SELECT MAX(Id) FROM Ventas")))
            Invocar(d, "Guardar", Nothing, EventArgs.Empty)
        End Using
        Assert.Equal("Entregar martes", Valor("SELECT Observaciones FROM Ventas"))
        Assert.Equal(1L, Valor("SELECT COUNT(*) FROM HistorialPagoVenta"))
    End Sub

    <Fact>
    Public Sub CollaresEncuentraElRubroConEspaciosSimples()
        ' The category name uses single spaces around each dash, and `SeleccionarCollares` must
        ' still find it.
        BaseDatos.EjecutarSQL("INSERT INTO Categorias (Id,Nombre) VALUES (60,'Collares - Correas - Pretales')")
        BaseDatos.EjecutarSQL("INSERT INTO Productos (Id,Codigo,Descripcion,PrecioEfectivo,Costo,StockActual,CategoriaId) VALUES (103,'C','Collar rojo',800,300,3,60)")
        BaseDatos.EjecutarSQL("INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,PrecioVenta) VALUES (103,1,3,800)")
        ' Agregar en el cuadro del rubro; un aviso ("No existe el rubro") se cierra y deja el carrito vacío.
        ConTimer(Sub(tmr)
                     ' The timer is never stopped. On every tick, dialogs titled "Agregar de" are
                     ' accepted through their `AcceptButton`, and any other modal form is closed
                     ' with OK.
                     For Each d In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal).ToList()
                         If d.Text.StartsWith("Agregar de") Then d.AcceptButton.PerformClick() Else d.DialogResult = DialogResult.OK
                     Next
                 End Sub, Sub() Invocar(_f, "SeleccionarCollares"))
        Dim lineas = DirectCast(Campo(_f, "_carrito"), IEnumerable).Cast(Of Object)().ToList()
        ' The cart must hold exactly one line, with key "P103", for the collar of category 60.
        Assert.Equal("P103", lineas.Single().Clave)
    End Sub

    <Fact>
    Public Sub LasTarjetasMuestranSoloLosFavoritos()
        ' Each card's first child carries the product name. Only product 101 has `Favorito` set,
        ' so it is the only card.
        Dim tarjetas = DirectCast(Campo(_f, "pnlAccesos"), FlowLayoutPanel).Controls.Cast(Of Control)().
            Select(Function(c) c.Controls(0).Text).ToList()
        Assert.Equal({"Alimento perro"}, tarjetas)
    End Sub

End Class
