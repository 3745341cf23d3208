' Builds the Stock tab, which lists active products with their quantity, unit cost and sale price
' as of a chosen date, and opens a modal stock-history window for a single product.
' AgregarTabStockExistencias creates the shared fields dgvStockLista, txtStockListaBuscar and
' dtpStockFecha, then calls CargarStockExistencias. CargarStockExistencias queries the data, binds
' it to the grid and hands off to AplicarFiltroStockLista, which filters the bound table's
' DefaultView and recalculates the totals. Each rebinding raises DataBindingComplete, which runs
' FormatoStockLista. The loader and the filter both exit early until the tab has created the
' fields they read.
Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    ' ===== Gestión de Petshop =====

    ' -------------------------------------------------------
    ' Histórico de stock del producto elegido en una grilla.
    ' -------------------------------------------------------
    Private Sub VerHistoricoProductoSeleccionado(nombreGrilla As String)
        ' An unknown grid name returns silently, without showing a message.
        If Not grillas.ContainsKey(nombreGrilla) Then Exit Sub
        Dim g As DataGridView = grillas(nombreGrilla)
        ' The user gets a message instead of the window when there is no current row, the grid has
        ' no Id column, or the Id cell is null or DBNull.
        If g.CurrentRow Is Nothing OrElse Not g.Columns.Contains("Id") OrElse g.CurrentRow.Cells("Id").Value Is Nothing OrElse IsDBNull(g.CurrentRow.Cells("Id").Value) Then
            MessageBox.Show("Elegí un producto de la lista.", "Histórico", MessageBoxButtons.OK, MessageBoxIcon.Information) : Exit Sub
        End If
        Dim prodId As Integer = Convert.ToInt32(g.CurrentRow.Cells("Id").Value)
        Dim nom As String = ""
        ' The name is optional, so a grid without this column still opens the window with a header
        ' that reads only "Histórico:".
        If g.Columns.Contains("Descripcion producto") Then nom = Convert.ToString(g.CurrentRow.Cells("Descripcion producto").Value)
        VerHistoricoProducto(prodId, nom)
    End Sub

    Private Sub VerHistoricoProducto(prodId As Integer, nombreProd As String)
        ' The window is built fresh on every call and shown modally; the Dispose after ShowDialog
        ' releases it, because ShowDialog does not dispose the form when it closes.
        Dim win As New Form() With {.Text = "Histórico de stock", .ShowIcon = False, .StartPosition = FormStartPosition.CenterParent, .Size = New Size(940, 560), .MinimizeBox = False, .MaximizeBox = False, .FormBorderStyle = FormBorderStyle.Sizable, .BackColor = Color.White}
        Controles.AdaptarPantalla(win)
        ' ── Header verde ──
        Dim header As New Panel() With {.Dock = DockStyle.Top, .Height = 44, .BackColor = Color.FromArgb(0, 120, 90)}
        header.Controls.Add(New Label() With {.Text = "  Histórico:  " & nombreProd, .Dock = DockStyle.Fill, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI Semibold", 11.0!, FontStyle.Bold), .AutoEllipsis = True})
        Dim dgv As New DataGridView() With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None}
        EstiloGrillaPetShop(dgv)

        Dim gris As Color = Color.FromArgb(100, 116, 139)
        ' ── Barra de filtros ──
        Dim filtros As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 44, .BackColor = Color.White, .WrapContents = False, .Padding = New Padding(8, 8, 8, 4)}
        ' Small factory that makes the gray caption labels placed in front of each filter control.
        Dim lb As Func(Of String, Label) = Function(t) New Label() With {.Text = t, .AutoSize = True, .ForeColor = gris, .Margin = New Padding(0, 8, 4, 0)}

        Dim dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 110, .Margin = New Padding(0, 4, 0, 0)}
        ' By default the history covers the last year up to today.
        dtpDesde.Value = Date.Today.AddYears(-1)
        Dim dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 110, .Margin = New Padding(0, 4, 0, 0)}
        dtpHasta.Value = Date.Today
        Dim cboTipo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 120, .Margin = New Padding(0, 4, 0, 0)}
        cboTipo.Items.AddRange(New String() {"(Todos)", "Entrada", "Salida", "Ajuste", "Venta"})
        cboTipo.SelectedIndex = 0
        Dim cboSuc As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 160, .Margin = New Padding(0, 4, 0, 0)}
        Try
            Dim dtS As DataTable = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Sucursales WHERE Activa=1 ORDER BY Nombre")
            ' A row with Id 0 is inserted at the top before binding, so "(Todas)" is selected
            ' first and maps to no branch filter in aplicar. If loading fails, the combo stays
            ' empty and the branch filter is always null.
            Dim f = dtS.NewRow() : f("Id") = 0 : f("Nombre") = "(Todas)" : dtS.Rows.InsertAt(f, 0)
            cboSuc.DisplayMember = "Nombre" : cboSuc.ValueMember = "Id" : cboSuc.DataSource = dtS
        Catch
        End Try
        Dim txtBuscar As New TextBox() With {.Width = 180, .Margin = New Padding(6, 4, 0, 0), .Font = New Font("Segoe UI", 10.0!), .BorderStyle = BorderStyle.FixedSingle}

        filtros.Controls.Add(lb.Invoke("Desde:")) : filtros.Controls.Add(dtpDesde)
        filtros.Controls.Add(lb.Invoke("Hasta:")) : filtros.Controls.Add(dtpHasta)
        filtros.Controls.Add(lb.Invoke("Tipo:")) : filtros.Controls.Add(cboTipo)
        filtros.Controls.Add(lb.Invoke("Sucursal:")) : filtros.Controls.Add(cboSuc)
        filtros.Controls.Add(lb.Invoke("Buscar:")) : filtros.Controls.Add(txtBuscar)

        ' ── Pie: stock actual ──
        Dim footer As New Panel() With {.Dock = DockStyle.Bottom, .Height = 44, .BackColor = Color.FromArgb(245, 248, 250)}
        Dim lblStock As New Label() With {.Text = "", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight, .Font = New Font("Segoe UI Semibold", 12.0!, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 120, 90)}
        footer.Controls.Add(lblStock)
        Try
            ' Current stock is summed across all branches, and ISNULL yields 0 when the product
            ' has no branch rows. A failure leaves the footer label blank.
            Dim stockObj As Object = BaseDatos.ObtenerValor("SELECT ISNULL(SUM(StockActual),0) FROM ProductoStockSucursal WHERE ProductoId=@ProductoId", BaseDatos.Param("@ProductoId", prodId))
            Dim stockActual As Decimal = If(stockObj Is Nothing OrElse IsDBNull(stockObj), 0D, Convert.ToDecimal(stockObj))
            ' N0 shows no decimals and uses the culture's group separators; the trailing spaces
            ' keep the text off the right edge.
            lblStock.Text = "Stock actual: " & stockActual.ToString("N0") & "    "
        Catch
        End Try

        ' Each call queries the history again with the current filters, so every change to any
        ' filter, including each keystroke in the search box, runs a fresh query.
        Dim aplicar As System.Action = Sub()
            Dim pd As Date? = If(dtpDesde.Value.Year > 1900, CType(dtpDesde.Value.Date, Date?), Nothing)
            ' The upper date is moved to midnight of the following day; for example, a Hasta of
            ' the 10th is passed as the 11th at 00:00. A year of 1900 or earlier passes null
            ' instead.
            Dim ph As Date? = If(dtpHasta.Value.Year > 1900, CType(dtpHasta.Value.Date.AddDays(1), Date?), Nothing)
            Dim t = If(cboTipo.SelectedIndex > 0, cboTipo.Text, Nothing)
            ' Branch Id 0, the "(Todas)" row, or a missing value becomes a null branch filter.
            Dim s = If(cboSuc.SelectedValue IsNot Nothing AndAlso IsNumeric(cboSuc.SelectedValue) AndAlso CInt(cboSuc.SelectedValue) > 0, CInt(cboSuc.SelectedValue), CType(Nothing, Integer?))
            Dim historialData As DataTable = ModuloStockHistorial.ObtenerHistorial(prodId, pd, ph, t, s)
            Dim buscar As String = txtBuscar.Text.Trim()
            Dim filtrado As DataTable = historialData
            If buscar <> "" AndAlso historialData IsNot Nothing Then
                ' The free-text search runs in memory on the rows returned. Clone copies only the
                ' schema, and ImportRow copies each row that CoincideBusqueda accepts.
                filtrado = historialData.Clone()
                For Each r As DataRow In historialData.Rows
                    If ModuloStockHistorial.CoincideBusqueda(r, buscar) Then filtrado.ImportRow(r)
                Next
            End If
            dgv.DataSource = filtrado
            ' Rebinding regenerates the columns, so widths and alignment are set again after every
            ' assignment of DataSource.
            If dgv.Columns.Contains("Tipo") Then dgv.Columns("Tipo").FillWeight = 70
            If dgv.Columns.Contains("Detalle") Then dgv.Columns("Detalle").FillWeight = 280
            If dgv.Columns.Contains("Cantidad") Then
                dgv.Columns("Cantidad").FillWeight = 90
                dgv.Columns("Cantidad").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
            If dgv.Columns.Contains("Stock") Then
                dgv.Columns("Stock").FillWeight = 80
                dgv.Columns("Stock").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        End Sub
        Dim onFilterChange As System.Action = Sub() aplicar()
        ' All filter values are set before these handlers are attached, so building the controls
        ' does not trigger extra queries.
        AddHandler dtpDesde.ValueChanged, Sub(s, e) onFilterChange()
        AddHandler dtpHasta.ValueChanged, Sub(s, e) onFilterChange()
        AddHandler cboTipo.SelectedIndexChanged, Sub(s, e) onFilterChange()
        AddHandler cboSuc.SelectedIndexChanged, Sub(s, e) onFilterChange()
        AddHandler txtBuscar.TextChanged, Sub(s, e) onFilterChange()
        onFilterChange()  ' aplicar una vez (al crear la ventana)

        ' Docked controls added later take their edge first. The header therefore sits at the very
        ' top, the filter bar sits below it, the footer sits at the bottom and the grid fills the
        ' rest.
        win.Controls.Add(dgv)
        win.Controls.Add(footer)
        win.Controls.Add(filtros)
        win.Controls.Add(header)
        win.ShowDialog(Me)
        win.Dispose()
    End Sub

    Private Sub AgregarTabStockExistencias()
        ' Solo se crea tab si el usuario tiene permiso
        If Not Permisos.Puede("sec:Stock") Then Exit Sub
        Dim tp As New TabPage("Stock") With {.BackColor = Color.White}
        ' Barra superior
        Dim pnlSuperior As New Panel() With {.Dock = DockStyle.Top, .Height = 46, .BackColor = Color.FromArgb(245, 248, 250)}
        Dim btnAct As New Button() With {.Text = "Actualizar", .Location = New Point(12, 8), .Size = New Size(100, 30)}
        AplicarIconoBoton(btnAct, "actualizar", Color.FromArgb(20, 85, 115))
        AddHandler btnAct.Click, New EventHandler(Sub(a, b) CargarStockExistencias())
        pnlSuperior.Controls.Add(btnAct)

        Dim btnBuscarProd As New Button() With {
            .Text = "Buscar producto…", .Location = New Point(122, 8), .Size = New Size(150, 30),
            .BackColor = Color.FromArgb(0, 120, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat
        }
        ' The stock grid has no Id column: the chosen product filters it by description.
        AddHandler btnBuscarProd.Click, New EventHandler(Sub(a, b)
                                                             Dim d As String = ElegirProductoDialogo()
                                                             ' An empty result from the picker leaves the search
                                                             ' box unchanged. A non-empty result triggers
                                                             ' AplicarFiltroStockLista through TextChanged.
                                                             If d <> "" Then txtStockListaBuscar.Text = d
                                                         End Sub)
        pnlSuperior.Controls.Add(btnBuscarProd)
        Dim btnExp As New Button() With {.Text = "Excel", .Location = New Point(280, 8), .Size = New Size(86, 30), .BackColor = Color.FromArgb(88, 145, 70), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AplicarIconoBoton(btnExp, "backup", Color.White)
        AddHandler btnExp.Click, New EventHandler(Sub(a, b) ExportarDataGridView(dgvStockLista, "Stock"))
        pnlSuperior.Controls.Add(btnExp)

        ' ─ Fecha del stock a valorizar ─
        pnlSuperior.Controls.Add(New Label() With {.Text = "A la fecha:", .Location = New Point(376, 14), .AutoSize = True, .ForeColor = Color.FromArgb(100, 116, 139)})
        dtpStockFecha = New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Location = New Point(446, 10), .Width = 118, .Font = New Font("Segoe UI", 9.5!), .Value = Date.Today}
        ' Capping the date at today means the "today" branch in CargarStockExistencias runs only
        ' when today is selected.
        dtpStockFecha.MaxDate = Date.Today
        ' MinDate = fecha más antigua registrada (para no permitir fechas anteriores al historial)
        Try
            ' Takes the earliest date found among stock movements, receipts and sales. MIN ignores
            ' nulls, so the result is null only when all three tables are empty, and in that case
            ' MinDate is left unchanged.
            Dim fMin As Object = BaseDatos.ObtenerValor("SELECT MIN(f) FROM (SELECT MIN(Fecha) AS f FROM MovimientosStock UNION ALL SELECT MIN(Fecha) FROM Ingresos UNION ALL SELECT MIN(Fecha) FROM Ventas) t")
            If fMin IsNot Nothing AndAlso Not Convert.IsDBNull(fMin) Then
                Dim dMin As Date = Convert.ToDateTime(fMin).Date
                ' The check keeps MinDate from going past the MaxDate already set to today. Any
                ' error here is ignored and leaves the default range.
                If dMin <= Date.Today Then dtpStockFecha.MinDate = dMin
            End If
        Catch
        End Try
        ' Every date change reloads the whole list. The Hoy button below reloads only if the date
        ' was not already today, because setting the same value raises no ValueChanged.
        AddHandler dtpStockFecha.ValueChanged, Sub(s, e) CargarStockExistencias()
        pnlSuperior.Controls.Add(dtpStockFecha)
        Dim btnHoy As New Button() With {.Text = "Hoy", .Location = New Point(568, 9), .Size = New Size(52, 30), .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = Color.FromArgb(20, 85, 115)}
        AddHandler btnHoy.Click, Sub(s, e) dtpStockFecha.Value = Date.Today
        pnlSuperior.Controls.Add(btnHoy)
        ' Moving stock is shown only with its own permission, separate from the permission that
        ' shows the tab.
        If Permisos.Puede("btn:Stock:Mover") Then
            Dim btnMover As New Button With {.Text = "Mover stock", .Location = New Point(628, 8), .Size = New Size(124, 30),
                                             .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
            AplicarIconoBoton(btnMover, "stock", Color.White)
            AddHandler btnMover.Click, Sub() AbrirMoverStock()
            pnlSuperior.Controls.Add(btnMover)
        End If
        Dim btnHist As New Button With {.Text = "Histórico", .Location = New Point(760, 8), .Size = New Size(98, 30), .BackColor = Color.FromArgb(0, 120, 90), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AplicarIconoBoton(btnHist, "stock", Color.White)
        AddHandler btnHist.Click, Sub() VerHistoricoProductoDesdeStock()
        pnlSuperior.Controls.Add(btnHist)

        ' Buscador
        Dim pnlBuscar As New Panel() With {.Dock = DockStyle.Right, .Width = 260, .Padding = New Padding(0, 8, 10, 8)}
        ' Typing refilters the rows already loaded in memory, without querying the database again.
        txtStockListaBuscar = New TextBox() With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 9.5!), .BorderStyle = BorderStyle.FixedSingle}
        AddHandler txtStockListaBuscar.TextChanged, Sub(a, b) AplicarFiltroStockLista()
        pnlBuscar.Controls.Add(txtStockListaBuscar)
        pnlBuscar.Controls.Add(New Label() With {.Text = "Buscar:", .Dock = DockStyle.Left, .Width = 50, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(100, 116, 139)})
        pnlSuperior.Controls.Add(pnlBuscar)

        dgvStockLista = New DataGridView() With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None}
        EstiloGrillaPetShop(dgvStockLista)
        AddHandler dgvStockLista.DataBindingComplete, AddressOf FormatoStockLista

        ' Panel de totales
        Dim pnlKpi As New Panel() With {.Dock = DockStyle.Top, .Height = 78, .BackColor = Color.FromArgb(248, 250, 252), .Padding = New Padding(10, 6, 10, 6)}
        Dim tlp As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .BackColor = Color.Transparent}
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.34F))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        ' The KPI labels show a dash until the totals are recalculated after the first load.
        lblStockTotCosto.Text = "—" : lblStockMargen.Text = "—" : lblStockTotVenta.Text = "—"
        tlp.Controls.Add(CrearTarjetaKpi("COSTO BIEN TOTAL", lblStockTotCosto, Color.FromArgb(217, 119, 6)), 0, 0)
        tlp.Controls.Add(CrearTarjetaKpi("PRECIO VENTA TOTAL", lblStockTotVenta, Color.FromArgb(34, 130, 71)), 1, 0)
        tlp.Controls.Add(CrearTarjetaKpi("MARGEN %", lblStockMargen, Color.FromArgb(21, 101, 192)), 2, 0)
        pnlKpi.Controls.Add(tlp)

        ' Added in this order, the toolbar docks at the top, the KPI panel docks below it and the
        ' grid fills the rest.
        tp.Controls.Add(dgvStockLista)
        tp.Controls.Add(pnlKpi)
        tp.Controls.Add(pnlSuperior)
        tabs.TabPages.Add(tp)

        CargarStockExistencias()
    End Sub

    Private Sub CargarStockExistencias()
        If dgvStockLista Is Nothing Then Exit Sub
        Try
            ' Falls back to today when the date picker has not been created yet.
            Dim fechaCorte As Date = If(dtpStockFecha IsNot Nothing, dtpStockFecha.Value.Date, Date.Today)
            Dim esHoy As Boolean = (fechaCorte >= Date.Today)
            ' "Después" = día siguiente al elegido; se revierten los movimientos desde eso hasta ahora
            Dim desde As Date = fechaCorte.AddDays(1)

            ' Costo y precio de venta que regían a la fecha elegida, según el historial
            ' de cambios de precio del producto.
            'Nota: si aplica fórmula, el costo efectivo es Costo * (1 + ResultadoFormulaPorcentaje/100)
            Dim costoEx As String = "CAST(CASE WHEN ISNULL(p.AplicarFormula,1)=1 THEN p.Costo*(1+ISNULL(pr.ResultadoFormulaPorcentaje,0)/100.0) ELSE p.Costo END AS DECIMAL(18,2))"
            ' The today query ignores @Corte even though the parameter is always passed in the
            ' call below.
            Dim sql As String
            If esHoy Then
                ' Hoy: se usan los valores actuales (stock físico y precio efectivo).
                sql = "SELECT p.Descripcion AS Producto, ISNULL(c.Nombre,'Sin rubro') AS Rubro, ISNULL(pr.Nombre,'') AS Proveedor, " &
                      "ISNULL((SELECT SUM(x.StockActual) FROM ProductoStockSucursal x WHERE x.ProductoId=p.Id), p.StockActual) AS Cantidad, " &
                      costoEx & " AS [Costo bien], " &
                      "p.PrecioEfectivo AS [Precio venta] " &
                      "FROM Productos p LEFT JOIN Categorias c ON c.Id=p.CategoriaId LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId " &
                      "WHERE p.Activo=1 ORDER BY p.Descripcion"
            Else
                ' Fecha pasada: el stock y el costo se retrotraen.
                ' Stock a la fecha = stock físico actual, revirtiendo los movimientos de stock
                ' ocurridos después de la fecha elegida. Costo a la fecha = último precio fijado
                ' en o antes de la fecha elegida (desde el historial); si todavía no se había
                ' fijado ningún precio para ese momento, se usa el costo fijo actual del producto.
                ' El precio de venta a la fecha = último precio de venta fijado en o antes de la
                ' fecha elegida, o el precio efectivo actual si nunca se cambió.
                sql = "SELECT p.Descripcion AS Producto, ISNULL(c.Nombre,'Sin rubro') AS Rubro, ISNULL(pr.Nombre,'') AS Proveedor, " &
                      "ISNULL((SELECT SUM(x.StockActual) FROM ProductoStockSucursal x WHERE x.ProductoId=p.Id), p.StockActual) - " &
                      "ISNULL((SELECT SUM(m.StockNuevo - m.StockAnterior) FROM MovimientosStock m WHERE m.ProductoId=p.Id AND m.Fecha >= @Corte),0) AS Cantidad, " &
                      "CAST(ISNULL((SELECT h.CostoBien FROM HistorialPrecioProducto h WHERE h.ProductoId=p.Id AND h.Fecha < @Corte ORDER BY h.Fecha DESC, h.Id DESC LIMIT 1), " & costoEx & ") AS DECIMAL(18,2)) AS [Costo bien], " &
                      "CAST(ISNULL((SELECT h.PrecioVenta FROM HistorialPrecioProducto h WHERE h.ProductoId=p.Id AND h.Fecha < @Corte ORDER BY h.Fecha DESC, h.Id DESC LIMIT 1), p.PrecioEfectivo) AS DECIMAL(18,2)) AS [Precio venta] " &
                      "FROM Productos p LEFT JOIN Categorias c ON c.Id=p.CategoriaId LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId " &
                      "WHERE p.Activo=1 ORDER BY p.Descripcion"
            End If
            ' @Corte is the day after the chosen date. For the 10th, movements dated from the 11th
            ' at 00:00 onward are reversed, and price history dated before the 11th counts as in
            ' force. For example, a current stock of 50 with a +20 receipt and a -5 sale after the
            ' cutoff gives 50 - 15 = 35. With Costo 100, a formula result of 30% and
            ' AplicarFormula 1 or null, the fallback cost is 130.00.
            Dim dt As DataTable = BaseDatos.ObtenerTabla(sql, BaseDatos.Param("@Corte", desde))
            ' These are expression columns, so each row computes its total from its own values;
            ' for example, 35 × 130.00 gives 4550.00. The Contains checks avoid a duplicate-column
            ' error.
            If Not dt.Columns.Contains("Costo total") Then dt.Columns.Add("Costo total", GetType(Decimal), "[Cantidad] * [Costo bien]")
            If Not dt.Columns.Contains("Venta total") Then dt.Columns.Add("Venta total", GetType(Decimal), "[Cantidad] * [Precio venta]")
            dgvStockLista.DataSource = dt
            ' Reapplies the current search text to the new table, because the new table comes with
            ' an empty RowFilter.
            AplicarFiltroStockLista()
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el stock: " & ex.Message, "Stock", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Binding again (Mono does so when the tab's grid is first shown) regenerates the columns, so
    ' their settings are applied after every binding.
    Private Sub FormatoStockLista(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        ' The default FillWeight is 100, so 200 gives the product column twice the relative share
        ' of the width.
        If dgvStockLista.Columns.Contains("Producto") Then dgvStockLista.Columns("Producto").FillWeight = 200
        For Each k As String In {"Cantidad", "Costo bien", "Precio venta", "Costo total", "Venta total"}
            If dgvStockLista.Columns.Contains(k) Then dgvStockLista.Columns(k).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        For Each k As String In {"Costo bien", "Precio venta", "Costo total", "Venta total"}
            ' Only the money columns get two decimals; Cantidad keeps its default format and is
            ' only right-aligned.
            If dgvStockLista.Columns.Contains(k) Then dgvStockLista.Columns(k).DefaultCellStyle.Format = "N2"
        Next
    End Sub

    Private Sub AplicarFiltroStockLista()
        If dgvStockLista Is Nothing OrElse txtStockListaBuscar Is Nothing Then Exit Sub
        Dim dt As DataTable = TryCast(dgvStockLista.DataSource, DataTable)
        If dt Is Nothing Then Exit Sub
        ' Escapes the text for a RowFilter LIKE expression. Single quotes are doubled, and [, %
        ' and * are wrapped in brackets so they match literally; for example, "50%" becomes
        ' "50[%]" and "O'Brien" becomes "O''Brien".
        Dim txt As String = txtStockListaBuscar.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If txt = "" Then
            dt.DefaultView.RowFilter = ""
            RecalcularTotalesStock()
            Exit Sub
        End If
        Dim filtros As New List(Of String)
        For Each cn As String In {"Producto", "Rubro", "Proveedor"}
            ' Each column is converted to a string so LIKE can compare it, and a row is kept when
            ' the text appears in any of the three columns.
            If dt.Columns.Contains(cn) Then filtros.Add("Convert([" & cn & "],'System.String') LIKE '%" & txt & "%'")
        Next
        ' Filtering the DefaultView changes the rows the grid shows, because a grid bound to a
        ' DataTable displays that table's default view. The totals are recalculated after every
        ' filter change, whether the search is empty or not.
        If filtros.Count > 0 Then dt.DefaultView.RowFilter = String.Join(" OR ", filtros)
        RecalcularTotalesStock()
    End Sub

End Class
