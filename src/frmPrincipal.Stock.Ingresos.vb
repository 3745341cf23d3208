' Builds and drives the "Histórico ingreso" tab, which lists stock receipts with their supplier,
' branch, user, item count and totals, and opens a per-receipt item window. AgregarTabIngresos
' creates the controls and stores the grid, date pickers, combos, search box and total label in
' form fields shared by the other methods. CargarIngresos re-queries the database whenever a date
' or combo changes, then calls AplicarFiltroIngresos. AplicarFiltroIngresos narrows the loaded
' rows in memory from the search text, without touching the database. Selecting a row refreshes
' the footer total, and double-clicking one opens the modal detail built by VerDetalleIngreso.
Imports System.Data.SQLite
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing

Partial Public Class frmPrincipal
    Inherits Form

#Region "INICIO"
    ' ── Tabs principales (contenedor global) ──────────────────────

#End Region

#Region "sec-Ingresos"

    Private Sub AgregarTabIngresos()
        ' The tab is only built when the permission check passes; otherwise none of the shared
        ' fields are created, and every other method here returns early on its Nothing guard.
        If Not Permisos.Puede("sec:Histórico ingreso") Then
            Return
        End If
        Dim pg As New TabPage("Histórico ingreso") With {
            .BackColor = Color.White
        }

        ' ── Barra superior: actualizar + título + botones ──
        Dim top As New Panel() With {.Dock = DockStyle.Top, .Height = 46, .BackColor = Color.FromArgb(245, 248, 250)}
        Dim btnAct As New Button() With {.Text = "Actualizar", .Location = New Point(12, 8), .Size = New Size(100, 30)}
        AplicarIconoBoton(btnAct, "actualizar", Color.FromArgb(20, 85, 115))
        ' Rebuilds the query from the current filter values, so any refresh honours the dates,
        ' supplier and branch already chosen.
        AddHandler btnAct.Click, Sub() CargarIngresos()
        top.Controls.Add(btnAct)
        top.Controls.Add(New Label() With {.Text = "Histórico de ingresos de mercadería  (doble clic para ver el detalle)", .Location = New Point(124, 14), .AutoSize = True, .ForeColor = Color.FromArgb(100, 116, 139)})

        ' Panel derecho para los botones anclados a la derecha
        Dim derecha As New Panel() With {.Dock = DockStyle.Right, .Width = 196, .BackColor = Color.FromArgb(245, 248, 250), .Padding = New Padding(0, 8, 8, 8)}

        Dim btnExcel As New Button() With {
            .Text = "Excel",
            .Dock = DockStyle.Right,
            .Width = 86,
            .BackColor = Color.FromArgb(88, 145, 70),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        AplicarIconoBoton(btnExcel, "backup", Color.White)
        ' Excel and print act on the grid as currently shown, so the search-text row filter also
        ' applies to what is exported or printed.
        AddHandler btnExcel.Click, Sub() ExportarDataGridView(dgvIngresos, "Ingresos")

        Dim btnPrint As New Button() With {
            .Text = "Imprimir",
            .Dock = DockStyle.Right,
            .Width = 96,
            .BackColor = Color.FromArgb(8, 37, 67),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        AplicarIconoBoton(btnPrint, "manual", Color.White)
        AddHandler btnPrint.Click, Sub() ImprimirDataGridView(dgvIngresos, "Histórico de ingresos")

        ' Separador entre botones
        derecha.Controls.Add(btnExcel)
        ' Right-docked controls are laid out from the last added to the first, so Imprimir ends at
        ' the far right, then this 6-pixel gap, then Excel.
        derecha.Controls.Add(New Panel() With {.Dock = DockStyle.Right, .Width = 6})
        derecha.Controls.Add(btnPrint)
        top.Controls.Add(derecha)

        ' ── Pie con el total del ingreso seleccionado ──
        Dim pie As New Panel() With {.Dock = DockStyle.Bottom, .Height = 40, .BackColor = Color.FromArgb(245, 248, 250)}
        lblIngTotal = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .Padding = New Padding(0, 0, 16, 0),
            .Font = New Font("Segoe UI Semibold", 12, FontStyle.Bold),
            .ForeColor = Color.FromArgb(0, 120, 190),
            .Text = "Seleccioná un ingreso para ver su total"
        }
        pie.Controls.Add(lblIngTotal)

        ' ── Barra de filtros ──
        Dim ColorEtiqueta = Color.FromArgb(100, 116, 139)
        Dim filtros As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 44, .BackColor = Color.White, .WrapContents = False, .Padding = New Padding(10, 8, 8, 4)}
        ' Helper that makes the fixed 56-pixel caption labels placed before each filter control in
        ' the flow panel.
        Dim etq As Func(Of String, Label) = Function(t) New Label() With {.Text = t, .ForeColor = ColorEtiqueta, .TextAlign = ContentAlignment.MiddleLeft, .AutoSize = False, .Width = 56, .Height = 26, .Margin = New Padding(0, 4, 0, 0)}

        ' The default range covers the last three months up to today; the pickers keep only dates,
        ' because CargarIngresos uses .Date.
        dtpIngDesde = New DateTimePicker() With {.Format = DateTimePickerFormat.[Short], .Width = 110, .Margin = New Padding(0, 4, 0, 0), .Value = DateTime.Today.AddMonths(-3)}
        dtpIngHasta = New DateTimePicker() With {.Format = DateTimePickerFormat.[Short], .Width = 110, .Margin = New Padding(0, 4, 0, 0), .Value = DateTime.Today}
        cboIngProveedor = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 170, .Margin = New Padding(0, 4, 0, 0)}
        Try
            Dim tProv = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Proveedores ORDER BY Nombre")
            Dim todos = tProv.NewRow()
            todos("Id") = 0
            todos("Nombre") = "(Todos)"
            tProv.Rows.InsertAt(todos, 0)
            cboIngProveedor.DisplayMember = "Nombre"
            cboIngProveedor.ValueMember = "Id"
            cboIngProveedor.DataSource = tProv
        Catch
        End Try
        cboIngSucursal = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 150, .Margin = New Padding(0, 4, 0, 0)}
        Try
            ' Only active branches are offered; the same 0 = "(Todas)" convention follows, and the
            ' empty Catch behaves as for suppliers.
            Dim tSuc = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Sucursales WHERE Activa=1 ORDER BY Nombre")
            Dim todos = tSuc.NewRow()
            todos("Id") = 0
            todos("Nombre") = "(Todas)"
            tSuc.Rows.InsertAt(todos, 0)
            cboIngSucursal.DisplayMember = "Nombre"
            cboIngSucursal.ValueMember = "Id"
            cboIngSucursal.DataSource = tSuc
        Catch
        End Try
        txtIngBuscar = New TextBox() With {.Width = 170, .Margin = New Padding(6, 4, 0, 0), .Font = New Font("Segoe UI", 10), .BorderStyle = BorderStyle.FixedSingle}
        filtros.Controls.Add(etq("Desde:"))
        filtros.Controls.Add(dtpIngDesde)
        filtros.Controls.Add(etq("Hasta:"))
        filtros.Controls.Add(dtpIngHasta)
        filtros.Controls.Add(etq("Proveedor:"))
        filtros.Controls.Add(cboIngProveedor)
        filtros.Controls.Add(etq("Sucursal:"))
        filtros.Controls.Add(cboIngSucursal)
        filtros.Controls.Add(etq("Buscar:"))
        filtros.Controls.Add(txtIngBuscar)
        ' Handlers are attached after the combos are bound, so binding does not trigger reloads
        ' before the grid exists. Dates and combos reload from the database, while the search box
        ' only refilters rows already loaded.
        AddHandler dtpIngDesde.ValueChanged, Sub() CargarIngresos()
        AddHandler dtpIngHasta.ValueChanged, Sub() CargarIngresos()
        AddHandler cboIngProveedor.SelectedIndexChanged, Sub() CargarIngresos()
        AddHandler cboIngSucursal.SelectedIndexChanged, Sub() CargarIngresos()
        AddHandler txtIngBuscar.TextChanged, Sub() AplicarFiltroIngresos()

        ' ── Grilla ──
        dgvIngresos = New DataGridView() With {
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
        EstiloGrillaPetShop(dgvIngresos)
        ' Each selection change rewrites the footer label with the selected receipt's total.
        AddHandler dgvIngresos.SelectionChanged, AddressOf IngresoSeleccionado
        ' Doble clic abre el detalle del ingreso
        AddHandler dgvIngresos.CellDoubleClick, Sub(s, e)
                                                    ' RowIndex is -1 for the column header, so
                                                    ' double-clicking a header does not open the detail.
                                                    If e.RowIndex >= 0 Then VerDetalleIngreso()
                                                End Sub

        ' The grid is added first so it is laid out last and fills only what remains after top,
        ' filter bar and footer take their edges; the top bar ends above the filter bar.
        pg.Controls.Add(dgvIngresos)
        pg.Controls.Add(pie)
        pg.Controls.Add(filtros)
        pg.Controls.Add(top)
        tabs.TabPages.Add(pg)
        ' Fills the grid immediately with the default three-month range.
        CargarIngresos()
    End Sub

    Private Sub AplicarFiltroIngresos()
        ' Can run before the tab is built or while the grid has no DataTable bound; in both cases
        ' it does nothing.
        If dgvIngresos Is Nothing OrElse txtIngBuscar Is Nothing Then Return
        Dim dt = TryCast(dgvIngresos.DataSource, DataTable)
        If dt Is Nothing Then Return
        ' Single quotes are doubled so the text stays inside the RowFilter literal, and %, * and [
        ' are wrapped in brackets so they match literally rather than as wildcards; "[" is
        ' replaced first so the brackets added for % and * are not escaped again. Example: "50%"
        ' becomes "50[%]".
        Dim t = txtIngBuscar.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        ' Empty or all-blank search removes any previous filter.
        If t = "" Then
            dt.DefaultView.RowFilter = ""
            Return
        End If
        Dim condiciones As New List(Of String)
        For Each col In {"N° Factura", "Proveedor", "Sucursal", "Usuario"}
            ' Convert to String lets LIKE work on any column type. Typing "Ana" yields
            ' "Convert([Proveedor],'System.String') LIKE '%Ana%'", joined with OR across each
            ' column present.
            If dt.Columns.Contains(col) Then condiciones.Add("Convert([" & col & "],'System.String') LIKE '%" & t & "%'")
        Next
        ' If none of the listed columns exist, the previous RowFilter is left as it was.
        If condiciones.Count > 0 Then dt.DefaultView.RowFilter = String.Join(" OR ", condiciones)
    End Sub

    Private Sub CargarIngresos()
        ' Also guards calls from filter events fired before the grid is created.
        If dgvIngresos Is Nothing Then Return
        Try
            ' ── Filtros (fecha, proveedor y sucursal) ──
            Dim conds As New List(Of String)
            ' Dates are compared as "yyyy-MM-dd" strings, so i.Fecha must sort the same way as
            ' text.
            If dtpIngDesde IsNot Nothing Then conds.Add("i.Fecha >= '" & dtpIngDesde.Value.Date.ToString("yyyy-MM-dd") & "'")
            ' The upper bound is the day after "Hasta" with a strict "<", so every time on the
            ' Hasta day is included; Hasta day D gives i.Fecha < D+1.
            If dtpIngHasta IsNot Nothing Then conds.Add("i.Fecha < '" & dtpIngHasta.Value.Date.AddDays(1).ToString("yyyy-MM-dd") & "'")
            If cboIngProveedor IsNot Nothing AndAlso cboIngProveedor.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboIngProveedor.SelectedValue) AndAlso Convert.ToInt32(cboIngProveedor.SelectedValue) > 0 Then
                conds.Add("i.ProveedorId = " & Convert.ToInt32(cboIngProveedor.SelectedValue))
            End If
            If cboIngSucursal IsNot Nothing AndAlso cboIngSucursal.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboIngSucursal.SelectedValue) AndAlso Convert.ToInt32(cboIngSucursal.SelectedValue) > 0 Then
                conds.Add("i.SucursalId = " & Convert.ToInt32(cboIngSucursal.SelectedValue))
            End If
            ' With no conditions the query gets no WHERE clause at all.
            Dim where As String = If(conds.Count > 0, " WHERE " & String.Join(" AND ", conds), "")

            ' Una fila por ingreso: encabezado + proveedor + sucursal + usuario + cantidad de ítems + total.
            Dim dt = BaseDatos.ObtenerTabla(
                "SELECT TOP 2000 i.Id, i.Fecha, ISNULL(i.NroFactura, '') AS [N° Factura], i.FechaFactura AS [Fecha factura], " &
                "ISNULL(pr.Nombre, '—') AS Proveedor, ISNULL(s.Nombre, '') AS Sucursal, ISNULL(u.Nombre, '') AS Usuario, " &
                "(SELECT COUNT(*) FROM IngresoDetalle d WHERE d.IngresoId = i.Id) AS Items, i.Total, i.TotalBien AS [Total bien] " &
                "FROM Ingresos i LEFT JOIN Proveedores pr ON pr.Id = i.ProveedorId " &
                "LEFT JOIN Sucursales s ON s.Id = i.SucursalId LEFT JOIN Usuarios u ON u.Id = i.UsuarioId" & where &
                " ORDER BY i.Fecha DESC, i.Id DESC")

            ' Binding a new DataTable replaces the old one, including its RowFilter, which is why
            ' the search filter is reapplied below.
            dgvIngresos.DataSource = dt
            ' Id stays in the table, only hidden, because VerDetalleIngreso reads it from the
            ' current row.
            If dgvIngresos.Columns.Contains("Id") Then dgvIngresos.Columns("Id").Visible = False
            If dgvIngresos.Columns.Contains("Fecha") Then dgvIngresos.Columns("Fecha").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
            If dgvIngresos.Columns.Contains("Fecha factura") Then dgvIngresos.Columns("Fecha factura").DefaultCellStyle.Format = "dd/MM/yyyy"
            For Each nc In {"Items", "Total", "Total bien"}
                If dgvIngresos.Columns.Contains(nc) Then dgvIngresos.Columns(nc).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            Next
            For Each nm In {"Total", "Total bien"}
                If dgvIngresos.Columns.Contains(nm) Then dgvIngresos.Columns(nm).DefaultCellStyle.Format = "N2"
            Next
            ' Gives the supplier column 1.5 times the default fill share.
            If dgvIngresos.Columns.Contains("Proveedor") Then dgvIngresos.Columns("Proveedor").FillWeight = 150

            ' Resets the footer because the previous selection belonged to the old table.
            If lblIngTotal IsNot Nothing Then lblIngTotal.Text = "Seleccioná un ingreso para ver su total"
            AplicarFiltroIngresos()
        Catch ex As Exception
            ' Any query or binding failure is shown to the user and the grid keeps its previous
            ' contents.
            MessageBox.Show("No se pudieron cargar los ingresos: " & ex.Message, "Ingresos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Muestra el total del ingreso seleccionado.
    Private Sub IngresoSeleccionado(sender As Object, e As EventArgs)
        ' Returns without changing the label when there is no current row or no Total column.
        If dgvIngresos Is Nothing OrElse lblIngTotal Is Nothing OrElse dgvIngresos.CurrentRow Is Nothing OrElse Not dgvIngresos.Columns.Contains("Total") Then Return
        Dim total As Decimal = 0
        Dim v = dgvIngresos.CurrentRow.Cells("Total").Value
        ' A null Total is shown as 0.00.
        If v IsNot Nothing AndAlso Not IsDBNull(v) Then total = Convert.ToDecimal(v)
        ' Convert.ToString turns a missing supplier value into an empty string rather than
        ' failing.
        Dim prov As String = Convert.ToString(dgvIngresos.CurrentRow.Cells("Proveedor").Value)
        lblIngTotal.Text = "Total del movimiento: $ " & total.ToString("N2") & "    —  " & prov
    End Sub

    ' Doble clic: detalle completo del ingreso seleccionado (ítem a ítem, con %Prov y Fórmula).
    Private Sub VerDetalleIngreso()
        If dgvIngresos Is Nothing OrElse dgvIngresos.CurrentRow Is Nothing Then Return
        If Not dgvIngresos.Columns.Contains("Id") Then Return
        Dim v = dgvIngresos.CurrentRow.Cells("Id").Value
        ' Without a usable Id there is no detail to query, so nothing opens.
        If v Is Nothing OrElse IsDBNull(v) Then Return
        Dim ingId As Integer = Convert.ToInt32(v)
        ' Convert.ToString formats the date with the current culture, not with the grid's
        ' dd/MM/yyyy HH:mm format.
        Dim fec As String = Convert.ToString(dgvIngresos.CurrentRow.Cells("Fecha").Value)
        Dim prov As String = Convert.ToString(dgvIngresos.CurrentRow.Cells("Proveedor").Value)

        ' A new modal window is built on every double-click and disposed in the Finally block at
        ' the end.
        Dim win As New Form() With {
            .Text = "Detalle del ingreso #" & ingId,
            .ShowIcon = False,
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(900, 440),
            .MinimizeBox = False,
            .MaximizeBox = False,
            .FormBorderStyle = FormBorderStyle.Sizable,
            .BackColor = Color.White
        }
        Dim top As New Panel() With {.Dock = DockStyle.Top, .Height = 44, .BackColor = Color.FromArgb(21, 101, 192)}
        top.Controls.Add(New Label() With {.Text = "Ingreso #" & ingId & "   —   " & prov & "   —   " & fec, .Dock = DockStyle.Fill, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(14, 0, 0, 0), .Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold)})
        Dim grilla As New DataGridView() With {
            .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True,
            .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None
        }
        EstiloGrillaPetShop(grilla)
        Try
            ' ingId comes from Convert.ToInt32, so only an integer is concatenated into the query;
            ' items keep their insertion order by Id.
            Dim dtd = BaseDatos.ObtenerTabla(
                "SELECT Descripcion AS Producto, Cantidad, CostoUnitario AS Costo, CostoBien AS [Costo bien], Formula AS [Fórmula], " &
                "ProvPct AS [% Prov], PrecioVenta AS [P. venta], Importe AS Total, ImporteBien AS [Total bien] " &
                "FROM IngresoDetalle WHERE IngresoId = " & ingId & " ORDER BY Id")
            ' Revincular evita que las columnas arranquen vacías mientras termina de cargar.
            grilla.BindingContext = New BindingContext()
            grilla.DataSource = dtd
            For Each ic In {"Cantidad", "Costo", "Costo bien", "% Prov", "P. venta", "Total", "Total bien"}
                If grilla.Columns.Contains(ic) Then grilla.Columns(ic).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            Next
            For Each im In {"Costo", "Costo bien", "P. venta", "Total", "Total bien"}
                If grilla.Columns.Contains(im) Then grilla.Columns(im).DefaultCellStyle.Format = "N2"
            Next
            If grilla.Columns.Contains("% Prov") Then grilla.Columns("% Prov").DefaultCellStyle.Format = "N2"
            If grilla.Columns.Contains("Producto") Then grilla.Columns("Producto").FillWeight = 180
            If grilla.Columns.Contains("Fórmula") Then grilla.Columns("Fórmula").FillWeight = 140
        Catch ex As Exception
            MessageBox.Show("No se pudo abrir el detalle: " & ex.Message, "Detalle", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' When the detail query fails, the window is never shown.
            Return
        End Try

        ' ── Pie con el total del ingreso (valor de la columna Total de la fila) ──
        Dim pie As New Panel() With {.Dock = DockStyle.Bottom, .Height = 48, .BackColor = Color.FromArgb(245, 248, 250), .Padding = New Padding(10, 7, 10, 7)}

        ' ── Imprimir y exportar el detalle (con los ítems, el % de prov y la fórmula) ──
        Dim panBotones As New Panel() With {.Dock = DockStyle.Right, .Width = 210, .BackColor = Color.FromArgb(245, 248, 250)}
        Dim btnImprimir As New Button() With {.Text = "Imprimir", .Dock = DockStyle.Right, .Width = 110, .BackColor = Color.FromArgb(8, 37, 67), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AplicarIconoBoton(btnImprimir, "manual", Color.White)
        AddHandler btnImprimir.Click, Sub() ImprimirDataGridView(grilla, "Ingreso #" & ingId)
        Dim btnExcel As New Button() With {.Text = "Excel", .Dock = DockStyle.Right, .Width = 86, .BackColor = Color.FromArgb(88, 145, 70), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AplicarIconoBoton(btnExcel, "backup", Color.White)
        AddHandler btnExcel.Click, Sub() ExportarDataGridView(grilla, "Ingreso " & ingId)
        panBotones.Controls.Add(btnImprimir)
        panBotones.Controls.Add(New Panel() With {.Dock = DockStyle.Right, .Width = 8})
        ' Added last, so Excel is laid out first and sits rightmost, with Imprimir to its left
        ' after the 8-pixel gap.
        panBotones.Controls.Add(btnExcel)
        Dim total As Decimal = 0
        ' The footer total comes from the Total column of the selected row in the main grid, not
        ' from a sum of the detail lines.
        Dim vt = dgvIngresos.CurrentRow.Cells("Total").Value
        If vt IsNot Nothing AndAlso Not IsDBNull(vt) Then total = Convert.ToDecimal(vt)
        Dim lblTot As New Label() With {.Text = "Total del ingreso: $ " & total.ToString("N2"), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight, .Padding = New Padding(0, 0, 12, 0), .Font = New Font("Segoe UI Semibold", 12, FontStyle.Bold), .ForeColor = Color.FromArgb(21, 101, 192)}
        pie.Controls.Add(lblTot)
        pie.Controls.Add(panBotones)
        win.Controls.Add(grilla)
        win.Controls.Add(pie)
        win.Controls.Add(top)
        Try
            ' Blocks until the detail window closes; Finally runs the cleanup even if showing it
            ' throws.
            win.ShowDialog(Me)
        Finally
            ' The header label is the only control added to top, so Controls(0) is it; both fonts
            ' are captured before the window is disposed.
            Dim fTop = top.Controls(0).Font
            Dim fTot = lblTot.Font
            Dim dtDet = TryCast(grilla.DataSource, DataTable)
            ' The fonts and the detail DataTable are released separately, after the window.
            win.Dispose()
            If dtDet IsNot Nothing Then dtDet.Dispose()
            fTop.Dispose()
            fTot.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Jumps from a client grid to the pets tab, carrying over the selected client's surname as
    ''' search text.
    ''' </summary>
    Private Sub IrAMascotasDeCliente(nombreTab As String)
        Dim apellido As String = ""
        ' Reads the surname only when a grid is registered under nombreTab, has a current row and
        ' has an Apellido column; otherwise it stays empty.
        If grillas.ContainsKey(nombreTab) AndAlso grillas(nombreTab).CurrentRow IsNot Nothing AndAlso grillas(nombreTab).Columns.Contains("Apellido") Then apellido = Convert.ToString(grillas(nombreTab).CurrentRow.Cells("Apellido").Value).Trim()
        SeleccionarTab("Mascotas")
        ' An empty surname leaves the pets search box unchanged, and so does a missing "Mascotas"
        ' entry in the search-box dictionary.
        If apellido <> "" AndAlso txtBuscarGrilla.ContainsKey("Mascotas") Then txtBuscarGrilla("Mascotas").Text = apellido
    End Sub

#End Region
End Class
