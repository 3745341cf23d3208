Imports System.Text

Public Class frmListaPrecios

    ''' <summary>
    ''' Search helper bound to txtBuscar in Construir. Its callback first tries to pick a supplier
    ''' from the typed text and then re-filters the rows.
    ''' </summary>
    Private _acBuscar As BuscadorPalabras

    ''' <summary>
    ''' Table from the last successful CargarProductos. It stays Nothing until then, so every reader
    ''' checks for Nothing first. The grid binds to it, and its DefaultView holds the active text
    ''' filter.
    ''' </summary>
    Private _dt As DataTable
    ''' <summary>
    ''' Branch names that became price columns in the last ArmarSql, in branch Id order with square
    ''' brackets removed. Other members look up a column name here to tell price columns from text
    ''' columns (alignment, "$ " prefix, decimal export).
    ''' </summary>
    Private _sucursales As New List(Of String)
    ''' <summary>
    ''' "" means all branches are shown. Otherwise it holds the name picked in cboSucursal and is
    ''' compared by exact string against _sucursales entries.
    ''' </summary>
    Private _sucSel As String = ""
    ''' <summary>
    ''' True only while LimpiarFiltros resets the combos. CargarProductos checks it, so the several
    ''' SelectedIndexChanged events of a reset cause a single reload at the end instead of one per
    ''' combo.
    ''' </summary>
    Private _limpiando As Boolean = False

    ''' <summary>
    ''' Palette reused by the form and every dialog it builds: blue headers and main buttons, green
    ''' prices, grey secondary text, light borders.
    ''' </summary>
    Private ReadOnly cAzul As Color = Color.FromArgb(21, 101, 192)
    Private ReadOnly cVerde As Color = Color.FromArgb(34, 150, 90)
    Private ReadOnly cSec As Color = Color.FromArgb(100, 116, 139)
    Private ReadOnly cBorde As Color = Color.FromArgb(226, 232, 240)

    Public Sub New()
        Text = "Lista de precios"
        ShowIcon = False
        ' Any exception from the screen-adaptation helper is swallowed so the form still opens
        ' with the sizes set below.
        Try : Controles.AdaptarPantalla(Me) : Catch : End Try
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(1100, 640)
        MinimumSize = New Size(900, 560)
        BackColor = Color.FromArgb(248, 250, 252)
        Font = New Font("Segoe UI", 9.5F)

        ' Order matters: CargarDatos binds data into the combos and grid that Construir creates,
        ' and it would fail on Nothing controls if run first.
        Construir()
        CargarDatos()
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code: title bar, a filter strip with fixed pixel positions, the
    ''' grid inside a padded card, and a footer of action buttons. Every handler wired here leads
    ''' into CargarProductos, AplicarColumnasSucursal, AplicarFiltro or one of the output methods.
    ''' </summary>
    Private Sub Construir()
        '--- Título ---
        Dim pnlTitulo As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = cAzul}
        pnlTitulo.Controls.Add(New Label With {.Text = "Lista de precios por sucursal", .Dock = DockStyle.Fill,
                                               .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 14, FontStyle.Bold),
                                               .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(16, 0, 0, 0)})

        '--- Filtros + buscador ---
        Dim pnlFiltros As New Panel With {.Dock = DockStyle.Top, .Height = 48, .BackColor = Color.White,
                                          .Padding = New Padding(14, 8, 14, 8)}
        pnlFiltros.Controls.Add(New Label With {.Text = "Proveedor:", .AutoSize = True, .Location = New Point(0, 12),
                                                .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 9)})
        ' DropDown with list auto-complete lets the user type part of a supplier name. The typed
        ' text only counts once it selects an item, because CargarProductos reads SelectedValue.
        cboProveedor = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .AutoCompleteMode = AutoCompleteMode.SuggestAppend,
                                          .AutoCompleteSource = AutoCompleteSource.ListItems,
                                          .Location = New Point(78, 9), .Width = 180, .Font = New Font("Segoe UI", 9.5F)}
        ' Supplier and category are part of the SQL WHERE clause, so changing either re-queries
        ' the database.
        AddHandler cboProveedor.SelectedIndexChanged, Sub() CargarProductos()
        pnlFiltros.Controls.Add(cboProveedor)

        pnlFiltros.Controls.Add(New Label With {.Text = "Rubro:", .AutoSize = True, .Location = New Point(270, 12),
                                                .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 9)})
        cboRubro = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .AutoCompleteMode = AutoCompleteMode.SuggestAppend,
                                      .AutoCompleteSource = AutoCompleteSource.ListItems,
                                      .Location = New Point(318, 9), .Width = 160, .Font = New Font("Segoe UI", 9.5F)}
        AddHandler cboRubro.SelectedIndexChanged, Sub() CargarProductos()
        pnlFiltros.Controls.Add(cboRubro)

        pnlFiltros.Controls.Add(New Label With {.Text = "Sucursal:", .AutoSize = True, .Location = New Point(490, 12),
                                                .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 9)})
        cboSucursal = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(552, 9),
                                         .Width = 140, .Font = New Font("Segoe UI", 9.5F)}
        ' Branch is not part of the query: all branch columns are always loaded, and changing the
        ' branch only hides or shows grid columns.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() AplicarColumnasSucursal()
        pnlFiltros.Controls.Add(cboSucursal)

        pnlFiltros.Controls.Add(New Label With {.Text = "Buscar:", .AutoSize = True, .Location = New Point(704, 12),
                                                .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 9)})
        txtBuscar = New TextBox With {.Location = New Point(756, 9), .Width = 150, .Font = New Font("Segoe UI", 10)}
        ' The callback auto-selects a supplier first. If that changes cboProveedor, a reload runs
        ' through CargarProductos, which already ends with AplicarFiltro, so the filter is then
        ' applied to the new table.
        _acBuscar = BuscadorPalabras.Activar(txtBuscar, Sub(tx As String)
                                                            AutoSeleccionarProveedorPorTexto(tx)
                                                            AplicarFiltro()
                                                        End Sub)
        ' Passed as a lambda so the helper reads the current _dt each time, even after
        ' CargarProductos replaces it.
        _acBuscar.FuenteTabla = Function() _dt
        pnlFiltros.Controls.Add(txtBuscar)

        Dim btnLimpiar As New Button With {.Text = "Limpiar", .Location = New Point(914, 7), .Size = New Size(72, 28),
                                           .BackColor = Color.White, .ForeColor = cSec, .FlatStyle = FlatStyle.Flat,
                                           .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9)}
        btnLimpiar.FlatAppearance.BorderColor = cBorde
        AddHandler btnLimpiar.Click, Sub() LimpiarFiltros()
        pnlFiltros.Controls.Add(btnLimpiar)

        lblConteo = New Label With {.AutoSize = True, .Location = New Point(994, 12), .ForeColor = cSec,
                                    .Font = New Font("Segoe UI", 9), .Text = ""}
        pnlFiltros.Controls.Add(lblConteo)

        '--- Tabla ---
        dgv = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                     .ReadOnly = True, .RowHeadersVisible = False, .BackgroundColor = Color.White,
                                     .BorderStyle = BorderStyle.None, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                     .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .EnableHeadersVisualStyles = False}
        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(30, 41, 59)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold)
        ' Column settings are applied on every binding completion rather than once, because
        ' rebinding regenerates the columns.
        AddHandler dgv.DataBindingComplete, AddressOf FormatoColumnas

        Dim pnlGrid As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 8, 12, 8),
                                       .BackColor = Color.FromArgb(248, 250, 252)}
        Dim pnlCard As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
        pnlCard.Controls.Add(dgv)
        pnlGrid.Controls.Add(pnlCard)

        '--- Pie ---
        Dim pnlPie As New Panel With {.Dock = DockStyle.Bottom, .Height = 58, .BackColor = Color.White, .Padding = New Padding(12, 10, 12, 10)}
        ' Footer buttons run left to right in the order added. Each calls its action through the
        ' closure BtnPie attaches.
        Dim flow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight}
        flow.Controls.Add(BtnPie("Imprimir", cAzul, Sub() Imprimir()))
        flow.Controls.Add(BtnPie("Exportar Excel", Color.FromArgb(16, 124, 65), Sub() ExportarExcel()))
        flow.Controls.Add(BtnPie("Excel a WhatsApp", Color.FromArgb(37, 211, 102), Sub() CompartirWhatsApp()))
        flow.Controls.Add(BtnPie("Enviar por mail", Color.FromArgb(197, 57, 41), Sub() EnviarPorMail()))
        flow.Controls.Add(BtnPie("Configurar mail", cSec, Sub() ConfigurarMail()))
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Width = 100, .Height = 34, .BackColor = Color.White,
                                          .ForeColor = cSec, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand,
                                          .Margin = New Padding(6, 0, 0, 0)}
        btnCerrar.FlatAppearance.BorderColor = cBorde
        AddHandler btnCerrar.Click, Sub() Close()
        flow.Controls.Add(btnCerrar)
        pnlPie.Controls.Add(flow)

        ' The Fill panel is added first and the title last, so WinForms docking stacks the title
        ' above the filters, the footer at the bottom, and gives the grid only the remaining
        ' space.
        Controls.Add(pnlGrid)
        Controls.Add(pnlPie)
        Controls.Add(pnlFiltros)
        Controls.Add(pnlTitulo)
    End Sub

    ''' <summary>
    ''' Creates a flat, borderless, 150×34 footer button in the given colour whose Click runs the
    ''' supplied action.
    ''' </summary>
    Private Function BtnPie(texto As String, color As Color, accion As Action) As Button
        Dim b As New Button With {.Text = texto, .Width = 150, .Height = 34, .BackColor = color, .ForeColor = Color.White,
                                  .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 9.5F),
                                  .Cursor = Cursors.Hand, .Margin = New Padding(0, 0, 8, 0)}
        b.FlatAppearance.BorderSize = 0
        AddHandler b.Click, Sub() accion()
        Return b
    End Function

    '=========================================================
    '   Datos
    '=========================================================
    Private Sub CargarDatos()
        '--- Proveedores ---
        Try
            ' Loads active suppliers sorted by name. A sentinel row with Id 0 is inserted at the
            ' top to mean "all suppliers"; CargarProductos treats any Id ≤ 0 as no supplier
            ' filter, and AutoSeleccionarProveedorPorTexto skips it.
            Dim dtP = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Proveedores WHERE Activo=1 ORDER BY Nombre")
            Dim r0 = dtP.NewRow() : r0("Id") = 0 : r0("Nombre") = "— Todos los proveedores —"
            dtP.Rows.InsertAt(r0, 0)
            ' DisplayMember and ValueMember are set before DataSource so that SelectedValue
            ' returns the Id column as soon as the data is bound.
            cboProveedor.DisplayMember = "Nombre" : cboProveedor.ValueMember = "Id"
            ' Binding can raise SelectedIndexChanged and so run CargarProductos before the
            ' category combo is bound. CargarProductos tolerates that case by treating unreadable
            ' values as 0.
            cboProveedor.DataSource = dtP
        Catch : End Try

        '--- Rubros ---
        Try
            ' Same pattern for active categories, with an Id 0 "all categories" row first. If
            ' either query fails, its combo stays empty and its filter stays at 0.
            Dim dtR = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Categorias WHERE Activa=1 ORDER BY Nombre")
            Dim r0 = dtR.NewRow() : r0("Id") = 0 : r0("Nombre") = "— Todos los rubros —"
            dtR.Rows.InsertAt(r0, 0)
            cboRubro.DisplayMember = "Nombre" : cboRubro.ValueMember = "Id"
            cboRubro.DataSource = dtR
        Catch : End Try

        ' Products are loaded before the branch combo is filled, so that _sucursales and the grid
        ' columns already exist when the combo's SelectedIndex = 0 triggers
        ' AplicarColumnasSucursal.
        CargarProductos()
        CargarSucursalesCombo()
    End Sub

    '--- Combo con las sucursales ---
    Private Sub CargarSucursalesCombo()
        ' Fills the branch combo with "all branches" followed by each active branch name, then
        ' selects the first entry.
        If cboSucursal Is Nothing Then Exit Sub
        cboSucursal.Items.Clear()
        cboSucursal.Items.Add("Todas las sucursales")
        Try
            ' Ordered by Id like ArmarSql, so combo entries follow the same order as the price
            ' columns.
            Dim dtS = BaseDatos.ObtenerTabla("SELECT Nombre FROM Sucursales WHERE Activa=1 ORDER BY Id")
            For Each r As DataRow In dtS.Rows
                Dim s As String = Convert.ToString(r("Nombre")).Trim()
                ' Blank names are skipped here just as ArmarSql skips them, since a blank name has
                ' no column to show.
                If s <> "" Then cboSucursal.Items.Add(s)
            Next
        Catch : End Try
        ' Selecting index 0 fires SelectedIndexChanged, which clears _sucSel and makes every
        ' branch column visible. This runs even when the query failed and only the "all" item
        ' exists.
        cboSucursal.SelectedIndex = 0
    End Sub

    '--- Muestra solo la columna de la sucursal elegida (o todas) ---
    Private Sub AplicarColumnasSucursal()
        ' Returns early when called during construction, before the combo or grid exist.
        If cboSucursal Is Nothing OrElse dgv Is Nothing Then Exit Sub
        ' Index 0 ("all") and -1 (no selection) both give "". Otherwise the selected name is kept
        ' and later reused in titles and file names.
        _sucSel = If(cboSucursal.SelectedIndex <= 0, "", Convert.ToString(cboSucursal.SelectedItem))
        For Each s As String In _sucursales
            If dgv.Columns.Contains(s) Then
                ' Example: with branches Centro and Norte and Norte chosen, Centro is hidden and
                ' Norte stays visible. With "all", both are visible. Names with no matching grid
                ' column are ignored.
                dgv.Columns(s).Visible = (_sucSel = "" OrElse s = _sucSel)
            End If
        Next
    End Sub

    '--- Arma el SELECT: una columna de precio por cada sucursal. El costo y la
    '    fórmula se leen una sola vez (compartidos por todas las sucursales). ---
    Private Function ArmarSql(provId As Integer, rubroId As Integer) As String
        ' Cleared first so that, once this returns, _sucursales lists exactly the price columns of
        ' the returned SQL. If the branch query fails, it stays empty.
        _sucursales.Clear()
        ' Shared cost expression. When AplicarFormula is 1 or NULL, it applies the supplier's
        ' formula percentage (NULL counts as 0); otherwise it uses the raw cost. Example: Costo
        ' 100 with 25 → 100 × 1.25 = 125.
        Dim costoBase As String = "(CASE WHEN ISNULL(p.AplicarFormula,1)=1 " &
              "THEN p.Costo * (1 + (ISNULL(pr.ResultadoFormulaPorcentaje, 0) / 100.0)) " &
              "ELSE p.Costo END)"
        Dim sbCols As New StringBuilder
        Dim sbJoins As New StringBuilder
        Try
            Dim dtS = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Sucursales WHERE Activa=1 ORDER BY Id")
            For Each r As DataRow In dtS.Rows
                Dim sid As Integer = Convert.ToInt32(r("Id"))
                ' Brackets are stripped because the name is written inside [ ] as the column alias
                ' below, and the same stripped string is stored in _sucursales to find that column
                ' again.
                Dim snom As String = Convert.ToString(r("Nombre")).Replace("[", "").Replace("]", "").Trim()
                If snom = "" Then Continue For
                _sucursales.Add(snom)
                ' The alias is "pss" plus the branch Id, which is unique per branch, so each
                ' branch gets its own join to the per-branch stock row.
                Dim a As String = "pss" & sid
                ' Branch price rule: if the branch percentage is NULL or 0, use the branch's
                ' PrecioVenta; if that is NULL or 0, use the product's PrecioEfectivo, or 0 if
                ' that is NULL too. Otherwise the price is the cost expression raised by the
                ' branch percentage. Example: cost 125 with Porcentaje 20 → 150.00. The CAST
                ' rounds the result to two decimals.
                sbCols.Append(", CAST(CASE WHEN ISNULL(" & a & ".Porcentaje,0)=0 " &
                    "THEN ISNULL(NULLIF(" & a & ".PrecioVenta,0), ISNULL(p.PrecioEfectivo,0)) " &
                    "ELSE " & costoBase & " * (1 + ISNULL(" & a & ".Porcentaje,0)/100.0) END AS DECIMAL(18,2)) AS [" & snom & "]")
                ' LEFT JOIN keeps products that have no row for a branch. Their percentage reads
                ' as NULL, so they fall back to PrecioEfectivo.
                sbJoins.Append(" LEFT JOIN ProductoStockSucursal " & a &
                    " ON " & a & ".ProductoId = p.Id AND " & a & ".SucursalId = " & sid)
            Next
        Catch : End Try

        ' The aliases Código, Producto, Rubro and Proveedor are the exact column names that
        ' FormatoColumnas, AplicarFiltro and the export code look up.
        Dim sql As String = "SELECT p.Codigo AS [Código], p.Descripcion AS [Producto], " &
                    "ISNULL(cat.Nombre,'') AS [Rubro], ISNULL(pr.Nombre,'') AS [Proveedor]" & sbCols.ToString() & " " &
                    "FROM Productos p " &
                    "LEFT JOIN Proveedores pr ON pr.Id = p.ProveedorId " &
                    "LEFT JOIN Categorias cat ON cat.Id = p.CategoriaId" & sbJoins.ToString() & " " &
                    "WHERE p.Activo = 1"
        ' Ids are integers from the combos and are appended as literals. A value of 0 (the "all"
        ' row) adds no condition.
        If provId > 0 Then sql &= " AND p.ProveedorId = " & provId
        If rubroId > 0 Then sql &= " AND p.CategoriaId = " & rubroId
        sql &= " ORDER BY p.Descripcion"
        Return sql
    End Function

    '--- Deja todos los filtros vacíos ---
    Private Sub LimpiarFiltros()
        ' Raises the flag so that resetting the three combos does not trigger three reloads.
        _limpiando = True
        Try
            txtBuscar.Text = ""
            ' Every combo goes to item 0, the "all" entry. Text is also reset because DropDown
            ' combos can hold typed text that matches no item. cboSucursal is reset too, and its
            ' handler reapplies column visibility, which the flag does not block.
            For Each c As ComboBox In {cboProveedor, cboRubro, cboSucursal}
                If c IsNot Nothing AndAlso c.Items.Count > 0 Then
                    c.SelectedIndex = 0 : c.Text = c.GetItemText(c.Items(0))
                End If
            Next
        Finally
            ' Cleared in Finally so that an exception during the reset cannot leave
            ' CargarProductos blocked for good.
            _limpiando = False
        End Try
        ' One reload with the cleared filters, then focus returns to the search box.
        CargarProductos()
        txtBuscar.Focus()
    End Sub

    Private Sub CargarProductos()
        ' Skips the reload while LimpiarFiltros is still resetting the combos; LimpiarFiltros
        ' calls this once itself when it finishes.
        If _limpiando Then Exit Sub

        Dim provId As Integer = 0
        ' A Nothing or DBNull SelectedValue (empty or unbound combo) leaves provId at 0, which
        ' means all suppliers.
        If cboProveedor.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboProveedor.SelectedValue) Then
            provId = Convert.ToInt32(cboProveedor.SelectedValue)
        End If
        Dim rubroId As Integer = 0
        ' During binding SelectedValue can briefly be the row view instead of the Id. That case,
        ' like Nothing or DBNull, leaves the category at 0 instead of failing the conversion.
        If cboRubro IsNot Nothing AndAlso cboRubro.SelectedValue IsNot Nothing _
           AndAlso Not IsDBNull(cboRubro.SelectedValue) AndAlso Not TypeOf cboRubro.SelectedValue Is DataRowView Then
            rubroId = Convert.ToInt32(cboRubro.SelectedValue)
        End If

        Try
            ' On a database error the message is shown and the previous _dt and grid stay as they
            ' were.
            _dt = BaseDatos.ObtenerTabla(ArmarSql(provId, rubroId))
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar la lista: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' Binding fires DataBindingComplete (FormatoColumnas). Visibility and the text filter are
        ' then reapplied explicitly, because the new table's DefaultView starts without a
        ' RowFilter.
        dgv.DataSource = _dt
        AplicarColumnasSucursal()
        AplicarFiltro()
    End Sub

    ' Binding again (Mono does so when the form's handle is created) regenerates the columns, so
    ' their settings are applied after every binding.
    Private Sub FormatoColumnas(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        ' Runs after each binding. Any column other than the four named text columns is a branch
        ' price column from ArmarSql and gets two-decimal, right-aligned green formatting.
        For Each c As DataGridViewColumn In dgv.Columns
            If c.Name = "Código" Then
                ' Hidden but still in the table, so AplicarFiltro can still match product codes.
                c.Visible = False
            ElseIf c.Name = "Producto" Then
                ' FillWeight values are relative in Fill mode. Product (160) gets about twice the
                ' width of each price column (70).
                c.FillWeight = 160
            ElseIf c.Name = "Proveedor" Then
                c.FillWeight = 90
            ElseIf c.Name = "Rubro" Then
                c.FillWeight = 80
            Else
                c.DefaultCellStyle.Format = "N2"
                c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                c.DefaultCellStyle.ForeColor = cVerde
                c.FillWeight = 70
            End If
        Next
        ' Visibility is reapplied here because regenerated columns come back visible.
        AplicarColumnasSucursal()
    End Sub

    '--- Si lo buscado coincide con un proveedor (o es único) en el combo,
    '    lo selecciona solo. Funciona con el nombre completo o con subcadenas.
    '    - Coincidencia exacta de nombre → ese proveedor.
    '    - Un solo proveedor cuyo nombre contenga el texto → ese.
    '    - Varios que contengan → no elige (siguen visibles). ---
    Private Sub AutoSeleccionarProveedorPorTexto(filtro As String)
        ' Nothing to match against until the supplier combo has been filled.
        If cboProveedor Is Nothing OrElse cboProveedor.Items.Count = 0 Then Exit Sub
        Dim f As String = (If(filtro, "")).Trim()
        ' Searches shorter than three characters after trimming never change the supplier.
        If f.Length < 3 Then Exit Sub

        ' An exact, case-insensitive name match wins over any partial matches. idUnico keeps the
        ' last partial match seen and is used only when nMatch is exactly 1. Example: suppliers
        ' "Sol" and "Sol Norte" with text "sol" → exact match "Sol". Text "nort" → only "Sol
        ' Norte" contains it → selected. Text "so" is too short.
        Dim idExacto As Integer = -1, idUnico As Integer = -1, nMatch As Integer = 0
        For Each it As Object In cboProveedor.Items
            Dim drv As DataRowView = TryCast(it, DataRowView)
            If drv Is Nothing Then Continue For
            Dim pid As Integer = Convert.ToInt32(drv("Id"))
            ' Skips the "all suppliers" sentinel (Id 0) so it never counts as a match.
            If pid <= 0 Then Continue For
            Dim nom As String = Convert.ToString(drv("Nombre")).Trim()
            If String.Equals(nom, f, StringComparison.OrdinalIgnoreCase) Then
                idExacto = pid
            ElseIf nom.IndexOf(f, StringComparison.OrdinalIgnoreCase) >= 0 Then
                idUnico = pid : nMatch += 1
            End If
        Next

        ' -1 when there is no exact match and zero or several partial matches, so the current
        ' supplier is left alone.
        Dim target As Integer = If(idExacto > 0, idExacto, If(nMatch = 1, idUnico, -1))
        ' The combo is assigned only when the target differs from the current selection. The
        ' assignment fires SelectedIndexChanged and therefore a full CargarProductos.
        If target > 0 Then
            Dim actual As Integer = 0
            If cboProveedor.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboProveedor.SelectedValue) Then
                actual = Convert.ToInt32(cboProveedor.SelectedValue)
            End If
            ' The Id column is Int64 (SQLite), and Mono only matches a value of the same type.
            If target <> actual Then cboProveedor.SelectedValue = CLng(target)
        End If
    End Sub

    '--- Filtra por la caja de Buscar (se aplica al instante) ---
    Private Sub AplicarFiltro()
        ' Before the first load there is no view to filter, and the counter is left unchanged.
        If _dt Is Nothing Then Exit Sub
        ' The search text comes from the helper rather than txtBuscar.Text directly. An empty
        ' result clears the filter and shows every loaded row.
        Dim t As String = BuscadorPalabras.TextoBusqueda(txtBuscar).Trim()
        If t = "" Then
            _dt.DefaultView.RowFilter = ""
        Else
            ' One LIKE condition per text column, joined with OR, so a row stays when any of
            ' product, supplier, category or code matches. Price columns are never searched.
            _dt.DefaultView.RowFilter = String.Join(" OR ", (New String() {"Producto", "Proveedor", "Rubro", "Código"}).Select(Function(c As String) BuscadorPalabras.FiltroLike(c, t)))
        End If
        Dim n As Integer = _dt.DefaultView.Count
        ' N0 adds thousands separators. Example: 1 → "1 producto", 1234 → "1,234 productos"
        ' (separator follows the current culture).
        lblConteo.Text = n.ToString("N0") & If(n = 1, " producto", " productos")
    End Sub

    '=========================================================
    '   Salidas (imprimir / excel / imagen)
    '=========================================================
    '--- Columnas que se ven ---
    Private Function ColumnasVisibles() As List(Of String)
        ' Export column set: Producto first, then either every branch column or only the chosen
        ' branch. Código, Rubro and Proveedor are left out.
        Dim l As New List(Of String)
        l.Add("Producto")
        For Each s As String In _sucursales
            If _sucSel = "" OrElse s = _sucSel Then l.Add(s)
        Next
        Return l
    End Function

    '--- Filas visibles de la tabla ---
    Private Function FilasVisibles() As List(Of DataRowView)
        ' Rows come from DefaultView, so they follow the current RowFilter and the view's current
        ' order, matching the grid.
        Dim l As New List(Of DataRowView)
        If _dt Is Nothing Then Return l
        For Each drv As DataRowView In _dt.DefaultView
            l.Add(drv)
        Next
        Return l
    End Function

    '--- Texto de una celda, de cualquier columna ---
    Private Function TextoCelda(drv As DataRowView, col As String) As String
        ' Formats one cell for drawing: NULL → "", branch columns → "$ " plus two decimals,
        ' everything else as plain text.
        Dim v = drv(col)
        If v Is Nothing OrElse v Is DBNull.Value Then Return ""
        If _sucursales.Contains(col) Then Return "$ " & Convert.ToDecimal(v).ToString("N2")
        Return Convert.ToString(v)
    End Function

    '--- Nombre de la empresa (título de la lista) ---
    Private Function TituloEmpresa() As String
        ' Uses the first company configuration row's display name. Any query error, NULL or blank
        ' value falls back to "Lista de precios".
        Try
            Dim v = BaseDatos.ObtenerValor("SELECT TOP 1 NombreFantasia FROM ConfiguracionEmpresa ORDER BY Id")
            If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToString(v).Trim() <> "" Then
                Return Convert.ToString(v).Trim()
            End If
        Catch : End Try
        Return "Lista de precios"
    End Function

    '--- Título completo: lo hace fácil de leer para el mail o WhatsApp ---
    Private Function TituloLista() As String
        ' Example: company name, then " — Lista de precios", then " — " and the category if one is
        ' chosen, then " — " and the branch if one is chosen. The supplier is not included;
        ' Imprimir adds it to the subtitle instead.
        Dim t As String = TituloEmpresa() & " — Lista de precios"
        If cboRubro IsNot Nothing AndAlso cboRubro.SelectedIndex > 0 Then t &= " — " & cboRubro.Text
        If _sucSel <> "" Then t &= " — " & _sucSel
        Return t
    End Function

    '--- Segmento del nombre del archivo según la sucursal ---
    Private Function SufijoArchivoSuc() As String
        ' Example: _sucSel "Sucursal Norte" → "Sucursal_Norte_". Characters invalid in file names
        ' become "_" as well. With all branches it returns "", so the name goes straight from
        ' "ListaPrecios_" to the timestamp.
        If _sucSel = "" Then Return ""
        Dim s As String = _sucSel
        For Each c As Char In IO.Path.GetInvalidFileNameChars()
            s = s.Replace(c, "_"c)
        Next
        Return s.Replace(" ", "_") & "_"
    End Function

    Private Sub Imprimir()
        ' Refuses to print when no rows pass the filter.
        If _dt Is Nothing OrElse _dt.DefaultView.Count = 0 Then
            MessageBox.Show("No hay productos para imprimir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        '--- Arma el subtítulo con lo que esté filtrado ---
        Dim subt As New List(Of String)
        ' The subtitle collects what the title lacks: the chosen supplier (index 0 is "all", so it
        ' is skipped) and the search text, joined with a middle dot.
        If cboProveedor IsNot Nothing AndAlso cboProveedor.SelectedIndex > 0 Then subt.Add("Proveedor: " & cboProveedor.Text)
        Dim bus As String = BuscadorPalabras.TextoBusqueda(txtBuscar).Trim()
        If bus <> "" Then subt.Add("Búsqueda: " & bus)
        ' The grid itself is passed, so the print shows the grid's columns and rows as they
        ' currently stand.
        ImpresionTabla.Imprimir(Me, dgv, TituloLista(), String.Join("   ·   ", subt), False)
    End Sub

    Private _pcols As List(Of String)
    Private _prows As List(Of DataRowView)
    Private _pidx As Integer

    Private Sub PrintPageLista(sender As Object, e As Drawing.Printing.PrintPageEventArgs)
        Dim r = e.MarginBounds
        Dim y As Integer = r.Top
        Dim fTitulo As New Font("Segoe UI", 14, FontStyle.Bold)
        Dim fSub As New Font("Segoe UI", 8)
        Dim fHead As New Font("Segoe UI", 8, FontStyle.Bold)

        If _pidx = 0 Then
            e.Graphics.DrawString(TituloLista(), fTitulo, Brushes.Black, r.Left, y)
            e.Graphics.DrawString(DateTime.Now.ToString("dd/MM/yyyy HH:mm"), fSub, Brushes.Black, r.Right - 120, y + 6)
            y += 34
        End If

        Dim anchos = CalcularAnchos(_pcols, r.Width)
        Dim altoFila As Integer = 20
        Dim fondoHead As New SolidBrush(Color.FromArgb(230, 238, 245))
        Dim pen As New Pen(Color.FromArgb(190, 200, 210))

        Dim x As Integer = r.Left
        For i As Integer = 0 To _pcols.Count - 1
            Dim rc As New Rectangle(x, y, anchos(i), altoFila)
            e.Graphics.FillRectangle(fondoHead, rc)
            e.Graphics.DrawRectangle(pen, rc)
            e.Graphics.DrawString(_pcols(i), fHead, Brushes.Black,
                New RectangleF(rc.X + 3, rc.Y + 3, rc.Width - 6, rc.Height - 4))
            x += anchos(i)
        Next
        y += altoFila

        While _pidx < _prows.Count
            If y + altoFila > r.Bottom Then e.HasMorePages = True : Exit Sub
            x = r.Left
            Dim drv As DataRowView = _prows(_pidx)
            For i As Integer = 0 To _pcols.Count - 1
                Dim rc As New Rectangle(x, y, anchos(i), altoFila)
                e.Graphics.DrawRectangle(pen, rc)
                Dim fmt As New StringFormat
                If _sucursales.Contains(_pcols(i)) Then fmt.Alignment = StringAlignment.Far
                e.Graphics.DrawString(TextoCelda(drv, _pcols(i)), fSub, Brushes.Black,
                    New RectangleF(rc.X + 3, rc.Y + 3, rc.Width - 6, rc.Height - 4), fmt)
                x += anchos(i)
            Next
            y += altoFila
            _pidx += 1
        End While
        e.HasMorePages = False
    End Sub

    '--- Ancho de cada columna, más angosto al resto y más ancho a la de producto,
    '    así entran todas en la hoja ---
    Private Function CalcularAnchos(cols As List(Of String), anchoTotal As Integer) As List(Of Integer)
        ' Relative weights: Código 1.2, Producto 4.5, any other column 1.6, each scaled to the
        ' total width. Example: Producto, Norte, Sur over 1000 px → total weight 7.7 → 584, 208,
        ' 208. CInt rounding can make the sum differ from the total by a pixel or two. An empty
        ' list gives an empty result.
        Dim w As New List(Of Single)
        For Each c As String In cols
            If c = "Código" Then
                w.Add(1.2F)
            ElseIf c = "Producto" Then
                w.Add(4.5F)
            Else
                w.Add(1.6F)
            End If
        Next
        Dim total As Single = w.Sum()
        Dim res As New List(Of Integer)
        For Each v As Single In w
            res.Add(CInt(v / total * anchoTotal))
        Next
        Return res
    End Function

    '--- Crea el Excel con lo que está filtrado en la pantalla ---
    Private Sub EscribirExcel(ruta As String)
        ' Builds the spreadsheet rows from the same visible columns and filtered rows as the
        ' screen.
        Dim cols As List(Of String) = ColumnasVisibles()
        Dim filas As New List(Of Object())
        For Each drv As DataRowView In FilasVisibles()
            Dim f(cols.Count - 1) As Object
            For i As Integer = 0 To cols.Count - 1
                Dim v = drv(cols(i))
                If _sucursales.Contains(cols(i)) Then
                    ' Prices go in as Decimal so the spreadsheet receives numbers, and NULL prices
                    ' as Nothing (empty cell). Text columns are converted to strings.
                    f(i) = If(v Is Nothing OrElse v Is DBNull.Value, CType(Nothing, Object), CType(Convert.ToDecimal(v), Object))
                Else
                    f(i) = Convert.ToString(v)
                End If
            Next
            filas.Add(f)
        Next
        ' ExcelXlsx.Guardar gets the sheet name, header list and rows. Exceptions it raises reach
        ' the caller, which reports them.
        ExcelXlsx.Guardar(ruta, "Lista de precios", cols, filas)
    End Sub

    Private Sub ExportarExcel()
        ' Same empty-view guard as printing, so no empty workbook is offered.
        If _dt Is Nothing OrElse _dt.DefaultView.Count = 0 Then
            MessageBox.Show("No hay productos para exportar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Using sfd As New SaveFileDialog
            sfd.Filter = "Excel (*.xlsx)|*.xlsx"
            ' Suggested name: "ListaPrecios_", optional branch suffix, then the timestamp to the
            ' minute. Two exports in the same minute suggest the same name.
            sfd.FileName = "ListaPrecios_" & SufijoArchivoSuc() & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".xlsx"
            ' Cancelling the dialog does nothing. Write errors are caught below and shown, and the
            ' form stays usable.
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                EscribirExcel(sfd.FileName)
                MessageBox.Show("Exportado a:" & vbCrLf & sfd.FileName, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("No se pudo exportar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    '--- Dibuja la tabla en una imagen ---
    Private Function GenerarImagen() As String
        Dim cols As List(Of String) = ColumnasVisibles()
        Dim rows As List(Of DataRowView) = FilasVisibles()
        Dim altoFila As Integer = 26
        Dim anchoTotal As Integer = 980
        Dim anchos = CalcularAnchos(cols, anchoTotal - 20)
        Dim alto As Integer = 70 + altoFila + rows.Count * altoFila + 24
        If alto > 20000 Then alto = 20000

        Dim bmp As New Bitmap(anchoTotal, alto)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            '--- Título ---
            Dim fTitulo As New Font("Segoe UI Semibold", 15, FontStyle.Bold)
            Dim fSub As New Font("Segoe UI", 9.5F)
            Dim fHead As New Font("Segoe UI", 9.5F, FontStyle.Bold)
            g.FillRectangle(New SolidBrush(cAzul), New Rectangle(0, 0, anchoTotal, 44))
            g.DrawString(TituloLista(), fTitulo, Brushes.White, 12, 9)
            g.DrawString(DateTime.Now.ToString("dd/MM/yyyy"), fSub, Brushes.White, anchoTotal - 110, 14)

            '--- Encabezado ---
            Dim y As Integer = 56
            Dim x As Integer = 10
            Dim fondoHead As New SolidBrush(Color.FromArgb(30, 41, 59))
            Dim pen As New Pen(Color.FromArgb(210, 218, 226))
            For i As Integer = 0 To cols.Count - 1
                Dim rc As New Rectangle(x, y, anchos(i), altoFila)
                g.FillRectangle(fondoHead, rc)
                g.DrawString(cols(i), fHead, Brushes.White, New RectangleF(rc.X + 4, rc.Y + 4, rc.Width - 8, rc.Height - 6))
                x += anchos(i)
            Next
            y += altoFila

            '--- Filas ---
            Dim nr As Integer = 0
            For Each drv As DataRowView In rows
                If y + altoFila > alto - 10 Then Exit For
                If nr Mod 2 = 1 Then g.FillRectangle(New SolidBrush(Color.FromArgb(245, 248, 251)), New Rectangle(10, y, anchoTotal - 20, altoFila))
                x = 10
                For c As Integer = 0 To cols.Count - 1
                    Dim rc As New Rectangle(x, y, anchos(c), altoFila)
                    g.DrawRectangle(pen, rc)
                    Dim fmt As New StringFormat
                    fmt.LineAlignment = StringAlignment.Center
                    If _sucursales.Contains(cols(c)) Then fmt.Alignment = StringAlignment.Far
                    Dim br As Brush = If(_sucursales.Contains(cols(c)), New SolidBrush(cVerde), Brushes.Black)
                    g.DrawString(TextoCelda(drv, cols(c)), fSub, br,
                        New RectangleF(rc.X + 4, rc.Y, rc.Width - 8, rc.Height), fmt)
                    x += anchos(c)
                Next
                y += altoFila
                nr += 1
            Next
        End Using

        Dim ruta As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop),
                                             "ListaPrecios_" & SufijoArchivoSuc() & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".png")
        bmp.Save(ruta, Drawing.Imaging.ImageFormat.Png)
        bmp.Dispose()
        Return ruta
    End Function

    '=========================================================
    '   Compartir por WhatsApp
    '=========================================================
    '--- Deja el número de WhatsApp en un formato que quede bien ---
    Private Shared Function NumeroWhatsApp(tel As String) As String
        ' Keeps only digits, then normalizes toward a 549-prefixed number. Example: "011
        ' 15-1234-5678" → "0111512345678" → leading 0 removed → "111512345678" (12 digits) → the
        ' "15" at offset 2 removed → "1112345678" → "5491112345678".
        Dim sb As New StringBuilder
        For Each ch As Char In If(tel, "")
            If Char.IsDigit(ch) Then sb.Append(ch)
        Next
        Dim num As String = sb.ToString()
        ' A leading "00" international prefix is dropped first, so "00549…" is returned like
        ' "549…" on the next line.
        If num.StartsWith("00") Then num = num.Substring(2)
        If num.StartsWith("549") Then Return num
        ' "54" without the 9 is stripped only when at least 12 digits remain. Example:
        ' "541112345678" → "1112345678" → "549" is added below.
        If num.StartsWith("54") AndAlso num.Length >= 12 Then num = num.Substring(2)
        If num.StartsWith("0") Then num = num.Substring(1)
        ' Only 12-digit numbers are checked. The first "15" found at offset 2, 3 or 4 is removed,
        ' so a 12-digit number becomes 10 digits.
        If num.Length = 12 Then
            For Each p As Integer In {2, 3, 4}
                If num.Substring(p, 2) = "15" Then
                    num = num.Substring(0, p) & num.Substring(p + 2)
                    Exit For
                End If
            Next
        End If
        ' Only exactly 10 digits get the prefix. Any other length is returned as-is, and the
        ' dialog rejects anything shorter than 10.
        If num.Length = 10 Then Return "549" & num
        Return num
    End Function

    ''' <summary>
    ''' Serves two purposes: a list item whose ToString (name and raw stored number) is what the
    ''' dialog shows and searches, and the dialog's result carrying the normalized number, first
    ''' name and desktop/web choice.
    ''' </summary>
    Private Class ContactoWsp
        Public Nombre As String = ""
        Public PrimerNombre As String = ""
        Public Numero As String = ""
        Public Escritorio As Boolean = True
        Public Overrides Function ToString() As String
            Return Nombre & "      " & Numero
        End Function
    End Class

    '--- Deja elegir a quién le mandás la lista, con los clientes en una lista para buscar ---
    Private Function ElegirContactoWhatsApp() As ContactoWsp
        ' Reads active clients that have a WhatsApp number or a phone. A query error just leaves
        ' the list empty, and the user can still type a number.
        Dim contactos As New List(Of ContactoWsp)
        Try
            Dim dt As DataTable = BaseDatos.ObtenerTabla("SELECT ISNULL(Apellido,'') AS Apellido, ISNULL(Nombre,'') AS Nombre, " &
                                            "ISNULL(WhatsApp,'') AS WhatsApp, ISNULL(Telefono,'') AS Telefono " &
                                            "FROM Clientes WHERE Activo=1 AND (ISNULL(WhatsApp,'')<>'' OR ISNULL(Telefono,'')<>'') " &
                                            "ORDER BY Apellido, Nombre")
            For Each fila As DataRow In dt.Rows
                Dim num As String = Convert.ToString(fila("WhatsApp")).Trim()
                ' The WhatsApp field wins; Telefono is used only when WhatsApp is blank.
                If num = "" Then num = Convert.ToString(fila("Telefono")).Trim()
                Dim nom As String = Convert.ToString(fila("Nombre")).Trim()
                Dim ape As String = Convert.ToString(fila("Apellido")).Trim()
                ' Trimming commas and spaces drops the separator when one part is missing: an
                ' empty surname leaves just the first name, and an empty first name leaves just
                ' the surname.
                Dim nombreCompleto As String = (ape & ", " & nom).Trim(","c, " "c)
                contactos.Add(New ContactoWsp With {.Nombre = nombreCompleto, .PrimerNombre = nom, .Numero = num})
            Next
        Catch : End Try

        Dim elegido As ContactoWsp = Nothing
        Using dlg As New Form
            dlg.Text = "Enviar lista por WhatsApp"
            dlg.ShowIcon = False : dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.ClientSize = New Size(520, 580) : dlg.BackColor = Color.White
            dlg.Font = New Font("Segoe UI", 9.5F)

            Dim verde As Color = Color.FromArgb(37, 160, 90)

            Dim lbl As New Label With {.Dock = DockStyle.Top, .Height = 48, .BackColor = verde, .ForeColor = Color.White,
                                       .Font = New Font("Segoe UI Semibold", 10.5F, FontStyle.Bold),
                                       .TextAlign = ContentAlignment.MiddleLeft,
                                       .Text = "  ¿A quién se lo mandás?  Elegí el cliente o escribí el número."}

            '--- Casilla para buscar ---
            Dim txt As New TextBox With {.Dock = DockStyle.Top, .Font = New Font("Segoe UI", 11), .BorderStyle = BorderStyle.FixedSingle}

            '--- La lista de clientes ---
            Dim lst As New ListBox With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10.5F), .IntegralHeight = False}

            ' Rebuilds the list on each keystroke with a case-insensitive substring test on the
            ' item text, so it matches on either name or number. Begin/EndUpdate avoid repainting
            ' for every item added.
            Dim filtrar As Action(Of String) =
                Sub(f As String)
                    lst.BeginUpdate()
                    lst.Items.Clear()
                    Dim q As String = f.Trim().ToLowerInvariant()
                    For Each ct As ContactoWsp In contactos
                        If q = "" OrElse ct.ToString().ToLowerInvariant().Contains(q) Then lst.Items.Add(ct)
                    Next
                    lst.EndUpdate()
                End Sub
            filtrar("")
            AddHandler txt.TextChanged, Sub() filtrar(txt.Text)

            '--- Panel de abajo: número, opción y botones ---
            Dim pnlBot As New Panel With {.Dock = DockStyle.Bottom, .Height = 150, .BackColor = Color.FromArgb(245, 248, 250)}
            pnlBot.Controls.Add(New Label With {.Text = "Número de WhatsApp (con código de área):", .Location = New Point(14, 10), .AutoSize = True, .ForeColor = cSec})
            Dim txtNum As New TextBox With {.Location = New Point(14, 32), .Width = 250, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
            pnlBot.Controls.Add(txtNum)
            pnlBot.Controls.Add(New Label With {.Text = "Ej.: 11 1234-5678 o 351 123-4567 (se le agrega el 549 solo).", .Location = New Point(14, 64), .AutoSize = True, .ForeColor = cSec, .Font = New Font("Segoe UI", 8.25F, FontStyle.Italic)})
            If contactos.Count = 0 Then _
               pnlBot.Controls.Add(New Label With {.Text = "No hay clientes con WhatsApp o teléfono cargado.", .Location = New Point(290, 70), .Size = New Size(220, 36), .ForeColor = Color.FromArgb(185, 28, 28), .Font = New Font("Segoe UI", 8.25F)})

            pnlBot.Controls.Add(New Label With {.Text = "Abrir con:", .Location = New Point(14, 92), .AutoSize = True, .ForeColor = cSec})
            Dim rdoEsc As New RadioButton With {.Text = "WhatsApp de escritorio", .Location = New Point(14, 114), .AutoSize = True, .Font = New Font("Segoe UI Semibold", 9.5F)}
            Dim rdoWeb As New RadioButton With {.Text = "WhatsApp Web", .Location = New Point(214, 114), .AutoSize = True, .Font = New Font("Segoe UI Semibold", 9.5F)}
            pnlBot.Controls.Add(rdoEsc) : pnlBot.Controls.Add(rdoWeb)
            ' The last desktop/web choice is read from the per-user file. A missing or unreadable
            ' file means desktop.
            If WhatsAppPreferidoEsWeb() Then rdoWeb.Checked = True Else rdoEsc.Checked = True

            Dim btnOk As New Button With {.Text = "Abrir chat", .Location = New Point(290, 28), .Size = New Size(112, 36),
                                          .BackColor = verde, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
                                          .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold)}
            btnOk.FlatAppearance.BorderSize = 0
            Dim btnCan As New Button With {.Text = "Cancelar", .Location = New Point(408, 28), .Size = New Size(98, 36),
                                           .BackColor = Color.White, .ForeColor = cSec, .FlatStyle = FlatStyle.Flat,
                                           .Cursor = Cursors.Hand}
            btnCan.FlatAppearance.BorderColor = cBorde
            pnlBot.Controls.Add(btnOk) : pnlBot.Controls.Add(btnCan)

            '--- Si elige un cliente, se completa el número ---
            Dim ultimo As ContactoWsp = Nothing
            ' ultimo remembers the last clicked client so the accept step can attach the client's
            ' name. Picking a client copies its raw stored number into the number box.
            AddHandler lst.SelectedIndexChanged,
                Sub()
                    ultimo = TryCast(lst.SelectedItem, ContactoWsp)
                    If ultimo IsNot Nothing Then txtNum.Text = ultimo.Numero
                End Sub

            Dim aceptar As Action =
                Sub()
                    ' The number is always taken from the box, normalized. Fewer than 10 digits
                    ' keeps the dialog open.
                    Dim num As String = NumeroWhatsApp(txtNum.Text)
                    If num.Length < 10 Then
                        MessageBox.Show("Elegí un cliente de la lista o escribí un número de WhatsApp con código de área.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        txtNum.Focus() : Exit Sub
                    End If
                    Dim r As New ContactoWsp With {.Numero = num, .Escritorio = rdoEsc.Checked}
                    ' The web/desktop preference is saved only when a chat is actually accepted,
                    ' not on cancel.
                    GuardarWhatsAppPreferido(rdoWeb.Checked)
                    ' The client's name and first name are carried over only while the box still
                    ' holds that client's number after normalization. If the user edits the
                    ' number, the result has no name and the greeting becomes a plain "Hola!".
                    If ultimo IsNot Nothing AndAlso NumeroWhatsApp(ultimo.Numero) = num Then
                        r.Nombre = ultimo.Nombre
                        r.PrimerNombre = ultimo.PrimerNombre
                    End If
                    elegido = r
                    dlg.DialogResult = DialogResult.OK : dlg.Close()
                End Sub
            AddHandler btnOk.Click, Sub() aceptar()
            AddHandler lst.DoubleClick, Sub() aceptar()
            AddHandler btnCan.Click, Sub() dlg.Close()

            ' lst is added first and the label last, so docking puts the label on top, the search
            ' box under it, the bottom panel at the bottom and the list in between.
            dlg.Controls.Add(lst) : dlg.Controls.Add(pnlBot) : dlg.Controls.Add(txt) : dlg.Controls.Add(lbl)
            dlg.AcceptButton = btnOk : dlg.CancelButton = btnCan
            AddHandler dlg.Shown, Sub() txt.Focus()
            dlg.ShowDialog(Me)
        End Using
        ' Stays Nothing when the dialog is cancelled or closed, and CompartirWhatsApp then stops.
        Return elegido
    End Function

    Private Shared Function RutaCfgWhatsApp() As String
        ' Per-user preference file in a subfolder of local application data, holding one word.
        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                               "JalnoLin", "whatsapp.cfg")
    End Function

    Private Shared Function WhatsAppPreferidoEsWeb() As Boolean
        Try
            If IO.File.Exists(RutaCfgWhatsApp()) Then
                ' True only when the file's trimmed content is "web" (case-insensitive). Any read
                ' error returns False.
                Return IO.File.ReadAllText(RutaCfgWhatsApp()).Trim().ToLowerInvariant() = "web"
            End If
        Catch : End Try
        Return False
    End Function

    Private Shared Sub GuardarWhatsAppPreferido(web As Boolean)
        Try
            ' Creates the folder on first save. Write errors are ignored, so the preference is
            ' simply not remembered.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(RutaCfgWhatsApp()))
            IO.File.WriteAllText(RutaCfgWhatsApp(), If(web, "web", "escritorio"))
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Win32 window calls used to find and activate the desktop app's window before pasting. They
    ''' exist only on Windows.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean : End Function
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function GetForegroundWindow() As IntPtr : End Function
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean : End Function
    <Runtime.InteropServices.DllImport("user32.dll")>
    Private Shared Function IsIconic(hWnd As IntPtr) As Boolean : End Function

    ''' <summary>
    ''' Returns the main window of the first running process whose name starts with "WhatsApp" and
    ''' has one, or IntPtr.Zero. Processes whose properties cannot be read are skipped.
    ''' </summary>
    Private Shared Function VentanaWhatsApp() As IntPtr
        Try
            For Each p As Process In Process.GetProcesses()
                Try
                    If p.ProcessName.StartsWith("WhatsApp", StringComparison.OrdinalIgnoreCase) AndAlso p.MainWindowHandle <> IntPtr.Zero Then Return p.MainWindowHandle
                Catch : End Try
            Next
        Catch : End Try
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Busy-waits while pumping messages with Application.DoEvents, so the form keeps repainting.
    ''' Sleeping 50 ms per turn means the real wait can run slightly past ms. Event handlers (button
    ''' clicks too) can run during the wait.
    ''' </summary>
    Private Shared Sub Esperar(ms As Integer)
        Dim fin As DateTime = DateTime.Now.AddMilliseconds(ms)
        Do While DateTime.Now < fin
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    '--- Espera a que el chat se abra y pega el Excel ---
    Private Function PegarEnWhatsAppEscritorio() As Boolean
        ' Polls every 250 ms for up to 15 s until the app's window exists and has the foreground.
        ' If the window appears but never gets focus, the loop ends with hWnd set and the code
        ' continues anyway.
        Dim hWnd As IntPtr = IntPtr.Zero
        Dim limite As DateTime = DateTime.Now.AddSeconds(15)
        Do While DateTime.Now < limite
            hWnd = VentanaWhatsApp()
            If hWnd <> IntPtr.Zero AndAlso GetForegroundWindow() = hWnd Then Exit Do
            Esperar(250)
        Loop
        ' No window within the time limit → False, and the caller falls back to manual paste
        ' instructions.
        If hWnd = IntPtr.Zero Then Return False
        ' Fixed 2.5 s pause after the window appears, before pasting.
        Esperar(2500)
        ' A minimized window is shown again before it is moved to the front.
        If IsIconic(hWnd) Then ShowWindow(hWnd, 9)
        SetForegroundWindow(hWnd)
        Esperar(400)
        ' The keystroke is sent only if the window really has the foreground. Otherwise Ctrl+V
        ' would go to whatever window is active.
        If GetForegroundWindow() <> hWnd Then Return False
        ' True means the Ctrl+V keystroke was sent, not that the file was attached or the message
        ' sent.
        SendKeys.SendWait("^v")
        Return True
    End Function

    Private Shared Function CopiarArchivoAlPortapapeles(ruta As String) As Boolean
        Try
            ' Puts the file on the clipboard as a file-drop list, the form a paste into a chat
            ' accepts as an attachment.
            Dim lista As New Collections.Specialized.StringCollection()
            lista.Add(ruta)
            Dim data As New DataObject()
            data.SetFileDropList(lista)
            ' A "Preferred DropEffect" entry is added as a four-byte stream alongside the file
            ' list.
            data.SetData("Preferred DropEffect", New IO.MemoryStream(New Byte() {1, 0, 0, 0}))
            ' The second argument True keeps the data on the clipboard after this application
            ' exits. Any clipboard error returns False.
            Clipboard.SetDataObject(data, True)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Sub CompartirWhatsApp()
        ' Same empty-view guard as export.
        If _dt Is Nothing OrElse _dt.DefaultView.Count = 0 Then
            MessageBox.Show("No hay productos para compartir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim contacto As ContactoWsp = ElegirContactoWhatsApp()
        If contacto Is Nothing Then Exit Sub
        Try
            ' The file goes to the Desktop with the same naming as export, so the user can find it
            ' there and attach it by hand if needed.
            Dim ruta As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop),
                                                 "ListaPrecios_" & SufijoArchivoSuc() & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".xlsx")
            ' Under Mono the Desktop folder is a path that may not exist yet.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ruta))
            ' An exception here or anywhere below is caught at the end and shown as one message.
            EscribirExcel(ruta)
            Dim copiado As Boolean = CopiarArchivoAlPortapapeles(ruta)

            Dim saludo As String = If(contacto.PrimerNombre <> "", "Hola " & contacto.PrimerNombre & "!", "Hola!")
            Dim mensaje As String = saludo & " Te paso la lista de precios actualizada al " & DateTime.Now.ToString("dd/MM/yyyy") & "."
            ' The number is already normalized by the dialog. The greeting text is URL-escaped so
            ' spaces and "!" survive inside the link's query string.
            Dim sPar As String = "send?phone=" & contacto.Numero & "&text=" & Uri.EscapeDataString(mensaje)
            Dim quien As String = If(contacto.Nombre <> "", contacto.Nombre & " (" & contacto.Numero & ")", contacto.Numero)

            If contacto.Escritorio Then
                Dim abierto As Boolean = False
                Try
                    Process.Start(New ProcessStartInfo("whatsapp://" & sPar) With {.UseShellExecute = True})
                    abierto = True
                Catch : End Try
                If Not abierto Then
                    MessageBox.Show("No se encontró WhatsApp de escritorio instalado en esta PC." & vbCrLf &
                                    "Se abre WhatsApp Web.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Process.Start(New ProcessStartInfo("https://web.whatsapp.com/" & sPar) With {.UseShellExecute = True})
                Else
                    Me.Cursor = Cursors.WaitCursor
                    Dim pegado As Boolean = False
                    Try
                        ' Automatic paste is tried only when the file actually reached the
                        ' clipboard. The wait cursor is restored in Finally because pasting can
                        ' take up to about 18 s.
                        If copiado Then pegado = PegarEnWhatsAppEscritorio()
                    Finally
                        Me.Cursor = Cursors.Default
                    End Try
                    ' A successful automatic paste ends here without the instruction box. Every
                    ' other path (web, fallback, failed paste) falls through to it.
                    If pegado Then Exit Sub
                End If
            Else
                Process.Start(New ProcessStartInfo("https://web.whatsapp.com/" & sPar) With {.UseShellExecute = True})
            End If

            ' The instructions depend on whether the file was copied: press Ctrl+V in the chat, or
            ' attach the file from the Desktop by name.
            MessageBox.Show("Se abrió el chat con " & quien & " y el mensaje ya está escrito." & vbCrLf & vbCrLf &
                If(copiado, "El Excel quedó COPIADO: hacé clic en el chat, apretá Ctrl+V y después Enviar." & vbCrLf &
                    "(También está en el Escritorio: " & IO.Path.GetFileName(ruta) & ")",
                    "Adjuntá el Excel desde el Escritorio: " & IO.Path.GetFileName(ruta)),
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudo preparar el envío: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    '=========================================================
    '   Enviar por mail
    '=========================================================
    Private Function RutaCfgMail() As String
        ' The mail settings file lives in the application's base folder, so every user of that
        ' installation shares it.
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "smtp.cfg")
    End Function

    ''' <summary>
    ''' Parses key=value lines, splitting at the first "=". Keys are trimmed and case-insensitive.
    ''' Values are kept untrimmed so passwords can keep spaces. Lines without "=" or starting with
    ''' it are skipped, and a repeated key keeps its last value. A missing or unreadable file gives
    ''' an empty dictionary.
    ''' </summary>
    Private Function LeerCfgMail() As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            If IO.File.Exists(RutaCfgMail()) Then
                For Each linea As String In IO.File.ReadAllLines(RutaCfgMail())
                    Dim p As Integer = linea.IndexOf("="c)
                    If p > 0 Then d(linea.Substring(0, p).Trim()) = linea.Substring(p + 1)
                Next
            End If
        Catch : End Try
        Return d
    End Function

    ''' <summary>
    ''' Rewrites the whole file, one key=value per line, as UTF-8 without BOM. Exceptions are not
    ''' caught here; ConfigurarMail reports them.
    ''' </summary>
    Private Sub GuardarCfgMail(d As Dictionary(Of String, String))
        Dim sb As New StringBuilder
        For Each kv As KeyValuePair(Of String, String) In d
            sb.AppendLine(kv.Key & "=" & kv.Value)
        Next
        IO.File.WriteAllText(RutaCfgMail(), sb.ToString(), New UTF8Encoding(False))
    End Sub

    '--- Devuelve la nueva posición (siguiente Y) para el campo ---
    Private Function AgregarCampoCfg(cont As Control, campos As Dictionary(Of String, TextBox), y As Integer,
                                     etiqueta As String, clave As String, valor As String, esPass As Boolean) As Integer
        ' Adds a label and text box at row y, registers the box in campos under clave so callers
        ' read values back by key, and returns the next row 34 px lower.
        cont.Controls.Add(New Label With {.Text = etiqueta, .Location = New Point(14, y + 3), .AutoSize = True, .ForeColor = cSec})
        Dim t As New TextBox With {.Location = New Point(170, y), .Width = 260, .Text = valor, .Font = New Font("Segoe UI", 9.5F)}
        If esPass Then t.UseSystemPasswordChar = True
        cont.Controls.Add(t)
        campos(clave) = t
        Return y + 34
    End Function

    '--- Configura mail: se elige el servicio y el servidor se completa solo ---
    Private Sub ConfigurarMail()
        ' Stored values prefill the fields. Keys not edited here survive because the saved
        ' dictionary is this same cfg with the fields merged in.
        Dim cfg As Dictionary(Of String, String) = LeerCfgMail()
        Dim campos As New Dictionary(Of String, TextBox)

        Using dlg As New Form
            dlg.Text = "Configurar email" : dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent : dlg.MaximizeBox = False : dlg.MinimizeBox = False : dlg.ShowIcon = False
            dlg.Font = New Font("Segoe UI", 9.5F)

            Dim wBase As Integer = 480 : dlg.ClientSize = New Size(wBase, 300)

            '--- Servicio (lista que completa sola el servidor) ---
            Dim y As Integer = 16
            dlg.Controls.Add(New Label With {.Text = "Servicio:", .Location = New Point(14, y + 3), .AutoSize = True, .ForeColor = cSec})
            Dim cboSvc As New ComboBox With {.Location = New Point(170, y), .Width = 260, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 9.5F)}
            cboSvc.Items.AddRange(New Object() {"Gmail", "Outlook / Hotmail / Live", "Yahoo", "Otro (manual)"})
            dlg.Controls.Add(cboSvc)

            y += 40
            ' Without saved values: User and Pass start empty, FromName starts as the company
            ' title, and Host/Port/Ssl start as smtp.gmail.com, 587 and "si".
            y = AgregarCampoCfg(dlg, campos, y, "Tu email:", "User", If(cfg.ContainsKey("User"), cfg("User"), ""), False)
            y = AgregarCampoCfg(dlg, campos, y, "Clave de aplicación:", "Pass", If(cfg.ContainsKey("Pass"), cfg("Pass"), ""), True)

            '--- Aclaración para Gmail ---
            Dim lnkGmail As New LinkLabel With {.Text = "Pasos para conseguir la clave (Gmail)", .Location = New Point(170, y), .AutoSize = True, .Font = New Font("Segoe UI", 8)}
            AddHandler lnkGmail.LinkClicked, Sub() MostrarPasosGmail()
            dlg.Controls.Add(lnkGmail)
            y += 26

            y = AgregarCampoCfg(dlg, campos, y, "Nombre remitente:", "FromName", If(cfg.ContainsKey("FromName"), cfg("FromName"), TituloEmpresa()), False)

            '--- Servidor / puerto (avanzados) ---
            Dim pnlAv As New Panel With {.Location = New Point(0, y + 4), .Size = New Size(wBase, 116), .BackColor = Color.FromArgb(247, 249, 252)}
            pnlAv.Controls.Add(New Label With {.Text = "Avanzado (manual)", .Location = New Point(14, 6), .AutoSize = True, .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 8.5F)})
            Dim yAv As Integer = 28
            yAv = AgregarCampoCfg(pnlAv, campos, yAv, "Servidor SMTP:", "Host", If(cfg.ContainsKey("Host"), cfg("Host"), "smtp.gmail.com"), False)
            yAv = AgregarCampoCfg(pnlAv, campos, yAv, "Puerto:", "Port", If(cfg.ContainsKey("Port"), cfg("Port"), "587"), False)
            yAv = AgregarCampoCfg(pnlAv, campos, yAv, "SSL/TLS (sí/no):", "Ssl", If(cfg.ContainsKey("Ssl"), cfg("Ssl"), "si"), False)
            dlg.Controls.Add(pnlAv)

            '--- Botones ---
            Dim pnlBot As New Panel With {.Size = New Size(wBase, 52), .BackColor = Color.FromArgb(245, 248, 250)}
            Dim btnProbar As New Button With {.Text = "Probar", .Size = New Size(100, 32), .Location = New Point(16, 10),
                                              .BackColor = Color.FromArgb(34, 150, 90), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9.5F)}
            btnProbar.FlatAppearance.BorderSize = 0
            ' Test send. Every current field is trimmed except the password (kept exactly as
            ' typed). The mail goes to the user's own address without an attachment, since ""
            ' fails the attachment check.
            AddHandler btnProbar.Click, Sub()
                                            '--- Toma lo cargado y manda un mail de prueba ---
                                            Dim tmp As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                            For Each kvCampo As KeyValuePair(Of String, TextBox) In campos : tmp(kvCampo.Key) = kvCampo.Value.Text.Trim() : Next
                                            tmp("Pass") = campos("Pass").Text
                                            ' User and Pass must be filled before any connection
                                            ' is attempted.
                                            If tmp("User").Trim() = "" OrElse tmp("Pass") = "" Then
                                                MessageBox.Show("Cargá tu email y la clave antes de probar.", "Probar", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                Exit Sub
                                            End If
                                            dlg.Cursor = Cursors.WaitCursor
                                            ' The call returns an error string instead of
                                            ' throwing, so the cursor is always restored on the
                                            ' next line.
                                            Dim err As String = EnviarMailConAdjunto(tmp, tmp("User"), "Prueba PRIBERA - configuración de email",
                                                "Si recibís este mail, la configuración de PRIBERA funciona.", "")
                                            dlg.Cursor = Cursors.Default
                                            If err = "" Then
                                                MessageBox.Show("¡Funciona! Te enviamos un mail de prueba a " & tmp("User") & "." & vbCrLf & "Revisá tu bandeja de entrada (o el Spam).", "Prueba OK", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            Else
                                                MessageBox.Show("La prueba falló:" & vbCrLf & err & vbCrLf & vbCrLf & "Si es Gmail, usá una 'Clave de aplicación' (tocá 'Pasos para conseguir la clave').", "Prueba", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                            End If
                                        End Sub
            ' DialogResult on the button closes the dialog itself. Saving happens after ShowDialog
            ' returns OK.
            Dim btnOk As New Button With {.Text = "Guardar", .DialogResult = DialogResult.OK, .Size = New Size(100, 32), .Location = New Point(264, 10),
                                          .BackColor = cAzul, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9.5F)}
            btnOk.FlatAppearance.BorderSize = 0
            Dim btnCan As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Size = New Size(100, 32), .Location = New Point(370, 10),
                                           .BackColor = Color.White, .ForeColor = cSec, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
            btnCan.FlatAppearance.BorderColor = cBorde
            pnlBot.Controls.Add(btnProbar) : pnlBot.Controls.Add(btnOk) : pnlBot.Controls.Add(btnCan)
            dlg.Controls.Add(pnlBot)
            dlg.AcceptButton = btnOk : dlg.CancelButton = btnCan

            '--- Deduce en qué servicio está ---
            Dim host As String = If(cfg.ContainsKey("Host"), cfg("Host").ToLowerInvariant(), "")
            Dim svcIdx As Integer = 0
            If host.Contains("gmail") OrElse host = "" Then
                svcIdx = 0
            ElseIf host.Contains("office365") OrElse host.Contains("outlook") OrElse host.Contains("hotmail") OrElse host.Contains("live") Then
                svcIdx = 1
            ElseIf host.Contains("yahoo") Then
                svcIdx = 2
            Else
                svcIdx = 3
            End If

            ' Choosing a known service overwrites host, port and SSL with its preset. Manual
            ' leaves them as they are and shows the advanced panel. The button panel is then moved
            ' below whatever is visible, and the dialog is resized to end at it.
            AddHandler cboSvc.SelectedIndexChanged,
                Sub()
                    Dim i As Integer = cboSvc.SelectedIndex
                    Select Case i
                        Case 0 : campos("Host").Text = "smtp.gmail.com" : campos("Port").Text = "587" : campos("Ssl").Text = "si"
                        Case 1 : campos("Host").Text = "smtp.office365.com" : campos("Port").Text = "587" : campos("Ssl").Text = "si"
                        Case 2 : campos("Host").Text = "smtp.mail.yahoo.com" : campos("Port").Text = "587" : campos("Ssl").Text = "si"
                    End Select
                    Dim manual As Boolean = (i = 3)
                    pnlAv.Visible = manual
                    lnkGmail.Visible = (i = 0)
                    Dim yServ As Integer = If(manual, pnlAv.Bottom, pnlAv.Top)
                    pnlBot.Location = New Point(0, yServ)
                    dlg.ClientSize = New Size(wBase, yServ + pnlBot.Height)
                End Sub
            ' Set after the handler is attached so the handler runs once and lays out the dialog.
            ' For a recognized host this also replaces a saved port or SSL value with the preset.
            cboSvc.SelectedIndex = svcIdx

            If dlg.ShowDialog(Me) = DialogResult.OK Then
                ' Same trimming rule as the test: all fields trimmed except Pass, which is stored
                ' exactly as typed.
                For Each kvp As KeyValuePair(Of String, TextBox) In campos : cfg(kvp.Key) = kvp.Value.Text.Trim() : Next
                cfg("Pass") = campos("Pass").Text
                Try
                    GuardarCfgMail(cfg)
                    MessageBox.Show("Configuración de email guardada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    MessageBox.Show("No se pudo guardar la configuración de email: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    '--- Manda el mail usando la configuración guardada ---
    Private Sub EnviarPorMail()
        ' Same empty-view guard as the other outputs.
        If _dt Is Nothing OrElse _dt.DefaultView.Count = 0 Then
            MessageBox.Show("No hay productos para enviar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim cfg As Dictionary(Of String, String) = LeerCfgMail()
        ' Without a saved host key and a non-blank user, the settings dialog opens instead and the
        ' send is abandoned; the user has to press the button again.
        If Not cfg.ContainsKey("Host") OrElse Not cfg.ContainsKey("User") OrElse cfg("User").Trim() = "" Then
            MessageBox.Show("Primero configurá el email (botón 'Configurar mail').", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ConfigurarMail()
            Exit Sub
        End If

        ' Cancelling or leaving the address blank stops here, before any file is written.
        Dim destino As String = PedirDestinatario()
        If String.IsNullOrWhiteSpace(destino) Then Exit Sub

        Dim adjunto As String
        Try
            ' The attachment is written to the temp folder with the usual name. A failure to write
            ' it stops the send with a message.
            adjunto = IO.Path.Combine(IO.Path.GetTempPath(), "ListaPrecios_" & SufijoArchivoSuc() & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".xlsx")
            EscribirExcel(adjunto)
        Catch ex As Exception
            MessageBox.Show("No se pudo generar el archivo adjunto: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' The sender name saved in the settings signs the body. Without one, the company title is
        ' used.
        Dim nombreRemit As String = If(cfg.ContainsKey("FromName"), cfg("FromName"), TituloEmpresa())
        Dim cuerpo As String = "Hola," & vbCrLf & vbCrLf &
                               "Te enviamos la lista de precios actualizada (adjunta)." & vbCrLf & vbCrLf &
                               "Saludos," & vbCrLf & nombreRemit
        ' Subject is the list title plus the current date. The returned string is "" on success or
        ' the error text to show.
        Dim err As String = EnviarMailConAdjunto(cfg, destino, TituloLista() & " - " & DateTime.Now.ToString("dd/MM/yyyy"), cuerpo, adjunto)

        If err = "" Then
            MessageBox.Show("Mail enviado a " & destino & " con la lista adjunta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("No se pudo enviar el mail:" & vbCrLf & err & vbCrLf & vbCrLf &
                            "Revisá los datos en 'Configurar mail'. Si es Gmail, usá una 'Clave de aplicación' (botón 'Pasos Gmail').",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    '--- Arma y manda el mail con adjunto, usando los datos dados ---
    Private Function EnviarMailConAdjunto(cfg As Dictionary(Of String, String), destino As String,
                                         asunto As String, cuerpo As String, adjunto As String) As String
        Try
            ' Enables TLS 1.0, 1.1 and 1.2 for the whole process before connecting. If the runtime
            ' rejects the setting, the exception is ignored and the current protocols are kept.
            Try : Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or
                   Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12 : Catch : End Try
            Dim host As String = If(cfg.ContainsKey("Host"), cfg("Host"), "")
            Dim port As Integer = 587
            Integer.TryParse(If(cfg.ContainsKey("Port"), cfg("Port"), "587"), port)
            ' SSL is off only when the Ssl value starts with "n" (for example "no"). A missing key
            ' or anything else ("si", "sí", "yes") turns it on.
            Dim ssl As Boolean = Not (cfg.ContainsKey("Ssl") AndAlso cfg("Ssl").Trim().ToLowerInvariant().StartsWith("n"))
            Dim user As String = If(cfg.ContainsKey("User"), cfg("User"), "")
            Dim pass As String = If(cfg.ContainsKey("Pass"), cfg("Pass"), "")
            Dim fromName As String = If(cfg.ContainsKey("FromName"), cfg("FromName"), TituloEmpresa())

            Using msg As New Net.Mail.MailMessage()
                ' Invalid sender or recipient addresses throw here. The exception is caught below
                ' and returned as the error text.
                msg.From = New Net.Mail.MailAddress(user, fromName)
                msg.To.Add(destino.Trim())
                msg.Subject = asunto
                msg.Body = cuerpo
                ' The attachment is added only when a path is given and the file exists, which
                ' lets the test mail go without one.
                If Not String.IsNullOrEmpty(adjunto) AndAlso IO.File.Exists(adjunto) Then
                    msg.Attachments.Add(New Net.Mail.Attachment(adjunto))
                End If
                Using smtp As New Net.Mail.SmtpClient(host, port)
                    smtp.EnableSsl = ssl
                    smtp.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network
                    smtp.UseDefaultCredentials = False
                    smtp.Credentials = New Net.NetworkCredential(user, pass)
                    ' A 30-second limit, so an unreachable server fails with an error instead of
                    ' hanging indefinitely.
                    smtp.Timeout = 30000
                    smtp.Send(msg)
                End Using
            End Using
            Return ""   '-- todo bien
        Catch ex As Exception
            ' The inner exception message is appended, since SMTP failures often put the useful
            ' cause there.
            Dim det As String = ex.Message
            If ex.InnerException IsNot Nothing Then det &= vbCrLf & "Detalle: " & ex.InnerException.Message
            Return det
        End Try
    End Function

    '--- Muestra los pasos para conseguir la clave en Gmail ---
    Private Sub MostrarPasosGmail()
        ' Help dialog with the steps for a Gmail app password. Each button opens the matching
        ' Google account page in the default browser, and any failure to start the browser is
        ' ignored.
        Using dlg As New Form
            dlg.Text = "Pasos para configurar Gmail" : dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent : dlg.MaximizeBox = False : dlg.MinimizeBox = False : dlg.ShowIcon = False
            dlg.Font = New Font("Segoe UI", 9.5F) : dlg.ClientSize = New Size(540, 320)

            Dim texto As New Label With {.Text = "Gmail no deja usar tu clave normal: necesitás una ""Clave de aplicación"" (16 letras)." & vbCrLf & vbCrLf &
                "1)  Activá la ""Verificación en 2 pasos"" en tu cuenta de Google (botón 1)." & vbCrLf &
                "2)  Entrá a ""Claves de aplicación"" (botón 2), poné un nombre (ej. PRIBERA) y Crear." & vbCrLf &
                "3)  Google te muestra 16 letras: copialas." & vbCrLf &
                "4)  Volvé a PRIBERA, pegá esas 16 letras en ""Clave de aplicación"", con tu email," & vbCrLf &
                "     y tocá ""Probar"" para confirmar que funciona.",
                .Location = New Point(16, 16), .Size = New Size(508, 150), .ForeColor = Color.FromArgb(30, 41, 59)}
            dlg.Controls.Add(texto)

            Dim btnVerificacion As New Button With {.Text = "1.  Abrir Verificación en 2 pasos", .Location = New Point(16, 176), .Size = New Size(508, 34),
                                         .BackColor = cAzul, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand,
                                         .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(10, 0, 0, 0)}
            btnVerificacion.FlatAppearance.BorderSize = 0
            AddHandler btnVerificacion.Click, Sub()
                                       Try : Process.Start(New ProcessStartInfo("https://myaccount.google.com/signinoptions/two-step-verification") With {.UseShellExecute = True}) : Catch : End Try
                                   End Sub

            Dim btnClaves As New Button With {.Text = "2.  Abrir Claves de aplicación", .Location = New Point(16, 216), .Size = New Size(508, 34),
                                         .BackColor = cAzul, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand,
                                         .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(10, 0, 0, 0)}
            btnClaves.FlatAppearance.BorderSize = 0
            AddHandler btnClaves.Click, Sub()
                                       Try : Process.Start(New ProcessStartInfo("https://myaccount.google.com/apppasswords") With {.UseShellExecute = True}) : Catch : End Try
                                   End Sub

            Dim btnX As New Button With {.Text = "Cerrar", .DialogResult = DialogResult.OK, .Location = New Point(424, 268), .Size = New Size(100, 32),
                                         .BackColor = Color.White, .ForeColor = cSec, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
            btnX.FlatAppearance.BorderColor = cBorde
            dlg.Controls.Add(btnVerificacion) : dlg.Controls.Add(btnClaves) : dlg.Controls.Add(btnX)
            dlg.AcceptButton = btnX
            dlg.ShowDialog(Me)
        End Using
    End Sub

    '--- Pide el email de destino, con una lista de clientes para elegir ---
    Private Function PedirDestinatario() As String
        ' Recipient dialog: an optional client picker fills the free-text email box, and the box
        ' content is what gets returned.
        Using dlg As New Form
            dlg.Text = "Enviar lista de precios" : dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent : dlg.MaximizeBox = False : dlg.MinimizeBox = False : dlg.ShowIcon = False
            dlg.ClientSize = New Size(448, 212) : dlg.Font = New Font("Segoe UI", 9.5F)

            '--- Elegir cliente (opcional) ---
            dlg.Controls.Add(New Label With {.Text = "Cliente (opcional):", .Location = New Point(16, 16), .AutoSize = True, .ForeColor = cSec})
            Dim cboCli As New ComboBox With {.Location = New Point(16, 40), .Width = 416, .DropDownStyle = ComboBoxStyle.DropDown,
                                             .AutoCompleteMode = AutoCompleteMode.SuggestAppend, .AutoCompleteSource = AutoCompleteSource.ListItems,
                                             .Font = New Font("Segoe UI", 9.5F)}
            dlg.Controls.Add(cboCli)

            Dim txt As New TextBox With {.Location = New Point(16, 108), .Width = 416, .Font = New Font("Segoe UI", 10)}
            dlg.Controls.Add(New Label With {.Text = "Email:", .Location = New Point(16, 84), .AutoSize = True, .ForeColor = cSec})
            dlg.Controls.Add(txt)

            '--- lista de clientes con mail ---
            Dim dtC As New DataTable
            dtC.Columns.Add("Nombre", GetType(String))
            dtC.Columns.Add("Email", GetType(String))
            ' The placeholder row has an empty Email, so selecting it never overwrites what the
            ' user typed.
            dtC.Rows.Add("— Elegí un cliente o escribí el email —", "")
            Try
                Dim dt = BaseDatos.ObtenerTabla("SELECT ISNULL(Apellido,'') AS Apellido, ISNULL(Nombre,'') AS Nombre, " &
                                                "ISNULL(Email,'') AS Email FROM Clientes WHERE Activo=1 AND ISNULL(Email,'')<>'' " &
                                                "ORDER BY Apellido, Nombre")
                For Each r As DataRow In dt.Rows
                    ' Display text is "Surname, Name  <email>", with a dangling comma trimmed when
                    ' one part is empty. A query error leaves only the placeholder.
                    Dim nom As String = (Convert.ToString(r("Apellido")) & ", " & Convert.ToString(r("Nombre"))).Trim(","c, " "c)
                    dtC.Rows.Add(nom & "  <" & Convert.ToString(r("Email")) & ">", Convert.ToString(r("Email")))
                Next
            Catch : End Try
            cboCli.DisplayMember = "Nombre" : cboCli.ValueMember = "Email"
            cboCli.DataSource = dtC
            ' Set before the handler is attached, so the initial selection does not touch the
            ' email box.
            cboCli.SelectedIndex = 0

            AddHandler cboCli.SelectedIndexChanged,
                Sub()
                    Dim em As String = Convert.ToString(cboCli.SelectedValue)
                    ' Only a non-empty email replaces the box content. The user can still edit it
                    ' afterwards.
                    If Not String.IsNullOrEmpty(em) Then txt.Text = em
                End Sub

            Dim pnlBot As New Panel With {.Location = New Point(0, 154), .Size = New Size(448, 52), .BackColor = Color.FromArgb(245, 248, 250)}
            Dim btnOk As New Button With {.Text = "Enviar", .DialogResult = DialogResult.OK, .Size = New Size(100, 32), .Location = New Point(232, 10),
                                          .BackColor = cAzul, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9.5F)}
            btnOk.FlatAppearance.BorderSize = 0
            Dim btnCan As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Size = New Size(100, 32), .Location = New Point(338, 10),
                                           .BackColor = Color.White, .ForeColor = cSec, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
            btnCan.FlatAppearance.BorderColor = cBorde
            pnlBot.Controls.Add(btnOk) : pnlBot.Controls.Add(btnCan)
            dlg.Controls.Add(pnlBot)
            dlg.AcceptButton = btnOk : dlg.CancelButton = btnCan
            ' Returns the text untrimmed; EnviarMailConAdjunto trims it when adding the recipient.
            ' Cancel returns Nothing, which EnviarPorMail treats as blank and stops.
            If dlg.ShowDialog(Me) = DialogResult.OK Then Return txt.Text
            Return Nothing
        End Using
    End Function

    Private Function PedirTexto(titulo As String, etiqueta As String) As String
        Using dlg As New Form
            dlg.Text = titulo : dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent : dlg.MaximizeBox = False : dlg.MinimizeBox = False : dlg.ShowIcon = False
            dlg.ClientSize = New Size(400, 150) : dlg.Font = New Font("Segoe UI", 9.5F)
            dlg.Controls.Add(New Label With {.Text = etiqueta, .Location = New Point(16, 18), .AutoSize = True, .ForeColor = cSec})
            Dim txt As New TextBox With {.Location = New Point(16, 46), .Width = 368, .Font = New Font("Segoe UI", 10)}
            dlg.Controls.Add(txt)
            Dim pnlBot As New Panel With {.Location = New Point(0, 92), .Size = New Size(400, 52), .BackColor = Color.FromArgb(245, 248, 250)}
            Dim btnOk As New Button With {.Text = "Aceptar", .DialogResult = DialogResult.OK, .Size = New Size(100, 32), .Location = New Point(184, 10),
                                          .BackColor = cAzul, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9.5F)}
            btnOk.FlatAppearance.BorderSize = 0
            Dim btnCan As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Size = New Size(100, 32), .Location = New Point(290, 10),
                                           .BackColor = Color.White, .ForeColor = cSec, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
            btnCan.FlatAppearance.BorderColor = cBorde
            pnlBot.Controls.Add(btnOk) : pnlBot.Controls.Add(btnCan)
            dlg.Controls.Add(pnlBot)
            dlg.AcceptButton = btnOk : dlg.CancelButton = btnCan
            If dlg.ShowDialog(Me) = DialogResult.OK Then Return txt.Text
            Return Nothing
        End Using
    End Function
End Class
