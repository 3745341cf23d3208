' Edits one service in a dialog whose layout is built entirely in code. The dialog loads the
' service row, plus one price row per active branch, into an in-memory table bound to the grid. It
' keeps the general price and the branch prices in step as the cost, the general % and the grid
' cells change. On save it writes the service, any manual stock change with its audit movement,
' and the branch prices. The constructor calls Construir, loads data with _cargando raised, then
' runs Actualizar once. Each price change flows through Actualizar or SucCellEndEdit into
' RecalcularPreciosSucursal, which reads each row's % and the hidden Fijo flag.
Option Strict On
Option Explicit On

Imports System.Data.SQLite

''' <summary>
''' Ficha de servicio: datos principales + precio y margen por sucursal.
''' El Margen de venta calcula el Precio sobre el Costo; el margen del servicio se
''' copia como margen en la tabla por sucursal, donde cada sucursal podrá pisarlo.
'''
''' Precio general preparatorio (que se copia al pre-llenar el resto),
''' % general que recalcula todas las sucursales, ganancia visible
''' y mensaje cuando falta el Costo.
''' </summary>
Public Class frmServicio
    ''' <summary>
    ''' Constructor. id=Nothing para nuevo, un número para editar.
    ''' </summary>
    Public Sub New(ByVal id As Integer?, ByVal tipos As List(Of String))
        _id = id
        ' Falls back to an empty list so the loop in Construir that fills cboTipo never runs over
        ' Nothing.
        _tipos = If(tipos, New List(Of String))
        Me.Text = If(id Is Nothing, "Nuevo servicio", "Editar servicio")
        Me.ShowIcon = False
        Controles.AdaptarPantalla(Me)
        ' The fixed size is assigned after AdaptarPantalla, so these 1080×620 client pixels are
        ' what the dialog ends up with.
        Me.ClientSize = New Size(1080, 620)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False : Me.MinimizeBox = False
        Me.BackColor = Color.FromArgb(248, 250, 252)
        Me.Font = New Font("Segoe UI", 9.0F)

        ' Must run before any loading, because CargarServicio and CargarSucursales write into the
        ' controls that Construir creates.
        Construir()

        ' While this flag is set, Actualizar and MargenGeneralChanged return early. Without it,
        ' loading the stored margin would fire MargenGeneralChanged and overwrite every branch's %
        ' before the branches were even loaded.
        _cargando = True
        If id.HasValue Then
            CargarServicio(id.Value)
        Else
            ' Only a placeholder for display; GuardarClick never reads txtCodigo.
            txtCodigo.Text = "(nuevo)"
            If cboTipo.Items.Count > 0 Then cboTipo.SelectedIndex = 0
        End If
        ' Loaded after the service so that nudCosto and nudPrecioGeneral already hold the stored
        ' values CargarSucursales uses to work out each row's starting price.
        CargarSucursales()
        _cargando = False
        ' One full recompute after loading refreshes the side labels and branch prices; with a
        ' stored margin above 0 it also recomputes the general price from the cost.
        Actualizar()
    End Sub

    Private Sub Construir()
        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 56, .BackColor = Color.FromArgb(8, 37, 67), .Padding = New Padding(18, 8, 18, 8)}
        ' The title depends on _id, which the constructor assigns before calling Construir.
        header.Controls.Add(New Label With {.Text = If(_id Is Nothing, "Nuevo servicio", "Ficha de servicio"), .Dock = DockStyle.Fill, .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 16.0F, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft})

        Dim root As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(18), .BackColor = Color.FromArgb(248, 250, 252)}
        ' The side column is fixed at 250 px and the main column takes the remaining width.
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 250.0F))
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        ' Columna lateral: resumen de precio y ayuda
        Dim side As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle, .Margin = New Padding(0, 0, 14, 0)}
        Dim sideFlow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True, .BackColor = Color.White, .Padding = New Padding(14)}
        ' Shared width so every block in the side flow lines up.
        Dim sideW As Integer = 212
        ' Estado activo (texto, independiente del control de stock)
        Dim lblSvcActivo As New Label With {.Text = "Servicio", .AutoSize = False, .Width = sideW, .Height = 24, .Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold), .ForeColor = Color.FromArgb(20, 45, 75), .Margin = New Padding(0, 0, 0, 6)}
        chkActivo = New CheckBox With {.Text = "Servicio activo", .AutoSize = True, .Checked = True, .ForeColor = Color.FromArgb(20, 45, 75), .Margin = New Padding(0, 2, 0, 10)}
        ' Bloque destacado: Costo y precio general
        Dim boxFicha As New GroupBox With {.Text = "Lista de precio", .Width = sideW, .Height = 160, .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold), .Padding = New Padding(8), .BackColor = Color.White, .Margin = New Padding(0, 0, 0, 8)}
        lblCostoFicha = New Label With {.Dock = DockStyle.Top, .Height = 22, .Text = "Costo: $ 0,00", .Font = New Font("Segoe UI Semibold", 9.5F), .ForeColor = Color.FromArgb(0, 120, 190)}
        ' Fila del % General con su caja numérica
        Dim rowPct As New Panel With {.Dock = DockStyle.Top, .Height = 34, .BackColor = Color.White}
        Dim lblPctGeneral As New Label With {.Text = "% general:", .Location = New Point(0, 9), .AutoSize = True, .ForeColor = Color.FromArgb(20, 45, 75), .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)}
        ' The minimum of 0 means the general % can never be negative; 0 is the value read as "no
        ' general %" in Actualizar.
        nudMargenVenta = New NumericUpDown With {.Location = New Point(104, 6), .Width = 84, .DecimalPlaces = 2, .Minimum = 0D, .Maximum = 100000D, .Value = 0D, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold), .TextAlign = HorizontalAlignment.Right}
        rowPct.Controls.Add(lblPctGeneral) : rowPct.Controls.Add(nudMargenVenta)
        lblPrecioVentaFicha = New Label With {.Dock = DockStyle.Top, .Height = 30, .AutoSize = False, .Text = "Precio de venta: $ 0,00", .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold), .ForeColor = Color.FromArgb(22, 101, 52)}
        lblGananciaFicha = New Label With {.Dock = DockStyle.Top, .Height = 22, .AutoSize = False, .Text = "", .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold), .ForeColor = Color.FromArgb(100, 116, 139)}
        ' Top-docked controls are laid out from the last added to the first, so the box shows
        ' cost, % row, sale price and profit from top to bottom.
        boxFicha.Controls.Add(lblGananciaFicha) : boxFicha.Controls.Add(lblPrecioVentaFicha) : boxFicha.Controls.Add(rowPct) : boxFicha.Controls.Add(lblCostoFicha)
        Dim lblPctHelp As New Label With {.Text = "El % general calcula el precio de venta sobre el costo y se copia a todas las sucursales. También podés escribir el precio de cada sucursal.", .AutoSize = False, .Width = sideW, .Height = 64, .ForeColor = Color.FromArgb(120, 130, 145), .Font = New Font("Segoe UI", 7.75F, FontStyle.Italic)}
        ' Bloque del control de Stock (chequera): por defecto desactivado
        Dim boxStock As New GroupBox With {.Text = "Stock", .Width = sideW, .Height = 118, .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold), .Padding = New Padding(8), .BackColor = Color.White, .Margin = New Padding(0, 0, 0, 8)}
        chkLlevaStock = New CheckBox With {.Text = "Este servicio lleva stock", .Location = New Point(10, 22), .AutoSize = True, .ForeColor = Color.FromArgb(20, 45, 75), .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)}
        Dim lblStockAct As New Label With {.Text = "Stock actual:", .Location = New Point(10, 54), .AutoSize = True, .ForeColor = Color.FromArgb(20, 45, 75), .Font = New Font("Segoe UI", 9.0F)}
        ' Accepts negative stock and starts disabled; it is only enabled while chkLlevaStock is
        ' checked.
        nudStock = New NumericUpDown With {.Location = New Point(104, 51), .Width = 84, .Minimum = -999999D, .Maximum = 999999D, .Value = 0D, .Enabled = False, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold), .TextAlign = HorizontalAlignment.Right}
        Dim lblStockHelp As New Label With {.Text = "Se suma en Ingreso de mercadería y baja con cada venta (puede quedar en negativo).", .Location = New Point(10, 80), .Size = New Size(196, 32), .ForeColor = Color.FromArgb(120, 130, 145), .Font = New Font("Segoe UI", 7.5F, FontStyle.Italic)}
        boxStock.Controls.Add(chkLlevaStock) : boxStock.Controls.Add(lblStockAct) : boxStock.Controls.Add(nudStock) : boxStock.Controls.Add(lblStockHelp)
        ' This only fires when Checked actually changes, which is why CargarServicio also sets
        ' nudStock.Enabled explicitly after loading.
        AddHandler chkLlevaStock.CheckedChanged, Sub() nudStock.Enabled = chkLlevaStock.Checked
        sideFlow.Controls.Add(lblSvcActivo) : sideFlow.Controls.Add(chkActivo) : sideFlow.Controls.Add(boxFicha) : sideFlow.Controls.Add(boxStock) : sideFlow.Controls.Add(lblPctHelp)
        side.Controls.Add(sideFlow)

        ' Columna principal: datos del servicio + precios por sucursal
        Dim main As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = Color.FromArgb(248, 250, 252)}
        ' The data block gets a fixed 170 px and the branch grid fills everything below it.
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 170.0F))
        main.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        txtCodigo = New TextBox With {.ReadOnly = True, .TabStop = False, .BackColor = Color.FromArgb(238, 242, 246), .ForeColor = Color.FromArgb(90, 100, 115)}
        txtNombre = New TextBox
        ' DropDown style lets the user type a type that is not in the list; saving reads .Text,
        ' not the selected item.
        cboTipo = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown}
        For Each t In _tipos : cboTipo.Items.Add(t) : Next
        ' Duration runs from 0 to 1440 minutes; the default of 30 matches the ISNULL default used
        ' when loading.
        nudDuracion = New NumericUpDown With {.Minimum = 0D, .Maximum = 1440D, .Value = 30D, .TextAlign = HorizontalAlignment.Right}
        nudCosto = CrearMoneda()
        nudPrecioGeneral = CrearMoneda()

        ' Datos principales (grilla clave-valor)
        Dim gb1 As New GroupBox With {.Text = "Datos principales", .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold), .Padding = New Padding(12), .Margin = New Padding(0, 0, 0, 10), .BackColor = Color.White}
        ' Three rows, each holding two label/control pairs.
        Dim g1 As TableLayoutPanel = CrearGrid(3)
        AgregarCampo(g1, 0, 0, "Código", txtCodigo)
        AgregarCampo(g1, 0, 1, "Nombre", txtNombre)
        AgregarCampo(g1, 1, 0, "Tipo", cboTipo)
        AgregarCampo(g1, 1, 1, "Duración (min)", nudDuracion)
        AgregarCampo(g1, 2, 0, "Costo", nudCosto)
        AgregarCampo(g1, 2, 1, "Precio general", nudPrecioGeneral)
        gb1.Controls.Add(g1)

        ' Precio por sucursal + Margen de venta heredable + ganancia
        Dim gb2 As New GroupBox With {.Text = "Precio por sucursal", .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold), .Padding = New Padding(12), .Margin = New Padding(0, 0, 0, 10), .BackColor = Color.White}
        Dim lblSucHelp As New Label With {.Dock = DockStyle.Top, .Height = 22, .Text = "Cargá el % de cada sucursal (precio = costo × (1 + %)) o escribí el precio. Con % 0 queda el precio fijo de esa sucursal.", .ForeColor = Color.FromArgb(110, 120, 135), .Font = New Font("Segoe UI", 8.0F, FontStyle.Italic)}
        ' With EditOnEnter, a single click opens a cell for editing; leaving that cell raises
        ' CellEndEdit, which drives the price logic.
        dgvSuc = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .SelectionMode = DataGridViewSelectionMode.CellSelect, .MultiSelect = False, .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None, .EnableHeadersVisualStyles = False, .Font = New Font("Segoe UI", 9.0F), .EditMode = DataGridViewEditMode.EditOnEnter}
        dgvSuc.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(30, 41, 59)
        dgvSuc.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvSuc.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
        ' The grid fills the box and the help label, added after it, docks above it.
        gb2.Controls.Add(dgvSuc) : gb2.Controls.Add(lblSucHelp)

        main.Controls.Add(gb1, 0, 0)
        main.Controls.Add(gb2, 0, 1)

        root.Controls.Add(side, 0, 0)
        root.Controls.Add(main, 1, 0)

        ' Barra inferior
        Dim bottom As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 58, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(18, 10, 18, 10), .BackColor = Color.FromArgb(245, 248, 250)}
        Dim btnOK As New Button With {.Text = "Guardar", .Width = 118, .Height = 34, .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        Dim btnCancel As New Button With {.Text = "Cancelar", .Width = 118, .Height = 34, .FlatStyle = FlatStyle.Flat}
        AddHandler btnOK.Click, AddressOf GuardarClick
        ' Setting DialogResult closes the modal dialog without saving anything.
        AddHandler btnCancel.Click, Sub() Me.DialogResult = DialogResult.Cancel
        bottom.Controls.Add(btnOK) : bottom.Controls.Add(btnCancel)

        ' Added in this order, header and bottom dock first and root fills the space left between
        ' them.
        Me.Controls.Add(root) : Me.Controls.Add(bottom) : Me.Controls.Add(header)
        ' Enter runs GuardarClick. That handler sets DialogResult only on success, so a failed
        ' check or save keeps the dialog open.
        Me.AcceptButton = btnOK : Me.CancelButton = btnCancel

        ' These fire during loading as well, but the _cargando checks turn them into no-ops.
        AddHandler nudCosto.ValueChanged, Sub() Actualizar()
        AddHandler nudPrecioGeneral.ValueChanged, Sub() Actualizar()
        AddHandler nudMargenVenta.ValueChanged, AddressOf MargenGeneralChanged
        AddHandler dgvSuc.CellEndEdit, AddressOf SucCellEndEdit
        ' Binding can regenerate the columns (Mono does so when the form is shown), so their
        ' settings are applied again after each binding.
        AddHandler dgvSuc.DataBindingComplete, Sub() FormatoSucursales()
        ' A value that cannot be converted to the column type, such as text in %, no longer raises
        ' an exception from the grid.
        AddHandler dgvSuc.DataError, Sub(s, e) e.ThrowException = False
    End Sub

    Private Function CrearGrid(ByVal filas As Integer) As TableLayoutPanel
        ' Four columns: 100 px label, 50% control, 100 px label, 50% control.
        Dim g As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = filas, .BackColor = Color.White}
        g.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100.0F)) : g.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        g.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100.0F)) : g.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        For i = 0 To filas - 1 : g.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F)) : Next
        Return g
    End Function

    Private Sub AgregarCampo(ByVal grid As TableLayoutPanel, ByVal fila As Integer, ByVal par As Integer, ByVal etiqueta As String, ByVal control As Control)
        ' par 0 places the pair in columns 0/1, and any other value places it in columns 2/3.
        Dim colLabel As Integer = If(par = 0, 0, 2)
        Dim colControl As Integer = If(par = 0, 1, 3)
        grid.Controls.Add(New Label With {.Text = etiqueta, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(20, 45, 75), .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)}, colLabel, fila)
        control.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        ' The 7 px top and bottom margins centre the control vertically in the 38 px rows built by
        ' CrearGrid.
        control.Margin = New Padding(0, 7, 8, 7)
        control.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        grid.Controls.Add(control, colControl, fila)
    End Sub

    Private Function CrearMoneda() As NumericUpDown
        ' The minimum stays at the default 0, so neither cost nor general price can go negative.
        Return New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 999999999, .ThousandsSeparator = True, .TextAlign = HorizontalAlignment.Right}
    End Function

    Private Shared Sub SetNud(ByVal n As NumericUpDown, ByVal v As Decimal)
        ' Clamps before assigning, because an out-of-range Value would throw. For example, a
        ' stored margin of 150000 shows as 100000.
        n.Value = Math.Min(Math.Max(v, n.Minimum), n.Maximum)
    End Sub

    Private Shared Function Dec(ByVal v As Object) As Decimal
        ' Nothing, DBNull and unparseable text all become 0, so callers can treat 0 as "not set".
        If v Is Nothing OrElse IsDBNull(v) Then Return 0D
        Dim r As Decimal
        ' The value is parsed through its string form with the current culture, which is how both
        ' database values and grid cells are read.
        If Decimal.TryParse(Convert.ToString(v), r) Then Return r
        Return 0D
    End Function

#Region "Carga y guardado"

    Private Sub CargarServicio(ByVal id As Integer)
        Try
            ' The ISNULL defaults give 30 minutes for duration and 0 for the other numbers, so Dec
            ' always receives a value.
            Dim dt As DataTable = BaseDatos.ObtenerTabla("SELECT Id, Nombre, ISNULL(Tipo,'') AS Tipo, ISNULL(DuracionMinutos,30) AS DuracionMinutos, ISNULL(PrecioBase,0) AS PrecioBase, ISNULL(Costo,0) AS Costo, ISNULL(MargenVenta,0) AS MargenVenta, ISNULL(ControlaStock,0) AS ControlaStock, ISNULL(StockActual,0) AS StockActual, Activo FROM Servicios WHERE Id=@Id", New SQLiteParameter() {BaseDatos.Param("@Id", id)})
            ' With no matching row the form keeps its blank defaults and shows no message.
            If dt.Rows.Count = 0 Then Return
            Dim r As DataRow = dt.Rows(0)
            txtCodigo.Text = Convert.ToString(r("Id"))
            txtNombre.Text = Convert.ToString(r("Nombre"))
            cboTipo.Text = Convert.ToString(r("Tipo"))
            SetNud(nudDuracion, Dec(r("DuracionMinutos")))
            SetNud(nudCosto, Dec(r("Costo")))
            SetNud(nudPrecioGeneral, Dec(r("PrecioBase")))
            SetNud(nudMargenVenta, Dec(r("MargenVenta")))
            chkActivo.Checked = Convert.ToBoolean(r("Activo"))
            ' Remembers the loaded stock so saving only records an adjustment when the user
            ' changes it.
            _stockOriginal = Convert.ToInt32(Dec(r("StockActual")))
            SetNud(nudStock, CDec(_stockOriginal))
            ' Any nonzero ControlaStock counts as stock control enabled.
            chkLlevaStock.Checked = (Not IsDBNull(r("ControlaStock"))) AndAlso Convert.ToInt32(r("ControlaStock")) <> 0
            nudStock.Enabled = chkLlevaStock.Checked
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el servicio: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>Carga la grilla con TODAS las sucursales activas y sus precios para este servicio.</summary>
    Private Sub CargarSucursales()
        _tablaSuc = New DataTable()
        _tablaSuc.Columns.Add("SucId", GetType(Integer))
        _tablaSuc.Columns.Add("Sucursal", GetType(String))
        _tablaSuc.Columns.Add("%", GetType(Decimal))
        _tablaSuc.Columns.Add("Precio", GetType(Decimal))
        ' Fijo is 1 when the row's price was typed by hand and must not follow the general price.
        _tablaSuc.Columns.Add("Fijo", GetType(Integer))
        Try
            ' The LEFT JOIN keeps every active branch even without a price row. A new service
            ' queries with Id 0, so every branch comes back with % 0 and price 0.
            Dim dt As DataTable = BaseDatos.ObtenerTabla("SELECT s.Id, s.Nombre, ISNULL(sp.Porcentaje,0) AS Porcentaje, ISNULL(sp.PrecioVenta,0) AS PrecioVenta FROM Sucursales s LEFT JOIN ServicioPrecioSucursal sp ON sp.SucursalId=s.Id AND sp.ServicioId=@Id WHERE s.Activa=1 ORDER BY s.Id", New SQLiteParameter() {BaseDatos.Param("@Id", If(_id Is Nothing, 0, _id.Value))})
            For Each r As DataRow In dt.Rows
                Dim pct As Decimal = Dec(r("Porcentaje"))
                Dim pre As Decimal = Dec(r("PrecioVenta"))
                ' A row is fixed only when it has no % and a positive stored price.
                Dim fijo As Integer = If((pct = 0D) AndAlso pre > 0D, 1, 0)
                Dim p As Decimal
                ' Priority: a % wins, then a stored price, then the general price. For example,
                ' with cost 100 and % 20 the price is 120.00; with % 0 and stored 90 it is 90 and
                ' fixed; with neither it takes the general price.
                If pct <> 0D Then
                    p = Math.Round(nudCosto.Value * (1D + pct / 100D), 2)
                ElseIf pre > 0D Then
                    p = pre
                Else
                    p = nudPrecioGeneral.Value
                End If
                _tablaSuc.Rows.Add(Convert.ToInt32(r("Id")), Convert.ToString(r("Nombre")), pct, p, fijo)
            Next
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer las sucursales: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Binding raises DataBindingComplete, which runs FormatoSucursales on the generated
        ' columns.
        dgvSuc.DataSource = _tablaSuc
    End Sub

    Private Sub FormatoSucursales()
        ' Each column is checked with Contains because the formatting can run before the columns
        ' have been generated.
        If dgvSuc.Columns.Contains("SucId") Then dgvSuc.Columns("SucId").Visible = False
        If dgvSuc.Columns.Contains("Fijo") Then dgvSuc.Columns("Fijo").Visible = False
        If dgvSuc.Columns.Contains("Sucursal") Then
            dgvSuc.Columns("Sucursal").ReadOnly = True
            dgvSuc.Columns("Sucursal").FillWeight = 120
        End If
        If dgvSuc.Columns.Contains("Precio") Then
            dgvSuc.Columns("Precio").HeaderText = "Precio de venta"
            dgvSuc.Columns("Precio").DefaultCellStyle.Format = "N2"
            dgvSuc.Columns("Precio").DefaultCellStyle.ForeColor = Color.FromArgb(22, 101, 52)
        End If
        If dgvSuc.Columns.Contains("%") Then dgvSuc.Columns("%").DefaultCellStyle.Format = "N2"
        ' % and Precio are right-aligned and share the same narrower weight against Sucursal's
        ' 120.
        For Each nombre As String In {"%", "Precio"}
            If dgvSuc.Columns.Contains(nombre) Then
                dgvSuc.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                dgvSuc.Columns(nombre).FillWeight = 55
            End If
        Next
        For Each c As DataGridViewColumn In dgvSuc.Columns
            ' Disables header sorting, so rows stay in the branch Id order of the query.
            c.SortMode = DataGridViewColumnSortMode.NotSortable
        Next
    End Sub

    ''' <summary>Muestra Costo, Precio de venta (preparatorio) y Ganancia, y recalcula las
    ''' sucursales que dependen del precio general (fila "Fijo" = 0) o de su %.</summary>
    Private Sub Actualizar()
        ' Returns while loading, and also if the side labels do not exist yet.
        If _cargando OrElse lblCostoFicha Is Nothing Then Return
        Dim costo As Decimal = nudCosto.Value
        ' El % general calcula el Precio de venta sobre el Costo.
        If nudMargenVenta.Value > 0D Then SetNud(nudPrecioGeneral, Math.Round(costo * (1D + nudMargenVenta.Value / 100D), 2))
        Dim precio As Decimal = nudPrecioGeneral.Value
        lblCostoFicha.Text = "Costo: $ " & costo.ToString("N2")
        lblPrecioVentaFicha.Text = "Precio de venta: $ " & precio.ToString("N2")
        Dim ganancia As Decimal = precio - costo
        lblGananciaFicha.Text = "Ganancia: $ " & ganancia.ToString("N2")
        ' A negative profit is shown in red.
        lblGananciaFicha.ForeColor = If(ganancia < 0D, Color.FromArgb(185, 28, 28), Color.FromArgb(100, 116, 139))

        RecalcularPreciosSucursal()
    End Sub

    ''' <summary>Recalcula el Precio de las filas según su "%" actual y el Costo.
    ''' % distinto de 0 → Precio = costo × (1 + %/100) (se actualiza al cambiar el costo).
    ''' % = 0 fijo → respeta el valor cargado a mano en "Precio".
    ''' % = 0 sin fijar → toma el precio general del servicio.</summary>
    Private Sub RecalcularPreciosSucursal()
        If _tablaSuc Is Nothing Then Return
        ' Rows with a % follow the cost, rows with % 0 and Fijo 0 follow the general price, and
        ' fixed rows are left untouched.
        For Each r As DataRow In _tablaSuc.Rows
            Dim pct As Decimal = Dec(r("%"))
            If pct <> 0D Then
                r("Precio") = Math.Round(nudCosto.Value * (1D + pct / 100D), 2)
            ElseIf Dec(r("Fijo")) = 0D Then
                r("Precio") = nudPrecioGeneral.Value
            End If
        Next
    End Sub

    ''' <summary>El % general recalcula el precio general y se traslada a todas las sucursales.</summary>
    Private Sub MargenGeneralChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' Loading a stored margin must not rewrite the branch rows.
        If _cargando Then Exit Sub
        Dim pct As Decimal = nudMargenVenta.Value
        ' With % 0 this sets the general price equal to the cost; for example, cost 100 gives
        ' 100.00.
        SetNud(nudPrecioGeneral, Math.Round(nudCosto.Value * (1D + pct / 100D), 2))
        If _tablaSuc IsNot Nothing Then
            For Each r As DataRow In _tablaSuc.Rows
                ' Overwrites every branch's own %, including rows with a hand-typed price.
                ' Clearing Fijo on % 0 makes all rows follow the general price; with % above 0,
                ' Fijo no longer matters because the % takes priority.
                r("%") = pct
                If pct = 0D Then r("Fijo") = 0
            Next
        End If
        ' Refreshes the labels and recomputes the branch prices from the new %.
        Actualizar()
    End Sub

    ''' <summary>Al editar el % o el precio de una sucursal, marca si su precio queda
    ''' fijo y recalcula la grilla.</summary>
    Private Sub SucCellEndEdit(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' A RowIndex of -1 is the header row.
        If e.RowIndex < 0 OrElse _tablaSuc Is Nothing Then Exit Sub
        Dim colName As String = dgvSuc.Columns(e.ColumnIndex).Name
        ' Goes through the bound DataRowView to reach the DataRow, whose hidden Fijo column is not
        ' visible in the grid.
        Dim drv As DataRowView = TryCast(dgvSuc.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If drv Is Nothing Then Exit Sub
        Dim r As DataRow = drv.Row
        If colName = "%" Then
            ' A % is meaningless without a cost, so it is reset to 0 and the user is told to enter
            ' the cost first.
            If Dec(r("%")) <> 0D AndAlso nudCosto.Value <= 0D Then
                MessageBox.Show("Para usar el % primero cargá el costo del servicio.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                r("%") = 0D
            End If
            ' When the % ends at 0 the row keeps its current price as fixed. For example, cost 100
            ' and % 20 gave 120; setting % to 0 leaves 120 with Fijo 1.
            If Dec(r("%")) = 0D Then r("Fijo") = If(Dec(r("Precio")) > 0D, 1, 0)
        ElseIf colName = "Precio" Then
            ' A typed price clears the % so the recompute does not overwrite it. A price of 0
            ' clears Fijo, so the row falls back to the general price.
            r("%") = 0D
            r("Fijo") = If(Dec(r("Precio")) > 0D, 1, 0)
        End If
        RecalcularPreciosSucursal()
    End Sub

    Private Sub GuardarClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Commits any cell still being edited, so its CellEndEdit logic runs before _tablaSuc is
        ' read.
        dgvSuc.EndEdit()
        Dim nombre As String = txtNombre.Text.Trim()
        Dim tipo As String = cboTipo.Text.Trim()
        If nombre = "" Then MessageBox.Show("Escribí el nombre del servicio.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : txtNombre.Focus() : Exit Sub
        ' An empty type is saved as "Otro".
        If tipo = "" Then tipo = "Otro"
        Try
            Dim idServ As Integer
            ' After a first insert in this dialog, _idCreado makes any later save update the same
            ' service instead of inserting another one.
            If _id IsNot Nothing OrElse _idCreado IsNot Nothing Then
                idServ = If(_id, _idCreado).Value
                BaseDatos.EjecutarSQL("UPDATE Servicios SET Nombre=@N, Tipo=@T, DuracionMinutos=@D, PrecioBase=@P, Costo=@C, MargenVenta=@M, Activo=@A WHERE Id=@Id", New SQLiteParameter() {BaseDatos.Param("@N", nombre), BaseDatos.Param("@T", tipo), BaseDatos.Param("@D", CInt(nudDuracion.Value)), BaseDatos.Param("@P", nudPrecioGeneral.Value), BaseDatos.Param("@C", nudCosto.Value), BaseDatos.Param("@M", nudMargenVenta.Value), BaseDatos.Param("@A", chkActivo.Checked), BaseDatos.Param("@Id", idServ)})
            Else
                BaseDatos.EjecutarSQL("INSERT INTO Servicios (Nombre, Tipo, DuracionMinutos, PrecioBase, Costo, MargenVenta, Activo) VALUES (@N, @T, @D, @P, @C, @M, @A)", New SQLiteParameter() {BaseDatos.Param("@N", nombre), BaseDatos.Param("@T", tipo), BaseDatos.Param("@D", CInt(nudDuracion.Value)), BaseDatos.Param("@P", nudPrecioGeneral.Value), BaseDatos.Param("@C", nudCosto.Value), BaseDatos.Param("@M", nudMargenVenta.Value), BaseDatos.Param("@A", chkActivo.Checked)})
                ' The new Id is taken as the highest Id with that name, right after the insert.
                idServ = Convert.ToInt32(BaseDatos.ObtenerValor("SELECT MAX(Id) FROM Servicios WHERE Nombre=@N", New SQLiteParameter() {BaseDatos.Param("@N", nombre)}))
                _idCreado = idServ
            End If

            ' Control de stock (chequera). El ajuste manual deja movimiento de auditoría.
            Dim llevaStock As Boolean = chkLlevaStock.Checked
            ' Written in a separate statement, so it covers both the insert and the update paths.
            BaseDatos.EjecutarSQL("UPDATE Servicios SET ControlaStock=@CS WHERE Id=@Id", New SQLiteParameter() {BaseDatos.Param("@CS", llevaStock), BaseDatos.Param("@Id", idServ)})
            Dim stockNuevo As Integer = CInt(nudStock.Value)
            ' For a new service _stockOriginal is 0, so any nonzero starting stock gets recorded.
            If llevaStock AndAlso stockNuevo <> _stockOriginal Then
                ' The previous stock is read from the database rather than from _stockOriginal.
                ' For example, stored 5 and new 8 record a Cantidad of 3.
                Dim stOrig As Object = BaseDatos.ObtenerValor("SELECT ISNULL(StockActual,0) FROM Servicios WHERE Id=@Id", New SQLiteParameter() {BaseDatos.Param("@Id", idServ)})
                Dim st0 As Integer = If(stOrig Is Nothing OrElse IsDBNull(stOrig), 0, Convert.ToInt32(stOrig))
                BaseDatos.EjecutarSQL("UPDATE Servicios SET StockActual=@St WHERE Id=@Id", New SQLiteParameter() {BaseDatos.Param("@St", stockNuevo), BaseDatos.Param("@Id", idServ)})
                ' Motivo distinguishes an initial stock from a later adjustment, based on whether
                ' the dialog opened an existing service.
                BaseDatos.EjecutarSQL("INSERT INTO MovimientosServicio (ServicioId, Tipo, Cantidad, StockAnterior, StockNuevo, Motivo, UsuarioId, CostoUnitario, Fecha) VALUES (@S, 'Ajuste', @C, @A, @N, @M, @U, @Co, GETDATE())", New SQLiteParameter() {BaseDatos.Param("@S", idServ), BaseDatos.Param("@C", stockNuevo - st0), BaseDatos.Param("@A", st0), BaseDatos.Param("@N", stockNuevo), BaseDatos.Param("@M", If(_id Is Nothing, "Stock inicial", "Ajuste en la ficha del servicio")), BaseDatos.Param("@U", Sesion.UsuarioId), BaseDatos.Param("@Co", nudCosto.Value)})
            End If

            ' Each branch ends with at most one price row. A row with % 0 and no fixed price gets
            ' none, so on reload it takes the general price again.
            For Each r As DataRow In _tablaSuc.Rows
                Dim sucId As Integer = Convert.ToInt32(r("SucId"))
                ' Reescribe el precio/margen de cada sucursal (evita duplicados).
                BaseDatos.EjecutarSQL("DELETE FROM ServicioPrecioSucursal WHERE ServicioId=@S AND SucursalId=@U", New SQLiteParameter() {BaseDatos.Param("@S", idServ), BaseDatos.Param("@U", sucId)})
                Dim pct As Decimal = Dec(r("%"))
                Dim pre As Decimal = Dec(r("Precio"))
                If pct <> 0D Then
                    ' The stored price is recomputed from the current cost instead of being copied
                    ' from the grid cell.
                    BaseDatos.EjecutarSQL("INSERT INTO ServicioPrecioSucursal (ServicioId, SucursalId, Porcentaje, PrecioVenta) VALUES (@S, @U, @Pc, @P)", New SQLiteParameter() {BaseDatos.Param("@S", idServ), BaseDatos.Param("@U", sucId), BaseDatos.Param("@Pc", pct), BaseDatos.Param("@P", Math.Round(nudCosto.Value * (1D + pct / 100D), 2))})
                ElseIf Dec(r("Fijo")) = 1D AndAlso pre > 0D Then
                    BaseDatos.EjecutarSQL("INSERT INTO ServicioPrecioSucursal (ServicioId, SucursalId, Porcentaje, PrecioVenta) VALUES (@S, @U, 0, @P)", New SQLiteParameter() {BaseDatos.Param("@S", idServ), BaseDatos.Param("@U", sucId), BaseDatos.Param("@P", pre)})
                End If
            Next
            ' Only reached after every write succeeds; this value is what closes the dialog and
            ' tells the caller the save worked.
            Me.DialogResult = DialogResult.OK
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar el servicio: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

    ' Lógica
    Private ReadOnly _id As Integer?
    ''' <summary>
    ''' Type names offered in the combo box; never Nothing after the constructor.
    ''' </summary>
    Private ReadOnly _tipos As List(Of String)
    ''' <summary>
    ''' Rows bound to dgvSuc, including the hidden SucId and Fijo columns; Nothing until
    ''' CargarSucursales runs.
    ''' </summary>
    Private _tablaSuc As DataTable
    ''' <summary>
    ''' Raised during the constructor's loading so the change handlers skip recalculation.
    ''' </summary>
    Private _cargando As Boolean = False
    ''' <summary>
    ''' Stock as loaded, compared on save to decide whether an adjustment movement is written.
    ''' </summary>
    Private _stockOriginal As Integer = 0
    ''' <summary>
    ''' Id from this dialog's own insert; makes later saves update instead of inserting again.
    ''' </summary>
    Private _idCreado As Integer?
End Class
