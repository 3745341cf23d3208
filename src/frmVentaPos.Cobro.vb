' Point-of-sale checkout for the sale form. It turns the cart into totals and checks that the sale
' can be paid. It then writes the sale, its lines and the stock changes inside one database
' transaction, optionally prints a ticket, and resets the form. Cobrar drives the whole flow:
' DescuentoValor, RecargoFormaPago and RecargoManualValor derive the amounts from the cart sum,
' and EsFormaCtaCte decides how much goes to the customer's account. ImprimirTicketVenta receives
' a copy of the cart plus the same computed figures, so the ticket matches what was stored. Cart,
' client, pet and payment choice are shared form state, and LimpiarParaNuevaVenta clears them only
' after a successful save.
Option Explicit On
Option Strict On

Imports System.Data.SQLite

Partial Public Class frmVentaPos
    Inherits Form

    ' ---- Estado de la venta
    Private Class ProdPos
        Public Property Id As Integer
        Public Property Descripcion As String
        Public Property Precio As Decimal
        Public Property Costo As Decimal
        Public Property EsServicio As Boolean
        Public Property Grupo As String
        Public Property Rubro As String
        Public Property Favorito As Boolean
        Public Property CodigoJuguete As String
        Public Property EsJuguete As Boolean
        Public Property TieneFoto As Boolean
        Public Property Stock As Integer
        Public Property ControlaStock As Boolean
        ' Producto que se vende por peso (Unidad "kg").
        Public Property EsGranel As Boolean
        ''' <summary>
        ''' List entries show the description, four spaces and the price with two decimals under the
        ''' current culture, e.g. "Collar    $1,250.00".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Descripcion & "    $" & Precio.ToString("N2")
        End Function
    End Class

    ' Item de la venta (producto cargado o manual)
    Private Class ItemPos
        Public Property RefId As Integer
        Public Property EsServicio As Boolean
        Public Property Descripcion As String
        Public Property Precio As Decimal
        Public Property Costo As Decimal
        ''' <summary>
        ''' Defaults to 1. Returned lines carry a negative quantity, which makes their Subtotal
        ''' negative so they subtract from the sale.
        ''' </summary>
        Public Property Cantidad As Integer = 1
        Public Property EsManual As Boolean = False
        Public Property EsDevolucion As Boolean = False
        ' Clave opcional: si se setea, Clave devuelve este valor fijo.
        Public Property ClaveOverride As String
        ''' <summary>
        ''' Example: Precio 150 and Cantidad -2 give -300.
        ''' </summary>
        Public ReadOnly Property Subtotal As Decimal
            Get
                Return Precio * Cantidad
            End Get
        End Property
        ''' <summary>
        ''' Without an override the key is a type letter plus the id: service 7 becomes "S7" and
        ''' product 7 becomes "P7", so equal ids from the two tables never collide.
        ''' </summary>
        Public ReadOnly Property Clave As String
            Get
                If Not String.IsNullOrEmpty(ClaveOverride) Then Return ClaveOverride
                Return If(EsServicio, "S", "P") & RefId.ToString()
            End Get
        End Property
    End Class

    Partial Private Class FormaPagoPos
        ''' <summary>
        ''' This name is stored as the sale's FormaPago and is tested by EsFormaCtaCte to decide
        ''' whether the total goes to the customer's account.
        ''' </summary>
        Public Property Nombre As String
    End Class

    ' Controles de la UI (creados por código)

    ' ---- Descuento y recargo manual

    Private Function RecargoManualValor(baseImp As Decimal) As Decimal
        ' Returns 0 when the control is absent or zero. With "%" selected the value is a
        ' percentage of the base, rounded to 2 decimals (base 1000 at 7.5 gives 75.00). Otherwise,
        ' including when the type combo is absent, it is a fixed amount.
        If numRecargoManual Is Nothing Then Return 0
        Dim m = numRecargoManual.Value : If m = 0 Then Return 0
        If cboTipoRecargo IsNot Nothing AndAlso Convert.ToString(cboTipoRecargo.SelectedItem) = "%" Then Return Math.Round(baseImp * m / 100D, 2)
        Return m
    End Function

    ''' <summary>
    ''' Follows the same rules as the manual surcharge but works on the cart subtotal: 2000 at 10
    ''' "%" gives 200.00, while any other type subtracts the entered amount as is.
    ''' </summary>
    Private Function DescuentoValor(subtotal As Decimal) As Decimal
        If numDescuento Is Nothing Then Return 0
        Dim v = numDescuento.Value : If v = 0 Then Return 0
        If Convert.ToString(cboTipoDescuento.SelectedItem) = "%" Then Return Math.Round(subtotal * v / 100D, 2)
        Return v
    End Function

    ' --- Registrar venta (callbacks de los botones Cobrar y Cobrar+Imprimir).
    Private Sub Cobrar(Optional imprimir As Boolean = False)
        ' Commits any grid cell still in edit mode before the cart is read.
        dgv.EndEdit()
        If _carrito.Count = 0 Then
            MessageBox.Show("Agregá al menos un producto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        End If
        ' Si después de las devoluciones el detalle queda negativo, no abre pago.
        Dim detalleVenta As Decimal = _carrito.Sum(Function(x) x.Subtotal)
        ' Example: returning an item worth 500 while taking one worth 300 gives -200, which this
        ' path refuses.
        If detalleVenta < 0 Then
            MessageBox.Show("Lo que devuelve el cliente vale más que lo que se lleva." & vbCrLf & vbCrLf &
                            "Para devolverle dinero o dejarle saldo a favor usá el botón  ↩ Devolución / N. Crédito.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        End If
        ' The branch value becomes the sale's SucursalId and feeds the ticket header, so an empty
        ' or DBNull selection stops here.
        If cboSucursal.SelectedValue Is Nothing OrElse cboSucursal.SelectedValue Is DBNull.Value Then _
            MessageBox.Show("Seleccioná una sucursal.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : cboSucursal.Focus() : Return
        ' Si es pago mixto, tiene que haber al menos un monto cargado
        If _mixto Then
            ' Missing mixed-payment controls count as 0, so both amounts at zero is refused.
            Dim sumaMixto As Decimal = (If(numMixtoA Is Nothing, 0D, numMixtoA.Value)) + (If(numMixtoB Is Nothing, 0D, numMixtoB.Value))
            If sumaMixto <= 0 Then _
                MessageBox.Show("Ingresá al menos un monto en el pago dividido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        End If
        Dim ventaId As Integer, subtotal As Decimal, desc As Decimal, recargo As Decimal, total As Decimal, sucursalId As Object, sucursalStock As Object, clienteIdParam, clienteTextParam, mascotaIdParam As Object, fechaSnapshot As DateTime, formaPago As String, pagadoCC As Decimal
        Try
            subtotal = _carrito.Sum(Function(x) x.Subtotal)   ' las filas negativas (devoluciones) ya se restaron
            desc = DescuentoValor(subtotal)
            ' The base is clamped at zero so a discount larger than the subtotal cannot go
            ' negative; both surcharges are computed on this base. Example: subtotal 1000, 10 %
            ' discount gives 900, and a 5 % manual surcharge adds 45, for a total of 945 plus any
            ' payment-method surcharge.
            Dim baseImp As Decimal = subtotal - desc : If baseImp < 0 Then baseImp = 0
            recargo = RecargoFormaPago(baseImp) + RecargoManualValor(baseImp)
            total = baseImp + recargo
            pagadoCC = 0
            ' Forma de pago (mixta o simple).
            If _mixto Then
                Dim nA = Convert.ToString(If(cboMixtoA Is Nothing, "", cboMixtoA.SelectedItem))
                Dim nB = Convert.ToString(If(cboMixtoB Is Nothing, "", cboMixtoB.SelectedItem))
                Dim mA = If(numMixtoA Is Nothing, 0D, numMixtoA.Value)
                Dim mB = If(numMixtoB Is Nothing, 0D, numMixtoB.Value)
                ' The two amounts are compared against baseImp, the figure before surcharges;
                ' exceeding it stops the sale before anything is saved.
                If mA + mB > baseImp Then MessageBox.Show("Los montos del pago dividido superan el total.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
                ' Whatever the two amounts leave uncovered is recorded as cash. Example: base
                ' 1000, "Tarjeta" 600 and "Cta Cte" 300 give "Tarjeta $600.00 + Cta Cte $300.00 +
                ' Efectivo $100.00" and pagadoCC 300.
                Dim rest = baseImp - mA - mB
                ' Solo se agregan al texto los tramos con monto > 0.
                Dim partes As New List(Of String)()
                If mA > 0 Then partes.Add($"{nA} ${mA.ToString("N2")}")
                If mB > 0 Then partes.Add($"{nB} ${mB.ToString("N2")}")
                If rest > 0 Then partes.Add($"Efectivo ${rest.ToString("N2")}")
                formaPago = String.Join(" + ", partes)
                If EsFormaCtaCte(nA) Then pagadoCC += mA
                If EsFormaCtaCte(nB) Then pagadoCC += mB
            Else
                ' In single payment mode the choice is required. When it is an account method, the
                ' whole total, surcharges included, is charged to the account.
                If _fpSel Is Nothing Then MessageBox.Show("Elegí la forma de pago.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
                formaPago = _fpSel.Nombre
                If EsFormaCtaCte(_fpSel.Nombre) Then pagadoCC = total
            End If
            ' Amounts on account need a registered client id; a typed name alone is not enough.
            If pagadoCC > 0 AndAlso Not _clienteIdSel.HasValue Then _
                MessageBox.Show("Para una venta en cuenta corriente tenés que elegir un cliente registrado (no manual).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : txtCliente.Focus() : Return
            sucursalId = cboSucursal.SelectedValue
            ' When SucursalStockPool returns a positive id, stock is taken from that branch;
            ' otherwise it is taken from the sale's own branch.
            Dim sPool = SucursalStockPool() : sucursalStock = If(sPool > 0, CType(sPool, Object), sucursalId)
            clienteIdParam = If(_clienteIdSel.HasValue, CType(_clienteIdSel.Value, Object), DBNull.Value)
            Dim clienteTextoCapturado As String = txtCliente.Text.Trim()
            ' Sin cliente ni mascota, la venta queda a nombre de Consumidor Final.
            If Not _clienteIdSel.HasValue AndAlso clienteTextoCapturado = "" AndAlso Not _mascotaIdSel.HasValue Then clienteTextoCapturado = "Consumidor Final"
            clienteTextParam = If(Not _clienteIdSel.HasValue AndAlso clienteTextoCapturado <> "", CType(clienteTextoCapturado, Object), DBNull.Value)
            mascotaIdParam = If(_mascotaIdSel.HasValue, CType(_mascotaIdSel.Value, Object), DBNull.Value)
            ' One timestamp is used for both the stored sale date and the printed ticket, so they
            ' agree.
            fechaSnapshot = Date.Now
            ventaId = 0
            ' The sale, its lines and the stock are written together or not at all.
            BaseDatos.EnTransaccion(Sub(cn, tx)
                                        ' The header row stores the combined surcharge in
                                        ' Impuesto, IIBB as 0 and the state 'Confirmada'.
                                        BaseDatos.EjecutarSQLTx(cn, tx,
                                            "INSERT INTO Ventas (ClienteId,ClienteManual,MascotaId,UsuarioId,SucursalId,FormaPago,Subtotal,Descuento,Impuesto,IIBB,Total,MontoCtaCte,PagoEnDomicilio,Estado,Fecha) " &
                                            "VALUES (@Cli,@Man,@Mas,@U,@S,@FP,@Sub,@Desc,@Rec,0,@Tot,@Cc,@Dom,'Confirmada',@Fecha)",
                                            BaseDatos.Param("@Cli", clienteIdParam), BaseDatos.Param("@Man", clienteTextParam),
                                            BaseDatos.Param("@Mas", mascotaIdParam), BaseDatos.Param("@U", Sesion.UsuarioId),
                                            BaseDatos.Param("@S", sucursalId), BaseDatos.Param("@FP", formaPago),
                                            BaseDatos.Param("@Sub", subtotal), BaseDatos.Param("@Desc", desc),
                                            BaseDatos.Param("@Rec", recargo), BaseDatos.Param("@Tot", total),
                                            BaseDatos.Param("@Cc", pagadoCC), BaseDatos.Param("@Dom", chkDomicilio.Checked),
                                            BaseDatos.Param("@Fecha", fechaSnapshot))
                                        ' The new sale id is read on the same connection and
                                        ' transaction right after the insert, so every line below
                                        ' can reference it. The closure also assigns it to the
                                        ' outer ventaId used for the ticket.
                                        ventaId = BaseDatos.UltimoIdTx(cn, tx)
                                        For Each it In _carrito
                                            ' Manual lines (Varios, Baño y peluquería) point at their
                                            ' placeholder product and move no stock. A returned line has a
                                            ' negative quantity, so its stock comes back in.
                                            BaseDatos.EjecutarSQLTx(cn, tx,
                                                "INSERT INTO DetalleVentas (VentaId,ProductoId,ServicioId,Descripcion,Cantidad,PrecioUnitario,CostoUnitario,Subtotal) VALUES (@V,@P,@Sv,@D,@Cant,@PU,@CU,@Sub)",
                                                BaseDatos.Param("@V", ventaId),
                                                BaseDatos.Param("@P", If(Not it.EsServicio AndAlso it.RefId > 0, CObj(it.RefId), DBNull.Value)),
                                                BaseDatos.Param("@Sv", If(it.EsServicio, CObj(it.RefId), DBNull.Value)),
                                                BaseDatos.Param("@D", it.Descripcion), BaseDatos.Param("@Cant", it.Cantidad),
                                                BaseDatos.Param("@PU", it.Precio), BaseDatos.Param("@CU", it.Costo),
                                                BaseDatos.Param("@Sub", it.Subtotal))
                                            ' Service stock only changes when ControlaStock is 1.
                                            ' The movement row is read after the update, so
                                            ' StockActual+@Cant recovers the stock before the
                                            ' sale.
                                            If it.EsServicio Then
                                                BaseDatos.EjecutarSQLTx(cn, tx, "UPDATE Servicios SET StockActual=ISNULL(StockActual,0)-@Cant WHERE Id=@Sv AND ISNULL(ControlaStock,0)=1",
                                                    BaseDatos.Param("@Cant", it.Cantidad), BaseDatos.Param("@Sv", it.RefId))
                                                BaseDatos.EjecutarSQLTx(cn, tx,
                                                    "INSERT INTO MovimientosServicio (ServicioId,Tipo,Cantidad,StockAnterior,StockNuevo,Motivo,UsuarioId,VentaId,CostoUnitario,Fecha) " &
                                                    "SELECT Id,'Salida',@Cant,StockActual+@Cant,StockActual,'Venta',@U,@V,@CU,GETDATE() FROM Servicios WHERE Id=@Sv AND ISNULL(ControlaStock,0)=1",
                                                    BaseDatos.Param("@Cant", it.Cantidad), BaseDatos.Param("@U", Sesion.UsuarioId), BaseDatos.Param("@V", ventaId),
                                                    BaseDatos.Param("@CU", it.Costo), BaseDatos.Param("@Sv", it.RefId))
                                            ElseIf Not it.EsManual Then
                                                ' A missing branch row is created from the product's
                                                ' global stock minus what other branches already
                                                ' hold. Example: global 20 with 12 in other branches
                                                ' starts this branch at 8.
                                                BaseDatos.EjecutarSQLTx(cn, tx,
                                                    "IF NOT EXISTS (SELECT 1 FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S) " &
                                                    "INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico) " &
                                                    "SELECT Id,@S,StockActual-ISNULL((SELECT SUM(StockActual) FROM ProductoStockSucursal WHERE ProductoId=@P),0),StockMinimo,StockCritico FROM Productos WHERE Id=@P",
                                                    BaseDatos.Param("@P", it.RefId), BaseDatos.Param("@S", sucursalStock))
                                                ' Subtracting a negative quantity from a returned
                                                ' line adds the units back.
                                                BaseDatos.EjecutarSQLTx(cn, tx, "UPDATE ProductoStockSucursal SET StockActual=StockActual-@Cant, FechaActualizacion=GETDATE() WHERE ProductoId=@P AND SucursalId=@S",
                                                    BaseDatos.Param("@Cant", it.Cantidad), BaseDatos.Param("@P", it.RefId), BaseDatos.Param("@S", sucursalStock))
                                                ' The product's global stock is recomputed as the
                                                ' sum over all branches; ISNULL keeps the old value
                                                ' when no branch rows exist.
                                                BaseDatos.EjecutarSQLTx(cn, tx, "UPDATE Productos SET StockActual=ISNULL((SELECT SUM(StockActual) FROM ProductoStockSucursal WHERE ProductoId=@P), StockActual) WHERE Id=@P",
                                                    BaseDatos.Param("@P", it.RefId))
                                                ' Reading after the update makes StockAnterior equal
                                                ' new stock plus the movement. Example: a return of
                                                ' 2 leaving stock at 10 logs Entrada, Cantidad 2,
                                                ' anterior 8, nuevo 10, motive "Cambio" when the
                                                ' line is flagged as a return.
                                                BaseDatos.EjecutarSQLTx(cn, tx,
                                                    "INSERT INTO MovimientosStock (ProductoId,SucursalId,Tipo,Cantidad,StockAnterior,StockNuevo,Motivo,UsuarioId,VentaId) " &
                                                    "SELECT @P,@S,@Tipo,@Cant,StockActual+@Mov,StockActual,@Mot,@U,@V FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S",
                                                    BaseDatos.Param("@P", it.RefId), BaseDatos.Param("@S", sucursalStock),
                                                    BaseDatos.Param("@Tipo", If(it.Cantidad < 0, "Entrada", "Salida")), BaseDatos.Param("@Cant", Math.Abs(it.Cantidad)),
                                                    BaseDatos.Param("@Mov", it.Cantidad), BaseDatos.Param("@Mot", If(it.EsDevolucion, "Cambio", "Venta")),
                                                    BaseDatos.Param("@U", Sesion.UsuarioId), BaseDatos.Param("@V", ventaId))
                                            End If
                                        Next
                                    End Sub)
            ' Reached only after EnTransaccion returns without throwing.
            Dim msg As String = "¡Venta registrada!" & vbCrLf & "Total: $ " & total.ToString("N2")
            If pagadoCC > 0 Then msg &= vbCrLf & "En cuenta corriente: $ " & pagadoCC.ToString("N2")
            MessageBox.Show(msg, "JalnoLin", MessageBoxButtons.OK, MessageBoxIcon.Information)
            If imprimir Then
                ' The ticket prints the textbox content even for a registered client, and falls
                ' back to "Consumidor Final" when it is empty.
                Dim clienteTxt As String = If(txtCliente Is Nothing, "", txtCliente.Text.Trim())
                If clienteTxt = "" Then clienteTxt = "Consumidor Final"
                ' The ticket gets its own list of the cart items, and printing finishes before the
                ' cart is cleared below.
                ImprimirTicketVenta(ventaId, _carrito.ToList(), subtotal, desc, recargo, total, formaPago, clienteTxt, fechaSnapshot)
            End If
            ' The event and the reset run only on success; on an exception the cart and selections
            ' stay as they were.
            RaiseEvent VentaRegistrada()
            LimpiarParaNuevaVenta()
        Catch ex As Exception
            ' Any error from validation-free steps, the database or the ticket call lands here,
            ' and the form keeps its state for another attempt.
            MessageBox.Show("Error al guardar la venta:" & vbCrLf & vbCrLf & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub LimpiarParaNuevaVenta()
        _carrito.Clear()
        If dgv IsNot Nothing Then dgv.Rows.Clear()
        ' The manual-line counter restarts with the empty cart.
        _manualSeq = 0
        ' Cliente / mascota
        _clienteIdSel = Nothing : _mascotaIdSel = Nothing
        If txtCliente IsNot Nothing Then txtCliente.Text = ""
        If cboMascota IsNot Nothing Then cboMascota.DataSource = Nothing : cboMascota.Items.Clear()
        ' The remembered client id is set to -1 before the client/pet display is refreshed.
        _ultimoCliMascotas = -1 : ActualizarDisplayCliMasc()
        ' Ajustes
        If lblUltimoItem IsNot Nothing Then lblUltimoItem.Text = ""
        If chkDomicilio IsNot Nothing Then chkDomicilio.Checked = False
        If numDescuento IsNot Nothing Then numDescuento.Value = 0
        If numRecargoManual IsNot Nothing Then numRecargoManual.Value = 0
        ' The discount panel is toggled only when visible, so it always ends hidden.
        If pnlDesc IsNot Nothing AndAlso pnlDesc.Visible Then ToggleDescuento()
        DeseleccionarFormaPago()
        ' Catálogo
        _grupoActivo = "Todos" : _ultFotoId = -1
        If txtBuscar IsNot Nothing Then txtBuscar.Text = ""
        CargarProductosSucursal() : ActualizarTotal()
        If lstProductos IsNot Nothing Then lstProductos.ClearSelected()
        MostrarPlaceholderFoto()
        If txtBuscar IsNot Nothing Then txtBuscar.Focus()
    End Sub

    ' --- Imprimir el ticket (se llama después de cobrar con el botón Cobrar + Imprimir).
    Private Sub ImprimirTicketVenta(ventaId As Integer, items As List(Of ItemPos), subtotal As Decimal, desc As Decimal, recargo As Decimal, total As Decimal, formaPago As String, clienteTxt As String, fecha As DateTime)
        Try
            ' An empty list returns before any print dialog is shown.
            If items Is Nothing OrElse items.Count = 0 Then Return
            ' The PrintPage lambda captures this index and it survives between pages. It is the
            ' next item to print, so a new page resumes there and the header is drawn only while
            ' it is still 0.
            Dim paginaIndex As Integer = 0
            Using doc As New Drawing.Printing.PrintDocument()
                doc.DocumentName = "PRIBERA - Venta " & ventaId
                AddHandler doc.PrintPage,
                    Sub(s, e)
                        ' All coordinates on the ticket are in millimetres, so lines run from 2 to
                        ' 78 mm. Points scaled to millimetres (and the fonts scaled back): Mono's
                        ' printer places text drawn in Millimeter units as if they were points. It also
                        ' hands the next page the same Graphics, so its scale is reset first.
                        e.Graphics.PageUnit = Drawing.GraphicsUnit.Point : e.Graphics.ResetTransform() : e.Graphics.ScaleTransform(72 / 25.4F, 72 / 25.4F)
                        ' Fonts of 7 and 6 points expressed in millimetres, about 2.47 and 2.12
                        ' mm.
                        Dim fTit As New Drawing.Font("Segoe UI", 7 * 25.4F / 72, Drawing.FontStyle.Bold)
                        Dim fBase As New Drawing.Font("Segoe UI", 6 * 25.4F / 72)
                        Dim bN = Brushes.Black, g = e.Graphics
                        Dim ml, mt, mr, y As Single
                        ' mt is never assigned, so y starts at 0 at the top of the page.
                        ml = 2 : mr = 78
                        ' Description starts at 2 mm, the amount is right-aligned to end at 47 mm,
                        ' and the quantity starts at 62 mm.
                        Dim xI = ml, xIm = 47, xP = 62
                        y = mt
                        Dim localPaginaIndex As Integer = paginaIndex
                        If localPaginaIndex = 0 Then
                            g.DrawString(NombreSucursal(), fTit, bN, ml, y) : y += 4
                            If Not String.IsNullOrWhiteSpace(SucursalDireccionSeleccionada()) Then _
                                g.DrawString(SucursalDireccionSeleccionada(), fBase, bN, ml, y) : y += 3.5F
                            If Not String.IsNullOrWhiteSpace(LeerConfig("SucursalTelefono")) Then _
                                g.DrawString("Tel.: " & LeerConfig("SucursalTelefono"), fBase, bN, ml, y) : y += 3.5F
                            ' Pulls the rule up 1 mm so it sits closer to the last header line.
                            y -= 1
                            g.DrawLine(Pens.Black, ml, y, mr, y) : y += 1
                            g.DrawString("COMPROBANTE DE VENTA", fTit, bN, ml, y) : y += 4
                            g.DrawString($"Nro.:  {ventaId}", fBase, bN, ml, y) : y += 3.5F
                            g.DrawString($"Fecha: {fecha:dd/MM/yyyy HH:mm}", fBase, bN, ml, y) : y += 3.5F
                            ' Long client names are cut to 34 characters including the ellipsis.
                            g.DrawString($"Cliente: {Recortar(clienteTxt, 34)}", fBase, bN, ml, y) : y += 3.5F
                            y += 2 : g.DrawLine(Pens.Black, ml, y, mr, y) : y += 1
                            g.DrawString("Artículo", fBase, bN, xI, y) : g.DrawString("Cant.", fBase, bN, xP, y) : DibujarDerecha(g, "Importe", fBase, bN, xIm, CInt(y)) : y += 3.5F
                            g.DrawLine(Pens.Black, ml, y, mr, y) : y += 1
                        End If
                        ' MarginBounds is in hundredths of an inch; y is in millimetres.
                        Dim margenInf = e.MarginBounds.Bottom * 25.4F / 100 - 5
                        While paginaIndex < items.Count
                            Dim item = items(paginaIndex)
                            ' When the next line would pass the limit, the page ends with
                            ' HasMorePages set. Since paginaIndex was not advanced, the next call
                            ' starts with this same item.
                            If y + 3.5F > margenInf Then e.HasMorePages = True : Return
                            ' Negative quantities get a "DEV. " prefix. The quantity column shows
                            ' "Dev." only for -1; other negatives print as, for example, "x-2".
                            If item.Cantidad < 0 Then
                                g.DrawString("DEV. " & If(item.Descripcion, ""), fBase, bN, xI, y)
                            Else
                                g.DrawString(If(item.Descripcion, ""), fBase, bN, xI, y)
                            End If
                            g.DrawString(If(item.Cantidad = -1, "Dev.", "x" & CStr(item.Cantidad)), fBase, bN, xP, y)
                            DibujarDerecha(g, "$" & item.Subtotal.ToString("N2"), fBase, bN, xIm, CInt(y)) : y += 3.5F : paginaIndex += 1
                        End While
                        ' The totals block is drawn only on the page where the last item was
                        ' printed.
                        If paginaIndex >= items.Count Then
                            y -= 0.5F : g.DrawLine(Pens.Black, ml, y, mr, y) : y += 1.5F
                            g.DrawString($"Subtotal: ${subtotal.ToString("N2")}", fBase, bN, ml, y) : y += 3.5F
                            g.DrawString($"Descuento: ${desc.ToString("N2")}", fBase, bN, ml, y) : y += 3.5F
                            ' Discount is always printed, even at 0, while the surcharge line
                            ' appears only when positive.
                            If recargo > 0 Then g.DrawString($"Recargo: ${recargo.ToString("N2")}", fBase, bN, ml, y) : y += 3.5F
                            g.DrawString($"Forma de pago: {If(Not String.IsNullOrEmpty(formaPago), formaPago, "--")}", fBase, bN, ml, y) : y += 3.5F
                            g.DrawString($"TOTAL: ${total.ToString("N2")}", fTit, bN, ml, y)
                        End If
                    End Sub
                ' Printing happens only when the user confirms the dialog; cancelling prints
                ' nothing, and the sale is already saved either way.
                Using pd As New PrintDialog() : pd.Document = doc : pd.UseEXDialog = True : If pd.ShowDialog(Me) = DialogResult.OK Then doc.Print()
                End Using
            End Using
        Catch ex As Exception
            ' A print failure only warns, and Cobrar goes on to raise the event and reset.
            MessageBox.Show("No se pudo imprimir el comprobante:" & vbCrLf & ex.Message, "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' ----------------------------------------------------------------
    '  Herramientas pequeñas del motor
    ' ----------------------------------------------------------------
    Private Sub DibujarDerecha(g As Drawing.Graphics, texto As String, fuente As Drawing.Font, brocha As Drawing.Brush, derechaX As Integer, y As Integer)
        ' The text's width is measured so that it ends at derechaX. For example, a width of 12 at
        ' 47 starts at 35. Callers pass CInt(y), so right-aligned text sits at y rounded to a
        ' whole unit.
        Dim w = g.MeasureString(texto, fuente).Width : g.DrawString(texto, fuente, brocha, derechaX - w, y)
    End Sub

    ' Datos de la sucursal elegida para el encabezado del ticket.
    Private Function NombreSucursal() As String
        ' Uses the combo's displayed text as the branch name.
        Return cboSucursal.Text
    End Function

    Private Function SucursalDireccionSeleccionada() As String
        ' Queries the database on every call; the first ticket page calls it twice.
        Return Convert.ToString(BaseDatos.ObtenerValor("SELECT Domicilio FROM Sucursales WHERE Id=@Id", BaseDatos.Param("@Id", cboSucursal.SelectedValue)))
    End Function

    ' "SucursalTelefono" es el teléfono de la sucursal elegida; no hay otras claves.
    Private Function LeerConfig(clave As String) As String
        If clave <> "SucursalTelefono" Then Return ""
        ' A missing or NULL phone converts to "", which makes the ticket skip the phone line.
        Return Convert.ToString(BaseDatos.ObtenerValor("SELECT Telefono FROM Sucursales WHERE Id=@Id", BaseDatos.Param("@Id", cboSucursal.SelectedValue)))
    End Function

    Private Function Recortar(s As String, n As Integer) As String
        If String.IsNullOrEmpty(s) Then Return ""
        ' Example: a 40-character name with n 34 keeps 33 characters plus "…". Math.Max keeps at
        ' least one character when n is 1 or less.
        Return If(s.Length <= n, s, s.Substring(0, Math.Max(1, n - 1)) & "…")
    End Function

    Private Shared Function EsFormaCtaCte(nombre As String) As Boolean
        If String.IsNullOrEmpty(nombre) Then Return False
        ' Case-insensitive substring test: "Cuenta Corriente" and "Cta. Cte." both match, as does
        ' any other name containing "cta".
        Dim n = nombre.ToLowerInvariant() : Return n.Contains("corriente") OrElse n.Contains("cta")
    End Function

    ' Convierte valores de DataRow a Decimal de forma segura (Nothing / DBNull → 0).
    Private Function ValD(valor As Object) As Decimal
        If valor Is Nothing OrElse valor Is DBNull.Value Then Return 0
        ' Convert.ToDecimal throws on values it cannot convert, such as non-numeric text.
        Return Convert.ToDecimal(valor)
    End Function

End Class
