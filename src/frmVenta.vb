Imports System.Data.SQLite

Public Class frmVenta
    Inherits Form

    ''' <summary>
    ''' Nothing for a new sale; a value means the form shows that stored sale, AplicarSoloLectura
    ''' locks it, and GuardarClick refuses to save.
    ''' </summary>
    Private ReadOnly _id As Integer?
    Private cboCliente As ComboBox
    Private cboMascota As ComboBox
    Private cboSucursal As ComboBox
    Private cboFormaPago As ComboBox
    Private cboListaPrecio As ComboBox
    Private cboRubroProducto As ComboBox
    Private cboProveedorProducto As ComboBox
    Private cboProducto As ComboBox
    Private cboServicio As ComboBox
    Private cboDescuentoModo As ComboBox
    Private cboUnidadVenta As ComboBox
    Private nudCantidad As NumericUpDown
    Private nudDescuento As NumericUpDown
    Private nudKgPorUnidad As NumericUpDown
    Private nudPrecioItem As NumericUpDown
    Private txtAdicionalTarjeta As TextBox
    Private txtObservaciones As TextBox
    Private dtpFecha As DateTimePicker
    Private grilla As DataGridView
    Private lblSubtotal As Label
    Private lblTotal As Label
    ''' <summary>
    ''' Reentrancy guard for Recalcular: clamping nudDescuento in ConfigurarEntradaAjuste raises its
    ''' ValueChanged, whose handler calls Recalcular again; while this flag is set that nested call
    ''' returns at once.
    ''' </summary>
    Private actualizandoTotales As Boolean

    Public Sub New(id As Integer?)
        _id = id
        Text = "Venta"
        ShowIcon = False
        Controles.AdaptarPantalla(Me)
        ClientSize = New Size(1040, 680)
        MinimumSize = New Size(980, 620)
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.FromArgb(248, 250, 252)
        Font = New Font("Segoe UI", 9.0F)
        ' Any failure reading the executable's icon is swallowed so the form still opens with its
        ' default icon.
        Try
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try
        ' Construir must come first because the other steps fill controls it creates; CargarVenta
        ' selects combo items by Id, so the combos must already be loaded; the lock comes last so
        ' it applies to the loaded values.
        Construir()
        CargarCombos()
        If id.HasValue Then CargarVenta(id.Value)
        Recalcular()
        If id.HasValue Then AplicarSoloLectura()
    End Sub

    Private Sub Construir()
        Dim encabezado As New Panel() With {.Dock = DockStyle.Top, .Height = 56, .BackColor = Color.FromArgb(8, 37, 67), .Padding = New Padding(18, 8, 18, 8)}
        encabezado.Controls.Add(New Label() With {.Text = "Venta", .Dock = DockStyle.Fill, .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 16, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft})

        ' Four rows: 116 px for the sale data group, 224 px for the item entry group, the rest for
        ' the lines grid, and 76 px for the totals bar.
        Dim grid As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(14, 10, 14, 10), .BackColor = Color.FromArgb(248, 250, 252)}
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 116))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 224))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 76))

        ' Editable drop-down, so a client name that is not in the list can be typed;
        ' ValorClienteManual saves that text when no listed client is selected.
        cboCliente = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDown}
        cboMascota = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cboSucursal = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cboFormaPago = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cboListaPrecio = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        ' Index 0 preselects "Efectivo"; TipoPrecioSucursal falls back on this combo's text
        ' ("Tarjeta" or otherwise Efectivo) when neither list nor branch gives a price type.
        cboFormaPago.Items.AddRange(New Object() {"Efectivo", "Tarjeta", "Transferencia", "Cuenta corriente", "Mixto"})
        cboFormaPago.SelectedIndex = 0
        dtpFecha = New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy HH:mm", .Value = DateTime.Now}
        txtObservaciones = New TextBox()

        ' Two rows of three label/field pairs; AgregarCampo puts pair p's label in column p*2 and
        ' its control in p*2+1, so pair 2 uses columns 4 and 5.
        Dim datosVenta = CrearGrid(2)
        AgregarCampo(datosVenta, 0, 0, "Cliente", cboCliente)
        AgregarCampo(datosVenta, 0, 1, "Mascota", cboMascota)
        AgregarCampo(datosVenta, 0, 2, "Sucursal", cboSucursal)
        AgregarCampo(datosVenta, 1, 0, "Fecha", dtpFecha)
        AgregarCampo(datosVenta, 1, 1, "Pago", cboFormaPago)
        AgregarCampo(datosVenta, 1, 2, "Obs.", txtObservaciones)
        grid.Controls.Add(EnGrupo("Datos", datosVenta), 0, 0)

        cboRubroProducto = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cboProveedorProducto = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cboProducto = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 360}
        cboServicio = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 280}
        cboUnidadVenta = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        ' "KG" switches PrecioVentaItem to per-kilo prices: the product price and cost are divided
        ' by nudKgPorUnidad.
        cboUnidadVenta.Items.AddRange(New Object() {"Unidad", "KG"})
        cboUnidadVenta.Text = "Unidad"
        ' The 0.01 minimum keeps every added line's quantity positive, and two decimals allow
        ' fractional kilos such as 2.5.
        nudCantidad = New NumericUpDown() With {.DecimalPlaces = 2, .Minimum = 0.01D, .Maximum = 9999, .Value = 1, .Width = 90, .TextAlign = HorizontalAlignment.Right}
        ' Kilos per package, used as the divisor in PrecioVentaItem; the 0.01 minimum keeps that
        ' division away from zero. With the default 15, a 4500 package sells at 300.00 per kg.
        nudKgPorUnidad = New NumericUpDown() With {.DecimalPlaces = 2, .Minimum = 0.01D, .Maximum = 9999, .Value = 15, .Width = 90, .TextAlign = HorizontalAlignment.Right}
        nudPrecioItem = CrearMoneda()

        Dim btnAgregarProducto As New Button() With {.Text = "Agregar producto", .Width = 132, .Height = 30, .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        Dim btnBuscar As New Button() With {.Text = "Buscar...", .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(8, 1, 0, 1)}
        Dim btnAgregarServicio As New Button() With {.Text = "Agregar servicio", .Width = 128, .Height = 30, .BackColor = Color.FromArgb(8, 37, 67), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        Dim btnQuitar As New Button() With {.Text = "Quitar ítem", .Width = 104, .Height = 30, .FlatStyle = FlatStyle.Flat}
        AddHandler btnAgregarProducto.Click, AddressOf AgregarProductoClick
        AddHandler btnBuscar.Click, AddressOf BuscarProductoClick
        AddHandler btnAgregarServicio.Click, AddressOf AgregarServicioClick
        AddHandler btnQuitar.Click, AddressOf QuitarItemClick
        ' Changing the unit or the kilos per package re-derives the proposed price from the
        ' selected product.
        AddHandler cboUnidadVenta.SelectedIndexChanged, Sub() ActualizarPrecioItemDesdeProducto()
        AddHandler nudKgPorUnidad.ValueChanged, Sub() ActualizarPrecioItemDesdeProducto()
        AddHandler nudPrecioItem.ValueChanged, Sub() Recalcular()

        ' Six columns alternate label and field (78/58%/82/42%/62/104), with four 34 px field rows
        ' and a 46 px row for the action buttons.
        Dim agregar As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 10, 12, 12), .ColumnCount = 6, .RowCount = 5, .BackColor = Color.White}
        agregar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 78))
        agregar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58))
        agregar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 82))
        agregar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42))
        agregar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 62))
        agregar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 104))
        agregar.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        agregar.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        agregar.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        agregar.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        agregar.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))

        agregar.Controls.Add(New Label() With {.Text = "Rubro", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        cboRubroProducto.Dock = DockStyle.Fill
        agregar.Controls.Add(cboRubroProducto, 1, 0)
        agregar.Controls.Add(New Label() With {.Text = "Proveedor", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 2, 0)
        cboProveedorProducto.Dock = DockStyle.Fill
        agregar.Controls.Add(cboProveedorProducto, 3, 0)
        agregar.Controls.Add(New Label() With {.Text = "Cant.", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 4, 0)
        nudCantidad.Dock = DockStyle.Fill
        agregar.Controls.Add(nudCantidad, 5, 0)

        agregar.Controls.Add(New Label() With {.Text = "Producto", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 1)
        cboProducto.Dock = DockStyle.Fill
        agregar.Controls.Add(cboProducto, 1, 1)
        ' The product combo spans columns 1–4, leaving column 5 for the "Buscar..." button.
        agregar.SetColumnSpan(cboProducto, 4)
        agregar.Controls.Add(btnBuscar, 5, 1)

        agregar.Controls.Add(New Label() With {.Text = "Servicio", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
        cboServicio.Dock = DockStyle.Fill
        agregar.Controls.Add(cboServicio, 1, 2)
        ' Spanning only columns 1–3 leaves columns 4 and 5 for the price label and box on the same
        ' row.
        agregar.SetColumnSpan(cboServicio, 3)
        agregar.Controls.Add(New Label() With {.Text = "Precio", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 4, 2)
        nudPrecioItem.Dock = DockStyle.Fill
        agregar.Controls.Add(nudPrecioItem, 5, 2)

        agregar.Controls.Add(New Label() With {.Text = "Venta", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 3)
        cboUnidadVenta.Dock = DockStyle.Fill
        agregar.Controls.Add(cboUnidadVenta, 1, 3)
        agregar.Controls.Add(New Label() With {.Text = "Kg/unid.", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 2, 3)
        nudKgPorUnidad.Dock = DockStyle.Fill
        agregar.Controls.Add(nudKgPorUnidad, 3, 3)
        agregar.Controls.Add(New Label() With {.Text = "Lista", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 4, 3)
        cboListaPrecio.Dock = DockStyle.Fill
        agregar.Controls.Add(cboListaPrecio, 5, 3)

        Dim acciones As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .AutoScroll = False, .Padding = New Padding(0, 4, 0, 0)}
        acciones.Controls.Add(btnAgregarProducto)
        acciones.Controls.Add(btnAgregarServicio)
        acciones.Controls.Add(btnQuitar)
        agregar.Controls.Add(acciones, 1, 4)
        ' The add/remove buttons span columns 1–5 of the last row.
        agregar.SetColumnSpan(acciones, 5)

        ' Only direct children of agregar get the 4/3 px margins; the buttons inside acciones keep
        ' their own.
        EspaciarControles(agregar)
        grid.Controls.Add(EnGrupo("Ítems", agregar), 0, 1)

        ' Users cannot add or delete grid rows directly; rows enter only through AgregarFila and
        ' leave through QuitarItemClick, while cells stay editable until AplicarSoloLectura.
        grilla = New DataGridView() With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .BorderStyle = BorderStyle.None, .GridColor = Color.FromArgb(220, 228, 238), .EnableHeadersVisualStyles = False, .RowHeadersVisible = False, .BackgroundColor = Color.White}
        grilla.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(8, 37, 67)
        grilla.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grilla.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 8.5F, FontStyle.Bold)
        grilla.ColumnHeadersDefaultCellStyle.Padding = New Padding(6, 0, 0, 0)
        grilla.ColumnHeadersHeight = 30
        grilla.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 249, 253)
        grilla.DefaultCellStyle.Padding = New Padding(4, 0, 4, 0)
        grilla.RowTemplate.Height = 26
        ' Column order must match the positional values in AgregarFila's Rows.Add; the three
        ' hidden Id columns carry the keys that GuardarDetalle writes to the detail table.
        grilla.Columns.Add("Tipo", "Tipo")
        grilla.Columns.Add("ProductoId", "ProductoId")
        grilla.Columns.Add("ServicioId", "ServicioId")
        grilla.Columns.Add("ProveedorId", "ProveedorId")
        grilla.Columns.Add("Descripcion", "Descripción")
        grilla.Columns.Add("Cantidad", "Cantidad")
        grilla.Columns.Add("PrecioUnitario", "Precio unit.")
        grilla.Columns.Add("CostoUnitario", "Costo prov.")
        grilla.Columns.Add("Subtotal", "Subtotal")
        grilla.Columns("ProductoId").Visible = False
        grilla.Columns("ServicioId").Visible = False
        grilla.Columns("ProveedorId").Visible = False
        grilla.Columns("Tipo").FillWeight = 60
        grilla.Columns("Descripcion").FillWeight = 200
        grilla.Columns("Cantidad").FillWeight = 60
        grilla.Columns("PrecioUnitario").FillWeight = 80
        grilla.Columns("PrecioUnitario").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        grilla.Columns("CostoUnitario").FillWeight = 80
        grilla.Columns("CostoUnitario").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        grilla.Columns("Subtotal").FillWeight = 80
        grilla.Columns("Subtotal").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        grilla.Columns("Cantidad").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        ' After a cell edit, such as a changed quantity, Recalcular rewrites every row's Subtotal
        ' as Cantidad × PrecioUnitario and refreshes the totals.
        AddHandler grilla.CellEndEdit, Sub() Recalcular()
        grid.Controls.Add(grilla, 0, 2)

        nudDescuento = CrearMoneda()
        ' Free text, read with ValorDecimal, so text that does not parse as a number counts as 0
        ' in the total.
        txtAdicionalTarjeta = New TextBox() With {.Width = 112, .TextAlign = HorizontalAlignment.Right}
        ' Discount mode starts as "$" (a fixed amount); "%" makes CalcularAjuste take a percentage
        ' of the subtotal.
        cboDescuentoModo = CrearModo("$")
        AddHandler nudDescuento.ValueChanged, Sub() Recalcular()
        AddHandler txtAdicionalTarjeta.TextChanged, Sub() Recalcular()
        AddHandler cboDescuentoModo.SelectedIndexChanged, Sub() Recalcular()

        lblSubtotal = New Label() With {.AutoSize = False, .Width = 180, .Height = 26, .TextAlign = ContentAlignment.MiddleRight, .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold)}
        lblTotal = New Label() With {.AutoSize = False, .Width = 180, .Height = 30, .TextAlign = ContentAlignment.MiddleRight, .Font = New Font("Segoe UI Semibold", 13, FontStyle.Bold), .ForeColor = Color.FromArgb(8, 37, 67)}
        Dim totales As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True, .Padding = New Padding(10, 10, 10, 6)}
        totales.Controls.Add(EtiquetaTotal("Subtotal", 66))
        totales.Controls.Add(lblSubtotal)
        totales.Controls.Add(EtiquetaTotal("Desc.", 48))
        totales.Controls.Add(cboDescuentoModo)
        totales.Controls.Add(nudDescuento)
        totales.Controls.Add(EtiquetaTotal("Carga adicional tarjeta", 148))
        totales.Controls.Add(txtAdicionalTarjeta)
        totales.Controls.Add(EtiquetaTotal("Total", 54))
        totales.Controls.Add(lblTotal)
        grid.Controls.Add(totales, 0, 3)

        ' RightToLeft flow puts Guardar, added first, at the far right with Cancelar to its left.
        Dim acciones2 As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 48, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(18, 7, 18, 7), .BackColor = Color.FromArgb(245, 248, 250)}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Width = 118, .Height = 34, .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Width = 118, .Height = 34, .FlatStyle = FlatStyle.Flat}
        AddHandler btnGuardar.Click, AddressOf GuardarClick
        ' Closes without setting DialogResult; in read-only mode BloquearControles renames this
        ' button "Cerrar" and leaves it enabled.
        AddHandler btnCancelar.Click, Sub() Close()
        acciones2.Controls.Add(btnGuardar)
        acciones2.Controls.Add(btnCancelar)

        ' The fill panel is added first and the header last; WinForms docks the later-added
        ' controls first, so the header and bottom bar claim their edges before the grid fills the
        ' rest.
        Controls.Add(grid)
        Controls.Add(acciones2)
        Controls.Add(encabezado)
    End Sub

    ''' <summary>
    ''' Fills every lookup combo, preselects the first branch and its price list, then attaches the
    ''' cascade handlers. The handlers are attached only after these first fills, so the initial
    ''' loading does not run them; CargarProductos runs last so it sees the branch, category and
    ''' provider already chosen.
    ''' </summary>
    Private Sub CargarCombos()
        ConfigurarCombo(cboCliente, BaseDatos.ObtenerTabla("SELECT Id, Apellido + ', ' + Nombre AS Texto FROM Clientes WHERE Activo=1 ORDER BY Apellido, Nombre"))
        ConfigurarCombo(cboMascota, BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Mascotas WHERE Activa=1 ORDER BY Nombre"))
        ConfigurarCombo(cboSucursal, BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Sucursales WHERE Activa=1 ORDER BY Nombre"))
        ' Index 1 is the first real branch after the blank row; with no active branches the blank
        ' stays selected and GuardarClick refuses to save.
        SeleccionarPrimeraOpcion(cboSucursal)
        ConfigurarCombo(cboListaPrecio, BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM ListasPrecios WHERE Activa=1 ORDER BY Nombre"))
        SeleccionarListaSucursal()
        ConfigurarCombo(cboServicio, BaseDatos.ObtenerTabla("SELECT Id, Tipo + ' - ' + Nombre AS Texto FROM Servicios WHERE Activo=1 ORDER BY Tipo, Nombre"))
        ConfigurarCombo(cboRubroProducto, BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Categorias WHERE Activa=1 ORDER BY Nombre"), "Todos")
        CargarProveedoresProducto()
        AddHandler cboProducto.SelectedIndexChanged, Sub() ActualizarPrecioItemDesdeProducto()
        AddHandler cboServicio.SelectedIndexChanged, Sub() ActualizarPrecioItemDesdeServicio()
        AddHandler cboFormaPago.SelectedIndexChanged, Sub() ActualizarPrecioItemDesdeProducto()
        AddHandler cboListaPrecio.SelectedIndexChanged, Sub() ActualizarPrecioItemDesdeProducto()
        ' The provider list is rebuilt for the new category before products reload, so
        ' CargarProductos filters with the reloaded provider selection rather than a provider that
        ' may not carry that category.
        AddHandler cboRubroProducto.SelectedIndexChanged, Sub()
                                                              CargarProveedoresProducto()
                                                              CargarProductos()
                                                          End Sub
        AddHandler cboProveedorProducto.SelectedIndexChanged, Sub() CargarProductos()
        ' A branch change selects that branch's price list (which also fires the list handler),
        ' reloads the products, and re-derives the proposed price.
        AddHandler cboSucursal.SelectedIndexChanged, Sub()
                                                         SeleccionarListaSucursal()
                                                         CargarProductos()
                                                         ActualizarPrecioItemDesdeProducto()
                                                     End Sub
        CargarProductos()
    End Sub

    Private Sub CargarProveedoresProducto()
        Dim sql = "SELECT DISTINCT pr.Id, pr.Nombre AS Texto FROM Proveedores pr INNER JOIN Productos p ON p.ProveedorId=pr.Id WHERE pr.Activo=1 AND p.Activo=1 AND (@RubroId IS NULL OR p.CategoriaId=@RubroId) ORDER BY pr.Nombre"
        ConfigurarCombo(cboProveedorProducto, BaseDatos.ObtenerTabla(sql, BaseDatos.Param("@RubroId", ValorCombo(cboRubroProducto))), "Todos")
    End Sub

    Private Sub CargarProductos()
        Dim sql = "SELECT p.Id, p.Descripcion AS Texto FROM Productos p LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId LEFT JOIN ProductoStockSucursal ps ON ps.ProductoId=p.Id AND ps.SucursalId=@SucursalId WHERE p.Activo=1 AND (@RubroId IS NULL OR p.CategoriaId=@RubroId) AND (@ProveedorId IS NULL OR p.ProveedorId=@ProveedorId) ORDER BY p.Descripcion"
        ConfigurarCombo(cboProducto, BaseDatos.ObtenerTabla(sql, BaseDatos.Param("@SucursalId", ValorCombo(cboSucursal)), BaseDatos.Param("@RubroId", ValorCombo(cboRubroProducto)), BaseDatos.Param("@ProveedorId", ValorCombo(cboProveedorProducto))))
    End Sub

    ''' <summary>
    ''' Opens a modal product finder with its own text, category and provider filters; on OK the
    ''' chosen Id is selected in cboProducto and the proposed price is refreshed.
    ''' </summary>
    Private Sub BuscarProductoClick(sender As Object, e As EventArgs)
        ' Captured by the Aceptar lambda; it stays 0 unless a row's Id is read, and the check
        ' after ShowDialog treats 0 as "nothing chosen".
        Dim seleccionado As Integer = 0

        ' The Using block disposes the dialog and all the controls built inside it once ShowDialog
        ' returns.
        Using buscador As New Form() With {
            .Text = "Buscar producto",
            .StartPosition = FormStartPosition.CenterParent,
            .ClientSize = New Size(900, 540),
            .MinimumSize = New Size(700, 400),
            .Font = Me.Font
        }
            Try
                buscador.Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            Catch
            End Try

            Dim grid As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 3,
                .Padding = New Padding(12, 10, 12, 10)
            }
            grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
            grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))

            Dim filtros As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 6, .RowCount = 1}
            filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 54))
            filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 52))
            filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
            filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 74))
            filtros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 158))
            Dim txtBuscar As New TextBox() With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10.0F)}
            Dim cboRubro As New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
            Dim cboProveedor As New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
            ConfigurarCombo(cboRubro, BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Categorias WHERE Activa=1 ORDER BY Nombre"), "Todos")
            ' Unlike the main form's provider list, this one is not narrowed by category.
            ConfigurarCombo(cboProveedor, BaseDatos.ObtenerTabla("SELECT DISTINCT pr.Id, pr.Nombre AS Texto FROM Proveedores pr INNER JOIN Productos p ON p.ProveedorId=pr.Id WHERE pr.Activo=1 AND p.Activo=1 ORDER BY pr.Nombre"), "Todos")
            If ValorCombo(cboRubroProducto) IsNot DBNull.Value Then SeleccionarCombo(cboRubro, ValorCombo(cboRubroProducto))
            If ValorCombo(cboProveedorProducto) IsNot DBNull.Value Then SeleccionarCombo(cboProveedor, ValorCombo(cboProveedorProducto))

            ' One bold font shared by the filter labels and the negative-stock cells.
            Dim fuenteLbl As New Font("Segoe UI", 9.0F, FontStyle.Bold)
            filtros.Controls.Add(New Label() With {.Text = "Buscar:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = fuenteLbl}, 0, 0)
            filtros.Controls.Add(txtBuscar, 1, 0)
            filtros.Controls.Add(New Label() With {.Text = "Rubro:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = fuenteLbl}, 2, 0)
            filtros.Controls.Add(cboRubro, 3, 0)
            filtros.Controls.Add(New Label() With {.Text = "Proveedor:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = fuenteLbl}, 4, 0)
            filtros.Controls.Add(cboProveedor, 5, 0)

            Dim resultados As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .MultiSelect = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                .BorderStyle = BorderStyle.None,
                .GridColor = Color.FromArgb(218, 228, 238),
                .EnableHeadersVisualStyles = False,
                .RowHeadersVisible = False,
                .BackgroundColor = Color.White
            }
            resultados.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(8, 37, 67)
            resultados.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            resultados.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 8.5F, FontStyle.Bold)
            resultados.ColumnHeadersDefaultCellStyle.Padding = New Padding(6, 0, 0, 0)
            resultados.ColumnHeadersHeight = 30
            resultados.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 249, 253)
            resultados.DefaultCellStyle.Padding = New Padding(4, 0, 4, 0)
            resultados.RowTemplate.Height = 26
            ' Colors the Stock column by sign: negative red and bold, zero amber, positive green.
            ' A value that does not parse leaves stockV at 0, so it shows amber.
            AddHandler resultados.CellFormatting, Sub(s2 As Object, args2 As DataGridViewCellFormattingEventArgs)
                                                      If args2.ColumnIndex >= 0 AndAlso resultados.Columns(args2.ColumnIndex).Name = "Stock" AndAlso args2.Value IsNot Nothing AndAlso args2.Value IsNot DBNull.Value Then
                                                          Dim stockV = 0D
                                                          Decimal.TryParse(args2.Value.ToString(), stockV)
                                                          If stockV < 0 Then
                                                              args2.CellStyle.ForeColor = Color.FromArgb(220, 38, 38)
                                                              args2.CellStyle.Font = fuenteLbl
                                                          ElseIf stockV = 0 Then
                                                              args2.CellStyle.ForeColor = Color.FromArgb(160, 120, 0)
                                                          Else
                                                              args2.CellStyle.ForeColor = Color.FromArgb(22, 120, 70)
                                                          End If
                                                      End If
                                                  End Sub

            Dim pieInfo As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(10, 7, 10, 7), .BackColor = Color.FromArgb(245, 248, 250)}
            pieInfo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            pieInfo.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            Dim lblContador As New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(110, 110, 110), .Font = New Font("Segoe UI", 8.5F)}
            Dim botones As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Padding = New Padding(0), .Margin = New Padding(0)}
            Dim btnAceptar As New Button() With {.Text = "Aceptar", .Width = 110, .Height = 34, .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
            Dim btnCancelarB As New Button() With {.Text = "Cancelar", .Width = 110, .Height = 34, .BackColor = Color.White, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0, 0, 8, 0)}
            btnCancelarB.FlatAppearance.BorderColor = Color.FromArgb(190, 190, 190)

            ' Re-queries and rebinds on every filter change; rebinding regenerates the columns, so
            ' the Id hiding and column weights are reapplied each time.
            Dim Recargar As Action = Sub()
                                         Dim tabla = BuscarProductosParaDialogo(txtBuscar.Text.Trim(),
                                             ValorCombo(cboRubro), ValorCombo(cboProveedor))
                                         resultados.DataSource = tabla
                                         If resultados.Columns.Contains("Id") Then
                                             resultados.Columns("Id").Visible = False
                                         End If
                                         If resultados.Columns.Contains("Codigo") Then resultados.Columns("Codigo").FillWeight = 75
                                         If resultados.Columns.Contains("Producto") Then resultados.Columns("Producto").FillWeight = 200
                                         If resultados.Columns.Contains("Rubro") Then resultados.Columns("Rubro").FillWeight = 80
                                         If resultados.Columns.Contains("Proveedor") Then resultados.Columns("Proveedor").FillWeight = 90
                                         If resultados.Columns.Contains("Stock") Then
                                             resultados.Columns("Stock").FillWeight = 45
                                             resultados.Columns("Stock").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                                         End If

                                         Dim cant = tabla.Rows.Count
                                         ' 0 rows show "Sin resultados", 1 shows "1 producto", 7
                                         ' show "7 productos"; at most 300 rows can come back.
                                         lblContador.Text = If(cant = 0, "Sin resultados", cant.ToString() & If(cant = 1, " producto", " productos"))
                                     End Sub

            ' Needs a current row and an Id column; without them nothing happens and the dialog
            ' stays open.
            Dim Aceptar As Action = Sub()
                                        If resultados.CurrentRow IsNot Nothing AndAlso resultados.Columns.Contains("Id") Then
                                            seleccionado = Convert.ToInt32(resultados.CurrentRow.Cells("Id").Value)
                                            buscador.DialogResult = DialogResult.OK
                                            buscador.Close()
                                        End If
                                    End Sub

            ' Each keystroke re-runs the search query.
            AddHandler txtBuscar.TextChanged, Sub() Recargar()
            AddHandler cboRubro.SelectedIndexChanged, Sub() Recargar()
            AddHandler cboProveedor.SelectedIndexChanged, Sub() Recargar()
            AddHandler resultados.CellDoubleClick, Sub(s2 As Object, args2 As DataGridViewCellEventArgs)
                                                       If args2.RowIndex >= 0 Then Aceptar()
                                                   End Sub
            ' Marking Enter as handled stops the grid's default move to the next row, so the row
            ' under the cursor is the one accepted.
            AddHandler resultados.KeyDown, Sub(s2 As Object, args2 As KeyEventArgs)
                                               If args2.KeyCode = Keys.Enter Then
                                                   args2.Handled = True
                                                   Aceptar()
                                               End If
                                           End Sub

            AddHandler btnAceptar.Click, Sub() Aceptar()
            AddHandler btnCancelarB.Click, Sub()
                                               buscador.DialogResult = DialogResult.Cancel
                                               buscador.Close()
                                           End Sub

            botones.Controls.Add(btnAceptar)
            botones.Controls.Add(btnCancelarB)

            pieInfo.Controls.Add(lblContador, 0, 0)
            pieInfo.Controls.Add(botones, 1, 0)

            grid.Controls.Add(filtros, 0, 0)
            grid.Controls.Add(resultados, 0, 1)
            grid.Controls.Add(pieInfo, 0, 2)

            ' Encabezado
            Dim encabezado As New Panel() With {.Dock = DockStyle.Top, .Height = 50, .BackColor = Color.FromArgb(8, 37, 67), .Padding = New Padding(16, 8, 16, 8)}
            encabezado.Controls.Add(New Label() With {
                .Text = "Buscar producto",
                .Dock = DockStyle.Fill,
                .ForeColor = Color.White,
                .Font = New Font("Segoe UI Semibold", 14, FontStyle.Bold),
                .TextAlign = ContentAlignment.MiddleLeft
            })

            buscador.Controls.Add(grid)
            buscador.Controls.Add(encabezado)
            ' Enter outside the grid clicks Aceptar and Escape clicks Cancelar.
            buscador.AcceptButton = btnAceptar
            buscador.CancelButton = btnCancelarB

            ' The first load uses the copied filters and empty search text, so the list is filled
            ' before the dialog appears.
            Recargar()
            txtBuscar.Focus()

            ' The explicit price refresh covers choosing the product that is already selected,
            ' where setting SelectedValue raises no change event.
            If buscador.ShowDialog(Me) = DialogResult.OK AndAlso seleccionado > 0 Then
                SeleccionarCombo(cboProducto, seleccionado)
                ActualizarPrecioItemDesdeProducto()
            End If
        End Using
    End Sub

    Private Function BuscarProductosParaDialogo(texto As String, rubroId As Object, proveedorId As Object) As DataTable
        Dim sql As String = "SELECT TOP 300 p.Id, p.Codigo, p.Descripcion AS Producto, c.Nombre AS Rubro, pr.Nombre AS Proveedor, ISNULL((SELECT TOP 1 StockActual FROM ProductoStockSucursal WHERE ProductoId=p.Id AND SucursalId=@SucursalId), p.StockActual) AS Stock FROM Productos p LEFT JOIN Categorias c ON c.Id=p.CategoriaId LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId WHERE p.Activo=1 AND (@RubroId IS NULL OR p.CategoriaId=@RubroId) AND (@ProveedorId IS NULL OR p.ProveedorId=@ProveedorId)"

        Dim params As New List(Of SQLiteParameter) From {
            BaseDatos.Param("@SucursalId", ValorCombo(cboSucursal)),
            BaseDatos.Param("@RubroId", rubroId),
            BaseDatos.Param("@ProveedorId", proveedorId)
        }

        ' The caller trims the text, so blank input adds no text condition and only the
        ' category/provider filters apply.
        If texto <> "" Then
            Dim palabras = texto.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim condiciones As New List(Of String)
            For i As Integer = 0 To palabras.Length - 1
                Dim p = "@B" & i.ToString()
                condiciones.Add("(p.Descripcion LIKE " & p & " OR p.Codigo LIKE " & p & ")")
                params.Add(BaseDatos.Param(p, "%" & palabras(i) & "%"))
            Next
            sql &= " AND " & String.Join(" AND ", condiciones.ToArray())
        End If

        sql &= " ORDER BY p.Descripcion"
        Return BaseDatos.ObtenerTabla(sql, params.ToArray())
    End Function

    ''' <summary>
    ''' Selects the branch's configured price list; when the branch has no list (NULL), the current
    ''' list selection is kept. The Nothing guards cover calls made before the combos exist.
    ''' </summary>
    Private Sub SeleccionarListaSucursal()
        If cboListaPrecio Is Nothing OrElse cboSucursal Is Nothing OrElse ValorCombo(cboSucursal) Is DBNull.Value Then Exit Sub
        Dim listaId = BaseDatos.ObtenerValor("SELECT TOP 1 ListaPrecioId FROM Sucursales WHERE Id=@Id", BaseDatos.Param("@Id", ValorCombo(cboSucursal)))
        If listaId IsNot Nothing AndAlso listaId IsNot DBNull.Value Then SeleccionarCombo(cboListaPrecio, listaId)
    End Sub

    ''' <summary>
    ''' Returns the full row of the selected price list, or Nothing when none is selected or its Id
    ''' is not found; it queries afresh on each call.
    ''' </summary>
    Private Function ListaPrecioSeleccionada() As DataRow
        If cboListaPrecio Is Nothing OrElse ValorCombo(cboListaPrecio) Is DBNull.Value Then Return Nothing
        Dim dt = BaseDatos.ObtenerTabla("SELECT TOP 1 * FROM ListasPrecios WHERE Id=@Id", BaseDatos.Param("@Id", ValorCombo(cboListaPrecio)))
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
    End Function

    ''' <summary>
    ''' Adds the selected product using the current nudPrecioItem value as its price (not recomputed
    ''' here) and its cost converted like the price. Stock is the branch row's StockActual, or the
    ''' product's global stock when that branch has no row, compared against the raw quantity.
    ''' </summary>
    Private Sub AgregarProductoClick(sender As Object, e As EventArgs)
        If ValorCombo(cboProducto) Is DBNull.Value Then Exit Sub
        Dim dt = BaseDatos.ObtenerTabla(
            "SELECT TOP 1 p.Id, p.Descripcion, p.Unidad, p.PrecioEfectivo, p.PrecioTarjeta, p.PrecioMayorista, p.Costo, p.ProveedorId, pr.Nombre AS Proveedor, ISNULL(ps.StockActual, p.StockActual) AS StockSucursal " &
            "FROM Productos p LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId LEFT JOIN ProductoStockSucursal ps ON ps.ProductoId=p.Id AND ps.SucursalId=@SucursalId WHERE p.Id=@Id",
            BaseDatos.Param("@Id", ValorCombo(cboProducto)),
            BaseDatos.Param("@SucursalId", ValorCombo(cboSucursal)))
        If dt.Rows.Count = 0 Then Exit Sub
        Dim r = dt.Rows(0)
        ' Permitimos vender aunque no haya stock, pero avisamos al operador.
        If ValorDecimal(r("StockSucursal")) < nudCantidad.Value Then
            Dim respuesta = MessageBox.Show(
                $"La sucursal tiene {ValorDecimal(r("StockSucursal")):N0} unidades disponibles. ¿Querés agregar igual?",
                "Stock por sucursal", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If respuesta <> DialogResult.Yes Then Exit Sub
        End If
        Dim unidad As String = If(cboUnidadVenta.Text = "KG", "KG", ValorTexto(r("Unidad"), "Unidad"))
        ' In KG mode the description gets " (KG)" so the saved line shows it was sold by weight.
        Dim descripcion As String = ValorTexto(r("Descripcion"), "") & If(cboUnidadVenta.Text = "KG", " (KG)", "")
        ' CostoProducto runs the cost through PrecioVentaItem, so in KG mode a cost of 3000 with
        ' 15 kg per package is stored as 200.00, matching the per-kg price.
        AgregarFila("Producto", r("Id"), DBNull.Value, r("ProveedorId"), descripcion, nudCantidad.Value, nudPrecioItem.Value, CostoProducto(r), unidad)
    End Sub

    ''' <summary>
    ''' Price type comes from the selected list's TipoPrecio, else TipoPrecioSucursal. "Tarjeta",
    ''' "Mayorista" and any other type (as "Efectivo") use the product's stored column when
    ''' positive, and otherwise a cost-based price; "Libre" always uses the cost-based price from
    ''' the list.
    ''' </summary>
    Private Function PrecioProducto(r As DataRow) As Decimal
        Dim lista = ListaPrecioSeleccionada()
        Dim tipo = If(lista Is Nothing, TipoPrecioSucursal(), ValorTexto(lista("TipoPrecio"), TipoPrecioSucursal()))
        ' A list whose TipoPrecio is blank falls back to the branch and payment method rules.
        If tipo = "" Then tipo = TipoPrecioSucursal()
        If tipo = "Tarjeta" Then Return PrecioGuardadoOCalculado(r, lista, "PrecioTarjeta")
        If tipo = "Mayorista" Then Return PrecioGuardadoOCalculado(r, lista, "PrecioMayorista")
        If tipo = "Libre" Then Return PrecioCalculadoLista(r, lista)
        Return PrecioGuardadoOCalculado(r, lista, "PrecioEfectivo")
    End Function

    ''' <summary>
    ''' A stored price above zero wins; zero or missing falls back to the cost-based price, so
    ''' PrecioTarjeta 0 with cost 100 and a 30% list gives 130.00 (with Redondeo 1).
    ''' </summary>
    Private Function PrecioGuardadoOCalculado(producto As DataRow, lista As DataRow, columnaPrecio As String) As Decimal
        Dim precioGuardado = ValorDecimal(producto(columnaPrecio))
        If precioGuardado > 0 Then Return precioGuardado
        Return PrecioCalculadoLista(producto, lista)
    End Function

    ''' <summary>
    ''' Price = cost × (1 + Porcentaje/100), rounded to the nearest multiple of Redondeo, then to 2
    ''' decimals. Cost 847, 35%, Redondeo 10: 1143.45 → 114.345 → 114 → 1140. With no list, 0% and
    ''' step 1 give the cost rounded to a whole number; Redondeo 0 or negative skips the step.
    ''' Math.Round(x, 0) rounds halves to even, so 112.5 becomes 112.
    ''' </summary>
    Private Function PrecioCalculadoLista(producto As DataRow, lista As DataRow) As Decimal
        Dim costo = ValorDecimal(producto("Costo"))
        Dim porcentaje = If(lista Is Nothing, 0D, ValorDecimal(lista("Porcentaje")))
        Dim redondeo = If(lista Is Nothing, 1D, ValorDecimal(lista("Redondeo")))
        Dim precio = costo * (1D + porcentaje / 100D)
        If redondeo > 0 Then precio = Math.Round(precio / redondeo, 0) * redondeo
        Return Math.Round(precio, 2)
    End Function

    ''' <summary>
    ''' KG mode divides the package price by kilos per package, rounded to 2 decimals: 1000 / 15 =
    ''' 66.67; Unidad mode returns the price unchanged.
    ''' </summary>
    Private Function PrecioVentaItem(precioBase As Decimal) As Decimal
        If cboUnidadVenta.Text = "KG" Then Return Math.Round(precioBase / nudKgPorUnidad.Value, 2)
        Return precioBase
    End Function

    Private Function CostoProducto(r As DataRow) As Decimal
        Return PrecioVentaItem(ValorDecimal(r("Costo")))
    End Function

    ''' <summary>
    ''' Precedence: the selected list's type, then the type of the branch's configured list, then
    ''' the payment method ("Tarjeta" gives Tarjeta, anything else Efectivo).
    ''' </summary>
    Private Function TipoPrecioSucursal() As String
        Dim lista = ListaPrecioSeleccionada()
        If lista IsNot Nothing Then
            Dim tipo = ValorTexto(lista("TipoPrecio"), "")
            If tipo <> "" Then Return tipo
        End If
        ' The LEFT JOIN returns the branch row even when it has no list, giving a NULL type that
        ' ValorTexto turns into "".
        Dim dtSucursal = BaseDatos.ObtenerTabla("SELECT TOP 1 lp.TipoPrecio FROM Sucursales s LEFT JOIN ListasPrecios lp ON lp.Id=s.ListaPrecioId WHERE s.Id=@Id", BaseDatos.Param("@Id", ValorCombo(cboSucursal)))
        If dtSucursal.Rows.Count > 0 Then
            Dim tipoSucursal = ValorTexto(dtSucursal.Rows(0)("TipoPrecio"), "")
            If tipoSucursal <> "" Then Return tipoSucursal
        End If
        ' The payment-method handler re-derives the product price, so switching to Tarjeta changes
        ' it only when neither the list nor the branch sets a type.
        If cboFormaPago.Text = "Tarjeta" Then Return "Tarjeta"
        Return "Efectivo"
    End Function

    ''' <summary>
    ''' Services go in with no product or provider Id and zero cost; the price is whatever
    ''' nudPrecioItem holds, which ActualizarPrecioItemDesdeServicio fills with PrecioBase when a
    ''' service is chosen.
    ''' </summary>
    Private Sub AgregarServicioClick(sender As Object, e As EventArgs)
        If ValorCombo(cboServicio) Is DBNull.Value Then Exit Sub
        Dim dt = BaseDatos.ObtenerTabla("SELECT TOP 1 Id, Tipo + ' - ' + Nombre AS Descripcion, PrecioBase FROM Servicios WHERE Id=@Id",
                                          BaseDatos.Param("@Id", ValorCombo(cboServicio)))
        If dt.Rows.Count = 0 Then Exit Sub
        Dim r = dt.Rows(0)
        AgregarFila("Servicio", DBNull.Value, r("Id"), DBNull.Value, ValorTexto(r("Descripcion"), ""), nudCantidad.Value, nudPrecioItem.Value, 0D, "Unidad")
    End Sub

    ''' <summary>
    ''' Values are positional in grid column order; the row subtotal is cantidad × precio (2.5 × 300
    ''' = 750), and Recalcular then refreshes the totals.
    ''' </summary>
    Private Sub AgregarFila(tipo As String, productoId As Object, servicioId As Object, proveedorId As Object, descripcion As String, cantidad As Decimal, precio As Decimal, costo As Decimal, Optional unidad As String = "")
        grilla.Rows.Add(tipo, productoId, servicioId, proveedorId, descripcion, cantidad, precio, costo, cantidad * precio)
        Recalcular()
    End Sub

    ''' <summary>
    ''' Runs on product, unit, kilos, payment method, list and branch changes; with no product
    ''' selected it leaves the current price untouched.
    ''' </summary>
    Private Sub ActualizarPrecioItemDesdeProducto()
        If cboProducto Is Nothing OrElse ValorCombo(cboProducto) Is DBNull.Value Then Exit Sub
        Dim dt = BaseDatos.ObtenerTabla(
            "SELECT TOP 1 p.PrecioEfectivo, p.PrecioTarjeta, p.PrecioMayorista, p.Costo FROM Productos p WHERE p.Id=@Id",
            BaseDatos.Param("@Id", ValorCombo(cboProducto)))
        If dt.Rows.Count = 0 Then Exit Sub
        Dim precio = PrecioVentaItem(PrecioProducto(dt.Rows(0)))
        AsignarPrecioItem(precio)
    End Sub

    Private Sub ActualizarPrecioItemDesdeServicio()
        If cboServicio Is Nothing OrElse ValorCombo(cboServicio) Is DBNull.Value Then Exit Sub
        ' A missing service or NULL PrecioBase turns into 0 through ValorDecimal.
        Dim precio = BaseDatos.ObtenerValor("SELECT TOP 1 PrecioBase FROM Servicios WHERE Id=@Id", BaseDatos.Param("@Id", ValorCombo(cboServicio)))
        AsignarPrecioItem(ValorDecimal(precio))
    End Sub

    ''' <summary>
    ''' Clamps into the box's range because assigning an out-of-range Value to a NumericUpDown
    ''' throws; a computed negative price becomes the 0 minimum. The assignment raises ValueChanged,
    ''' which calls Recalcular.
    ''' </summary>
    Private Sub AsignarPrecioItem(precio As Decimal)
        If precio < nudPrecioItem.Minimum Then precio = nudPrecioItem.Minimum
        If precio > nudPrecioItem.Maximum Then precio = nudPrecioItem.Maximum
        nudPrecioItem.Value = precio
    End Sub

    ''' <summary>
    ''' Removes only the selected line; with no current row it just recomputes.
    ''' </summary>
    Private Sub QuitarItemClick(sender As Object, e As EventArgs)
        If grilla.CurrentRow IsNot Nothing Then grilla.Rows.Remove(grilla.CurrentRow)
        Recalcular()
    End Sub

    ''' <summary>
    ''' Fills the header fields from the stored sale and re-adds each detail line through
    ''' AgregarFila; an id with no sale row leaves the form blank. The discount is shown in "$" mode
    ''' because the stored value is already an amount.
    ''' </summary>
    Private Sub CargarVenta(id As Integer)
        Dim dt = BaseDatos.ObtenerTabla("SELECT TOP 1 * FROM Ventas WHERE Id=@Id", BaseDatos.Param("@Id", id))
        If dt.Rows.Count = 0 Then Exit Sub
        Dim r = dt.Rows(0)
        SeleccionarCombo(cboCliente, r("ClienteId"))
        ' The typed client name is shown only for sales with no client Id, and only when the table
        ' has a ClienteManual column.
        If r("ClienteId") Is DBNull.Value AndAlso r.Table.Columns.Contains("ClienteManual") Then cboCliente.Text = ValorTexto(r("ClienteManual"), "")
        SeleccionarCombo(cboMascota, r("MascotaId"))
        SeleccionarCombo(cboSucursal, r("SucursalId"))
        cboFormaPago.Text = ValorTexto(r("FormaPago"), "Efectivo")
        dtpFecha.Value = Convert.ToDateTime(r("Fecha"))
        cboDescuentoModo.Text = "$"
        ' The point of sale stores an adjustment ("+Ajuste") as a negative discount, so the box
        ' goes below 0 for it.
        nudDescuento.Minimum = Math.Min(0D, ValorDecimal(r("Descuento")))
        nudDescuento.Value = ValorDecimal(r("Descuento"))
        ' N2 formats with the current culture's separators, which Decimal.TryParse in ValorDecimal
        ' reads back under the same culture.
        txtAdicionalTarjeta.Text = ValorDecimal(r("Impuesto")).ToString("N2")
        txtObservaciones.Text = ValorTexto(r("Observaciones"), "")

        Dim detalle = BaseDatos.ObtenerTabla("SELECT ProductoId, ServicioId, ProveedorId, Descripcion, Cantidad, PrecioUnitario, CostoUnitario, Subtotal FROM DetalleVentas WHERE VentaId=@Id ORDER BY Id", BaseDatos.Param("@Id", id))
        For Each det As DataRow In detalle.Rows
            ' Lines with no ProductoId are labeled "Servicio"; the stored Subtotal is not read,
            ' since AgregarFila and Recalcular recompute it from quantity and unit price.
            AgregarFila(If(det("ProductoId") Is DBNull.Value, "Servicio", "Producto"), det("ProductoId"), det("ServicioId"), det("ProveedorId"), ValorTexto(det("Descripcion"), ""), ValorDecimal(det("Cantidad")), ValorDecimal(det("PrecioUnitario")), ValorDecimal(det("CostoUnitario")), "")
        Next
    End Sub

    ''' <summary>
    ''' Checks in order: existing sale (read-only), at least one line, a branch, and a client
    ''' (listed or typed) or a pet. Only then does it commit grid edits, refresh subtotals and
    ''' write. On success the form closes with OK; on error the message shows and the form stays
    ''' open with its data.
    ''' </summary>
    Private Sub GuardarClick(sender As Object, e As EventArgs)
        If _id IsNot Nothing Then
            MessageBox.Show("Esta venta es solo lectura. Las ventas ya creadas se pueden ver, pero no editar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If grilla.Rows.Count = 0 Then
            MessageBox.Show("Agregá al menos un ítem.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If ValorCombo(cboSucursal) Is DBNull.Value Then
            MessageBox.Show("Seleccioná una sucursal para guardar la venta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            cboSucursal.Focus()
            Exit Sub
        End If
        Dim tieneCliente = (ValorCombo(cboCliente) IsNot DBNull.Value OrElse cboCliente.Text.Trim() <> "")
        Dim tieneMascota = (ValorCombo(cboMascota) IsNot DBNull.Value)
        If Not tieneCliente AndAlso Not tieneMascota Then
            MessageBox.Show("Elegí un cliente o una mascota para guardar la venta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            cboCliente.Focus()
            Exit Sub
        End If
        ' EndEdit commits a cell still being typed in, so Recalcular and the saved lines use its
        ' value.
        grilla.EndEdit()
        Try
            Recalcular()
            Dim ventaId As Integer
            ' The sale, its lines and the stock are written together or not at all, so a
            ' failed save leaves nothing behind for Guardar to duplicate.
            BaseDatos.EnTransaccion(Sub(conn, tx)
                If _id IsNot Nothing Then
                    ventaId = _id.Value
                    Dim params As New List(Of SQLiteParameter)(ParametrosVenta())
                    params.Add(BaseDatos.Param("@Id", ventaId))
                    BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE Ventas SET ClienteId=@ClienteId, ClienteManual=@ClienteManual, MascotaId=@MascotaId, UsuarioId=@UsuarioId, SucursalId=@SucursalId, FormaPago=@FormaPago, Subtotal=@Subtotal, Descuento=@Descuento, Impuesto=@Impuesto, IIBB=@IIBB, Total=@Total, Estado=@Estado, Observaciones=@Observaciones, Fecha=@Fecha WHERE Id=@Id", params.ToArray())
                    BaseDatos.EjecutarSQLTx(conn, tx, "DELETE FROM DetalleVentas WHERE VentaId=@Id", BaseDatos.Param("@Id", ventaId))
                Else
                    ' Inserts the header and reads back the new Id in the same command; a missing
                    ' Id is raised as an exception, which ends in the Catch below.
                    Dim resultado = BaseDatos.ObtenerValorTx(conn, tx,
                        "INSERT INTO Ventas (ClienteId,ClienteManual,MascotaId,UsuarioId,SucursalId,FormaPago,Subtotal,Descuento,Impuesto,IIBB,Total,Estado,Observaciones,Fecha) VALUES (@ClienteId,@ClienteManual,@MascotaId,@UsuarioId,@SucursalId,@FormaPago,@Subtotal,@Descuento,@Impuesto,@IIBB,@Total,@Estado,@Observaciones,@Fecha); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                        ParametrosVenta())
                    If resultado Is Nothing OrElse resultado Is DBNull.Value Then
                        Throw New Exception("No se pudo obtener el Id de la venta creada. Verificá la conexión a la base de datos.")
                    End If
                    ventaId = Convert.ToInt32(resultado)
                End If
                ' Stock is moved only when the sale is new (no _id).
                GuardarDetalle(conn, tx, ventaId, Not _id.HasValue)
            End Sub)
            ' OK tells the caller that a sale was stored.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show("Error al guardar la venta:" & vbCrLf & vbCrLf & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Renames the window, locks every control through BloquearControles, and makes the lines grid
    ''' read-only.
    ''' </summary>
    Private Sub AplicarSoloLectura()
        Text = "Venta - solo lectura"
        BloquearControles(Me)
        If grilla IsNot Nothing Then
            grilla.ReadOnly = True
            grilla.AllowUserToAddRows = False
            grilla.AllowUserToDeleteRows = False
        End If
    End Sub

    ''' <summary>
    ''' Walks the whole control tree: text boxes become read-only (still selectable), combos, number
    ''' boxes and date pickers are disabled, and buttons are disabled except the one captioned
    ''' "Cancelar", which becomes "Cerrar" and still closes. The match is on caption text, so a
    ''' button with another caption gets disabled.
    ''' </summary>
    Private Sub BloquearControles(contenedor As Control)
        For Each ctrl As Control In contenedor.Controls
            If TypeOf ctrl Is TextBox Then
                DirectCast(ctrl, TextBox).ReadOnly = True
            ElseIf TypeOf ctrl Is ComboBox OrElse TypeOf ctrl Is NumericUpDown OrElse TypeOf ctrl Is DateTimePicker Then
                ctrl.Enabled = False
            ElseIf TypeOf ctrl Is Button Then
                Dim btn = DirectCast(ctrl, Button)
                If btn.Text = "Cancelar" Then
                    btn.Text = "Cerrar"
                Else
                    btn.Enabled = False
                End If
            ElseIf TypeOf ctrl Is DataGridView Then
                DirectCast(ctrl, DataGridView).ReadOnly = True
            End If

            ' Recursion reaches nested controls such as GroupBox → TableLayoutPanel → ComboBox.
            If ctrl.HasChildren Then BloquearControles(ctrl)
        Next
    End Sub

    ''' <summary>
    ''' Recomputes the totals with the same formula as Recalcular: total = subtotal − discount +
    ''' card surcharge. Subtotal 1000 with 10% and surcharge 50 gives 1000 − 100 + 50 = 950; a
    ''' negative stored discount raises the total instead. Estado is always "Confirmada" and IIBB 0.
    ''' </summary>
    Private Function ParametrosVenta() As SQLiteParameter()
        Dim subtotal = CalcularSubtotal()
        Dim descuento = CalcularAjuste(subtotal, cboDescuentoModo, nudDescuento)
        Dim adicionalTarjeta = ValorDecimal(txtAdicionalTarjeta.Text)
        Dim total As Decimal = subtotal - descuento + adicionalTarjeta
        Return New SQLiteParameter() {
            BaseDatos.Param("@ClienteId", ValorCombo(cboCliente)),
            BaseDatos.Param("@ClienteManual", ValorClienteManual()),
            BaseDatos.Param("@MascotaId", ValorCombo(cboMascota)),
            BaseDatos.Param("@UsuarioId", Sesion.UsuarioId),
            BaseDatos.Param("@SucursalId", ValorCombo(cboSucursal)),
            BaseDatos.Param("@FormaPago", cboFormaPago.Text),
            BaseDatos.Param("@Subtotal", subtotal),
            BaseDatos.Param("@Descuento", descuento),
            BaseDatos.Param("@Impuesto", adicionalTarjeta),
            BaseDatos.Param("@IIBB", 0D),
            BaseDatos.Param("@Total", total),
            BaseDatos.Param("@Estado", "Confirmada"),
            BaseDatos.Param("@Observaciones", txtObservaciones.Text.Trim()),
            BaseDatos.Param("@Fecha", dtpFecha.Value)}
    End Function

    ''' <summary>
    ''' Inserts one detail row per grid line, turning empty hidden Id cells into NULL. For product
    ''' lines, when descontarStock is set, it also makes sure a branch stock row exists, subtracts
    ''' the quantity, resyncs the product's global stock and logs a movement, all on the caller's
    ''' connection and transaction.
    ''' </summary>
    Private Sub GuardarDetalle(conn As SQLiteConnection, tx As SQLiteTransaction, ventaId As Integer, descontarStock As Boolean)
        Dim sucursalId As Object = ValorCombo(cboSucursal)
        For Each row As DataGridViewRow In grilla.Rows
            Dim cantidad = ValorDecimal(row.Cells("Cantidad").Value)
            Dim precio = ValorDecimal(row.Cells("PrecioUnitario").Value)
            Dim costo = ValorDecimal(row.Cells("CostoUnitario").Value)
            Dim productoId As Object = ValorNullable(row.Cells("ProductoId").Value)
            BaseDatos.EjecutarSQLTx(conn, tx, "INSERT INTO DetalleVentas (VentaId, ProductoId, ServicioId, ProveedorId, Descripcion, Cantidad, PrecioUnitario, CostoUnitario, Subtotal) VALUES (@VentaId,@ProductoId,@ServicioId,@ProveedorId,@Descripcion,@Cantidad,@PrecioUnitario,@CostoUnitario,@Subtotal)",
                                  BaseDatos.Param("@VentaId", ventaId),
                                  BaseDatos.Param("@ProductoId", productoId),
                                  BaseDatos.Param("@ServicioId", ValorNullable(row.Cells("ServicioId").Value)),
                                  BaseDatos.Param("@ProveedorId", ValorNullable(row.Cells("ProveedorId").Value)),
                                  BaseDatos.Param("@Descripcion", Convert.ToString(row.Cells("Descripcion").Value)),
                                  BaseDatos.Param("@Cantidad", cantidad),
                                  BaseDatos.Param("@PrecioUnitario", precio),
                                  BaseDatos.Param("@CostoUnitario", costo),
                                  BaseDatos.Param("@Subtotal", cantidad * precio))
            ' Service lines, and every line of a non-new sale, skip the stock steps.
            If descontarStock AndAlso productoId IsNot DBNull.Value Then
                ' Only whole units move stock: 2.75 becomes 2 and 0.5 becomes 0, so a line of
                ' under one unit changes no stock.
                Dim cantidadStock = CInt(Math.Truncate(cantidad))
                ' The first sale of a product in a branch creates its branch row with the part
                ' of the product's global StockActual not held by other branches, and its
                ' StockMinimo and StockCritico.
                BaseDatos.EjecutarSQLTx(conn, tx, "IF NOT EXISTS (SELECT 1 FROM ProductoStockSucursal WHERE ProductoId=@ProductoId AND SucursalId=@SucursalId) " &
                                      "INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico) " &
                                      "SELECT Id,@SucursalId,StockActual-ISNULL((SELECT SUM(StockActual) FROM ProductoStockSucursal WHERE ProductoId=@ProductoId),0),StockMinimo,StockCritico FROM Productos WHERE Id=@ProductoId",
                                      BaseDatos.Param("@ProductoId", productoId),
                                      BaseDatos.Param("@SucursalId", sucursalId))
                ' There is no floor at zero, so the branch stock can go negative. The movement log
                ' below reads the row after this update and rebuilds StockAnterior as
                ' StockActual+@Cantidad: 10 before, sell 3 → logs 10 and 7.
                BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE ProductoStockSucursal SET StockActual=StockActual-@Cantidad, FechaActualizacion=GETDATE() WHERE ProductoId=@ProductoId AND SucursalId=@SucursalId",
                                      BaseDatos.Param("@Cantidad", cantidadStock),
                                      BaseDatos.Param("@ProductoId", productoId),
                                      BaseDatos.Param("@SucursalId", sucursalId))
                ' The product's global stock becomes the sum of all its branch rows; the ISNULL
                ' keeps the old value when no branch rows exist.
                BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE Productos SET StockActual=ISNULL((SELECT SUM(StockActual) FROM ProductoStockSucursal WHERE ProductoId=@ProductoId), StockActual) WHERE Id=@ProductoId",
                                      BaseDatos.Param("@ProductoId", productoId))
                ' El historial replica el panel de Stock: motivo, stock anterior/nuevo,
                ' operador y el remito de la venta para mantener el rastro del cambio.
                BaseDatos.EjecutarSQLTx(conn, tx, "INSERT INTO MovimientosStock (ProductoId,SucursalId,Tipo,Cantidad,StockAnterior,StockNuevo,Motivo,UsuarioId,VentaId) " &
                                      "SELECT @ProductoId,@SucursalId,'Salida',@Cantidad,StockActual+@Cantidad,StockActual,'Venta',@UsuarioId,@VentaId " &
                                      "FROM ProductoStockSucursal WHERE ProductoId=@ProductoId AND SucursalId=@SucursalId",
                                      BaseDatos.Param("@ProductoId", productoId),
                                      BaseDatos.Param("@SucursalId", sucursalId),
                                      BaseDatos.Param("@Cantidad", cantidadStock),
                                      BaseDatos.Param("@UsuarioId", Sesion.UsuarioId),
                                      BaseDatos.Param("@VentaId", ventaId))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rewrites each row's Subtotal, sums them, re-bounds the discount box for its mode and shows
    ''' subtotal and total in current-culture N2. Nothing is stored; ParametrosVenta repeats the
    ''' same arithmetic at save time.
    ''' </summary>
    Private Sub Recalcular()
        If actualizandoTotales Then Exit Sub
        actualizandoTotales = True
        Try
            For Each row As DataGridViewRow In grilla.Rows
                row.Cells("Subtotal").Value = ValorDecimal(row.Cells("Cantidad").Value) * ValorDecimal(row.Cells("PrecioUnitario").Value)
            Next
            Dim subtotal = CalcularSubtotal()
            ConfigurarEntradaAjuste(cboDescuentoModo, nudDescuento)
            Dim descuento = CalcularAjuste(subtotal, cboDescuentoModo, nudDescuento)
            Dim adicionalTarjeta = ValorDecimal(txtAdicionalTarjeta.Text)
            lblSubtotal.Text = "$ " & String.Format(Globalization.CultureInfo.CurrentCulture, "{0:N2}", subtotal)
            lblTotal.Text = "$ " & String.Format(Globalization.CultureInfo.CurrentCulture, "{0:N2}", subtotal - descuento + adicionalTarjeta)
        Finally
            actualizandoTotales = False
        End Try
    End Sub

    ''' <summary>
    ''' Percent mode caps the discount at 100, so switching to "%" with 250 entered clamps it to
    ''' 100. Minimum is left untouched, so a negative minimum set by CargarVenta stays in place.
    ''' </summary>
    Private Sub ConfigurarEntradaAjuste(modo As ComboBox, valor As NumericUpDown)
        valor.Maximum = If(modo.Text = "%", 100D, 999999999D)
        If valor.Value > valor.Maximum Then valor.Value = valor.Maximum
    End Sub

    ''' <summary>
    ''' In "%" mode the discount is subtotal × value / 100 rounded to 2 decimals (1234.50 at 15% →
    ''' 185.18); in "$" mode it is the value itself.
    ''' </summary>
    Private Function CalcularAjuste(subtotal As Decimal, modo As ComboBox, valor As NumericUpDown) As Decimal
        If modo.Text = "%" Then Return Math.Round(subtotal * valor.Value / 100D, 2)
        Return valor.Value
    End Function

    ''' <summary>
    ''' Sums the Subtotal cells as stored, so callers refresh them first through Recalcular
    ''' (GuardarClick does this before ParametrosVenta).
    ''' </summary>
    Private Function CalcularSubtotal() As Decimal
        Dim total As Decimal = 0
        For Each row As DataGridViewRow In grilla.Rows
            total += ValorDecimal(row.Cells("Subtotal").Value)
        Next
        Return total
    End Function

    ''' <summary>
    ''' Three label/field pairs per row: label columns 76 px wide, field columns sharing the width
    ''' at 33% each, rows 38 px high.
    ''' </summary>
    Private Function CrearGrid(filas As Integer) As TableLayoutPanel
        Dim grid As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 6, .RowCount = filas, .BackColor = Color.White}
        For i As Integer = 0 To 2
            grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 76))
            grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33))
        Next
        For i As Integer = 0 To filas - 1
            grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        Next
        Return grid
    End Function

    Private Sub AgregarCampo(grid As TableLayoutPanel, fila As Integer, par As Integer, etiqueta As String, control As Control)
        grid.Controls.Add(New Label() With {.Text = etiqueta, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, par * 2, fila)
        control.Dock = DockStyle.Fill
        grid.Controls.Add(control, par * 2 + 1, fila)
    End Sub

    Private Sub EspaciarControles(panel As TableLayoutPanel)
        If panel Is Nothing Then Exit Sub
        For Each ctrl As Control In panel.Controls
            ctrl.Margin = New Padding(4, 3, 4, 3)
        Next
    End Sub

    ''' <summary>
    ''' Font is an ambient property, so controls inside the group inherit its bold font unless they
    ''' set their own.
    ''' </summary>
    Private Function EnGrupo(titulo As String, control As Control) As Control
        Dim grupo As New GroupBox() With {
            .Text = titulo,
            .Dock = DockStyle.Fill,
            .Padding = New Padding(10),
            .BackColor = Color.White,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)}
        grupo.Controls.Add(control)
        Return grupo
    End Function

    ''' <summary>
    ''' Money box with two decimals, the default minimum of 0, a maximum of 999,999,999, and
    ''' thousands separators.
    ''' </summary>
    Private Function CrearMoneda() As NumericUpDown
        Return New NumericUpDown() With {.DecimalPlaces = 2, .Maximum = 999999999, .ThousandsSeparator = True, .TextAlign = HorizontalAlignment.Right, .Width = 92}
    End Function

    Private Function CrearModo(valorInicial As String) As ComboBox
        Dim combo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 44}
        combo.Items.AddRange(New Object() {"$", "%"})
        combo.Text = valorInicial
        Return combo
    End Function

    Private Function EtiquetaTotal(texto As String, ancho As Integer) As Label
        Return New Label() With {.Text = texto, .Width = ancho, .Height = 26, .TextAlign = ContentAlignment.MiddleLeft}
    End Function

    Private Sub ConfigurarCombo(combo As ComboBox, dt As DataTable, Optional textoVacio As String = "")
        Dim vacio = dt.NewRow()
        vacio("Id") = DBNull.Value
        vacio("Texto") = textoVacio
        dt.Rows.InsertAt(vacio, 0)
        combo.DataSource = dt
        combo.ValueMember = "Id"
        combo.DisplayMember = "Texto"
    End Sub

    ''' <summary>
    ''' Nothing or DBNull leaves the current selection unchanged.
    ''' </summary>
    Private Sub SeleccionarCombo(combo As ComboBox, valor As Object)
        If valor Is Nothing OrElse valor Is DBNull.Value Then Exit Sub
        combo.SelectedValue = valor
    End Sub

    ''' <summary>
    ''' Index 1 skips the blank row; a list holding only the blank row is left as is.
    ''' </summary>
    Private Sub SeleccionarPrimeraOpcion(combo As ComboBox)
        If combo.Items.Count > 1 Then combo.SelectedIndex = 1
    End Sub

    Private Function ValorCombo(combo As ComboBox) As Object
        If combo.SelectedValue Is Nothing OrElse combo.SelectedValue Is DBNull.Value Then Return DBNull.Value
        ' DataSource is bound before ValueMember in ConfigurarCombo, so during that window
        ' SelectedValue can be the whole DataRowView; this branch takes its Id.
        If TypeOf combo.SelectedValue Is DataRowView Then
            Dim rowView = DirectCast(combo.SelectedValue, DataRowView)
            Return If(rowView.Row.Table.Columns.Contains("Id"), rowView("Id"), DBNull.Value)
        End If
        Return combo.SelectedValue
    End Function

    ''' <summary>
    ''' The typed name is saved only when no listed client is selected; blank text becomes NULL.
    ''' </summary>
    Private Function ValorClienteManual() As Object
        If ValorCombo(cboCliente) IsNot DBNull.Value Then Return DBNull.Value
        Dim texto = cboCliente.Text.Trim()
        Return If(texto = "", CType(DBNull.Value, Object), texto)
    End Function

    ''' <summary>
    ''' Treats an empty string as NULL too, so an empty hidden Id cell is written as NULL rather
    ''' than "".
    ''' </summary>
    Private Function ValorNullable(valor As Object) As Object
        Return If(valor Is Nothing OrElse valor Is DBNull.Value OrElse Convert.ToString(valor) = "", CType(DBNull.Value, Object), valor)
    End Function

    Private Function ValorTexto(valor As Object, Optional defecto As String = "") As String
        Return If(valor Is Nothing OrElse valor Is DBNull.Value, defecto, Convert.ToString(valor))
    End Function

    ''' <summary>
    ''' Parses with the current culture; Nothing, DBNull, "" and text that does not parse all give
    ''' 0, so "abc" in the surcharge box adds nothing.
    ''' </summary>
    Private Function ValorDecimal(valor As Object) As Decimal
        If valor Is Nothing OrElse valor Is DBNull.Value OrElse Convert.ToString(valor) = "" Then Return 0D
        Dim salida As Decimal
        If Decimal.TryParse(Convert.ToString(valor), salida) Then Return salida
        Return 0D
    End Function
End Class
