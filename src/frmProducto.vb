' Builds and runs a modal dialog that creates a new product or edits an existing one: photo,
' weight, expiry, cost, list prices, and per-branch minimum, critical and price. The constructor
' lays out the controls in Construir and fills the category and supplier combos. It then either
' loads the stored row and its branch rows, or proposes the next numeric code with a default
' branch grid, and finally computes the Costo Bien. Costo Bien is kept in _costoBien, and every
' sale price, general and per branch, is derived from it; changes to cost, supplier, the formula
' checkbox and the general % all go through ActualizarCostoAcuerdoFicha. Saving sums branch values
' into the product totals, copies the first branch price into the three list prices, then writes
' the product, the branch rows and a price-history entry before closing with OK.
Imports System.Data.SQLite
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Public Class frmProducto

    ''' <summary>
    ''' Nothing means the form is creating a product; a value means it edits that product Id. It is
    ''' fixed at construction and decides the title, whether a code is suggested, whether stored
    ''' branch rows are read, and whether saving runs an UPDATE or an INSERT.
    ''' </summary>
    Private ReadOnly _id As Integer?

    ''' <summary>
    ''' Holds either the PNG bytes of a photo chosen in this session or the raw bytes read from the
    ''' Foto column. Nothing is sent as NULL by ParametrosProducto, which is how Quitar foto clears
    ''' a stored image on the next save.
    ''' </summary>
    Private _fotoBytes As Byte()

    ''' <summary>
    ''' Last Costo Bien computed by ActualizarCostoAcuerdoFicha. RecalcularPreciosSucursal,
    ''' StockSucCellEndEdit, CargarStockSucursales and GuardarStockSucursales all multiply it by a
    ''' branch %, so it must be current before they run.
    ''' </summary>
    Private _costoBien As Decimal = 0
    ''' <summary>
    ''' Holds the tooltip attached to chkAplicarFormula in Construir for as long as the form lives.
    ''' </summary>
    Private ReadOnly _tips As New ToolTip()

    ''' <summary>
    ''' id selects the mode. With a value, the stored product is loaded; with Nothing, a code is
    ''' suggested and the branch grid is filled with defaults.
    ''' </summary>
    Public Sub New(ByVal id As Integer?)
        _id = id
        Text = If(id.HasValue, "Editar producto", "Nuevo producto")
        ShowIcon = False
        Controles.AdaptarPantalla(Me)
        ClientSize = New Size(1080, 700)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        BackColor = Color.FromArgb(248, 250, 252)
        Font = New Font("Segoe UI", 9.0F)

        ' Construir must create every control before CargarCombos binds the combos, and the combos
        ' must be bound before CargarProducto selects values in them.
        Construir()
        ' Binding the supplier combo raises SelectedIndexChanged, which already runs one Costo
        ' Bien recalculation against the blank row.
        CargarCombos()

        If id.HasValue Then
            ' CargarProducto also recomputes Costo Bien and builds the branch grid itself, so the
            ' edit path needs nothing else here.
            CargarProducto(id.Value)
        Else
            ' Código automático sugerido
            txtCodigo.Text = SugerirCodigo()
            ' Cargar stock por sucursal (vacío)
            CargarStockSucursales()
        End If

        ' Mostrar el Costo Bien = Costo + % fijo de la fórmula del proveedor.
        ' Los precios de venta se calculan sobre este Costo Bien.
        ActualizarCostoAcuerdoFicha(Nothing, Nothing)
    End Sub

    ' Sugiere el próximo código correlativo (mayor código numérico existente + 1).
    Private Function SugerirCodigo() As String
        ' Codigo is read as text, so every code is scanned and non-numeric ones are skipped.
        ' Example: codes '7', 'A12' and ' 15 ' give a maximum of 15 and suggest '16'. With no
        ' rows, or if the query fails, the result is '1'.
        Try
            Dim dt = BaseDatos.ObtenerTabla("SELECT Codigo FROM Productos")
            Dim max As Integer = 0
            For Each row As DataRow In dt.Rows
                Dim n As Integer
                If Integer.TryParse(Convert.ToString(row("Codigo")).Trim(), n) AndAlso n > max Then max = n
            Next
            Return (max + 1).ToString()
        Catch
            Return "1"
        End Try
    End Function

    ''' <summary>
    ''' Creates every control and wires its events before any data is loaded. Handlers attached here
    ''' fire again while data loads and can also fire before later controls exist, which is why the
    ''' handlers check their fields for Nothing.
    ''' </summary>
    Private Sub Construir()
        Dim header As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 56,
            .BackColor = Color.FromArgb(8, 37, 67),
            .Padding = New Padding(18, 8, 18, 8)
        }
        header.Controls.Add(New Label With {
            .Text = If(_id.HasValue, "Ficha de producto", "Nuevo producto"),
            .Dock = DockStyle.Fill,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 16.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft
        })

        Dim principal As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(18),
            .BackColor = Color.FromArgb(248, 250, 252)
        }
        ' The left column has a fixed 250 px for the photo, the flags and the price block; the
        ' right column takes the rest of the width.
        principal.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 250.0F))
        principal.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        Dim izquierda As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .Margin = New Padding(0, 0, 14, 0)
        }

        Dim fotoPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = True,
            .BackColor = Color.White,
            .Padding = New Padding(14)
        }

        ' Shared width for the stacked left-column items so that the picture, buttons and price
        ' group line up.
        Dim w As Integer = 212
        Dim lblFoto As New Label With {
            .Text = "Foto del producto",
            .AutoSize = False,
            .Width = w,
            .Height = 24,
            .Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(20, 45, 75),
            .Margin = New Padding(0, 0, 0, 6)
        }

        picFoto = New PictureBox With {
            .Width = w,
            .Height = 150,
            .BorderStyle = BorderStyle.FixedSingle,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.FromArgb(240, 240, 240),
            .Margin = New Padding(0, 0, 0, 8)
        }

        ' Runs after picFoto exists with its 212x150 size, so the placeholder bitmap matches that
        ' size rather than the 210 fallback.
        MostrarPlaceholder()

        Dim btnFoto As New Button With {
            .Text = "Cargar foto...",
            .Width = w,
            .Height = 32,
            .BackColor = Color.FromArgb(0, 140, 190),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Margin = New Padding(0, 0, 0, 6)
        }
        btnFoto.FlatAppearance.BorderSize = 0

        Dim btnQuitarFoto As New Button With {
            .Text = "Quitar foto",
            .Width = w,
            .Height = 30,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(140, 50, 50),
            .Margin = New Padding(0, 0, 0, 10)
        }
        btnQuitarFoto.FlatAppearance.BorderColor = Color.FromArgb(220, 180, 180)

        ' Both handlers keep picFoto.Image and _fotoBytes in step; the bytes, not the picture, are
        ' what gets saved.
        AddHandler btnFoto.Click, AddressOf CargarFotoClick
        AddHandler btnQuitarFoto.Click, AddressOf QuitarFotoClick

        chkActivo = New CheckBox With {
            .Text = "Producto activo",
            .AutoSize = True,
            .Checked = True,
            .ForeColor = Color.FromArgb(20, 45, 75),
            .Margin = New Padding(0, 2, 0, 2)
        }

        chkFraccionable = New CheckBox With {
            .Text = "Se puede fraccionar (bolsa)",
            .AutoSize = True,
            .Checked = False,
            .ForeColor = Color.FromArgb(20, 45, 75),
            .Margin = New Padding(0, 2, 0, 2)
        }

        chkFavorito = New CheckBox With {
            .Text = "Favorito (aparece en el POS)",
            .AutoSize = True,
            .Checked = False,
            .ForeColor = Color.FromArgb(21, 101, 192),
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .Margin = New Padding(0, 2, 0, 2)
        }

        ' Checked by default, so a new product applies the supplier's formula unless the user
        ' clears it; the stored AplicarFormula value overrides this when editing.
        chkAplicarFormula = New CheckBox With {
            .Text = "Aplicar fórmula del proveedor",
            .AutoSize = True,
            .Checked = True,
            .ForeColor = Color.FromArgb(21, 101, 192),
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .Margin = New Padding(0, 2, 0, 0)
        }
        ' Toggling recomputes Costo Bien, and through it the general list prices and every branch
        ' price. This fires harmlessly during construction because the method exits while
        ' lblCostoBienFicha is Nothing.
        AddHandler chkAplicarFormula.CheckedChanged, AddressOf ActualizarCostoAcuerdoFicha
        ' Única visible en la ficha (sobre su casilla).
        _tips.SetToolTip(chkAplicarFormula,
            "Tildado: el Costo Bien se calcula aplicando la fórmula/acuerdo del proveedor al Costo." & vbCrLf &
            "Destildado: el Costo Bien es el Costo puro (sin acuerdo)." & vbCrLf &
            "Los precios de venta se calculan sobre el Costo Bien.")

        ' Texto explicativo debajo (no mueve el bloque de precios).
        Dim lblFormulaInfo As New Label With {
            .Text = "Tildado = costo con el acuerdo del proveedor. Destildado = costo puro.",
            .AutoSize = True,
            .ForeColor = Color.FromArgb(120, 130, 145),
            .Font = New Font("Segoe UI", 7.75F, FontStyle.Italic),
            .Margin = New Padding(0, 0, 0, 8)
        }

        ' === Lista de precio: Costo Bien + % + Precio de venta (ficha limpia) ===
        Dim grpListaPrecio As New GroupBox With {
            .Text = "Lista de precio",
            .Width = w,
            .Height = 134,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .Padding = New Padding(8),
            .BackColor = Color.White,
            .Margin = New Padding(0, 0, 0, 0)
        }

        ' ActualizarCostoAcuerdoFicha uses this label as its readiness check: until it is created,
        ' the method returns immediately.
        lblCostoBienFicha = New Label With {
            .Dock = DockStyle.Top,
            .Height = 22,
            .Text = "Costo Bien: $ 0,00",
            .Font = New Font("Segoe UI Semibold", 9.5F),
            .ForeColor = Color.FromArgb(0, 120, 190)
        }

        Dim pnlPctMargen As New Panel With {
            .Dock = DockStyle.Top,
            .Height = 34,
            .BackColor = Color.White
        }
        pnlPctMargen.Controls.Add(New Label With {
            .Text = "% general:",
            .Location = New Point(0, 9),
            .AutoSize = True,
            .ForeColor = Color.FromArgb(20, 45, 75),
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        })
        ' General % over Costo Bien, from 0 to 100000 with two decimals. Zero has a meaning: it
        ' leaves Efectivo, Tarjeta and Mayorista untouched in ActualizarCostoAcuerdoFicha and
        ' saves AutoPrecioVenta as false.
        nudMargenVenta = New NumericUpDown With {
            .Location = New Point(104, 6),
            .Width = 84,
            .DecimalPlaces = 2,
            .Minimum = 0D,
            .Maximum = 100000D,
            .Value = 0D,
            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
            .TextAlign = HorizontalAlignment.Right
        }
        ' Changing the general % also overwrites the % of every branch row before the prices are
        ' recomputed.
        AddHandler nudMargenVenta.ValueChanged, AddressOf MargenGeneralChanged
        pnlPctMargen.Controls.Add(nudMargenVenta)

        lblPrecioVentaFicha = New Label With {
            .Dock = DockStyle.Top,
            .Height = 44,
            .AutoSize = False,
            .Text = "Precio de venta: $ 0,00",
            .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(22, 101, 52)
        }

        ' Orden Bien: precio de venta arriba, luego % general y Costo Bien
        grpListaPrecio.Controls.Add(lblPrecioVentaFicha)
        grpListaPrecio.Controls.Add(pnlPctMargen)
        grpListaPrecio.Controls.Add(lblCostoBienFicha)

        fotoPanel.Controls.Add(lblFoto)
        fotoPanel.Controls.Add(picFoto)
        fotoPanel.Controls.Add(btnFoto)
        fotoPanel.Controls.Add(btnQuitarFoto)
        fotoPanel.Controls.Add(chkActivo)
        fotoPanel.Controls.Add(chkFraccionable)
        fotoPanel.Controls.Add(chkFavorito)
        fotoPanel.Controls.Add(chkAplicarFormula)
        fotoPanel.Controls.Add(lblFormulaInfo)
        fotoPanel.Controls.Add(grpListaPrecio)

        izquierda.Controls.Add(fotoPanel)

        ' Derecha: datos arriba + stock abajo (ambos a todo el ancho)
        Dim panelDerecha As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2,
            .BackColor = Color.FromArgb(248, 250, 252)
        }
        panelDerecha.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        panelDerecha.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        ' Fila arriba: datos
        panelDerecha.RowStyles.Add(New RowStyle(SizeType.Absolute, 280.0F))
        ' Fila abajo: stock (ocupa las dos columnas)
        panelDerecha.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))


        ' For a new product, GuardarClick recomputes the code just before saving, so the value
        ' shown here is only a preview.
        txtCodigo = New TextBox
        ' Código generado automáticamente: no se edita desde la ficha
        txtCodigo.ReadOnly = True
        txtCodigo.TabStop = False
        txtCodigo.BackColor = Color.FromArgb(238, 242, 246)
        txtCodigo.ForeColor = Color.FromArgb(90, 100, 115)
        txtDescripcion = New TextBox
        cboCategoria = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cboProveedor = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        txtUnidad = New TextBox With {.Text = "Unidad"}
        nudPeso = CrearPeso()
        ' Unidad de peso: el usuario elige kg o g; internamente siempre se guarda en kg.
        cboPesoUnidad = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 52}
        ' Index 0 selects kg, which matches the 3 decimals CrearPeso starts with.
        cboPesoUnidad.Items.AddRange(New Object() {"kg", "g"})
        cboPesoUnidad.SelectedIndex = 0
        ' Switching the unit only changes the display precision: 0 decimals for grams, 3 for kg.
        ' The number typed is not converted; PesoEnKg reads it according to the unit selected at
        ' save time.
        AddHandler cboPesoUnidad.SelectedIndexChanged, Sub()
                                                           nudPeso.DecimalPlaces = If(Convert.ToString(cboPesoUnidad.SelectedItem) = "g", 0, 3)
                                                       End Sub
        txtCodigoBarra = New TextBox
        txtCodigoJuguete = New TextBox
        ' El código de juguete solo aplica al rubro Juguetes: deshabilitado para el resto.
        AddHandler cboCategoria.SelectedIndexChanged, Sub() ActualizarCampoJuguete()
        chkTieneVto = New CheckBox With {.Text = "Sí, tiene vencimiento", .AutoSize = False}
        dtpVto = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Enabled = False}
        ' The date is editable only while the box is checked, and ParametrosProducto sends NULL
        ' for FechaVencimiento when it is not checked.
        AddHandler chkTieneVto.CheckedChanged, Sub() dtpVto.Enabled = chkTieneVto.Checked
        nudCosto = CrearMoneda()
        ' Read-only mirror of _costoBien in N2 format, refreshed together with the label in the
        ' left column.
        txtCostoBien = New TextBox With {
            .ReadOnly = True,
            .TabStop = False,
            .Text = "0,00",
            .TextAlign = HorizontalAlignment.Right,
            .BackColor = Color.FromArgb(232, 244, 251),
            .ForeColor = Color.FromArgb(0, 90, 150),
            .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)
        }
        ' These three feed PrecioEfectivo, PrecioTarjeta and PrecioMayorista. A general % above 0
        ' keeps them equal to the computed sale price, and GuardarClick finally overwrites all
        ' three with the first branch price.
        nudEfectivo = CrearMoneda()
        nudTarjeta = CrearMoneda()
        nudMayorista = CrearMoneda()

        ' nudStock, nudMinimo and nudCritico hold the Productos totals. GuardarClick replaces them
        ' with sums over the branch grid, so the values loaded into them are shown but not saved
        ' as loaded.
        nudStock = CrearEntero()
        nudMinimo = CrearEntero()
        nudCritico = CrearEntero()
        nudAgregar = CrearEntero()
        nudResultado = CrearEntero()
        txtMotivoStock = New TextBox

        ' Stock controlado sólo por mov_stock: el campo queda bloqueado.
        nudStock.Enabled = False
        ' nudResultado is display-only and is kept equal to nudStock plus nudAgregar by
        ' ActualizarResultadoStock.
        nudResultado.ReadOnly = True
        nudResultado.TabStop = False
        nudResultado.BackColor = Color.FromArgb(232, 244, 251)
        nudResultado.ForeColor = Color.FromArgb(0, 90, 150)
        nudResultado.Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold)
        ' Either operand changing refreshes the result, including the SetNud calls made while
        ' loading and saving.
        AddHandler nudStock.ValueChanged, AddressOf ActualizarResultadoStock
        AddHandler nudAgregar.ValueChanged, AddressOf ActualizarResultadoStock


        ' Defaults of 5 and 2 match the defaults given to branches that have no stored row.
        nudMinimo.Value = 5
        nudCritico.Value = 2

        ' CrearGrupoDatos only places controls created above, so it must run after them;
        ' CrearGrupoStock creates dgvStockSuc itself.
        Dim datos As Control = CrearGrupoDatos()
        panelDerecha.Controls.Add(datos, 0, 0)
        panelDerecha.SetColumnSpan(datos, 2)           ' arriba: ocupa todo el ancho
        ' Stock y precio por sucursal (ProductoStockSucursal) — soporta N sucursales.
        Dim grpStock As Control = CrearGrupoStock()
        panelDerecha.Controls.Add(grpStock, 0, 1)
        panelDerecha.SetColumnSpan(grpStock, 2)        ' abajo: ocupa todo el ancho

        ' Mantener alineados el precio de venta de cada sucursal y el Costo Bien al
        ' modificar el Costo del producto o el proveedor.
        AddHandler nudCosto.ValueChanged, AddressOf ActualizarCostoAcuerdoFicha
        ' Binding and selecting the supplier while loading also raises this event, so Costo Bien
        ' is recomputed during loading as well as on user edits.
        AddHandler cboProveedor.SelectedIndexChanged, AddressOf ActualizarCostoAcuerdoFicha

        principal.Controls.Add(izquierda, 0, 0)
        principal.Controls.Add(panelDerecha, 1, 0)

        Dim footer As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .Height = 58,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(18, 10, 18, 10),
            .BackColor = Color.FromArgb(245, 248, 250)
        }

        Dim btnGuardar As New Button With {
            .Text = "Guardar",
            .Width = 118,
            .Height = 34,
            .BackColor = Color.FromArgb(0, 140, 190),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }

        Dim btnCancelar As New Button With {
            .Text = "Cancelar",
            .Width = 118,
            .Height = 34,
            .FlatStyle = FlatStyle.Flat
        }

        AddHandler btnGuardar.Click, AddressOf GuardarClick
        ' Setting DialogResult on a modal form closes it without writing anything.
        AddHandler btnCancelar.Click, Sub()
                                          DialogResult = DialogResult.Cancel
                                      End Sub

        footer.Controls.Add(btnGuardar)
        footer.Controls.Add(btnCancelar)

        ' principal (Fill) is added before footer (Bottom) and header (Top). Docking gives the
        ' edge strips their space first, and the filled area takes what remains.
        Controls.Add(principal)
        Controls.Add(footer)
        Controls.Add(header)

        ' Enter triggers Guardar and Esc triggers Cancelar anywhere on the form.
        AcceptButton = btnGuardar
        CancelButton = btnCancelar
    End Sub

    ''' <summary>
    ''' Builds a 6-row, 4-column grid where each row holds two label/control pairs, one on the left
    ''' and one on the right.
    ''' </summary>
    Private Function CrearGrupoDatos() As Control
        Dim grp As New GroupBox With {
            .Text = "Datos principales",
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .Padding = New Padding(12),
            .Margin = New Padding(0, 0, 0, 10),
            .BackColor = Color.White
        }
        Dim grid As TableLayoutPanel = CrearGrid(6)  ' +1 fila para código de juguete

        AgregarCampo(grid, 0, 0, "Código", txtCodigo)
        AgregarCampo(grid, 0, 1, "Descripción", txtDescripcion)
        AgregarCampo(grid, 1, 0, "Rubro", cboCategoria)
        AgregarCampo(grid, 1, 1, "Proveedor", cboProveedor)
        ' Peso: valor numérico + unidad (kg / g) para pesos chicos (g) o grandes (kg).
        AgregarCampo(grid, 2, 0, "Unidad", txtUnidad)
        ' The weight value and its unit share one cell: the unit combo is docked right at 52 px,
        ' and the number fills the rest.
        Dim pnlPeso As New Panel With {.Height = 24}
        cboPesoUnidad.Dock = DockStyle.Right
        nudPeso.Dock = DockStyle.Fill
        pnlPeso.Controls.Add(nudPeso)
        pnlPeso.Controls.Add(cboPesoUnidad)
        AgregarCampo(grid, 2, 1, "Peso", pnlPeso)
        AgregarCampo(grid, 3, 0, "Código barra", txtCodigoBarra)
        AgregarCampo(grid, 3, 1, "¿Vence?", chkTieneVto)
        AgregarCampo(grid, 4, 0, "Fecha vto", dtpVto)
        AgregarCampo(grid, 4, 1, "Costo", nudCosto)
        AgregarCampo(grid, 5, 0, "Costo Bien", txtCostoBien)
        AgregarCampo(grid, 5, 1, "Cód. juguete", txtCodigoJuguete)

        grp.Controls.Add(grid)
        ' Called once the field is placed, so the toy code starts disabled while the blank
        ' category row is selected.
        ActualizarCampoJuguete()
        Return grp
    End Function

    ' True si el rubro elegido es Juguetes (case-insensitive, contiene "juguete").
    Private Function EsRubroJuguete() As Boolean
        ' Guards against calls made before Construir creates the combo. The match uses the
        ' displayed text: 'Juguetes' qualifies, while the blank first row and any name without
        ' 'juguete' do not.
        If cboCategoria Is Nothing Then Return False
        Dim rubro As String = cboCategoria.Text
        Return Not String.IsNullOrEmpty(rubro) AndAlso rubro.ToLowerInvariant().Contains("juguete")
    End Function

    ' Habilita/deshabilita el campo Código de juguete según el rubro.
    Private Sub ActualizarCampoJuguete()
        ' Category changes can fire before txtCodigoJuguete exists, during construction and
        ' binding.
        If txtCodigoJuguete Is Nothing Then Return
        Dim esJuguete As Boolean = EsRubroJuguete()
        txtCodigoJuguete.Enabled = esJuguete
        If esJuguete Then
            txtCodigoJuguete.BackColor = Color.White
        Else
            ' Clearing the text means that any non-toy category saves an empty CodigoJuguete. A
            ' code typed before switching category is lost.
            txtCodigoJuguete.Text = ""
            txtCodigoJuguete.BackColor = Color.FromArgb(238, 242, 246)
        End If
    End Sub

    ''' <summary>
    ''' Lays out the cost and the three list prices as two label/control pairs per row in a 2-row
    ''' grid.
    ''' </summary>
    Private Function CrearGrupoPrecios() As Control
        Dim grp As New GroupBox With {
            .Text = "Precios",
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .Padding = New Padding(12),
            .Margin = New Padding(0, 0, 0, 10),
            .BackColor = Color.White
        }
        Dim grid As TableLayoutPanel = CrearGrid(2)

        AgregarCampo(grid, 0, 0, "Costo", nudCosto)
        AgregarCampo(grid, 0, 1, "Efectivo", nudEfectivo)
        AgregarCampo(grid, 1, 0, "Tarjeta", nudTarjeta)
        AgregarCampo(grid, 1, 1, "Mayorista", nudMayorista)

        grp.Controls.Add(grid)
        Return grp
    End Function

    ''' <summary>
    ''' Wraps the per-branch grid with a hint line above it. The grid columns come from the
    ''' DataTable built in CargarStockSucursales.
    ''' </summary>
    Private Function CrearGrupoStock() As Control
        Dim grp As New GroupBox With {
            .Text = "Stock y precio por sucursal",
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .Padding = New Padding(12),
            .Margin = New Padding(0, 0, 0, 10),
            .BackColor = Color.White
        }

        Dim lblHint As New Label With {
            .Dock = DockStyle.Top,
            .Height = 22,
            .Text = "Editá el stock, mínimo y crítico de cada sucursal. Queda registrado el movimiento.",
            .ForeColor = Color.FromArgb(110, 120, 135),
            .Font = New Font("Segoe UI", 8.0F, FontStyle.Italic)
        }

        ' Rows come only from the bound table because users cannot add or delete rows. Selection
        ' is by cell so that single values can be edited.
        dgvStockSuc = New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.CellSelect,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .EnableHeadersVisualStyles = False,
            .Font = New Font("Segoe UI", 9.0F)
        }
        dgvStockSuc.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(30, 41, 59)
        dgvStockSuc.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgvStockSuc.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)

        AddHandler dgvStockSuc.DataBindingComplete, AddressOf EstiloColumnasStockSuc
        ' The Fill grid is added before the Top label, so the label keeps its 22 px strip and the
        ' grid takes the rest.
        grp.Controls.Add(dgvStockSuc)
        grp.Controls.Add(lblHint)
        Return grp
    End Function

    ''' <summary>
    ''' Columns alternate between labels (fixed 92 px) and controls (50% each of the remaining
    ''' width). Each row is a fixed 38 px, so filas also sets the grid's height.
    ''' </summary>
    Private Function CrearGrid(filas As Integer) As TableLayoutPanel
        Dim grid As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = filas,
            .BackColor = Color.White
        }
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        ' One fixed-height RowStyle per requested row; rows beyond filas would get no style.
        For i As Integer = 0 To filas - 1
            grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        Next
        Return grid
    End Function

    ''' <summary>
    ''' par selects the side: 0 puts the label and control in columns 0 and 1, and any other value
    ''' puts them in columns 2 and 3. Example: AgregarCampo(grid, 2, 1, "Peso", pnlPeso) places the
    ''' label in column 2 and the panel in column 3 of row 2.
    ''' </summary>
    Private Sub AgregarCampo(grid As TableLayoutPanel, fila As Integer, par As Integer, etiqueta As String, control As Control)
        Dim colLabel As Integer = If(par = 0, 0, 2)
        Dim colControl As Integer = If(par = 0, 1, 3)

        grid.Controls.Add(New Label With {
            .Text = etiqueta,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(20, 45, 75),
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        }, colLabel, fila)

        ' Anchoring left and right stretches the control across its cell, and the 7 px top and
        ' bottom margins place a single-line control inside the 38 px row.
        control.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        control.Margin = New Padding(0, 7, 8, 7)
        ' Replaces the bold font the control would otherwise take from the GroupBox. It also
        ' replaces any font set when the control was created, such as the bold one on
        ' txtCostoBien.
        control.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        grid.Controls.Add(control, colControl, fila)
    End Sub

    ''' <summary>
    ''' Minimum keeps the NumericUpDown default of 0, so negative amounts cannot be entered; SetNud
    ''' clamps values loaded from the database into 0..999,999,999.
    ''' </summary>
    Private Function CrearMoneda() As NumericUpDown
        Return New NumericUpDown With {
            .DecimalPlaces = 2,
            .Maximum = 999999999,
            .ThousandsSeparator = True,
            .TextAlign = HorizontalAlignment.Right
        }
    End Function

    ' Peso del producto: hasta 3 decimales (ej. 15,500 kg o 500,000 g) para aceptar
    ' unidades chicas. La unidad (kg / g) la fija cboPesoUnidad; internamente siempre
    ' se guarda en kg. Conviene subir el tope porque en gramos el número es grande.
    Private Function CrearPeso() As NumericUpDown
        ' A maximum of 999,999 allows up to 999.999 kg when the unit is grams.
        Return New NumericUpDown With {
            .DecimalPlaces = 3,
            .Maximum = 999999,
            .ThousandsSeparator = True,
            .TextAlign = HorizontalAlignment.Right
        }
    End Function

    ' Convierte el peso ingresado (en la unidad elegida: kg o g) a kg para guardar.
    Private Function PesoEnKg() As Decimal
        ' Example: 500 entered as g gives 0.5 kg, and 1234 g gives 1.234 kg; a value entered as kg
        ' is returned unchanged.
        If cboPesoUnidad IsNot Nothing AndAlso Convert.ToString(cboPesoUnidad.SelectedItem) = "g" Then
            Return Math.Round(nudPeso.Value / 1000D, 3)
        End If
        Return nudPeso.Value
    End Function

    ''' <summary>
    ''' Integer counts from 0 to 999,999; decimal places stay at the default of 0.
    ''' </summary>
    Private Function CrearEntero() As NumericUpDown
        Return New NumericUpDown With {
            .Maximum = 999999,
            .Minimum = 0,
            .TextAlign = HorizontalAlignment.Right
        }
    End Function


    ''' <summary>
    ''' Only active categories and suppliers are offered, ordered by name, each with a blank first
    ''' row added by ConfigurarCombo.
    ''' </summary>
    Private Sub CargarCombos()
        ConfigurarCombo(cboCategoria, BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Categorias WHERE Activa=1 ORDER BY Nombre"))
        ConfigurarCombo(cboProveedor, BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Proveedores WHERE Activo=1 ORDER BY Nombre"))

    End Sub

    ''' <summary>
    ''' Inserts a blank row with a NULL Id at index 0 so that 'none' can be selected; ValorCombo
    ''' turns that row into DBNull for the database.
    ''' </summary>
    Private Sub ConfigurarCombo(combo As ComboBox, dt As DataTable)
        Dim vacio = dt.NewRow()
        vacio("Id") = DBNull.Value
        vacio("Texto") = ""
        dt.Rows.InsertAt(vacio, 0)
        combo.DataSource = dt
        combo.ValueMember = "Id"
        combo.DisplayMember = "Texto"
    End Sub

    ''' <summary>
    ''' If no row has this Id, the method returns early, so the branch grid is not filled and only
    ''' the constructor's final recalculation runs.
    ''' </summary>
    Private Sub CargarProducto(id As Integer)
        Dim dt = BaseDatos.ObtenerTabla("SELECT * FROM Productos WHERE Id=@Id", BaseDatos.Param("@Id", id))
        If dt.Rows.Count = 0 Then Exit Sub
        Dim r = dt.Rows(0)
        txtCodigo.Text = Controles.ValorTexto(r("Codigo"), "")
        txtDescripcion.Text = Controles.ValorTexto(r("Descripcion"), "")
        SeleccionarCombo(cboCategoria, r("CategoriaId"))
        SeleccionarCombo(cboProveedor, r("ProveedorId"))
        txtUnidad.Text = Controles.ValorTexto(r("Unidad"), "Unidad")
        ' El peso se guarda en kg: si cae por debajo de 1 kg lo mostramos en gramos.
        Dim pesoGuardado As Decimal = ValorDecimalSeguro(r("Peso"))
        ' Stored weights strictly between 0 and 1 kg switch the form to grams: 0.25 kg shows as
        ' 250 g. Zero and anything from 1 kg up stay in kg. The unit is set first, so its handler
        ' adjusts the decimals before the value arrives.
        If pesoGuardado > 0D AndAlso pesoGuardado < 1D Then
            cboPesoUnidad.SelectedItem = "g"
            ' Math.Min keeps the value within Maximum, because NumericUpDown throws when Value is
            ' assigned outside its range.
            nudPeso.Value = Math.Min(Math.Round(pesoGuardado * 1000D, 0), nudPeso.Maximum)
        Else
            cboPesoUnidad.SelectedItem = "kg"
            nudPeso.Value = Math.Min(pesoGuardado, nudPeso.Maximum)
        End If
        txtCodigoBarra.Text = Controles.ValorTexto(r("CodigoBarra"), "")
        ' Columns.Contains lets this load rows from a Productos table without these optional
        ' columns; controls then keep their defaults.
        If dt.Columns.Contains("CodigoJuguete") Then
            txtCodigoJuguete.Text = Controles.ValorTexto(r("CodigoJuguete"), "")
        End If
        ' Runs after the stored toy code is written, so for a non-toy category that code is
        ' cleared from the field and saved empty.
        ActualizarCampoJuguete()
        If dt.Columns.Contains("Fraccionable") AndAlso Not IsDBNull(r("Fraccionable")) Then
            chkFraccionable.Checked = Convert.ToBoolean(r("Fraccionable"))
        End If
        If dt.Columns.Contains("Favorito") AndAlso Not IsDBNull(r("Favorito")) Then
            chkFavorito.Checked = Convert.ToBoolean(r("Favorito"))
        End If
        If dt.Columns.Contains("TieneVencimiento") AndAlso Not IsDBNull(r("TieneVencimiento")) Then
            chkTieneVto.Checked = Convert.ToBoolean(r("TieneVencimiento"))
        End If
        ' A date is applied only if the column exists, is not NULL and parses as text into a Date;
        ' otherwise the picker keeps its current value.
        Dim fechaVto As Date
        If dt.Columns.Contains("FechaVencimiento") AndAlso Not IsDBNull(r("FechaVencimiento")) AndAlso Date.TryParse(Convert.ToString(r("FechaVencimiento")), fechaVto) Then
            dtpVto.Value = fechaVto
        End If
        ' Set explicitly because no CheckedChanged fires when the stored flag equals the
        ' checkbox's current state.
        dtpVto.Enabled = chkTieneVto.Checked
        SetNud(nudCosto, ValorDecimalSeguro(r("Costo")))
        SetNud(nudEfectivo, ValorDecimalSeguro(r("PrecioEfectivo")))
        SetNud(nudTarjeta, ValorDecimalSeguro(r("PrecioTarjeta")))
        SetNud(nudMayorista, ValorDecimalSeguro(r("PrecioMayorista")))

        ' StockActual is shown here but recomputed from the branch grid in GuardarClick before
        ' saving.
        SetNud(nudStock, Controles.ValorEntero(r("StockActual"), 0))

        SetNud(nudMinimo, Controles.ValorEntero(r("StockMinimo"), 5))
        SetNud(nudCritico, Controles.ValorEntero(r("StockCritico"), 2))

        chkActivo.Checked = Convert.ToBoolean(r("Activo"))
        If dt.Columns.Contains("AplicarFormula") AndAlso Not IsDBNull(r("AplicarFormula")) Then
            chkAplicarFormula.Checked = Convert.ToBoolean(r("AplicarFormula"))
        End If
        If dt.Columns.Contains("MargenVenta") AndAlso Not IsDBNull(r("MargenVenta")) Then
            SetNud(nudMargenVenta, ValorDecimalSeguro(r("MargenVenta")))
        End If

        ' The stored blob is kept as-is and saved again unchanged unless a new photo is chosen or
        ' the photo is removed.
        If dt.Columns.Contains("Foto") AndAlso Not IsDBNull(r("Foto")) Then
            _fotoBytes = DirectCast(r("Foto"), Byte())
            Dim imgFoto = ObtenerImagenDesdeBytes(_fotoBytes)
            ' If the bytes do not decode, the placeholder stays on screen while _fotoBytes still
            ' holds the stored bytes.
            If imgFoto IsNot Nothing Then picFoto.Image = imgFoto
        End If

        ' Costo Bien sugerido (costo + acuerdo de compra) y stock por sucursal
        ActualizarCostoAcuerdoFicha(Nothing, Nothing)
        ' Runs after the recalculation so that branch rows with a % are priced from the loaded
        ' Costo Bien.
        CargarStockSucursales()

    End Sub

    ''' <summary>
    ''' NULL ids are skipped, which leaves the blank row chosen by binding selected.
    ''' </summary>
    Private Sub SeleccionarCombo(combo As ComboBox, valor As Object)
        If valor Is Nothing OrElse valor Is DBNull.Value Then Exit Sub
        combo.SelectedValue = valor
    End Sub

    ''' <summary>
    ''' The file stays open only inside the Using block, and picFoto receives its own Bitmap copy,
    ''' so neither the file nor the disposed images stay referenced.
    ''' </summary>
    Private Sub CargarFotoClick(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Title = "Seleccionar foto del producto"
            dlg.Filter = "Imágenes (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp"

            If dlg.ShowDialog() <> DialogResult.OK Then Exit Sub

            Try
                Using imgOriginal = Image.FromFile(dlg.FileName)
                    ' Images are shrunk to fit inside 720x540 with their aspect ratio kept;
                    ' smaller ones are only copied.
                    Using imgRedim = RedimensionarImagen(imgOriginal, 720, 540)
                        ' The previous image is disposed only after the new one is assigned, so
                        ' the PictureBox never paints a disposed image; this also releases the
                        ' placeholder bitmap.
                        Dim imgAnterior = picFoto.Image
                        picFoto.Image = New Bitmap(imgRedim)
                        If imgAnterior IsNot Nothing Then imgAnterior.Dispose()
                        Using ms As New MemoryStream()
                            ' Stored as PNG whatever the source format, and these bytes are what
                            ' GuardarClick writes to Foto.
                            imgRedim.Save(ms, ImageFormat.Png)
                            _fotoBytes = ms.ToArray()
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' Failures while opening or resizing leave the previous picture and _fotoBytes
                ' untouched.
                MessageBox.Show("No se pudo cargar la foto: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Clearing _fotoBytes makes the next save write NULL to Foto; the placeholder is redrawn after
    ''' the old image is released.
    ''' </summary>
    Private Sub QuitarFotoClick(sender As Object, e As EventArgs)
        _fotoBytes = Nothing
        Dim imgAnterior = picFoto.Image
        picFoto.Image = Nothing
        If imgAnterior IsNot Nothing Then imgAnterior.Dispose()
        MostrarPlaceholder()
    End Sub


    ''' <summary>
    ''' KeyPress filter that lets digits and control keys such as Backspace through and discards any
    ''' other character.
    ''' </summary>
    Private Sub SoloNumeros(sender As Object, e As KeyPressEventArgs)
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    ' ---------------------------------------------------------------------------
    '  COSTO BIEN + FÓRMULA DEL PROVEEDOR (ficha muestra el Costo Bien, no margen)
    '  Costo Bien = Costo + % fijo de la fórmula del proveedor. Los precios de
    '  venta se calculan sobre el Costo Bien. Sin fórmula/acuerdo -> Costo puro.
    '  Ej.: Costo 100 + fórmula 45,94% -> Costo Bien 145,94.
    ' ---------------------------------------------------------------------------
    ' Recalcula el Costo Bien = Costo + % fórmula proveedor y actualiza los precios
    ' de venta sobre ese Costo Bien. Si se destilda la fórmula queda el Costo puro.
    ' Se llama al modificar el costo, el proveedor, la casilla de fórmula o el % general.
    Private Sub ActualizarCostoAcuerdoFicha(sender As Object, e As EventArgs)
        ' Also serves as a readiness check: the method can fire from the checkbox, the cost or the
        ' supplier before Construir has finished.
        If lblCostoBienFicha Is Nothing Then Exit Sub
        Dim costo As Decimal = nudCosto.Value
        Dim costoBien As Decimal = costo
        ' With the checkbox cleared or no supplier selected, Costo Bien stays equal to the cost.
        If chkAplicarFormula IsNot Nothing AndAlso chkAplicarFormula.Checked Then
            Dim provId = ValorCombo(cboProveedor)
            If provId IsNot Nothing AndAlso Not IsDBNull(provId) Then
                Try
                    ' The supplier is queried again on every call, so changes to its formula or
                    ' percentage apply on the next cost or supplier change.
                    Dim dtP = BaseDatos.ObtenerTabla("SELECT ISNULL(Formula,'') AS Formula, ISNULL(ResultadoFormulaPorcentaje,0) AS Pct FROM Proveedores WHERE Id=@Id",
                        BaseDatos.Param("@Id", provId))
                    If dtP.Rows.Count > 0 Then
                        Dim formula As String = Convert.ToString(dtP.Rows(0)("Formula"))
                        Dim pctProveedor As Decimal = Convert.ToDecimal(dtP.Rows(0)("Pct"))
                        ' The formula is evaluated only for a positive cost. With an empty
                        ' formula, a stored % is used instead: cost 100 and 45.94% give 100 ×
                        ' 1.4594 = 145.94.
                        If Not String.IsNullOrWhiteSpace(formula) AndAlso costo > 0D Then
                            Dim res As Decimal = 0D
                            Dim msg As String = ""
                            ' On success the computed cost, rounded to 2 decimals, becomes Costo
                            ' Bien; on failure the stored percentage is applied as a fallback.
                            If CalculadoraFormulaProveedor.TryCalcularCostoPorFormula(formula, costo, res, msg) Then
                                costoBien = Math.Round(res, 2)
                            Else
                                ' falló el parseo: usamos el porcentaje guardado
                                costoBien = Math.Round(costo * (1D + pctProveedor / 100D), 2)
                            End If
                        ElseIf pctProveedor <> 0D Then
                            ' With no formula and a stored % of 0, Costo Bien stays at the cost.
                            costoBien = Math.Round(costo * (1D + pctProveedor / 100D), 2)
                        End If
                    End If
                Catch
                End Try
            End If
        End If
        ' Any database or conversion error inside the Try above leaves costoBien at the plain cost
        ' before it is stored here.
        _costoBien = costoBien
        If lblCostoBienFicha IsNot Nothing Then lblCostoBienFicha.Text = "Costo Bien: $ " & costoBien.ToString("N2")
        If txtCostoBien IsNot Nothing Then txtCostoBien.Text = costoBien.ToString("N2")
        ' Precio de venta desde el % general (nudMargenVenta) sobre el Costo Bien
        Dim pct As Decimal = If(nudMargenVenta Is Nothing, 0D, nudMargenVenta.Value)
        ' Example: Costo Bien 145.94 with a general 30% gives 145.94 × 1.30 = 189.722, shown as
        ' 189.72.
        Dim precioVenta As Decimal = Math.Round(costoBien * (1D + pct / 100D), 2)
        If lblPrecioVentaFicha IsNot Nothing Then lblPrecioVentaFicha.Text = "Precio de venta: $ " & precioVenta.ToString("N2")
        ' Si el % general es > 0, mantiene alineado el precio de lista (Efectivo/Tarjeta/Mayorista general)
        If pct > 0D Then
            ' Only reached with a general % above 0; at 0 the three list prices keep whatever was
            ' loaded or typed.
            SetNud(nudEfectivo, precioVenta)
            SetNud(nudTarjeta, precioVenta)
            SetNud(nudMayorista, precioVenta)
        End If
        ' Mantiene alineado el precio de venta de cada sucursal al cambiar el Costo / proveedor
        RecalcularPreciosSucursal()
    End Sub

    ' Cambiar el % general en la ficha -> actualiza el % y el precio de cada sucursal.
    Private Sub MargenGeneralChanged(sender As Object, e As EventArgs)
        ' Needs a bound grid. Every branch % is replaced by the general value. Setting the general
        ' % back to 0 also sets each branch % to 0, after which RecalcularPreciosSucursal leaves
        ' their prices as they were.
        If dgvStockSuc IsNot Nothing AndAlso dgvStockSuc.DataSource IsNot Nothing Then
            For Each row As DataGridViewRow In dgvStockSuc.Rows
                If Not row.IsNewRow AndAlso dgvStockSuc.Columns.Contains("%") Then
                    row.Cells("%").Value = nudMargenVenta.Value
                End If
            Next
        End If
        ActualizarCostoAcuerdoFicha(Nothing, Nothing)
    End Sub

    ' Recalcula el precio de venta de cada sucursal sobre el Costo Bien actual,
    ' usando su % (costo + % de sucursal). Así queda alineado al cambiar el Costo
    ' del producto o el proveedor.
    Private Sub RecalcularPreciosSucursal()
        ' Does nothing until CargarStockSucursales has bound a table that has both the Precio and
        ' % columns.
        If dgvStockSuc Is Nothing OrElse dgvStockSuc.DataSource Is Nothing OrElse
           Not dgvStockSuc.Columns.Contains("Precio") OrElse Not dgvStockSuc.Columns.Contains("%") Then Exit Sub
        For Each row As DataGridViewRow In dgvStockSuc.Rows
            If row.IsNewRow Then Continue For
            Dim pctSucursal As Decimal = LeerDecimalCelda(row, "%")
            ' A branch % of 0 means its price is kept as loaded. Example: Costo Bien 145.94 and a
            ' branch 20% give 175.128, stored as 175.13.
            If pctSucursal <> 0D Then
                row.Cells("Precio").Value = Math.Round(_costoBien * (1D + pctSucursal / 100D), 2)
            End If
        Next
    End Sub

    ' Al editar el % de una sucursal, recalcula y vuelca su precio de venta.
    Private Sub StockSucCellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        ' Reacts only to edits in the % column; the Precio column is read-only, so this is the
        ' user's only way to change a branch price.
        If e.RowIndex < 0 OrElse dgvStockSuc.Columns(e.ColumnIndex).Name <> "%" Then Exit Sub
        Dim row = dgvStockSuc.Rows(e.RowIndex)
        Dim pctSucursal As Decimal = LeerDecimalCelda(row, "%")
        If pctSucursal <> 0D Then
            row.Cells("Precio").Value = Math.Round(_costoBien * (1D + pctSucursal / 100D), 2)
        End If
    End Sub

    ''' <summary>
    ''' A missing column, an empty cell or unparsable text reads as 0, and negatives are raised to
    ''' 0, so callers treat 0 as "no %" or "no price".
    ''' </summary>
    Private Function LeerDecimalCelda(fila As DataGridViewRow, columna As String) As Decimal
        If Not dgvStockSuc.Columns.Contains(columna) Then Return 0D
        Dim v = fila.Cells(columna).Value
        If v Is Nothing OrElse v Is DBNull.Value Then Return 0D
        Dim d As Decimal
        Return If(Decimal.TryParse(Convert.ToString(v), d), Math.Max(0D, d), 0D)
    End Function

    ''' <summary>
    ''' Result = stock + amount to add, clamped into nudResultado's 0..999,999 range because
    ''' NumericUpDown throws outside it. Example: 999,990 plus 20 shows 999,999.
    ''' </summary>
    Private Sub ActualizarResultadoStock(sender As Object, e As EventArgs)
        If nudResultado Is Nothing Then Exit Sub

        Dim resultado As Decimal = nudStock.Value + nudAgregar.Value

        If resultado < nudResultado.Minimum Then resultado = nudResultado.Minimum
        If resultado > nudResultado.Maximum Then resultado = nudResultado.Maximum

        nudResultado.Value = resultado
    End Sub

    ''' <summary>
    ''' Validates the description, recomputes totals and list prices from the branch grid, then
    ''' writes the product, the branch rows and the history entry, in that order.
    ''' </summary>
    Private Sub GuardarClick(sender As Object, e As EventArgs)
        ' Recomputed at save time so the suggested code reflects products saved since the form
        ' opened.
        If Not _id.HasValue Then txtCodigo.Text = SugerirCodigo()
        If txtDescripcion.Text.Trim() = "" Then
            MessageBox.Show("Completá la descripción.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Confirmar la última celda editada del grid de sucursales antes de leer.
        If dgvStockSuc IsNot Nothing Then dgvStockSuc.EndEdit()
        ' Stock y precio por sucursal: sumar el stock del grid sobre los campos
        ' escalares (StockActual/Min/Crítico), que son el total de la empresa.
        Dim totStk As Integer = 0, totMin As Integer = 0, totCri As Integer = 0
        ' Branch sums replace the product's stock, minimum and critical. Example: two branches
        ' with stock 3 and 7 and a minimum of 5 each give 10 and 10.
        If dgvStockSuc IsNot Nothing Then
            For Each row As DataGridViewRow In dgvStockSuc.Rows
                If row.IsNewRow Then Continue For
                totStk += LeerEnteroCelda(row, "Stock")
                totMin += LeerEnteroCelda(row, "Mínimo")
                totCri += LeerEnteroCelda(row, "Crítico")
            Next
        End If
        ' SetNud caps these totals at 999,999, the range of CrearEntero.
        SetNud(nudStock, totStk)
        SetNud(nudMinimo, totMin)
        SetNud(nudCritico, totCri)
        ' El precio principal del producto toma el de la primera sucursal.
        Dim precioCapital As Decimal = 0D
        ' The first grid row is the first active branch by name, because CargarStockSucursales
        ' orders branches by Nombre; with no rows the price is 0.
        If dgvStockSuc IsNot Nothing Then
            For Each row As DataGridViewRow In dgvStockSuc.Rows
                If row.IsNewRow Then Continue For
                precioCapital = LeerDecimalCelda(row, "Precio") : Exit For
            Next
        End If
        ' These overwrite any values ActualizarCostoAcuerdoFicha put in the three list prices.
        SetNud(nudEfectivo, precioCapital)
        SetNud(nudTarjeta, precioCapital)
        SetNud(nudMayorista, precioCapital)

        ' Parameter names match both statements below; @Id is added only for the UPDATE.
        Dim params = ParametrosProducto()
        Dim prodId As Integer
        If _id.HasValue Then
            params.Add(BaseDatos.Param("@Id", _id.Value))
            BaseDatos.EjecutarSQLArray("UPDATE Productos SET Codigo=@Codigo, Descripcion=@Descripcion, CategoriaId=@CategoriaId, ProveedorId=@ProveedorId, Foto=@Foto, PrecioEfectivo=@PrecioEfectivo, PrecioTarjeta=@PrecioTarjeta, PrecioMayorista=@PrecioMayorista, Costo=@Costo, StockActual=@StockActual, StockMinimo=@StockMinimo, StockCritico=@StockCritico, Unidad=@Unidad, Peso=@Peso, CodigoBarra=@CodigoBarra, CodigoJuguete=@CodigoJuguete, Activo=@Activo, AplicarFormula=@AplicarFormula, MargenVenta=@MargenVenta, AutoPrecioVenta=@AutoPrecioVenta, TieneVencimiento=@TieneVencimiento, FechaVencimiento=@FechaVencimiento, Fraccionable=@Fraccionable, Favorito=@Favorito WHERE Id=@Id", params.ToArray())
            prodId = _id.Value
        Else
            ' The INSERT is followed by last_insert_rowid() in the same command text, so the new
            ' row's Id comes back as the scalar result.
            Dim nuevoId = BaseDatos.ObtenerValorArray("INSERT INTO Productos (Codigo,Descripcion,CategoriaId,ProveedorId,Foto,PrecioEfectivo,PrecioTarjeta,PrecioMayorista,Costo,StockActual,StockMinimo,StockCritico,Unidad,Peso,CodigoBarra,CodigoJuguete,Activo,AplicarFormula,MargenVenta,AutoPrecioVenta,TieneVencimiento,FechaVencimiento,Fraccionable,Favorito) VALUES (@Codigo,@Descripcion,@CategoriaId,@ProveedorId,@Foto,@PrecioEfectivo,@PrecioTarjeta,@PrecioMayorista,@Costo,@StockActual,@StockMinimo,@StockCritico,@Unidad,@Peso,@CodigoBarra,@CodigoJuguete,@Activo,@AplicarFormula,@MargenVenta,@AutoPrecioVenta,@TieneVencimiento,@FechaVencimiento,@Fraccionable,@Favorito); SELECT CAST(last_insert_rowid() AS INT)", params.ToArray())
            ' Throwing here stops the save before any branch rows or history entry are written.
            If nuevoId Is Nothing OrElse nuevoId Is DBNull.Value Then
                Throw New Exception("No se pudo obtener el Id del producto.")
            End If
            prodId = Convert.ToInt32(nuevoId)
        End If

        ' Precio y stock independientes por sucursal (ProductoStockSucursal)
        GuardarStockSucursales(prodId)

        ' Snapshot del precio en el historial de precios
        BaseDatos.RegistrarHistorialPrecio(prodId, If(_id.HasValue, "Edición de ficha", "Alta de producto"))

        ' Set only after the product, the branch rows and the price-history entry have been
        ' written.
        DialogResult = DialogResult.OK
    End Sub

    ' ---------------------------------------------------------------------------
    '  STOCK Y PRECIO POR SUCURSAL (ProductoStockSucursal)
    '  Sin columnas hardcodeadas Sucursal1/2: una fila por sucursal activa.
    '  Cada sucursal conserva su stock, mínimo y crítico. El precio de venta de
    '  cada sucursal se calcula como Costo Bien x (1 + porcentaje de la sucursal / 100).
    ' ---------------------------------------------------------------------------
    Private Sub CargarStockSucursales()
        ' Needs the grid from CrearGrupoStock; the constructor and CargarProducto call this only
        ' after Construir.
        If dgvStockSuc Is Nothing Then Exit Sub

        ' In-memory table with fixed column names; the rest of the form looks up grid columns by
        ' these exact names, including the accented ones.
        Dim dt As New DataTable()
        dt.Columns.Add("SucId", GetType(Integer))
        dt.Columns.Add("Sucursal", GetType(String))
        dt.Columns.Add("Stock", GetType(Integer))
        dt.Columns.Add("Mínimo", GetType(Integer))
        dt.Columns.Add("Crítico", GetType(Integer))
        dt.Columns.Add("%", GetType(Decimal))
        dt.Columns.Add("Precio", GetType(Decimal))
        dt.Columns.Add("Prev", GetType(Integer))  ' stock previo en BD (auditoría)

        ' Stock existente del producto por sucursal (si edita).
        Dim stockMap As New Dictionary(Of Integer, Integer())
        ' These maps are keyed by SucursalId and filled only for branches that already have a
        ' stored row for this product.
        Dim pctMap As New Dictionary(Of Integer, Decimal)
        Dim precioMap As New Dictionary(Of Integer, Decimal)
        ' Stored branch values are read only when editing; a new product shows defaults for every
        ' branch. A failing query leaves the maps empty.
        If _id.HasValue Then
            Try
                Dim dt0 = BaseDatos.ObtenerTabla("SELECT SucursalId, StockActual, StockMinimo, StockCritico, Porcentaje, PrecioVenta FROM ProductoStockSucursal WHERE ProductoId=@Id", BaseDatos.Param("@Id", _id.Value))
                For Each r0 As DataRow In dt0.Rows
                    Dim sid As Integer = Convert.ToInt32(r0("SucursalId"))
                    ' The array order is stock, minimum, critical; the grid row below relies on
                    ' that order.
                    stockMap(sid) = {Controles.ValorEntero(r0("StockActual"), 0),
                                    Controles.ValorEntero(r0("StockMinimo"), 5),
                                    Controles.ValorEntero(r0("StockCritico"), 2)}
                    pctMap(sid) = ValorDecimalSeguro(r0("Porcentaje"))
                    precioMap(sid) = ValorDecimalSeguro(r0("PrecioVenta"))
                Next
            Catch
            End Try
        End If

        ' Una fila por cada sucursal activa
        Try
            ' Only active branches get a row, so a stored row for an inactive branch is neither
            ' shown nor saved. A failing query leaves an empty table bound.
            Dim dtSuc = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Sucursales WHERE Activa=1 ORDER BY Nombre")
            For Each rs As DataRow In dtSuc.Rows
                Dim sid As Integer = Convert.ToInt32(rs("Id"))
                ' Branches without a stored row get stock 0, minimum 5 and critical 2.
                Dim st As Integer() = If(stockMap.ContainsKey(sid), stockMap(sid), New Integer() {0, 5, 2})
                Dim pct As Decimal = If(pctMap.ContainsKey(sid), pctMap(sid), 0D)
                Dim precio As Decimal = If(precioMap.ContainsKey(sid), precioMap(sid), 0D)
                ' Precio en pantalla (el guardado en ficha); se recalcula al editar el %.
                Dim precioMostrado As Decimal
                ' Price order: a non-zero % recomputes from the current Costo Bien; otherwise a
                ' stored positive price is kept; otherwise the Efectivo price is used. Example: %
                ' 0, stored price 0 and Efectivo 250 show 250.
                If pct <> 0D Then
                    precioMostrado = Math.Round(_costoBien * (1D + pct / 100D), 2)
                ElseIf precio > 0D Then
                    precioMostrado = precio                                            ' precio custom conservado
                Else
                    precioMostrado = nudEfectivo.Value                                 ' precio de la ficha
                End If
                ' Prev receives the same stock value as Stock when the row is loaded.
                dt.Rows.Add(sid, Convert.ToString(rs("Nombre")), st(0), st(1), st(2), pct, precioMostrado, st(0))
            Next
        Catch
        End Try

        ' Binding regenerates the columns and raises DataBindingComplete, where
        ' EstiloColumnasStockSuc hides and formats them.
        dgvStockSuc.DataSource = dt
        ' Al editar el % de una sucursal, recalcular y volcar su precio de venta.
        RemoveHandler dgvStockSuc.CellEndEdit, AddressOf StockSucCellEndEdit
        AddHandler dgvStockSuc.CellEndEdit, AddressOf StockSucCellEndEdit
    End Sub

    ' Binding again (Mono does so when the form's handle is created) regenerates the columns, so
    ' their settings are applied after every binding.
    Private Sub EstiloColumnasStockSuc(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        ' SucId stays in each row for GuardarStockSucursales even though it is hidden.
        If dgvStockSuc.Columns.Contains("SucId") Then dgvStockSuc.Columns("SucId").Visible = False
        If dgvStockSuc.Columns.Contains("Prev") Then dgvStockSuc.Columns("Prev").Visible = False
        ' Sucursal: solo identificación (no editable). Precio: precio de venta calculado
        ' (se recalcula al editar el %).
        If dgvStockSuc.Columns.Contains("Sucursal") Then
            dgvStockSuc.Columns("Sucursal").ReadOnly = True
            dgvStockSuc.Columns("Sucursal").FillWeight = 120
        End If
        ' Because Precio is read-only, branch prices change only through the % column or a general
        ' recalculation.
        If dgvStockSuc.Columns.Contains("Precio") Then
            dgvStockSuc.Columns("Precio").HeaderText = "Precio de venta"
            dgvStockSuc.Columns("Precio").ReadOnly = True
            dgvStockSuc.Columns("Precio").DefaultCellStyle.Format = "N2"
            dgvStockSuc.Columns("Precio").DefaultCellStyle.ForeColor = Color.FromArgb(22, 101, 52)
        End If
        ' The numeric columns get a FillWeight of 55 against 120 for Sucursal, so the branch name
        ' gets the widest share of the grid.
        For Each cn As String In New String() {"Stock", "Mínimo", "Crítico", "%", "Precio"}
            If dgvStockSuc.Columns.Contains(cn) Then
                dgvStockSuc.Columns(cn).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                dgvStockSuc.Columns(cn).FillWeight = 55
            End If
        Next
        ' Stock: no se carga mercadería desde la ficha; es de solo lectura y el alta
        ' se hace en "Ingreso de mercadería" (se incrementa ahí).
        If dgvStockSuc.Columns.Contains("Stock") Then
            ' Read-only, so the Stock values summed in GuardarClick are the values loaded for each
            ' branch.
            dgvStockSuc.Columns("Stock").ReadOnly = True
            dgvStockSuc.Columns("Stock").DefaultCellStyle.BackColor = Color.FromArgb(245, 247, 250)
            dgvStockSuc.Columns("Stock").DefaultCellStyle.ForeColor = Color.FromArgb(100, 116, 139)
            dgvStockSuc.Columns("Stock").ToolTipText = "El stock se carga solo en Ingreso de mercadería (no se edita acá)."
        End If
    End Sub

    Private Sub GuardarStockSucursales(prodId As Integer)
        ' Per-branch stock quantities are never written here; only minimum, critical, % and price
        ' are saved.
        If dgvStockSuc Is Nothing Then Exit Sub
        For Each row As DataGridViewRow In dgvStockSuc.Rows
            If row.IsNewRow Then Continue For
            ' SucId comes from the hidden column filled by CargarStockSucursales.
            Dim sucId As Integer = Convert.ToInt32(row.Cells("SucId").Value)
            ' El stock por sucursal no se carga acá (es de solo lectura): lo gestiona
            ' el Ingreso de mercadería y el ajuste de stock, que ya actualizan las
            ' tablas por su cuenta. Acá solo se guardan precio y mínimo/crítico;
            ' el total escalar de Productos se suma aparte.
            Dim minV As Integer = LeerEnteroCelda(row, "Mínimo")
            Dim criV As Integer = LeerEnteroCelda(row, "Crítico")
            ' A non-zero % recomputes the price from _costoBien at save time, so it matches Costo
            ' Bien even if the cell was not refreshed. With % 0 the displayed price is saved.
            ' Example: Costo Bien 120 and 25% save 150.
            Dim pctV As Decimal = LeerDecimalCelda(row, "%")
            ' El precio de venta (calculado) se recalcula; el "%" es lo que se edita.
            Dim precioV As Decimal = If(pctV <> 0D, Math.Round(_costoBien * (1D + pctV / 100D), 2), LeerDecimalCelda(row, "Precio"))

            ' Upsert de la fila de stock por sucursal (stock NO se pisa: lo manejan
            ' el ingreso y el ajuste). Sí se actualizan precio y mínimo/crítico.
            BaseDatos.EjecutarSQL("IF NOT EXISTS (SELECT 1 FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S) INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico) VALUES (@P,@S,0,0,0)",
                BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", sucId))
            ' The statement before this one creates a zero row for a branch that has none, so this
            ' UPDATE always has a row to write; StockActual is left as it is.
            BaseDatos.EjecutarSQL("UPDATE ProductoStockSucursal SET StockMinimo=@M, StockCritico=@C, Porcentaje=@Pc, PrecioVenta=@Pr, FechaActualizacion=GETDATE() WHERE ProductoId=@P AND SucursalId=@S",
                BaseDatos.Param("@M", minV),
                BaseDatos.Param("@C", criV),
                BaseDatos.Param("@Pc", pctV),
                BaseDatos.Param("@Pr", precioV),
                BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", sucId))
        Next
    End Sub

    ''' <summary>
    ''' Same rules as LeerDecimalCelda, but for integers: text with decimals such as '2.5' does not
    ''' parse as Integer and reads as 0.
    ''' </summary>
    Private Function LeerEnteroCelda(fila As DataGridViewRow, columna As String) As Integer
        If Not dgvStockSuc.Columns.Contains(columna) Then Return 0
        Dim v = fila.Cells(columna).Value
        If v Is Nothing OrElse v Is DBNull.Value Then Return 0
        Dim n As Integer
        ' Negative counts are raised to 0 so that the totals in GuardarClick never go below zero.
        If Integer.TryParse(Convert.ToString(v), n) Then Return Math.Max(0, n)
        Return 0
    End Function

    ''' <summary>
    ''' Builds the full parameter set shared by the product UPDATE and INSERT from the current
    ''' control values.
    ''' </summary>
    Private Function ParametrosProducto() As List(Of SQLiteParameter)
        ' The photo parameter is typed Binary and is given DBNull when there are no bytes, so
        ' removing the photo clears the column.
        Dim pFoto As New SQLiteParameter("@Foto", DbType.Binary)
        pFoto.Value = If(_fotoBytes Is Nothing, DirectCast(DBNull.Value, Object), _fotoBytes)

        ' The weight goes through PesoEnKg, so it is always stored in kg whatever unit is shown;
        ' AutoPrecioVenta is true only for a general % above 0.
        Return New List(Of SQLiteParameter) From {
            BaseDatos.Param("@Codigo", txtCodigo.Text.Trim()),
            BaseDatos.Param("@Descripcion", txtDescripcion.Text.Trim()),
            BaseDatos.Param("@CategoriaId", ValorCombo(cboCategoria)),
            BaseDatos.Param("@ProveedorId", ValorCombo(cboProveedor)),
            pFoto,
            BaseDatos.Param("@PrecioEfectivo", nudEfectivo.Value),
            BaseDatos.Param("@PrecioTarjeta", nudTarjeta.Value),
            BaseDatos.Param("@PrecioMayorista", nudMayorista.Value),
            BaseDatos.Param("@Costo", nudCosto.Value),
            BaseDatos.Param("@StockActual", Convert.ToInt32(nudStock.Value)),
            BaseDatos.Param("@StockMinimo", Convert.ToInt32(nudMinimo.Value)),
            BaseDatos.Param("@StockCritico", Convert.ToInt32(nudCritico.Value)),
            BaseDatos.Param("@Unidad", txtUnidad.Text.Trim()),
            BaseDatos.Param("@Peso", PesoEnKg()),
            BaseDatos.Param("@CodigoBarra", txtCodigoBarra.Text.Trim()),
            BaseDatos.Param("@CodigoJuguete", txtCodigoJuguete.Text.Trim()),
            BaseDatos.Param("@Activo", chkActivo.Checked),
            BaseDatos.Param("@AplicarFormula", chkAplicarFormula.Checked),
            BaseDatos.Param("@MargenVenta", nudMargenVenta.Value),
            BaseDatos.Param("@AutoPrecioVenta", nudMargenVenta.Value > 0D),
            BaseDatos.Param("@TieneVencimiento", chkTieneVto.Checked),
            BaseDatos.Param("@FechaVencimiento", If(chkTieneVto.Checked, CObj(dtpVto.Value.Date), DBNull.Value)),
            BaseDatos.Param("@Fraccionable", chkFraccionable.Checked),
            BaseDatos.Param("@Favorito", chkFavorito.Checked)
        }
    End Function

    ''' <summary>
    ''' Maps no selection and the blank first row to DBNull, so the database receives NULL for
    ''' CategoriaId or ProveedorId.
    ''' </summary>
    Private Function ValorCombo(combo As ComboBox) As Object
        If combo.SelectedValue Is Nothing OrElse combo.SelectedValue Is DBNull.Value Then Return DBNull.Value
        Return combo.SelectedValue
    End Function

    ''' <summary>
    ''' NULL becomes 0; any other value goes through Convert.ToDecimal, which throws on text that is
    ''' not a number.
    ''' </summary>
    Private Function ValorDecimalSeguro(valor As Object) As Decimal
        If valor Is Nothing OrElse valor Is DBNull.Value Then Return 0D
        Return Convert.ToDecimal(valor)
    End Function

    ''' <summary>
    ''' Clamps into the control's range before assigning, because NumericUpDown.Value throws outside
    ''' Minimum..Maximum. Example: a stored cost of -5 shows as 0.
    ''' </summary>
    Private Sub SetNud(nud As NumericUpDown, valor As Decimal)
        If nud Is Nothing Then Exit Sub
        nud.Value = Math.Max(nud.Minimum, Math.Min(valor, nud.Maximum))
    End Sub

    ''' <summary>
    ''' Returns a new image in every case, so the caller can dispose it and the source
    ''' independently.
    ''' </summary>
    Private Function RedimensionarImagen(original As Image, maxAncho As Integer, maxAlto As Integer) As Image
        ' The smaller ratio keeps the whole image inside the box with its aspect ratio. Example:
        ' 1440x900 gives min(0.5, 0.6) = 0.5, so the result is 720x450.
        Dim ratio As Double = Math.Min(maxAncho / original.Width, maxAlto / original.Height)

        ' Images already within the box are copied rather than enlarged.
        If ratio >= 1 Then
            Return New Bitmap(original)
        End If

        ' Math.Max(1, …) keeps very thin images at least one pixel wide or tall after scaling.
        Dim nuevoAncho As Integer = Math.Max(1, CInt(original.Width * ratio))
        Dim nuevoAlto As Integer = Math.Max(1, CInt(original.Height * ratio))
        Dim bmp As New Bitmap(nuevoAncho, nuevoAlto, Drawing.Imaging.PixelFormat.Format32bppArgb)

        Using g = Graphics.FromImage(bmp)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.DrawImage(original, 0, 0, nuevoAncho, nuevoAlto)
        End Using

        Return bmp
    End Function

    ''' <summary>
    ''' Returns Nothing for empty input or for bytes that GDI+ cannot decode; callers keep the
    ''' placeholder in that case.
    ''' </summary>
    Private Function ObtenerImagenDesdeBytes(bytes As Byte()) As Image
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing

        Try
            Using ms As New MemoryStream(bytes)
                Using imgOrigen = Image.FromStream(ms)
                    ' An Image loaded from a stream needs that stream kept open, so a Bitmap copy
                    ' is returned and both the stream and the decoded image can be closed.
                    Return New Bitmap(imgOrigen)
                End Using
            End Using
        Catch
            ' Undecodable bytes give Nothing instead of an exception.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Draws a grey 'Sin foto' bitmap the size of picFoto, or 210x210 while it has no usable size,
    ''' and assigns it. The bitmap then counts as picFoto.Image and is disposed when a real photo
    ''' replaces it.
    ''' </summary>
    Private Sub MostrarPlaceholder()
        ' Usar tamaño actual del picFoto
        Dim w As Integer = If(picFoto Is Nothing OrElse picFoto.Width <= 1, 210, picFoto.Width)
        Dim h As Integer = If(picFoto Is Nothing OrElse picFoto.Height <= 1, 210, picFoto.Height)

        Dim img As New Bitmap(w, h)

        Using g = Graphics.FromImage(img)
            g.Clear(Color.FromArgb(220, 220, 230))
            ' The -1 keeps the right and bottom border lines inside the bitmap.
            g.DrawRectangle(Pens.LightGray, New Rectangle(0, 0, img.Width - 1, img.Height - 1))
            Using fmt As New StringFormat()
                fmt.Alignment = StringAlignment.Center
                fmt.LineAlignment = StringAlignment.Center
                g.DrawString("Sin foto", New Font("Segoe UI", 9.0F, FontStyle.Italic), Brushes.Gray, New RectangleF(0, 0, img.Width, img.Height), fmt)
            End Using
        End Using

        If picFoto IsNot Nothing Then picFoto.Image = img
    End Sub

End Class
