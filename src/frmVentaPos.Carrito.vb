' Builds the point-of-sale cart and its client and pet selection. The two pickers, one for
' services from the in-memory list and one for a category's products loaded for the chosen branch,
' each open a modal search dialog and pass the picked item to AgregarProducto. AgregarProducto
' keeps _carrito and the grid dgv in step, one grid row per cart item at the same index. It merges
' repeats through a key kept in the Producto cell's Tag. Quantity edits and removals rely on that
' shared index, and each change ends in ActualizarTotal, which rebuilds the breakdown and total
' labels.
Imports System.ComponentModel
Imports System.Data.SQLite

Partial Public Class frmVentaPos
    Inherits Form

    ' -------- buscador y grilla del carrito --------

    ' ==================== selección / filtros ====================

    Private Sub SeleccionarServicio()
        ' The services are sorted once into a snapshot list, and every later filtering pass reads
        ' that snapshot. If the list is empty, only a message is shown and no dialog opens.
        Dim svcs = _productos.Where(Function(p) p.EsServicio).OrderBy(Function(p) p.Descripcion).ToList()
        If svcs.Count = 0 Then
            MessageBox.Show("No hay servicios cargados.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The dialog's handlers assign eleg; it stays Nothing unless the user confirms a
        ' selection.
        Dim eleg As ProdPos = Nothing

        Using f As New Form
            f.Text = "Agregar servicio" : f.ShowIcon = False : f.StartPosition = FormStartPosition.CenterParent
            f.FormBorderStyle = FormBorderStyle.Sizable : f.ClientSize = New Size(480, 480)
            f.BackColor = Color.White : f.Font = New Font("Segoe UI", 9.5F)

            Dim pnlH As New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = cAzulOsc}
            pnlH.Controls.Add(New Label With {.Text = "Servicios", .Dock = DockStyle.Fill, .ForeColor = Color.White,
                                              .Font = New Font("Segoe UI Semibold", 12, FontStyle.Bold),
                                              .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(14, 0, 0, 0)})

            Dim txtBus As New TextBox With {.Dock = DockStyle.Top, .Font = New Font("Segoe UI", 11), .BorderStyle = BorderStyle.FixedSingle}
            Dim lst As New ListBox With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10.5F), .IntegralHeight = False}

            Dim filtrar As Action(Of String) =
                Sub(txt)
                    ' The filter is a case-insensitive substring match. A Nothing or blank text
                    ' shows the whole list, so " BAÑO " becomes "baño" and matches "Baño y corte".
                    Dim t As String = (If(txt, "")).Trim().ToLowerInvariant()
                    Dim lista = If(t = "", svcs, svcs.Where(Function(p) p.Descripcion.ToLowerInvariant().Contains(t)).ToList())
                    lst.BeginUpdate() : lst.Items.Clear() : For Each s In lista : lst.Items.Add(s) : Next : lst.EndUpdate()
                    ' The first match is preselected so Enter (the AcceptButton) adds it without
                    ' touching the list.
                    If lst.Items.Count > 0 Then lst.SelectedIndex = 0
                End Sub

            ' The list is filled once before the handler is attached, so it opens populated.
            filtrar("")
            AddHandler txtBus.TextChanged, Sub() filtrar(txtBus.Text)

            Dim pBot As New Panel With {.Dock = DockStyle.Bottom, .Height = 52, .Padding = New Padding(8)}
            Dim bAg As New Button With {.Text = "Agregar", .Dock = DockStyle.Right, .Width = 120,
                                         .BackColor = cVerde, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
                                         .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
            bAg.FlatAppearance.BorderSize = 0
            Dim bCan As New Button With {.Text = "Cancelar", .Dock = DockStyle.Right, .Width = 100,
                                         .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0, 0, 8, 0)}
            ' DialogResult is set only when a row is selected. Pressing Enter on an empty list
            ' leaves the dialog open, and setting DialogResult closes the modal form.
            Dim elegir As Action = Sub() If lst.SelectedItem IsNot Nothing Then eleg = DirectCast(lst.SelectedItem, ProdPos) : f.DialogResult = DialogResult.OK
            AddHandler bAg.Click, Sub() elegir()
            AddHandler lst.DoubleClick, Sub() elegir()
            AddHandler bCan.Click, Sub() f.DialogResult = DialogResult.Cancel

            ' Right-docked controls stack from the edge in the order they are added: Agregar sits
            ' at the far right, then an 8-pixel gap, then Cancelar.
            pBot.Controls.Add(bAg) : pBot.Controls.Add(New Panel With {.Dock = DockStyle.Right, .Width = 8}) : pBot.Controls.Add(bCan)
            ' Docking is laid out from the last-added control: the header takes the top edge, the
            ' search box sits below it, the button panel takes the bottom and the list, added
            ' first, fills what remains.
            f.Controls.Add(lst) : f.Controls.Add(pBot) : f.Controls.Add(txtBus) : f.Controls.Add(pnlH)
            ' Focus goes to the search box once the dialog is shown, so typing filters at once.
            f.AcceptButton = bAg : AddHandler f.Shown, Sub() txtBus.Focus()

            ' The item is added only after OK with a chosen item. The Using block disposes the
            ' dialog either way.
            If f.ShowDialog(Me) = DialogResult.OK AndAlso eleg IsNot Nothing Then AgregarProducto(eleg)
        End Using
    End Sub

    Private Sub SeleccionarFarmacia()
        ' The first argument is the category name to look up, and the second is the title shown in
        ' the dialog and on each line's rubro.
        SeleccionarRubro("Farmacia", "Farmacia")
    End Sub
    Private Sub SeleccionarCollares()
        SeleccionarRubro("Collares", "Collares/Correas/Pretales")
    End Sub
    Private Sub SeleccionarJuguete()
        SeleccionarRubro("Juguete", "Juguetes")
    End Sub

    ''' Popup genérico: productos de UN rubro (por nombre de categoría), con búsqueda.
    Private Sub SeleccionarRubro(ByVal rubroNombre As String, ByVal titulo As String)
        ' A missing combo, a null value or DBNull all count as no branch chosen. The method stops
        ' before any query, because prices depend on the branch.
        Dim suc As Object = If(cboSucursal IsNot Nothing, cboSucursal.SelectedValue, Nothing)
        If suc Is Nothing OrElse IsDBNull(suc) Then
            MessageBox.Show("Elegí una sucursal.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        End If

        ' id de la categoría (filtrando por nombre, con fallback a todas)
        Dim catId As Object = BaseDatos.ObtenerValor("SELECT Id FROM Categorias WHERE Nombre=@N", BaseDatos.Param("@N", rubroNombre))
        ' If no category has the exact name, the first active category in alphabetical order whose
        ' name contains the text wins, ignoring case. For example "Juguete" matches "Juguetes y
        ' accesorios". Any error in this fallback is swallowed and leaves catId empty, which leads
        ' to the message below.
        If catId Is Nothing OrElse IsDBNull(catId) Then
            Try
                Dim todas = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Categorias WHERE Activa=1 ORDER BY Nombre")
                For Each r As DataRow In todas.Rows
                    If Convert.ToString(r("Nombre")).ToLowerInvariant().Contains(rubroNombre.ToLowerInvariant()) Then
                        catId = r("Id") : Exit For
                    End If
                Next
            Catch
            End Try
        End If
        If catId Is Nothing OrElse IsDBNull(catId) Then
            MessageBox.Show("No existe el rubro " & titulo & ".", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        End If

        ' productos físicos de ese rubro
        Dim lista As New List(Of ProdPos)
        Try
            ' The price comes from the branch's stock row and is 0 when that branch has none. When
            ' AplicarFormula is 1 or null, the cost is raised by the provider's percentage and
            ' rounded to 2 decimals: Costo 100 at 25% gives 125.00. Stock is read from
            ' Productos.StockActual, not from the branch row.
            Dim t = BaseDatos.ObtenerTabla(
                "SELECT p.Id, p.Descripcion, ISNULL(pss.PrecioVenta, 0) AS Precio, " &
                "ROUND(CASE WHEN ISNULL(p.AplicarFormula,1)=1 " &
                "THEN p.Costo*(1+ISNULL(pr.ResultadoFormulaPorcentaje,0)/100.0) " &
                "ELSE p.Costo END,2) AS Costo, " &
                "ISNULL(pr.Nombre,'') AS Proveedor, ISNULL(p.StockActual,0) AS Stock " &
                "FROM Productos p LEFT JOIN ProductoStockSucursal pss ON pss.ProductoId = p.Id AND pss.SucursalId = @Suc " &
                "LEFT JOIN Proveedores pr ON pr.Id = p.ProveedorId " &
                "WHERE p.Activo = 1 AND p.CategoriaId = @Cat " &
                "ORDER BY p.Descripcion",
                BaseDatos.Param("@Suc", suc), BaseDatos.Param("@Cat", Convert.ToInt32(catId)))
            For Each row As DataRow In t.Rows
                ' Grupo carries the provider name, and Rubro carries the display title that
                ' AgregarProducto later shows in lblUltimoItem.
                lista.Add(New ProdPos With {.Id = Convert.ToInt32(row("Id")),
                                             .Descripcion = Convert.ToString(row("Descripcion")),
                                             .Precio = ValD(row("Precio")), .Costo = ValD(row("Costo")),
                                             .EsServicio = False,
                                             .Grupo = Convert.ToString(row("Proveedor")),
                                             .Rubro = titulo,
                                             .Stock = If(IsDBNull(row("Stock")), 0, Convert.ToInt32(row("Stock")))})
            Next
        Catch ex As Exception
            ' Any load failure shows the exception message and aborts without opening the picker.
            MessageBox.Show("No se pudo cargar " & titulo & ": " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error) : Return
        End Try
        If lista.Count = 0 Then
            MessageBox.Show("No hay productos en el rubro " & titulo & ".", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        End If

        ' búsqueda contextual (popup) dentro del rubro
        Dim eleg As ProdPos = Nothing
        Using f As New Form
            f.Text = "Agregar de " & titulo : f.ShowIcon = False : f.StartPosition = FormStartPosition.CenterParent
            f.FormBorderStyle = FormBorderStyle.Sizable : f.ClientSize = New Size(540, 520)
            f.BackColor = Color.White : f.Font = New Font("Segoe UI", 9.5F)

            Dim pnlH As New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = cAzulOsc}
            pnlH.Controls.Add(New Label With {.Text = titulo, .Dock = DockStyle.Fill, .ForeColor = Color.White,
                                              .Font = New Font("Segoe UI Semibold", 12, FontStyle.Bold),
                                              .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(14, 0, 0, 0)})

            Dim txtBus As New TextBox With {.Dock = DockStyle.Top, .Font = New Font("Segoe UI", 11), .BorderStyle = BorderStyle.FixedSingle}
            Dim lst As New ListBox With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10.5F), .IntegralHeight = False}

            Dim filtrar As Action(Of String) =
                Sub(txt)
                    Dim t As String = (If(txt, "")).Trim().ToLowerInvariant()
                    ' The filter matches the service picker's: a case-insensitive substring over
                    ' the already loaded list, with no new query per keystroke.
                    Dim items = If(t = "", lista, lista.Where(Function(p) p.Descripcion.ToLowerInvariant().Contains(t)).ToList())
                    lst.BeginUpdate() : lst.Items.Clear() : For Each s In items : lst.Items.Add(s) : Next : lst.EndUpdate()
                    If lst.Items.Count > 0 Then lst.SelectedIndex = 0
                End Sub
            filtrar("")
            AddHandler txtBus.TextChanged, Sub() filtrar(txtBus.Text)

            Dim pBot As New Panel With {.Dock = DockStyle.Bottom, .Height = 52, .Padding = New Padding(8)}
            Dim bAg As New Button With {.Text = "Agregar", .Dock = DockStyle.Right, .Width = 120,
                                         .BackColor = cVerde, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
                                         .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
            bAg.FlatAppearance.BorderSize = 0
            Dim bCan As New Button With {.Text = "Cancelar", .Dock = DockStyle.Right, .Width = 100,
                                         .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0, 0, 8, 0)}
            Dim elegir As Action = Sub() If lst.SelectedItem IsNot Nothing Then eleg = DirectCast(lst.SelectedItem, ProdPos) : f.DialogResult = DialogResult.OK
            AddHandler bAg.Click, Sub() elegir()
            AddHandler lst.DoubleClick, Sub() elegir()
            AddHandler bCan.Click, Sub() f.DialogResult = DialogResult.Cancel

            pBot.Controls.Add(bAg) : pBot.Controls.Add(New Panel With {.Dock = DockStyle.Right, .Width = 8}) : pBot.Controls.Add(bCan)
            f.Controls.Add(lst) : f.Controls.Add(pBot) : f.Controls.Add(txtBus) : f.Controls.Add(pnlH)
            f.AcceptButton = bAg : AddHandler f.Shown, Sub() txtBus.Focus()

            ' The selection enters the cart through the same path as services.
            If f.ShowDialog(Me) = DialogResult.OK AndAlso eleg IsNot Nothing Then AgregarProducto(eleg)
        End Using
    End Sub

    ' ==================== carrito (grilla) ====================

    Private Sub AgregarProducto(ByVal p As ProdPos)
        ' A price of zero or less needs confirmation; any answer other than Yes drops the item.
        If p.Precio <= 0D AndAlso MessageBox.Show(p.Descripcion & vbCrLf & "no tiene precio en esta sucursal ($0)." &
            vbCrLf & vbCrLf & "¿Agregar igual?", "Precio en cero",
            MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return

        ' The prefix keeps a service and a product with the same Id apart: service 7 is "S7" and
        ' product 7 is "P7".
        Dim key As String = (If(p.EsServicio, "S", "P")) & p.Id.ToString()
        Dim existente = _carrito.FirstOrDefault(Function(x) x.Clave = key)
        ' A repeated item only gains one unit. Every grid row whose Tag holds the key gets the new
        ' quantity and subtotal.
        If existente IsNot Nothing Then
            existente.Cantidad += 1
            For Each r As DataGridViewRow In dgv.Rows
                If Convert.ToString(r.Cells("Producto").Tag) = key Then
                    r.Cells("Cantidad").Value = existente.Cantidad
                    r.Cells("Subtotal").Value = "$" & existente.Subtotal.ToString("N2")
                End If
            Next
        Else
            Dim it As New ItemPos With {.RefId = p.Id, .EsServicio = p.EsServicio, .Descripcion = p.Descripcion,
                                        .Precio = p.Precio, .Costo = p.Costo, .Cantidad = 1}
            ' The cart item and the grid row are appended together, so row i and _carrito(i) refer
            ' to the same item. CarritoCantidadCambiada and CarritoClick depend on this.
            _carrito.Add(it)
            Dim i = dgv.Rows.Add() : With dgv.Rows(i)
                .Cells("Producto").Value = p.Descripcion : .Cells("Producto").Tag = key : .Cells("Cantidad").Value = 1
                ' Only services that do not control stock leave the cell blank. Everything else
                ' shows its stock, in red when it is zero or below.
                If p.EsServicio AndAlso Not p.ControlaStock Then
                    .Cells("Stock").Value = "" 'SERVICIOS SIN STOCK
                Else
                    .Cells("Stock").Value = p.Stock
                    If p.Stock <= 0 Then .Cells("Stock").Style.ForeColor = Color.FromArgb(200, 35, 35)
                End If
                .Cells("Precio").Value = "$" & p.Precio.ToString("N2")
                ' At quantity 1 the subtotal equals the price.
                .Cells("Subtotal").Value = "$" & p.Precio.ToString("N2") : .Cells("Quitar").Value = "✕"
            End With
        End If
        ' ↓↓↓ MOVER VISTA AL ÚLTIMO ITEM (siempre al final, fuera del If/Else) ↓↓↓
        If dgv.Rows.Count > 0 Then
            ' The last row is selected and scrolled into view after both a merge and a new line.
            dgv.ClearSelection()
            dgv.Rows(dgv.Rows.Count - 1).Selected = True
            dgv.FirstDisplayedScrollingRowIndex = dgv.Rows.Count - 1
        End If

        If lblUltimoItem IsNot Nothing Then
            ' Services are labelled "Servicio", and products without a rubro fall back to
            ' "Producto".
            Dim rubroTxt As String = If(p.EsServicio, "Servicio",
                                   If(String.IsNullOrEmpty(p.Rubro), "Producto", p.Rubro))
            lblUltimoItem.Text = "➕ " & p.Descripcion & "   ·   Rubro: " & rubroTxt
        End If

        ActualizarTotal()
        ' The search text is selected so the next typing or scan replaces it.
        If txtBuscar IsNot Nothing Then txtBuscar.Focus() : txtBuscar.SelectAll()
    End Sub

    Private Sub CarritoCantidadCambiada(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' Header clicks (row -1) and edits in any other column are ignored.
        If e.RowIndex < 0 OrElse e.ColumnIndex <> dgv.Columns("Cantidad").Index Then Return
        Dim q As Integer
        ' Text that is not a number, or a number of zero or less, is rejected and the previous
        ' quantity is written back into the cell. A returned ("Cambio") line shows its quantity
        ' as positive and keeps it negative in the cart.
        If Integer.TryParse(Convert.ToString(dgv.Rows(e.RowIndex).Cells("Cantidad").Value), q) AndAlso q > 0 Then
            ' The cart item is found by the edited row's index, which relies on the row-for-item
            ' alignment.
            _carrito(e.RowIndex).Cantidad = If(_carrito(e.RowIndex).EsDevolucion, -q, q)
        Else
            q = Math.Abs(_carrito(e.RowIndex).Cantidad)
            dgv.Rows(e.RowIndex).Cells("Cantidad").Value = q
        End If
        ' The subtotal cell is rewritten from the item itself, so it reflects the sign kept in the
        ' cart.
        dgv.Rows(e.RowIndex).Cells("Subtotal").Value = "$" & _carrito(e.RowIndex).Subtotal.ToString("N2")
        ActualizarTotal()
    End Sub

    Private Sub CarritoClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' Removing at the same index from both collections keeps them aligned.
        If e.RowIndex < 0 OrElse e.ColumnIndex <> dgv.Columns("Quitar").Index Then Return
        _carrito.RemoveAt(e.RowIndex) : dgv.Rows.RemoveAt(e.RowIndex) : ActualizarTotal()
    End Sub

    Private Sub ActualizarTotal()
        ' The subtotal is the sum of item subtotals; the discount comes off it, and a result below
        ' zero is clamped to 0. Both surcharges are computed on that base, and the total is base
        ' plus surcharges. For example, 1000 minus 100 gives 900, and with surcharges summing to
        ' 45 the total is 945.00.
        Dim subtotal As Decimal = _carrito.Sum(Function(x) x.Subtotal)
        Dim desc As Decimal = DescuentoValor(subtotal)
        Dim baseC As Decimal = subtotal - desc : If baseC < 0 Then baseC = 0D
        Dim rec As Decimal = RecargoManualValor(baseC)
        Dim recT As Decimal = RecargoFormaPago(baseC) + rec

        ' Desglose de precios en una sola línea
        Dim partes As New List(Of String)
        partes.Add("Subtotal: $ " & subtotal.ToString("N2"))
        If desc > 0D Then partes.Add("−Desc: $ " & desc.ToString("N2"))
        ' A negative discount value is shown as a positive adjustment.
        If desc < 0D Then partes.Add("+Ajuste: $ " & Math.Abs(desc).ToString("N2"))
        If recT <> 0D Then partes.Add("+Recargo: $ " & recT.ToString("N2"))

        ' The breakdown line stays empty unless there is a discount, an adjustment or a surcharge.
        lblRecargo.Text = If(desc <> 0D OrElse recT <> 0D,
                             String.Join("    ", partes), "")
        lblTotal.Text = "TOTAL: $ " & (baseC + recT).ToString("N2")
    End Sub

    ' ==================== cliente / mascota ====================

    Private Sub ClienteTextoCambiado(ByVal sender As Object, ByVal e As EventArgs)
        Dim k As String = txtCliente.Text.Trim()
        ' Only an exact match of the trimmed text in _clientesLookup selects a client, so any
        ' other edit clears _clienteIdSel to Nothing.
        Dim idN As Integer : If _clientesLookup.TryGetValue(k, idN) Then _clienteIdSel = idN Else _clienteIdSel = Nothing
        RefrescarMascotasSiCambio()
    End Sub

    Private Sub BuscarCliente()
        Using f As New frmBuscarCliente()
            ' Cancelling leaves the current client and pet unchanged.
            If f.ShowDialog(Me) <> DialogResult.OK Then Return

            ' opción "Sin cliente"
            If f.SinCliente Then
                ' The "Sin cliente" choice clears the client and pet instead of selecting one.
                LimpiarClienteMascota()
                Return
            End If

            If f.ClienteId.HasValue Then
                txtCliente.Text = f.ClienteTexto
                _clienteIdSel = f.ClienteId
                ' The pets are refreshed before the pet is assigned, so the combo holds that
                ' client's pets. If the assignment fails, the error is ignored and the combo keeps
                ' whatever the refresh left.
                RefrescarMascotasSiCambio()
                If f.MascotaId.HasValue AndAlso cboMascota IsNot Nothing Then
                    Try
                        cboMascota.SelectedValue = f.MascotaId.Value
                    Catch
                    End Try
                End If
                ' The display is updated only when a client was returned.
                ActualizarDisplayCliMasc()
            End If
        End Using
    End Sub

End Class
