' Builds and drives the Stock tab: a toolbar, a filter row and a read-only grid of stock
' movements. Every filter change calls CargarMovimientosStock, which turns the date range,
' category, type and product into a WHERE clause and runs either a detail query or a per-product
' summary query. It then binds the result, formats the columns, totals entries and exits, and
' reapplies the text search. AplicarFiltroTextoStock narrows the loaded rows in memory through the
' DataView RowFilter, and RecalcularTotalesStock sums cost and sale over the rows of dgvStockLista
' that pass that kind of filter. The history and move-stock actions reuse the grid selection and
' filters, and the move action reloads the views after a confirmed move.
Imports System.Data.SQLite
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports JalnoLin

Partial Public Class frmPrincipal
    Inherits Form

    Private Sub RecalcularTotalesStock()
        Dim dt = TryCast(dgvStockLista.DataSource, DataTable)
        ' Without a bound table that has the cost column there is nothing to sum, so all three
        ' labels show a dash.
        If dt Is Nothing OrElse Not dt.Columns.Contains("Costo total") Then
            lblStockTotCosto.Text = "—"
            lblStockMargen.Text = "—"
            lblStockTotVenta.Text = "—"
            Return
        End If
        ' Mismo resumen que la grilla (filtros del query); si la búsqueda es solo en pantalla, respetar ese filtro del DataView.
        Try
            ' An empty RowFilter makes Compute sum every row.
            Dim filtro As String = dt.DefaultView.RowFilter
            Dim sumaCosto = dt.Compute("SUM([Costo total])", filtro)
            Dim sumaVenta = dt.Compute("SUM([Venta total])", filtro)
            ' SUM over zero matching rows returns DBNull, which is shown as 0.00 rather than
            ' raising an error.
            Dim costo As Decimal = If(sumaCosto Is Nothing OrElse sumaCosto Is DBNull.Value, 0D, Convert.ToDecimal(sumaCosto))
            Dim venta As Decimal = If(sumaVenta Is Nothing OrElse sumaVenta Is DBNull.Value, 0D, Convert.ToDecimal(sumaVenta))
            lblStockTotCosto.Text = "$ " & costo.ToString("N2")
            lblStockTotVenta.Text = "$ " & venta.ToString("N2")
            ' The margin is taken on cost. For example, cost 200 and sale 250 give
            ' (250-200)/200*100 = 25.0 %. A cost of zero would divide by zero, so it shows a dash
            ' instead.
            If costo > 0D Then
                lblStockMargen.Text = Math.Round(((venta - costo) / costo * 100D), 1).ToString("N1") & " %"
            Else
                lblStockMargen.Text = "—"
            End If
        Catch
            ' Compute can throw on a filter or column type it cannot evaluate; the totals then
            ' fall back to dashes instead of showing stale figures.
            lblStockTotCosto.Text = "—"
            lblStockMargen.Text = "—"
            lblStockTotVenta.Text = "—"
        End Try
    End Sub

    Private Sub AgregarTabStock()
        ' Without this permission no tab is built and dgvStock stays Nothing, so
        ' CargarMovimientosStock returns at its first guard.
        If Not Permisos.Puede("sec:Stock") Then Return
        Dim tab As New TabPage("Stock") With {.BackColor = Color.White}

        Dim top As New Panel With {.Dock = DockStyle.Top, .Height = 46, .BackColor = Color.FromArgb(245, 248, 250)}
        Dim btnAct As New Button With {.Text = "Actualizar", .Location = New Point(12, 8), .Size = New Size(100, 30)}
        AplicarIconoBoton(btnAct, "actualizar", Color.FromArgb(20, 85, 115))
        AddHandler btnAct.Click, Sub() CargarMovimientosStock()
        top.Controls.Add(btnAct)
        ' The move button exists only with its own permission. The Excel button keeps its fixed
        ' position either way.
        If Permisos.Puede("btn:Stock:Mover") Then
            Dim btnMover As New Button With {.Text = "Mover stock", .Location = New Point(122, 8), .Size = New Size(124, 30),
                                             .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
            AplicarIconoBoton(btnMover, "stock", Color.White)
            AddHandler btnMover.Click, Sub() AbrirMoverStock()
            top.Controls.Add(btnMover)
        End If
        Dim btnXls As New Button With {.Text = "Excel", .Location = New Point(256, 8), .Size = New Size(86, 30),
                                         .BackColor = Color.FromArgb(88, 145, 70), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AplicarIconoBoton(btnXls, "backup", Color.White)
        AddHandler btnXls.Click, Sub() ExportarDataGridView(dgvStock, "Exportar stock")
        top.Controls.Add(btnXls)


        top.Controls.Add(New Label With {.Text = "Vista:", .Location = New Point(356, 14), .AutoSize = True, .ForeColor = Color.FromArgb(100, 116, 139)})
        cboStockVista = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(402, 10), .Width = 196, .Font = New Font("Segoe UI", 9.5F)}
        cboStockVista.Items.AddRange(New Object() {"Detalle de movimientos", "Resumen por producto"})
        ' The initial selection is set before the handler is attached, so it does not trigger a
        ' load while the rest of the tab is still unbuilt.
        cboStockVista.SelectedIndex = 0
        AddHandler cboStockVista.SelectedIndexChanged, Sub() CargarMovimientosStock()
        top.Controls.Add(cboStockVista)


        Dim btnHist As New Button With {.Text = "Histórico", .Location = New Point(606, 8), .Size = New Size(98, 30), .BackColor = Color.FromArgb(0, 120, 90), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AplicarIconoBoton(btnHist, "stock", Color.White)
        AddHandler btnHist.Click, Sub() VerHistoricoProductoDesdeStock()
        top.Controls.Add(btnHist)

        lblStockTotales = New Label With {.Dock = DockStyle.Right, .Width = 300, .TextAlign = ContentAlignment.MiddleRight, .Padding = New Padding(0, 0, 14, 0), .Font = New Font("Segoe UI Semibold", 9.5F), .ForeColor = Color.FromArgb(20, 45, 75), .Text = ""}
        top.Controls.Add(lblStockTotales)

        Dim pnlBuscar As New Panel With {.Dock = DockStyle.Right, .Width = 240, .Padding = New Padding(0, 8, 8, 8)}
        txtBuscarStock = New TextBox With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 9.5F), .BorderStyle = BorderStyle.FixedSingle}
        AddHandler txtBuscarStock.TextChanged, Sub() AplicarFiltroTextoStock()
        pnlBuscar.Controls.Add(txtBuscarStock)
        pnlBuscar.Controls.Add(New Label With {.Text = "Buscar:", .Dock = DockStyle.Left, .Width = 50, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(100, 116, 139)})
        top.Controls.Add(pnlBuscar)

        Dim filt As New Panel With {.Dock = DockStyle.Top, .Height = 42, .BackColor = Color.White, .Padding = New Padding(12, 0, 12, 0)}
        filt.Controls.Add(New Label With {.Text = "Desde:", .Location = New Point(2, 12), .AutoSize = True, .ForeColor = Color.FromArgb(100, 116, 139)})
        dtpStockDesde = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Location = New Point(54, 8), .Width = 110}
        ' The default range covers the last year up to today.
        dtpStockDesde.Value = DateTime.Today.AddYears(-1)
        filt.Controls.Add(dtpStockDesde)
        filt.Controls.Add(New Label With {.Text = "Hasta:", .Location = New Point(178, 12), .AutoSize = True, .ForeColor = Color.FromArgb(100, 116, 139)})
        dtpStockHasta = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Location = New Point(228, 8), .Width = 110}
        dtpStockHasta.Value = DateTime.Today
        filt.Controls.Add(dtpStockHasta)

        filt.Controls.Add(New Label With {.Text = "Rubro:", .Location = New Point(356, 12), .AutoSize = True, .ForeColor = Color.FromArgb(100, 116, 139)})
        cboStockRubro = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(404, 8), .Width = 170}
        filt.Controls.Add(cboStockRubro)
        filt.Controls.Add(New Label With {.Text = "Tipo:", .Location = New Point(588, 12), .AutoSize = True, .ForeColor = Color.FromArgb(100, 116, 139)})
        cboStockTipo = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(628, 8), .Width = 130}
        filt.Controls.Add(cboStockTipo)

        filt.Controls.Add(New Label With {.Text = "Producto:", .Location = New Point(772, 12), .AutoSize = True, .ForeColor = Color.FromArgb(100, 116, 139)})
        cboStockProducto = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(838, 8), .Width = 240}
        filt.Controls.Add(cboStockProducto)

        cboStockRubro.Items.Add("(Todos los rubros)")
        Try
            ' If the category query fails, the combo keeps only the "all" entry, and index 0 still
            ' means no category filter.
            Dim rubros = BaseDatos.ObtenerTabla("SELECT Nombre FROM Categorias WHERE Activa=1 ORDER BY Nombre")
            For Each r As DataRow In rubros.Rows
                cboStockRubro.Items.Add(Convert.ToString(r("Nombre")))
            Next
        Catch
        End Try
        cboStockRubro.SelectedIndex = 0
        cboStockTipo.Items.AddRange(New Object() {"(Todos)", "Entrada", "Salida", "Ajuste", "Venta"})
        cboStockTipo.SelectedIndex = 0
        Try
            Dim productos = BaseDatos.ObtenerTabla("SELECT Id, Descripcion AS Texto FROM Productos WHERE Activo=1 ORDER BY Descripcion")
            ' The "all products" row gets Id 0 and is placed first. CargarMovimientosStock treats
            ' any Id of 0 or less as no product filter.
            Dim rowTodos = productos.NewRow()
            rowTodos("Id") = 0
            rowTodos("Texto") = "(Todos los productos)"
            productos.Rows.InsertAt(rowTodos, 0)
            cboStockProducto.DisplayMember = "Texto"
            cboStockProducto.ValueMember = "Id"
            cboStockProducto.DataSource = productos
            cboStockProducto.SelectedIndex = 0
        Catch
        End Try

        ' These handlers are attached only after every combo has its items and initial selection,
        ' because setting DataSource and SelectedIndex raises change events.
        AddHandler cboStockProducto.SelectedIndexChanged, Sub() CargarMovimientosStock()
        AddHandler dtpStockDesde.ValueChanged, Sub() CargarMovimientosStock()
        AddHandler dtpStockHasta.ValueChanged, Sub() CargarMovimientosStock()
        AddHandler cboStockRubro.SelectedIndexChanged, Sub() CargarMovimientosStock()
        AddHandler cboStockTipo.SelectedIndexChanged, Sub() CargarMovimientosStock()

        dgvStock = New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = True,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None
        }
        EstiloGrillaPetShop(dgvStock)
        ' A double-click on the column header arrives with RowIndex -1 and is ignored.
        AddHandler dgvStock.CellDoubleClick, Sub(s, e)
                                                 If e.RowIndex < 0 Then Exit Sub
                                                 VerHistoricoProductoDesdeStock()
                                             End Sub

        ' The grid is added first and the top panel last. Docking lays out the last-added control
        ' first, so the toolbar sits at the very top, the filter row below it, and the grid fills
        ' the rest.
        tab.Controls.Add(dgvStock)
        tab.Controls.Add(filt)
        tab.Controls.Add(top)
        tabs.TabPages.Add(tab)
        ' The first load runs once, after the grid and every filter control exist.
        CargarMovimientosStock()
    End Sub

    Private Sub CargarMovimientosStock()
        ' This guard covers handlers that fire before the grid exists and the case where the tab
        ' was never built.
        If dgvStock Is Nothing Then Return
        Dim desde As String = dtpStockDesde.Value.Date.ToString("yyyy-MM-dd")
        ' The upper bound is the day after "Hasta", compared with a strict "<". A "Hasta" of 10/03
        ' becomes the 11th, so movements late on the 10th are still included.
        Dim hasta As String = dtpStockHasta.Value.Date.AddDays(1).ToString("yyyy-MM-dd")

        Dim cond As New List(Of String)
        Dim pars As New List(Of SQLiteParameter)
        cond.Add("m.Fecha >= '" & desde & "'")
        cond.Add("m.Fecha < '" & hasta & "'")
        ' Index 0 is the "all" entry in both the category and type combos, so only a real choice
        ' adds a condition and its parameter.
        If cboStockRubro.SelectedIndex > 0 Then
            cond.Add("c.Nombre = @rubro")
            pars.Add(BaseDatos.Param("@rubro", Convert.ToString(cboStockRubro.SelectedItem)))
        End If
        If cboStockTipo.SelectedIndex > 0 Then
            cond.Add("m.Tipo = @tipo")
            pars.Add(BaseDatos.Param("@tipo", Convert.ToString(cboStockTipo.SelectedItem)))
        End If
        Dim filtroPid As Integer = 0
        ' When the product list failed to load, or a DBNull value is selected, filtroPid stays 0
        ' and no product condition is added.
        If cboStockProducto IsNot Nothing AndAlso cboStockProducto.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboStockProducto.SelectedValue) Then filtroPid = Convert.ToInt32(cboStockProducto.SelectedValue)
        If filtroPid > 0 Then cond.Add("m.ProductoId = " & filtroPid)

        ' With a single product the detail rows read oldest first, like a ledger. Otherwise the
        ' newest movements come first. The order is used only by the detail query.
        Dim orden As String = If(filtroPid > 0, "ORDER BY m.Fecha ASC, m.Id ASC", "ORDER BY m.Fecha DESC, m.Id DESC")
        ' Index 1 is "Resumen por producto".
        Dim esResumen As Boolean = (cboStockVista IsNot Nothing AndAlso cboStockVista.SelectedIndex = 1)

        Dim sql As String
        ' Salidas counts both "Salida" and "Venta". "Ajuste" rows count toward Movimientos but
        ' toward neither Entradas nor Salidas. When a product has no branch rows, the branch sum
        ' is NULL and the product's own StockActual is used.
        If esResumen Then
            ' Resumen por producto: una fila por producto con entradas/salidas acumuladas del período + stock actual en sucursales.
            sql = "SELECT TOP 2000 " &
                  "p.Descripcion AS Producto, " &
                  "c.Nombre AS Rubro, " &
                  "SUM(CASE WHEN m.Tipo='Entrada' THEN m.Cantidad ELSE 0 END) AS Entradas, " &
                  "SUM(CASE WHEN m.Tipo IN ('Salida','Venta') THEN m.Cantidad ELSE 0 END) AS Salidas, " &
                  "COUNT(*) AS Movimientos, " &
                  "ISNULL((SELECT SUM(ps.StockActual) FROM ProductoStockSucursal ps WHERE ps.ProductoId=p.Id), p.StockActual) AS [Stock actual] " &
                  "FROM MovimientosStock m LEFT JOIN Productos p ON p.Id=m.ProductoId LEFT JOIN Categorias c ON c.Id=p.CategoriaId " &
                  "WHERE " & String.Join(" AND ", cond) & " " &
                  "GROUP BY p.Id, p.Descripcion, c.Nombre, p.StockActual " &
                  "ORDER BY p.Descripcion"
        Else
            sql = "SELECT TOP 2000 " &
                  "m.Fecha, c.Nombre AS Rubro, p.Descripcion AS Producto, m.Tipo, m.Cantidad, " &
                  "m.StockAnterior AS [Stock anterior], m.StockNuevo AS [Stock nuevo], " &
                  "s.Nombre AS Sucursal, m.Motivo, u.Nombre AS Usuario " &
                  "FROM MovimientosStock m LEFT JOIN Productos p ON p.Id=m.ProductoId " &
                  "LEFT JOIN Categorias c ON c.Id=p.CategoriaId " &
                  "LEFT JOIN Sucursales s ON s.Id=m.SucursalId LEFT JOIN Usuarios u ON u.Id=m.UsuarioId " &
                  "WHERE " & String.Join(" AND ", cond) & " " & orden
        End If

        Try
            Dim dt = BaseDatos.ObtenerTabla(sql, pars.ToArray())
            dgvStock.DataSource = dt
            ' Only the detail view has a Fecha column. The loop below likewise right-aligns only
            ' the numeric columns the current view actually returns.
            If dgvStock.Columns.Contains("Fecha") Then dgvStock.Columns("Fecha").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
            For Each col As String In {"Cantidad", "Stock anterior", "Stock nuevo", "Entradas", "Salidas", "Movimientos", "Stock actual"}
                If dgvStock.Columns.Contains(col) Then dgvStock.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            Next
            ' FillWeight defaults to 100, so Producto gets about 1.8 times the width of a default
            ' column and Motivo 1.5 times.
            If dgvStock.Columns.Contains("Producto") Then dgvStock.Columns("Producto").FillWeight = 180
            If dgvStock.Columns.Contains("Motivo") Then dgvStock.Columns("Motivo").FillWeight = 150
            ' Totals are taken over every loaded row, not over the rows left by the text search.
            ' Searching therefore does not change the label.
            Dim totEnt As Decimal = 0D, totSal As Decimal = 0D
            If esResumen Then
                For Each r As DataRow In dt.Rows
                    totEnt += Convert.ToDecimal(r("Entradas"))
                    totSal += Convert.ToDecimal(r("Salidas"))
                Next
            Else
                For Each r As DataRow In dt.Rows
                    Dim t As String = Convert.ToString(r("Tipo"))
                    ' In the detail view a NULL quantity counts as 0. Tipo values other than
                    ' Entrada, Salida and Venta, such as Ajuste, are left out of both totals.
                    Dim c As Decimal = If(IsDBNull(r("Cantidad")), 0D, Convert.ToDecimal(r("Cantidad")))
                    If t = "Entrada" Then
                        totEnt += c
                    ElseIf t = "Salida" OrElse t = "Venta" Then
                        totSal += c
                    End If
                Next
            End If
            If lblStockTotales IsNot Nothing Then
                lblStockTotales.Text = "Entradas: " & totEnt.ToString("N0") & "    Salidas: " & totSal.ToString("N0")
            End If
            ' Each load binds a new table with an empty RowFilter, so the search box text is
            ' reapplied to keep the view consistent with it.
            AplicarFiltroTextoStock()
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar los movimientos: " & ex.Message, "Stock", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AplicarFiltroTextoStock()
        If dgvStock Is Nothing OrElse txtBuscarStock Is Nothing Then Exit Sub
        Dim dt = TryCast(dgvStock.DataSource, DataTable)
        If dt Is Nothing Then Exit Sub
        ' Single quotes are doubled for the filter's string literal, and "[", "%" and "*" are
        ' wrapped in brackets so LIKE matches them literally. For example, "50%" becomes "50[%]".
        Dim txt As String = txtBuscarStock.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If txt = "" Then
            dt.DefaultView.RowFilter = ""
            Exit Sub
        End If
        Dim parts As New List(Of String)
        For Each col As String In {"Producto", "Rubro", "Tipo", "Sucursal", "Motivo", "Usuario"}
            If dt.Columns.Contains(col) Then
                ' Each column is converted to text so that numeric or NULL values can be matched
                ' with LIKE. Columns missing from the current view, such as Sucursal in the
                ' summary, are skipped.
                parts.Add("Convert([" & col & "],'System.String') LIKE '%" & txt & "%'")
            End If
        Next
        ' If none of the columns exist, the previous RowFilter is left as it was.
        If parts.Count > 0 Then dt.DefaultView.RowFilter = String.Join(" OR ", parts)
    End Sub

    ''' <summary>Abre el histórico del producto elegido en la grilla (doble clic o botón Histórico), o el producto del combo.</summary>
    Private Sub VerHistoricoProductoDesdeStock()
        Dim pid As Integer = 0
        Dim nom As String = ""
        ' The product is found again by its description, so if two products share a description,
        ' TOP 1 picks one of them. Summary rows with no product give an empty name and are
        ' skipped.
        ' The movements grid when its tab is built; otherwise the stock tab's grid.
        Dim g As DataGridView = If(dgvStock, dgvStockLista)
        ' The selected grid row takes priority over the product combo.
        If g IsNot Nothing AndAlso g.CurrentRow IsNot Nothing AndAlso g.Columns.Contains("Producto") Then
            nom = Convert.ToString(g.CurrentRow.Cells("Producto").Value).Trim()
            If nom <> "" Then
                Try
                    Dim o = BaseDatos.ObtenerValor("SELECT TOP 1 Id FROM Productos WHERE Descripcion=@d", BaseDatos.Param("@d", nom))
                    If o IsNot Nothing AndAlso Not IsDBNull(o) Then pid = Convert.ToInt32(o)
                Catch
                End Try
            End If
        End If
        ' The combo is used only when no row yielded an Id. Its "all" entry has Id 0, so it leads
        ' to the message below.
        If pid <= 0 AndAlso cboStockProducto IsNot Nothing AndAlso cboStockProducto.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboStockProducto.SelectedValue) Then
            pid = Convert.ToInt32(cboStockProducto.SelectedValue)
            ' The name passed on is the combo's display text.
            If pid > 0 Then nom = cboStockProducto.Text
        End If
        If pid <= 0 Then
            MessageBox.Show("Elegí un producto: tocá una fila de la lista o usá el filtro ""Producto"".", "Histórico", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        VerHistoricoProducto(pid, nom)
    End Sub


    Private Sub AbrirMoverStock()
        ' The Using block disposes the dialog on every path. A cancelled dialog leaves all views
        ' unchanged.
        Using dlg As New frmMoverStock()
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' After a confirmed move, the movement list, the existence list and the rest of
                ' the form are all reloaded so that they show the new quantities.
                CargarMovimientosStock()
                CargarStockExistencias()
                CargarTodo()
            End If
        End Using
    End Sub



End Class
