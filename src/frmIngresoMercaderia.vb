' Runs a goods-receipt screen. The user picks a supplier and a branch, builds a grid of products
' and stock-controlled services from a filtered list, and edits quantities and costs. Each row's
' derived costs and prices are recalculated as it changes. Saving writes everything in one
' database transaction: an Ingresos header, costs, branch prices, stock in a single pool branch,
' movements and detail lines. A price-only mode writes costs and prices but no header, movements
' or stock. State flows from CargarDatos into lookup dictionaries that AgregarProductoIng copies
' into hidden grid columns, so RecalcularFila and Registrar read everything they need from the row
' itself.
Imports System.Data.SQLite
Imports System.Drawing.Printing

''' <summary>
''' Built entirely in code. The constructor runs Construir before CargarDatos because loading binds
''' data to controls and fills the grid columns that Construir creates.
''' </summary>
Public Class frmIngresoMercaderia
    Inherits Form

    ' ===== Controles =====
    Private cboProveedor As ComboBox
    Private cboSucursal As ComboBox
    Private chkAplicarFormula As CheckBox
    Private txtNroFactura As TextBox
    Private dtpFechaFactura As DateTimePicker
    Private txtBuscar As TextBox
    ''' <summary>
    ''' Search helper bound to txtBuscar; it feeds the typed text to the callback set in Construir
    ''' and receives the word list in CargarProductos.
    ''' </summary>
    Private _acBuscar As BuscadorPalabras
    Private lstProductos As ListBox
    Private lblConteo As Label
    Private dgv As DataGridView
    Private lblTotal As Label
    Private lblTotalBien As Label
    Private chkModoPrecios As CheckBox
    Private btnRegistrar As Button
    Private btnAgregar As Button
    Private btnAgregarTodo As Button
    Private btnActualizarPrecios As Button

    ' ===== Datos =====
    Private Class ProdIng
        ''' <summary>
        ''' Positive for rows read from Productos; for stock-controlled services it is the negated
        ''' Servicios Id, which is how every later step tells the two apart.
        ''' </summary>
        Public Property Id As Integer
        Public Property Descripcion As String
        Public Property Costo As Decimal
        Public Property Reventa As Decimal ' "Precio Efectivo" del producto (tipo Reventa)
        Public Property ProvPct As Decimal
        Public Property Formula As String
        Public Property ProveedorNombre As String = ""
        ''' <summary>
        ''' Set only for service entries; RecalcularFila and Registrar still rely on the sign of Id
        ''' rather than this flag.
        ''' </summary>
        Public Property EsServicio As Boolean = False

        ''' <summary>
        ''' The ListBox shows items through ToString, so the list displays only the description even
        ''' though filtering also matches the supplier name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Descripcion
        End Function
    End Class

    ''' <summary>
    ''' Rebuilt on each supplier change: products of the chosen supplier (or all of them) followed
    ''' by every stock-controlled service.
    ''' </summary>
    Private ReadOnly _productos As New List(Of ProdIng)
    ''' <summary>
    ''' Keyed by product Id and refilled whenever the branch changes; a product with no row in
    ''' ProductoStockSucursal for that branch counts as 0 %.
    ''' </summary>
    Private ReadOnly _sucPct As New Dictionary(Of Integer, Decimal)   ' % agregado por la sucursal elegida
    ''' <summary>
    ''' Refilled together with _sucPct from the selected branch's ProductoStockSucursal rows.
    ''' </summary>
    Private ReadOnly _sucStock As New Dictionary(Of Integer, Integer) ' stock por sucursal elegida
    ''' <summary>
    ''' Also holds service stock under the negated service Id, so one lookup serves both kinds of
    ''' row.
    ''' </summary>
    Private ReadOnly _stockGlobal As New Dictionary(Of Integer, Integer) ' stock GLOBAL (Productos.StockActual) por producto
    ''' <summary>
    ''' Summed per product across all ProductoStockSucursal rows when products load.
    ''' </summary>
    Private ReadOnly _sumSucTotal As New Dictionary(Of Integer, Integer) ' suma de stock de TODAS las sucursales por producto
    ''' <summary>
    ''' 0 means no active branch whose name contains "reventa" was found, which turns off the resale
    ''' price write in Registrar.
    ''' </summary>
    Private _revSucId As Integer = 0
    ''' <summary>
    ''' Resale markup per product for the branch in _revSucId; AgregarProductoIng copies it into the
    ''' hidden RevPct column.
    ''' </summary>
    Private ReadOnly _revPct As New Dictionary(Of Integer, Decimal)
    Private ReadOnly _tips As New ToolTip()

    Private ReadOnly cAzul As Color = Color.FromArgb(21, 101, 192)
    Private ReadOnly cVerde As Color = Color.FromArgb(34, 150, 90)
    Private ReadOnly cSec As Color = Color.FromArgb(100, 116, 139)
    Private ReadOnly cBorde As Color = Color.FromArgb(226, 232, 240)

    ' Almacén del Ingreso: donde se guarda el stock GLOBAL del producto (Productos.StockActual)
    Private _sucStockPoolId As Integer = 0

    ''' <summary>
    ''' The size and minimum size are set after AdaptarPantalla, so they are the values that take
    ''' effect.
    ''' </summary>
    Public Sub New()
        Me.Text = "Ingreso de mercadería"
        Me.ShowIcon = False
        Controles.AdaptarPantalla(Me)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(1140, 660)
        Me.MinimumSize = New Size(1040, 600)
        Me.BackColor = Color.FromArgb(248, 250, 252)
        Me.Font = New Font("Segoe UI", 9.5F)
        ' Construir must come first: CargarDatos binds the combo boxes and creates the grid
        ' columns on controls that only exist after it.
        Construir()
        CargarDatos()
    End Sub

    ''' <summary>
    ''' Builds every control and wires every handler. The order of the Controls.Add calls matters:
    ''' WinForms docks the last-added control first, so each Fill control is added before the Top,
    ''' Bottom, Left and Right siblings that must claim their edges.
    ''' </summary>
    Private Sub Construir()
        ' Barra superior
        Dim panTop As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = cAzul}
        panTop.Controls.Add(New Label With {.Text = "Ingreso de mercadería", .Dock = DockStyle.Fill, .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 14, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(16, 0, 0, 0)})

        ' Encabezado compacto
        Dim panEncabezado As New Panel With {.Dock = DockStyle.Top, .Height = 82, .BackColor = Color.White, .Padding = New Padding(14, 8, 14, 8)}
        panEncabezado.Controls.Add(New Label With {.Text = "Proveedor:", .AutoSize = True, .Location = New Point(0, 12), .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 9.0F)})
        ' Editable with autocomplete so a supplier can be typed. Each index change reloads the
        ' product list through ProveedorCambiado.
        cboProveedor = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .AutoCompleteMode = AutoCompleteMode.SuggestAppend, .AutoCompleteSource = AutoCompleteSource.ListItems, .Location = New Point(90, 9), .Width = 260, .Font = New Font("Segoe UI", 9.5F)}
        AddHandler cboProveedor.SelectedIndexChanged, AddressOf ProveedorCambiado
        panEncabezado.Controls.Add(cboProveedor)
        panEncabezado.Controls.Add(New Label With {.Text = "Sucursal:", .AutoSize = True, .Location = New Point(372, 12), .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 9.0F)})
        ' DropDownList, so only listed branches can be chosen. A change reloads the branch
        ' percentages and refreshes rows already in the grid.
        cboSucursal = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(442, 9), .Width = 220, .Font = New Font("Segoe UI", 9.5F)}
        AddHandler cboSucursal.SelectedIndexChanged, AddressOf SucursalCambiada
        panEncabezado.Controls.Add(cboSucursal)
        panEncabezado.Controls.Add(New Label With {.Text = "N° Factura:", .AutoSize = True, .Location = New Point(0, 50), .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 9.0F)})
        txtNroFactura = New TextBox With {.Location = New Point(90, 47), .Width = 180, .Font = New Font("Segoe UI", 9.5F)}
        panEncabezado.Controls.Add(txtNroFactura)
        panEncabezado.Controls.Add(New Label With {.Text = "Fecha factura:", .AutoSize = True, .Location = New Point(292, 50), .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 9.0F)})
        dtpFechaFactura = New DateTimePicker With {.Location = New Point(392, 47), .Width = 140, .Format = DateTimePickerFormat.Short, .Font = New Font("Segoe UI", 9.5F)}
        panEncabezado.Controls.Add(dtpFechaFactura)
        chkAplicarFormula = New CheckBox With {.Text = "Aplicar fórmula del proveedor", .Location = New Point(700, 40), .AutoSize = True, .Checked = True, .ForeColor = cAzul, .Font = New Font("Segoe UI Semibold", 9.0F)}
        ' Toggling it recalculates every row, because it decides whether Costo Bien includes the
        ' supplier agreement.
        AddHandler chkAplicarFormula.CheckedChanged, Sub() RecalcularTodasLasFilas()
        _tips.SetToolTip(chkAplicarFormula, "Tildado: el Costo Bien se calcula aplicando la fórmula/acuerdo del proveedor al Costo." & vbCrLf &
            "Destildado: el Costo Bien es el Costo puro (sin acuerdo)." & vbCrLf &
            "Los precios (P. Venta y Reventa) se calculan sobre el Costo Bien.")
        panEncabezado.Controls.Add(chkAplicarFormula)
        panEncabezado.Controls.Add(New Label With {.Text = "Tildado = costo con el acuerdo del proveedor. Destildado = costo puro.", .Location = New Point(700, 60), .AutoSize = True, .ForeColor = Color.FromArgb(120, 130, 145), .Font = New Font("Segoe UI", 7.75F, FontStyle.Italic)})

        ' Contenido
        Dim contenedor As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(12), .BackColor = Color.FromArgb(248, 250, 252)}
        ' The left list keeps a fixed 288-pixel width and the grid column takes the rest.
        contenedor.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 288))
        contenedor.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        ' Izquierda: lista de productos
        Dim panIz As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle, .Padding = New Padding(10), .Margin = New Padding(0, 0, 12, 0)}
        Dim lbl As New Label With {.Text = "Buscar producto", .Dock = DockStyle.Top, .Height = 22, .Font = New Font("Segoe UI Semibold", 10), .ForeColor = cAzul}
        txtBuscar = New TextBox With {.Dock = DockStyle.Top, .Height = 32, .Font = New Font("Segoe UI", 10.5F), .BorderStyle = BorderStyle.FixedSingle}
        ' Picks the supplier before filtering. If the text selects a new supplier, CargarProductos
        ' reloads the list first, so the filter then runs over that supplier's products.
        _acBuscar = BuscadorPalabras.Activar(txtBuscar, Sub(tx)
                                                             AutoSeleccionarProveedorPorTexto(tx)
                                                             FiltrarLista()
                                                         End Sub)
        ' Enter adds the product highlighted in the list, so a user can search and add without the
        ' mouse.
        AddHandler txtBuscar.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then AgregarSeleccion()
                                      End Sub
        lblConteo = New Label With {.Dock = DockStyle.Top, .Height = 20, .Font = New Font("Segoe UI", 8.5F), .ForeColor = Color.FromArgb(100, 116, 139), .TextAlign = ContentAlignment.MiddleLeft, .Text = ""}
        lstProductos = New ListBox With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 9.5F), .IntegralHeight = False}
        AddHandler lstProductos.DoubleClick, Sub() AgregarSeleccion()
        btnAgregar = New Button With {.Text = "+ Agregar", .Dock = DockStyle.Bottom, .Height = 38, .BackColor = cAzul, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 10), .Cursor = Cursors.Hand}
        btnAgregar.FlatAppearance.BorderSize = 0
        AddHandler btnAgregar.Click, Sub() AgregarSeleccion()
        btnAgregarTodo = New Button With {.Text = "+ Agregar Todo", .Dock = DockStyle.Bottom, .Height = 34, .BackColor = cVerde, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 9.5F), .Cursor = Cursors.Hand, .Margin = New Padding(0, 4, 0, 0)}
        btnAgregarTodo.FlatAppearance.BorderSize = 0
        AddHandler btnAgregarTodo.Click, Sub() AgregarTodo()
        ' lstProductos is added first so it fills what remains after the label, search box and
        ' count dock at the top and the two buttons dock at the bottom. btnAgregarTodo, added
        ' later, ends up lowest.
        panIz.Controls.Add(lstProductos)
        panIz.Controls.Add(btnAgregar)
        panIz.Controls.Add(btnAgregarTodo)
        panIz.Controls.Add(lblConteo)
        panIz.Controls.Add(txtBuscar)
        panIz.Controls.Add(lbl)
        contenedor.Controls.Add(panIz, 0, 0)

        ' Derecha: grilla + totales + botones
        Dim panDer As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle, .Padding = New Padding(12)}
        Dim tituloDer As New Label With {.Text = "Detalle del ingreso", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .ForeColor = cAzul, .Dock = DockStyle.Top, .Height = 30}

        ' Only Cantidad and Costo are editable columns. Rows are added only by code, so the grid
        ' never shows an extra new row.
        dgv = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
            .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None, .SelectionMode = DataGridViewSelectionMode.CellSelect,
            .EnableHeadersVisualStyles = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(30, 41, 59)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold)
        ' CellEndEdit rather than CellValueChanged, so the row recalculates once when editing
        ' ends, not on every keystroke.
        AddHandler dgv.CellEndEdit, AddressOf CeldaEditada

        ' Franja inferior: totales + botones
        Dim frente As New Panel With {.Dock = DockStyle.Bottom, .Height = 118, .BackColor = Color.White}
        lblTotal = New Label With {.Text = "TOTAL COMPRA: $ 0,00", .Dock = DockStyle.Top, .Height = 40, .Font = New Font("Segoe UI", 18, FontStyle.Bold), .ForeColor = cAzul, .TextAlign = ContentAlignment.MiddleRight}
        lblTotalBien = New Label With {.Text = "Total bien: $ 0,00", .Dock = DockStyle.Top, .Height = 24, .Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold), .ForeColor = cVerde, .TextAlign = ContentAlignment.MiddleRight}

        Dim panBtns As New Panel With {.Dock = DockStyle.Bottom, .Height = 50}
        Dim btnCancel As New Button With {.Text = "Cancelar", .Dock = DockStyle.Left, .Width = 110, .BackColor = Color.White, .ForeColor = cSec, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        btnCancel.FlatAppearance.BorderColor = cBorde
        AddHandler btnCancel.Click, Sub() Me.Close()
        Dim btnQuitar As New Button With {.Text = "Quitar ítem", .Dock = DockStyle.Left, .Width = 110, .BackColor = Color.White, .ForeColor = Color.FromArgb(140, 45, 45), .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Margin = New Padding(8, 0, 0, 0)}
        btnQuitar.FlatAppearance.BorderColor = cBorde
        AddHandler btnQuitar.Click, Sub() QuitarItem()
        Dim btnQuitarTodo As New Button With {.Text = "Quitar todo", .Dock = DockStyle.Left, .Width = 110, .BackColor = Color.White, .ForeColor = Color.FromArgb(140, 45, 45), .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Margin = New Padding(8, 0, 0, 0)}
        btnQuitarTodo.FlatAppearance.BorderColor = cBorde
        AddHandler btnQuitarTodo.Click, Sub() QuitarTodo()
        btnRegistrar = New Button With {.Text = "Registrar ingreso", .Dock = DockStyle.Fill, .BackColor = cVerde, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .Cursor = Cursors.Hand}
        btnRegistrar.FlatAppearance.BorderSize = 0
        AddHandler btnRegistrar.Click, Sub() Registrar(False)
        ' Starts hidden; ModoPreciosCambiado shows it only while price-only mode is ticked, and it
        ' calls the same Registrar with soloPrecios set.
        btnActualizarPrecios = New Button With {.Text = "Actualizar precios", .Dock = DockStyle.Right, .Width = 180, .BackColor = Color.FromArgb(217, 119, 6), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold), .Cursor = Cursors.Hand, .Visible = False}
        btnActualizarPrecios.FlatAppearance.BorderSize = 0
        AddHandler btnActualizarPrecios.Click, Sub() Registrar(True)
        Dim btnImprimir As New Button With {.Text = "Imprimir", .Dock = DockStyle.Left, .Width = 110, .BackColor = Color.White, .ForeColor = Color.FromArgb(8, 37, 67), .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Margin = New Padding(8, 0, 0, 0)}
        btnImprimir.FlatAppearance.BorderColor = cBorde
        AddHandler btnImprimir.Click, Sub() ImprimirIngreso()
        ' btnRegistrar fills the space left between the Right-docked price button and the
        ' Left-docked buttons. Of those, btnCancel is added last and so sits at the far left.
        panBtns.Controls.Add(btnRegistrar)
        panBtns.Controls.Add(btnActualizarPrecios)
        panBtns.Controls.Add(btnImprimir)
        panBtns.Controls.Add(btnQuitarTodo)
        panBtns.Controls.Add(btnQuitar)
        panBtns.Controls.Add(btnCancel)
        ' lblTotal is added last among the Top-docked labels, so it sits above lblTotalBien.
        frente.Controls.Add(panBtns)
        frente.Controls.Add(lblTotalBien)
        frente.Controls.Add(lblTotal)

        ' Franja de "solo actualizar precios" (arriba, junto al título, para no tapar la grilla)
        Dim panModo As New Panel With {.Dock = DockStyle.Top, .Height = 44, .BackColor = Color.FromArgb(255, 249, 235)}
        ' Ticking it only switches buttons and the default quantity for new rows. Rows already in
        ' the grid keep their quantities.
        chkModoPrecios = New CheckBox With {.Text = "Solo actualizar precios (lo que agregues entra con cantidad 0)", .Location = New Point(6, 3), .AutoSize = True, .ForeColor = Color.FromArgb(160, 90, 0), .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)}
        AddHandler chkModoPrecios.CheckedChanged, AddressOf ModoPreciosCambiado
        panModo.Controls.Add(chkModoPrecios)
        panModo.Controls.Add(New Label With {.Text = "Agregá solo los productos a actualizar (entran con cantidad 0). Deshabilita ""Registrar ingreso"" y habilita ""Actualizar precios"". No mueve stock.", .Location = New Point(8, 24), .AutoSize = True, .ForeColor = cSec, .Font = New Font("Segoe UI", 8.0F, FontStyle.Italic)})

        ' The grid is added before its siblings so it fills the area left under the title and mode
        ' strip and above the totals strip.
        panDer.Controls.Add(dgv)
        panDer.Controls.Add(frente)
        panDer.Controls.Add(panModo)
        panDer.Controls.Add(tituloDer)
        contenedor.Controls.Add(panDer, 1, 0)

        ' contenedor is added before the header and top bar so it fills what those two panels
        ' leave.
        Me.Controls.Add(contenedor)
        Me.Controls.Add(panEncabezado)
        Me.Controls.Add(panTop)
    End Sub

    ''' <summary>
    ''' Setting each DataSource can raise SelectedIndexChanged, which runs CargarProductos and
    ''' SucursalCambiada before the default branch is chosen. That is why SucursalCambiada checks
    ''' that grid columns exist, and why CargarProductos runs again at the end.
    ''' </summary>
    Private Sub CargarDatos()
        ' Sucursales (no eliminadas / activas)
        Dim dtSuc = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Sucursales WHERE Activa=1 ORDER BY Nombre")
        cboSucursal.DisplayMember = "Nombre"
        cboSucursal.ValueMember = "Id"
        cboSucursal.DataSource = dtSuc

        ' Proveedores (solo nombre) + opción "todos" al tope (para listar todos los productos)
        Dim dtProv = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Proveedores WHERE Activo=1 ORDER BY Nombre")
        ' The synthetic "all suppliers" row carries Id 0. Every reader treats an Id of 0 or less
        ' as "no filter" or "no supplier".
        Dim filaTodos = dtProv.NewRow()
        filaTodos("Id") = 0
        filaTodos("Nombre") = "— Todos los proveedores —"
        dtProv.Rows.InsertAt(filaTodos, 0)
        cboProveedor.DisplayMember = "Nombre"
        cboProveedor.ValueMember = "Id"
        cboProveedor.DataSource = dtProv

        ' Resale percentages are loaded before the grid columns exist; they are only read later,
        ' when rows are added.
        CargarReventa()
        CrearColumnas()

        ' Defaults: sucursal “Casa Central” si existe
        Dim casa As Integer = -1
        ' The first active branch, in name order, whose name contains "casa central" in any letter
        ' case becomes the default. Otherwise the first branch in the list is used.
        For Each fila As DataRow In dtSuc.Rows
            If Convert.ToString(fila("Nombre")).ToLowerInvariant().Contains("casa central") Then
                casa = Convert.ToInt32(fila("Id"))
                Exit For
            End If
        Next
        If casa < 0 AndAlso dtSuc.Rows.Count > 0 Then casa = Convert.ToInt32(dtSuc.Rows(0)("Id"))
        If casa >= 0 Then
            Try
                ' The Id column is Int64 (SQLite), and Mono only matches a value of the same type.
                cboSucursal.SelectedValue = CLng(casa)
            Catch
                ' If the value assignment throws, the first branch is selected instead; that index
                ' exists because casa is only set when dtSuc has rows.
                cboSucursal.SelectedIndex = 0
            End Try
        End If

        ' Called explicitly so the list reflects the final supplier selection even if binding
        ' events fired earlier with a transient value.
        CargarProductos()
    End Sub

    ' Carga la sucursal "Reventa" (si hay) y el % de reventa por producto.
    Private Sub CargarReventa()
        ' Reset first so that, if the lookup fails or finds nothing, no resale prices are computed
        ' or saved.
        _revSucId = 0
        _revPct.Clear()
        Try
            ' If several active branches match, the lowest Id wins.
            Dim rSuc = BaseDatos.ObtenerValor("SELECT Id FROM Sucursales WHERE Activa=1 AND LOWER(Nombre) LIKE '%reventa%' ORDER BY Id")
            If rSuc IsNot Nothing AndAlso Not IsDBNull(rSuc) Then _revSucId = Convert.ToInt32(rSuc)
            If _revSucId > 0 Then
                Dim dt = BaseDatos.ObtenerTabla("SELECT ProductoId, Porcentaje FROM ProductoStockSucursal WHERE SucursalId=@S", BaseDatos.Param("@S", _revSucId))
                For Each r As DataRow In dt.Rows
                    ' A NULL percentage is stored as 0, which makes the resale price equal to
                    ' Costo Bien.
                    _revPct(Convert.ToInt32(r("ProductoId"))) = If(IsDBNull(r("Porcentaje")), 0D, Convert.ToDecimal(r("Porcentaje")))
                Next
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Columns are cleared first so calling this again cannot duplicate them. The hidden columns
    ''' carry per-row inputs (Id, formula, percentages) that RecalcularFila and Registrar read back.
    ''' </summary>
    Private Sub CrearColumnas()
        dgv.Columns.Clear()
        ' Hidden key for each row: negative for services. Duplicate detection, recalculation and
        ' saving all read the Id from here.
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "ProdId", .HeaderText = "ProdId", .Visible = False})
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Producto", .HeaderText = "Producto", .ReadOnly = True, .FillWeight = 22})
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "StockActual", .HeaderText = "Stock actual", .ReadOnly = True, .FillWeight = 8})
        ' Editable; a negative value means a return and lowers stock when saved.
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Cantidad", .HeaderText = "Agregar", .FillWeight = 8})
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Quedara", .HeaderText = "Quedará", .ReadOnly = True, .FillWeight = 8})
        ' Editable unit cost. Whatever is typed here becomes Productos.Costo or Servicios.Costo on
        ' saving, even in price-only mode.
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Costo", .HeaderText = "Costo", .FillWeight = 9})
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "CostoBien", .HeaderText = "Costo Bien", .ReadOnly = True, .FillWeight = 9})
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Formula", .HeaderText = "Fórmula", .ReadOnly = True, .Visible = False})
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "PrecioVenta", .HeaderText = "P. Venta", .ReadOnly = True, .FillWeight = 10})
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Reventa", .HeaderText = "Reventa", .ReadOnly = True, .FillWeight = 9})
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Total", .HeaderText = "Total", .ReadOnly = True, .FillWeight = 11})
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "TotalBien", .HeaderText = "Total Bien", .ReadOnly = True, .FillWeight = 11})
        ' Copied when the row is added. Later supplier changes do not update rows already in the
        ' grid.
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "ProvPct", .HeaderText = "ProvPct", .Visible = False})
        ' The only hidden percentage that is refreshed afterwards: SucursalCambiada rewrites it on
        ' each branch change.
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "SucPct", .HeaderText = "SucPct", .Visible = False})
        dgv.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "RevPct", .HeaderText = "RevPct", .Visible = False})

        ' Estilos numéricos
        For Each c As String In {"StockActual", "Cantidad", "Quedara", "Costo", "CostoBien", "Reventa", "PrecioVenta", "Total", "TotalBien"}
            dgv.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        ' N2 affects display only; the cell values stay unrounded decimals as RecalcularFila
        ' assigns them.
        For Each c As String In {"Costo", "CostoBien", "Reventa", "PrecioVenta", "Total", "TotalBien"}
            dgv.Columns(c).DefaultCellStyle.Format = "N2"
        Next
        dgv.Columns("CostoBien").DefaultCellStyle.ForeColor = cAzul
        dgv.Columns("Reventa").DefaultCellStyle.ForeColor = Color.FromArgb(140, 90, 0)
        dgv.Columns("PrecioVenta").DefaultCellStyle.ForeColor = cVerde
        dgv.Columns("TotalBien").DefaultCellStyle.ForeColor = cVerde
        dgv.Columns("Total").DefaultCellStyle.Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)
    End Sub

    ' ===================== Proveedor =====================
    Private Sub ProveedorCambiado(sender As Object, e As EventArgs)
        ' Reloads only the product list. Rows already in the grid keep the supplier data they were
        ' added with.
        CargarProductos()
    End Sub

    ''' <summary>
    ''' Picks the supplier from the search text when the match is clear. An exact name match
    ''' (ignoring case) wins over any partial match. A partial match is used only when exactly one
    ''' supplier contains the text. For example, "dist" contained in two supplier names leaves the
    ''' selection unchanged.
    ''' </summary>
    Private Sub AutoSeleccionarProveedorPorTexto(filtro As String)
        If cboProveedor Is Nothing OrElse cboProveedor.Items.Count = 0 Then Exit Sub
        Dim texto As String = filtro.Trim()
        ' Fewer than 3 characters never changes the supplier, so short searches don't jump between
        ' suppliers.
        If texto.Length < 3 Then Exit Sub
        Dim exacto As Integer = -1, parcial As Integer = -1, nParcial As Integer = 0
        For Each item As Object In cboProveedor.Items
            Dim drv As DataRowView = TryCast(item, DataRowView)
            If drv Is Nothing Then Continue For
            Dim idProv As Integer = Convert.ToInt32(drv("Id"))
            ' Skips the synthetic "all suppliers" row, so typing never selects it.
            If idProv <= 0 Then Continue For
            Dim nombre As String = Convert.ToString(drv("Nombre")).Trim()
            If String.Equals(nombre, texto, StringComparison.OrdinalIgnoreCase) Then
                exacto = idProv
            ElseIf nombre.IndexOf(texto, StringComparison.OrdinalIgnoreCase) >= 0 Then
                parcial = idProv : nParcial += 1
            End If
        Next
        ' Exact match first, then a single partial match, otherwise -1; any value of 0 or less
        ' leaves the combo untouched.
        Dim idObj As Integer = If(exacto > 0, exacto, If(nParcial = 1, parcial, -1))
        If idObj <= 0 Then Exit Sub
        Dim actual As Integer = 0
        If cboProveedor.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboProveedor.SelectedValue) Then actual = Convert.ToInt32(cboProveedor.SelectedValue)
        ' Assigned only when different, so no redundant reload. CLng matches the Int64 Id column,
        ' as in CargarDatos.
        If idObj <> actual Then cboProveedor.SelectedValue = CLng(idObj)
    End Sub

    ''' <summary>
    ''' Runs on every branch change, including during binding before columns exist. The dictionaries
    ''' are rebuilt and visible rows get the new branch percentage, which changes P. Venta.
    ''' </summary>
    Private Sub SucursalCambiada(sender As Object, e As EventArgs)
        ' Cleared up front, so when no branch is selected or the query fails, all products fall
        ' back to 0 % and 0 stock.
        _sucPct.Clear()
        _sucStock.Clear()
        If cboSucursal.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboSucursal.SelectedValue) Then
            Try
                ' SelectedValue is passed straight as the parameter, so its Int64 type reaches the
                ' query.
                Dim dt = BaseDatos.ObtenerTabla("SELECT ProductoId, Porcentaje, StockActual FROM ProductoStockSucursal WHERE SucursalId=@S", BaseDatos.Param("@S", cboSucursal.SelectedValue))
                For Each r As DataRow In dt.Rows
                    Dim pid As Integer = Convert.ToInt32(r("ProductoId"))
                    _sucPct(pid) = If(IsDBNull(r("Porcentaje")), 0D, Convert.ToDecimal(r("Porcentaje")))
                    _sucStock(pid) = If(IsDBNull(r("StockActual")), 0, Convert.ToInt32(r("StockActual")))
                Next
            Catch
            End Try
        End If
        ' Refleja el stock elegido en las filas ya cargadas (y recalcula Quedará).
        If dgv IsNot Nothing AndAlso dgv.Columns.Count > 0 Then
            ' The StockActual column is rewritten too, but StockEfectivoSuc does not depend on the
            ' branch, so only SucPct and the derived prices change.
            For Each row As DataGridViewRow In dgv.Rows
                If Not row.IsNewRow Then
                    Dim pid As Integer = Convert.ToInt32(row.Cells("ProdId").Value)
                    ' El stock que se muestra es el global del producto (no el de la sucursal).
                    row.Cells("StockActual").Value = StockEfectivoSuc(pid)
                    ' Products without a row for the new branch get 0 %, so P. Venta drops to
                    ' Costo Bien.
                    row.Cells("SucPct").Value = If(_sucPct.ContainsKey(pid), _sucPct(pid), 0D)
                    RecalcularFila(row)
                End If
            Next
            ActualizarTotal()
        End If
    End Sub

    ' ===================== Carga de productos (sin stock) =====================
    Private Sub CargarProductos()
        ' Cleared before querying, so a failed query leaves an empty list instead of stale
        ' products.
        _productos.Clear()
        ' SelectedValue may be the Id or, during binding, something else; the conversion below
        ' accepts only values that convert to a positive integer.
        Dim provId = cboProveedor.SelectedValue

        ' Lista SOLO los productos del proveedor seleccionado (Id <= 0 = "Todos" ? no filtra).
        Dim sql As String = "SELECT p.Id, p.Descripcion, p.Costo, " &
            "CASE WHEN ISNULL(p.PrecioMayorista,0) > 0 THEN p.PrecioMayorista ELSE ISNULL(p.PrecioEfectivo,0) END AS Reventa, " &
            "ISNULL(pr.ResultadoFormulaPorcentaje,0) AS ProvPct, ISNULL(pr.Formula,'') AS Formula, ISNULL(pr.Nombre,'') AS ProvNom " &
            "FROM Productos p LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId " &
            "WHERE p.Activo=1"
        ' The Id goes into the SQL as a converted integer, so only a number can reach the query
        ' text.
        If provId IsNot Nothing AndAlso Not IsDBNull(provId) AndAlso Convert.ToInt32(provId) > 0 Then sql &= " AND p.ProveedorId=" & Convert.ToInt32(provId)
        sql &= " ORDER BY p.Descripcion"

        ' A failure here is swallowed, and the list then holds only services if their query
        ' succeeds.
        Try
            Dim dt = BaseDatos.ObtenerTabla(sql)
            For Each r As DataRow In dt.Rows
                ' NULL numeric columns become 0, and NULL text becomes an empty string, so later
                ' calculations never see DBNull.
                _productos.Add(New ProdIng With {
                    .Id = Convert.ToInt32(r("Id")),
                    .Descripcion = Convert.ToString(r("Descripcion")),
                    .Costo = If(IsDBNull(r("Costo")), 0D, Convert.ToDecimal(r("Costo"))),
                    .Reventa = If(IsDBNull(r("Reventa")), 0D, Convert.ToDecimal(r("Reventa"))),
                    .ProvPct = If(IsDBNull(r("ProvPct")), 0D, Convert.ToDecimal(r("ProvPct"))),
                    .Formula = If(IsDBNull(r("Formula")), "", Convert.ToString(r("Formula"))),
                    .ProveedorNombre = If(IsDBNull(r("ProvNom")), "", Convert.ToString(r("ProvNom")))
                })
            Next
        Catch
        End Try

        ' Stock GLOBAL (Productos.StockActual) y suma por sucursal (para el "total")
        Try
            ' Global stock is reloaded on every supplier change, so newly added rows show the
            ' latest stored stock. Rows already in the grid keep the value they had when added.
            _stockGlobal.Clear()
            Dim dt = BaseDatos.ObtenerTabla("SELECT Id, ISNULL(StockActual,0) AS St FROM Productos WHERE Activo=1")
            For Each r As DataRow In dt.Rows
                _stockGlobal(Convert.ToInt32(r("Id"))) = Convert.ToInt32(r("St"))
            Next

            _sumSucTotal.Clear()
            ' Products with no branch rows are absent from this dictionary rather than stored as
            ' 0.
            Dim dt2 = BaseDatos.ObtenerTabla("SELECT ProductoId, ISNULL(SUM(StockActual),0) AS SumSt FROM ProductoStockSucursal GROUP BY ProductoId")
            For Each r As DataRow In dt2.Rows
                _sumSucTotal(Convert.ToInt32(r("ProductoId"))) = Convert.ToInt32(r("SumSt"))
            Next
        Catch
        End Try

        ' Servicios que controlan stock (se ingresan como productos; ID negativo para distinguir).
        Try
            ' Only active services flagged ControlaStock=1 are listed, always appended after the
            ' products and ordered by type and name.
            Dim dtSv As DataTable = BaseDatos.ObtenerTabla("SELECT Id, ISNULL(Tipo,'') AS Tipo, Nombre, ISNULL(Costo,0) AS Costo, ISNULL(StockActual,0) AS St " &
                                              "FROM Servicios WHERE Activo=1 AND ISNULL(ControlaStock,0)=1 ORDER BY Tipo, Nombre")
            For Each r As DataRow In dtSv.Rows
                ' Negating keeps service Ids apart from product Ids as long as stored Ids are
                ' positive. For example, service 7 becomes -7, and Registrar turns it back into 7.
                Dim idNeg As Integer = -Convert.ToInt32(r("Id"))
                Dim tipo As String = Convert.ToString(r("Tipo")).Trim()
                _productos.Add(New ProdIng With {
                    .Id = idNeg,
                    .Descripcion = "Servicio: " & If(tipo <> "", tipo & " - ", "") & Convert.ToString(r("Nombre")),
                    .Costo = If(IsDBNull(r("Costo")), 0D, Convert.ToDecimal(r("Costo"))),
                    .Reventa = 0D,
                    .ProvPct = 0D,
                    .Formula = "",
                    .ProveedorNombre = "Servicios",
                    .EsServicio = True
                })
                ' Service stock shares _stockGlobal under the negative key, so StockEfectivoSuc
                ' works unchanged for service rows.
                _stockGlobal(idNeg) = If(IsDBNull(r("St")), 0, Convert.ToInt32(r("St")))
            Next
        Catch
        End Try

        ' Each searchable entry joins the description and the supplier name, matching the two
        ' fields FiltrarLista checks.
        If _acBuscar IsNot Nothing Then _acBuscar.CargarPalabras(_productos.Select(Function(p) p.Descripcion & " " & p.ProveedorNombre))
        ' Re-applies the current search text to the new list.
        FiltrarLista()
    End Sub

    ' Stock "efectivo" que se muestra y se usa como piso por sucursal.
    ' Devuelve el stock GLOBAL del producto (Productos.StockActual)
    Private Function StockEfectivoSuc(pid As Integer) As Integer
        ' Missing Ids show 0, so a product that was inactive or failed to load still gets a
        ' numeric stock.
        If Not _stockGlobal.ContainsKey(pid) Then Return 0
        Return _stockGlobal(pid)
    End Function

    ' Sucursal donde se guarda el stock global del producto (Productos.StockActual) = Almacén del Ingreso.
    Private Function SucursalStockPool() As Integer
        ' Cached after the first positive result. A result of 0 is not cached, so the queries
        ' repeat on the next call.
        If _sucStockPoolId > 0 Then Return _sucStockPoolId
        ' Preferimos "Casa Central"; si no existe, caemos a la primera activa.
        Try
            ' Unlike CargarDatos, ties here are broken by lowest Id, not by name order, so the two
            ' defaults can differ when several names match.
            Dim v = BaseDatos.ObtenerValor("SELECT TOP 1 Id FROM Sucursales WHERE Activa=1 AND LOWER(Nombre) LIKE '%casa central%' ORDER BY Id")
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then _sucStockPoolId = Convert.ToInt32(v)
        Catch
        End Try
        ' Falls back to the lowest-Id active branch. If that also fails, 0 is returned and
        ' Registrar uses the sale branch instead.
        If _sucStockPoolId <= 0 Then
            Try
                Dim v = BaseDatos.ObtenerValor("SELECT TOP 1 Id FROM Sucursales WHERE Activa=1 ORDER BY Id")
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then _sucStockPoolId = Convert.ToInt32(v)
            Catch
            End Try
        End If
        Return _sucStockPoolId
    End Function

    ''' <summary>
    ''' Rebuilds the list inside BeginUpdate/EndUpdate so it repaints once. The Finally block
    ''' ensures EndUpdate runs even if filtering throws.
    ''' </summary>
    Private Sub FiltrarLista()
        lstProductos.BeginUpdate()
        Try
            lstProductos.Items.Clear()
            ' TextoBusqueda gives the text the helper considers the search term, which may differ
            ' from the raw box text.
            Dim filtro As String = BuscadorPalabras.TextoBusqueda(txtBuscar).Trim()
            Dim res As IEnumerable(Of ProdIng) = _productos
            If filtro <> "" Then
                ' OrderBy is stable, so descriptions starting with the term come first and each
                ' group keeps the query order. With no filter, services stay at the end.
                res = res.Where(Function(p) BuscadorPalabras.Coincide(p.Descripcion, filtro) OrElse BuscadorPalabras.Coincide(p.ProveedorNombre, filtro)) _
                        .OrderBy(Function(p) If(p.Descripcion.StartsWith(filtro, StringComparison.OrdinalIgnoreCase), 0, 1))
            End If
            ' Items are the ProdIng objects themselves, so AgregarSeleccion and AgregarTodo can
            ' cast them back without a lookup.
            lstProductos.Items.AddRange(res.Cast(Of Object).ToArray())
        Finally
            lstProductos.EndUpdate()
        End Try
        ' Runs after EndUpdate, so the count reflects the final list.
        ActualizarConteo()
    End Sub

    Private Sub ActualizarConteo()
        If lblConteo Is Nothing Then Exit Sub
        Dim n As Integer = lstProductos.Items.Count
        ' Uses the current culture's digit grouping and singular text only for exactly 1.
        lblConteo.Text = n.ToString("N0") & If(n = 1, " producto", " productos")
    End Sub

    ''' <summary>
    ''' Adds the highlighted product. In price-only mode it enters with quantity 0 and a repeat add
    ''' changes nothing; otherwise it enters with 1 and each repeat adds 1.
    ''' </summary>
    Private Sub AgregarSeleccion()
        Dim p As ProdIng = TryCast(lstProductos.SelectedItem, ProdIng)
        If p Is Nothing Then Exit Sub
        Dim modoPrecios As Boolean = (chkModoPrecios IsNot Nothing AndAlso chkModoPrecios.Checked)
        ' Not modoPrecios doubles as sumarSiExiste, so in price mode adding an existing product
        ' never changes its quantity.
        AgregarProductoIng(p, If(modoPrecios, 0D, 1D), Not modoPrecios)
        ActualizarTotal()
        If txtBuscar IsNot Nothing Then
            txtBuscar.Focus()
            txtBuscar.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' A product appears at most once in the grid: an existing row either gets +1 or is left alone,
    ''' never duplicated.
    ''' </summary>
    Private Sub AgregarProductoIng(p As ProdIng, cantidadInicial As Decimal, sumarSiExiste As Boolean)
        If p Is Nothing Then Exit Sub
        ' Si ya está, suma (acumula la cantidad en lugar de duplicar la fila).
        For Each r As DataGridViewRow In dgv.Rows
            If Not r.IsNewRow AndAlso Convert.ToInt32(r.Cells("ProdId").Value) = p.Id Then
                If sumarSiExiste Then
                    ' LeerDec clamps at 0, so a row holding -2 (a return) becomes 1, not -1, after
                    ' a repeat add.
                    r.Cells("Cantidad").Value = LeerDec(r, "Cantidad") + 1D
                    RecalcularFila(r)
                End If
                ' Returns in both cases once the row is found, so rows added through AgregarTodo
                ' are never changed by it.
                Return
            End If
        Next
        ' Read at add time from the current branch; SucursalCambiada keeps it in step afterwards.
        Dim sucPct As Decimal = If(_sucPct.ContainsKey(p.Id), _sucPct(p.Id), 0D)
        Dim idx As Integer = dgv.Rows.Add()
        Dim f = dgv.Rows(idx)
        f.Cells("ProdId").Value = p.Id
        f.Cells("Producto").Value = p.Descripcion
        ' Global stock for products and the service's own stock for negative Ids. Quedará adds the
        ' quantity to this value.
        f.Cells("StockActual").Value = StockEfectivoSuc(p.Id) ' global del producto
        f.Cells("Cantidad").Value = cantidadInicial
        f.Cells("Costo").Value = p.Costo
        f.Cells("Formula").Value = p.Formula
        f.Cells("Formula").ToolTipText = p.Formula
        ' The hidden columns freeze this product's supplier percentage, branch percentage and
        ' resale percentage into the row, so RecalcularFila needs no lookup.
        f.Cells("ProvPct").Value = p.ProvPct
        f.Cells("SucPct").Value = sucPct
        f.Cells("RevPct").Value = If(_revPct.ContainsKey(p.Id), _revPct(p.Id), 0D)
        ' Fills Costo Bien, prices, totals and Quedará immediately; the caller updates the grand
        ' totals.
        RecalcularFila(f)
    End Sub

    ''' <summary>
    ''' Adds every product currently shown in the list, so the search filter decides what is added.
    ''' Each new row gets quantity 0, and rows already in the grid are not changed.
    ''' </summary>
    Private Sub AgregarTodo()
        If lstProductos Is Nothing OrElse lstProductos.Items.Count = 0 Then
            MessageBox.Show("No hay productos en la lista para agregar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Asks for confirmation only above 60 items; smaller batches are added silently.
        If lstProductos.Items.Count > 60 Then
            Dim r As DialogResult = MessageBox.Show("Vas a agregar " & lstProductos.Items.Count & " productos a la grilla (con cantidad 0)." & vbCrLf &
                                    "Después cargá las cantidades que correspondan." & vbCrLf & vbCrLf & "¿Continuar?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If r <> DialogResult.Yes Then Exit Sub
        End If
        ' SuspendLayout avoids a relayout after every row while many are added.
        dgv.SuspendLayout()
        For Each item As Object In lstProductos.Items
            ' sumarSiExiste is False, so products already in the grid keep their quantities.
            AgregarProductoIng(TryCast(item, ProdIng), 0D, False)
        Next
        dgv.ResumeLayout()
        ActualizarTotal()
    End Sub

    ''' <summary>
    ''' Removes only the row holding the current cell, not every selected cell's row.
    ''' </summary>
    Private Sub QuitarItem()
        If dgv.CurrentRow IsNot Nothing AndAlso Not dgv.CurrentRow.IsNewRow Then
            dgv.Rows.Remove(dgv.CurrentRow)
            ActualizarTotal()
        End If
    End Sub

    ''' <summary>
    ''' Disables normal registering and bulk add while price-only mode is on, and shows the price
    ''' button instead, so only one of the two save paths is reachable.
    ''' </summary>
    Private Sub ModoPreciosCambiado(sender As Object, e As EventArgs)
        Dim soloPrecios As Boolean = (chkModoPrecios IsNot Nothing AndAlso chkModoPrecios.Checked)
        If btnRegistrar IsNot Nothing Then btnRegistrar.Enabled = Not soloPrecios
        If btnAgregarTodo IsNot Nothing Then btnAgregarTodo.Enabled = Not soloPrecios
        If btnActualizarPrecios IsNot Nothing Then btnActualizarPrecios.Visible = soloPrecios
    End Sub

    Private Sub QuitarTodo()
        ' Nothing to confirm when the grid is already empty.
        If dgv Is Nothing OrElse dgv.Rows.Count = 0 Then Exit Sub
        If MessageBox.Show("¿Quitar todos los ítems de la grilla?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        dgv.Rows.Clear()
        ActualizarTotal()
    End Sub

    ''' <summary>
    ''' Header-row events (index -1) are ignored; any finished cell edit recalculates the row and
    ''' the grand totals.
    ''' </summary>
    Private Sub CeldaEditada(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Exit Sub
        RecalcularFila(dgv.Rows(e.RowIndex))
        ActualizarTotal()
    End Sub

    ' ===================== Recalculo por fila =====================
    Private Sub RecalcularFila(row As DataGridViewRow)
        ' Cantidad keeps its sign while Costo is clamped. For example, -3 at cost -50 reads as
        ' quantity -3 at cost 0.
        Dim cant As Decimal = LeerDecSigned(row, "Cantidad")  ' puede ser negativo (devolución)
        Dim costo As Decimal = LeerDec(row, "Costo")           ' el costo no puede ser negativo
        Dim provPct As Decimal = LeerDecSigned(row, "ProvPct")
        Dim sucPct As Decimal = LeerDecSigned(row, "SucPct")
        Dim formula As String = Convert.ToString(row.Cells("Formula").Value)

        ' ===== Costo Bien =====
        ' Tildado: el acuerdo del proveedor (fórmula) se aplica al Costo (fórmula -> % del proveedor -> costo puro).
        ' Destildado: el Costo Bien es el Costo puro (sin acuerdo).
        Dim costoBien As Decimal = costo
        ' Unticked, or with no checkbox yet, Costo Bien stays equal to Costo.
        If chkAplicarFormula IsNot Nothing AndAlso chkAplicarFormula.Checked Then
            ' The formula is tried only for a positive cost. With a zero cost, or no formula, the
            ' supplier percentage applies directly, and a zero cost stays zero.
            If Not String.IsNullOrWhiteSpace(formula) AndAlso costo > 0D Then
                Dim base As Decimal
                Dim errMsg As String = ""
                ' On success, the formula result, rounded to 2 decimals, becomes Costo Bien. The
                ' error message is not shown.
                If CalculadoraFormulaProveedor.TryCalcularCostoPorFormula(formula, costo, base, errMsg) Then
                    costoBien = Math.Round(base, 2)
                Else
                    ' Example: cost 100 and supplier 10 % give 100 × 1.10 = 110.00. A negative
                    ' percentage lowers the cost.
                    costoBien = Math.Round(costo * (1D + provPct / 100D), 2) ' fallback: % del proveedor
                End If
            Else
                ' Same rule when there is no formula. For example, cost 80 with supplier -5 %
                ' gives 76.00.
                costoBien = Math.Round(costo * (1D + provPct / 100D), 2)
            End If
        End If

        ' ===== Precio de venta (P. Venta = Costo Bien + % de la sucursal de venta) =====
        Dim pv As Decimal = Math.Round(costoBien * (1D + sucPct / 100D), 2)

        ' ===== Precio de reventa (Costo Bien + % de la sucursal Reventa) =====
        Dim revPct As Decimal = LeerDecSigned(row, "RevPct")
        ' Worked through: Costo Bien 110, branch 30 % gives P. Venta 143.00, and resale 20 % gives
        ' 132.00. Both are rounded independently from Costo Bien.
        Dim reventa As Decimal = Math.Round(costoBien * (1D + revPct / 100D), 2)

        row.Cells("CostoBien").Value = costoBien
        row.Cells("PrecioVenta").Value = pv
        row.Cells("Reventa").Value = reventa
        ' Total uses the pure cost and TotalBien uses Costo Bien. For example, 3 units give 300.00
        ' and 330.00, and a return of -3 gives negative totals.
        row.Cells("Total").Value = Math.Round(cant * costo, 2)
        row.Cells("TotalBien").Value = Math.Round(cant * costoBien, 2)
        ' Quedará is stock plus quantity, converted to a whole number. For example, stock 5 plus 3
        ' shows 8, and stock 5 with a return of -7 shows -2.
        row.Cells("Quedara").Value = Convert.ToInt32(LeerDecSigned(row, "StockActual") + cant)
        ' Servicios: no cambian de precio ni se compran; solo se actualizan el stock y el costo de referencia.
        If Convert.ToInt32(row.Cells("ProdId").Value) < 0 Then
            ' Service rows clear both prices after they are computed. Registrar then reads them as
            ' 0 but does not store them for services.
            row.Cells("PrecioVenta").Value = Nothing
            row.Cells("Reventa").Value = Nothing
            row.Cells("Producto").Style.ForeColor = Color.FromArgb(22, 120, 70)
        End If
    End Sub

    ''' <summary>
    ''' Used when the formula checkbox changes, since every row's Costo Bien depends on it.
    ''' </summary>
    Private Sub RecalcularTodasLasFilas()
        If dgv Is Nothing Then Exit Sub
        For Each row As DataGridViewRow In dgv.Rows
            If Not row.IsNewRow Then RecalcularFila(row)
        Next
        ActualizarTotal()
    End Sub

    ''' <summary>
    ''' Sums all rows, including those with quantity 0, which contribute 0 unless the quantity is
    ''' fractional.
    ''' </summary>
    Private Sub ActualizarTotal()
        Dim total As Decimal = 0D, totalBien As Decimal = 0D
        For Each row As DataGridViewRow In dgv.Rows
            If row.IsNewRow Then Continue For
            total += LeerDecSigned(row, "Total")
            totalBien += LeerDecSigned(row, "TotalBien")
        Next
        lblTotal.Text = "TOTAL COMPRA: $ " & total.ToString("N2")
        lblTotalBien.Text = "Total bien: $ " & totalBien.ToString("N2")
    End Sub

    ''' <summary>
    ''' Reads a cell as a non-negative decimal: empty, DBNull and unparsable text give 0, and
    ''' negatives give 0.
    ''' </summary>
    Private Function LeerDec(row As DataGridViewRow, col As String) As Decimal
        Dim v = row.Cells(col).Value
        If v Is Nothing OrElse v Is DBNull.Value Then Return 0D
        Dim d As Decimal
        ' TryParse uses the current culture, so the decimal separator must match the system
        ' settings. For example, "abc" reads as 0.
        If Decimal.TryParse(Convert.ToString(v), d) Then Return Math.Max(0D, d)
        Return 0D
    End Function

    ' Como LeerDec, pero conserva el signo (para Cantidad: negativo = devolución; el resto también puede ser negativo).
    Private Function LeerDecSigned(row As DataGridViewRow, col As String) As Decimal
        Dim v = row.Cells(col).Value
        If v Is Nothing OrElse v Is DBNull.Value Then Return 0D
        Dim d As Decimal
        ' Unlike LeerDec, a parsed value keeps its sign, so returns and negative percentages pass
        ' through.
        If Decimal.TryParse(Convert.ToString(v), d) Then Return d
        Return 0D
    End Function

    ' ===================== Persistencia (ambos stocks) =====================
    ' soloPrecios=True: no crea el ingreso, ni movimientos, ni historial. Usado desde "Actualizar precios".
    Private Sub Registrar(Optional soloPrecios As Boolean = False)
        ' EndEdit commits a cell still being typed, so its value is read. Committing also raises
        ' CellEndEdit, which recalculates that row.
        dgv.EndEdit()
        ' AllowUserToAddRows is off, so a count of 0 really means no items.
        If dgv.Rows.Count = 0 Then
            MessageBox.Show("Agregá al menos un producto.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' A branch is required in both modes, because sale prices are always written to it.
        If cboSucursal.SelectedValue Is Nothing OrElse IsDBNull(cboSucursal.SelectedValue) Then
            MessageBox.Show("Elegí una sucursal.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Blindaje: si se cargó un N° de remito (documento físico),
        ' debe haber al menos un producto con cantidad a ingresar.
        If txtNroFactura.Text.Trim() <> "" Then
            ' This check also runs in price-only mode, so a filled invoice number there blocks
            ' saving unless some row has a positive quantity.
            Dim hay As Boolean = False
            For Each r As DataGridViewRow In dgv.Rows
                ' CInt rounds to even. For example, 0.4 gives 0 and does not count, while 0.6
                ' counts.
                If Not r.IsNewRow AndAlso CInt(LeerDecSigned(r, "Cantidad")) > 0 Then
                    hay = True : Exit For
                End If
            Next
            If Not hay Then
                MessageBox.Show("Cargaste un N° de remito: agregá al menos un producto con cantidad mayor a 0.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtNroFactura.Focus() : Exit Sub
            End If
        End If
        ' sucId receives P. Venta; sucCentral, the pool branch or sucId when none is found,
        ' receives all stock changes.
        Dim sucId As Integer = Convert.ToInt32(cboSucursal.SelectedValue)
        Dim pool As Integer = SucursalStockPool()
        Dim sucCentral As Integer = If(pool > 0, pool, sucId)        ' donde se guarda el stock global del producto (y el Quedará)
        ' provId stays Nothing for the "all suppliers" row, so the header stores NULL instead of
        ' 0.
        Dim provId As Object = Nothing
        If cboProveedor.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboProveedor.SelectedValue) Then
            Dim idProv As Integer = Convert.ToInt32(cboProveedor.SelectedValue)
            If idProv > 0 Then provId = idProv
        End If

        ' ---- pre-cálculo de cabecera (se hace antes de la transacción; no hay acceso a la BD acá) ----
        ' Totales del ingreso: solo las filas con cantidad distinta de 0.
        Dim totApagar As Decimal = 0D, totBienApagar As Decimal = 0D
        For Each r As DataGridViewRow In dgv.Rows
            If r.IsNewRow Then Continue For
            ' Rows whose quantity rounds to 0 are left out of the header totals even if their own
            ' Total is not exactly 0.
            If CInt(LeerDecSigned(r, "Cantidad")) = 0 Then Continue For
            totApagar += LeerDecSigned(r, "Total")
            totBienApagar += LeerDecSigned(r, "TotalBien")
        Next
        Dim nroFact As String = txtNroFactura.Text.Trim()
        Dim fechaFact As Date = dtpFechaFactura.Value.Date

        ' Any exception, including one thrown inside the transaction, lands in the Catch below.
        ' The form then stays open with the grid intact so the user can retry.
        Try
            ' Todo en una sola transacción: si alguna fila falla, se revierte todo el ingreso.
            BaseDatos.EnTransaccion(Sub(conn, tx)
                ' ---- Cabecera del ingreso (encabeza la factura/remito). Si es "Solo actualizar precios", no se crea ----
                Dim ingId As Integer = 0
                ' In price-only mode ingId stays 0. Nothing that uses it runs in that mode.
                If Not soloPrecios Then
                    BaseDatos.EjecutarSQLTx(conn, tx, "INSERT INTO Ingresos (Fecha, ProveedorId, SucursalId, UsuarioId, NroFactura, FechaFactura, Total, TotalBien) VALUES (GETDATE(), @Prov, @S, @U, @NF, @FF, @Tot, @TotB)",
                                            BaseDatos.Param("@Prov", If(provId, DBNull.Value)), BaseDatos.Param("@S", sucId), BaseDatos.Param("@U", Sesion.UsuarioId),
                                            BaseDatos.Param("@NF", If(nroFact <> "", CObj(nroFact), DBNull.Value)),
                                            BaseDatos.Param("@FF", fechaFact),
                                            BaseDatos.Param("@Tot", totApagar),
                                            BaseDatos.Param("@TotB", totBienApagar))
                    ' Must be read on the same connection and transaction right after the insert,
                    ' so it returns this header's Id.
                    ingId = BaseDatos.UltimoIdTx(conn, tx)
                End If

                ' Rows are processed in grid order; each performs its writes inside the same
                ' transaction.
                For Each row As DataGridViewRow In dgv.Rows
                    If row.IsNewRow Then Continue For
                    Dim prodId As Integer = Convert.ToInt32(row.Cells("ProdId").Value)
                    ' Fractional quantities are rounded to even here. For example, 2.5 saves as 2,
                    ' while the grid's Total used 2.5.
                    Dim cant As Integer = CInt(LeerDecSigned(row, "Cantidad")) ' negativo = devolución (resta mercancía)
                    Dim costo As Decimal = LeerDec(row, "Costo")
                    Dim costoBien As Decimal = LeerDec(row, "CostoBien")
                    Dim reventaNew As Decimal = LeerDec(row, "Reventa")       ' precio de reventa calculado (sucursal Reventa)
                    Dim pv As Decimal = LeerDec(row, "PrecioVenta")           ' P. Venta calculado (sucursal de venta)
                    Dim totE As Decimal = LeerDecSigned(row, "Total")
                    Dim totB As Decimal = LeerDecSigned(row, "TotalBien")
                    Dim provPct As Decimal = LeerDecSigned(row, "ProvPct")
                    Dim formula As String = Convert.ToString(row.Cells("Formula").Value)
                    Dim descProd As String = Convert.ToString(row.Cells("Producto").Value)

                    ' ===== Servicios que controlan stock (mercadería / insumos): solo se actualiza costo, stock y lista mayorista del servicio. =====
                    If prodId < 0 Then
                        ' Services follow their own path: they update only Servicios tables and
                        ' skip every product and branch write below.
                        Dim svId As Integer = -prodId
                        ' The previous stock is read before the stock update below, so the
                        ' movement records before and after values. For example, 10 plus 4 records
                        ' 10 and 14.
                        Dim vSv As Object = BaseDatos.ObtenerValorTx(conn, tx, "SELECT ISNULL(StockActual,0) FROM Servicios WHERE Id=@S", BaseDatos.Param("@S", svId))
                        Dim stockAntSv As Integer = If(vSv Is Nothing OrElse IsDBNull(vSv), 0, Convert.ToInt32(vSv))
                        ' El costo del servicio siempre se actualiza (también en "Actualizar precios").
                        BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE Servicios SET Costo=@C WHERE Id=@S", BaseDatos.Param("@C", costo), BaseDatos.Param("@S", svId))
                        ' Si el servicio tiene mark-up, su precio de venta (y lista mayorista) sigue al nuevo costo.
                        BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE Servicios SET PrecioBase=ROUND(@C*(1+ISNULL(MargenVenta,0)/100.0),2) WHERE Id=@S AND ISNULL(MargenVenta,0)<>0", BaseDatos.Param("@C", costo), BaseDatos.Param("@S", svId))
                        ' Branch prices of the service follow the new cost only where the branch
                        ' percentage is non-zero. For example, cost 200 at 25 % gives 250.00.
                        BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE ServicioPrecioSucursal SET PrecioVenta=ROUND(@C*(1+Porcentaje/100.0),2) WHERE ServicioId=@S AND Porcentaje<>0", BaseDatos.Param("@C", costo), BaseDatos.Param("@S", svId))
                        ' A stock change needs a non-zero quantity and a real receipt; price-only
                        ' mode leaves service stock alone.
                        If cant <> 0 AndAlso Not soloPrecios Then BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE Servicios SET StockActual=ISNULL(StockActual,0)+@Cant WHERE Id=@S", BaseDatos.Param("@Cant", cant), BaseDatos.Param("@S", svId))
                        ' Movement and detail lines are written only for a real receipt, because
                        ' they reference the new header Id.
                        If Not soloPrecios Then
                            If cant <> 0 Then
                                BaseDatos.EjecutarSQLTx(conn, tx, "INSERT INTO MovimientosServicio (ServicioId,Tipo,Cantidad,StockAnterior,StockNuevo,Motivo,UsuarioId,IngresoId,CostoUnitario,Fecha) VALUES (@S,'Entrada',@Cant,@Ant,@Nue,'Ingreso mercadería',@U,@I,@Costo,GETDATE())",
                                    BaseDatos.Param("@S", svId), BaseDatos.Param("@Cant", cant), BaseDatos.Param("@Ant", stockAntSv), BaseDatos.Param("@Nue", stockAntSv + cant), BaseDatos.Param("@U", Sesion.UsuarioId), BaseDatos.Param("@I", ingId), BaseDatos.Param("@Costo", costo))
                            End If
                            ' The detail line is written even for quantity 0, with ProductoId NULL
                            ' and the service Id, so the receipt lists every service row.
                            BaseDatos.EjecutarSQLTx(conn, tx, "INSERT INTO IngresoDetalle (IngresoId,ProductoId,ServicioId,Descripcion,Cantidad,CostoUnitario,CostoBien,ProvPct,Formula,PrecioVenta,Importe,ImporteBien) VALUES (@I,NULL,@S,@D,@Cant,@Costo,@CB,0,NULL,0,@Imp,@ImpB)",
                                BaseDatos.Param("@I", ingId), BaseDatos.Param("@S", svId), BaseDatos.Param("@D", descProd), BaseDatos.Param("@Cant", cant), BaseDatos.Param("@Costo", costo), BaseDatos.Param("@CB", costoBien), BaseDatos.Param("@Imp", totE), BaseDatos.Param("@ImpB", totB))
                        End If
                        ' Skips the product logic that follows; a service row never touches
                        ' ProductoStockSucursal or Productos.
                        Continue For
                    End If

                    ' El stock GLOBAL del producto vive en la sucursal del stock (y se resume en Productos.StockActual).
                    Dim stockAnt As Integer
                    ' asegura que exista la fila de la sucursal Stock (para poder sumarle y mostrar su stock)
                    BaseDatos.EjecutarSQLTx(conn, tx, "IF NOT EXISTS (SELECT 1 FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S) INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico,Porcentaje,PrecioVenta) SELECT @P,@S, ISNULL(p.StockActual,0) - ISNULL((SELECT SUM(x.StockActual) FROM ProductoStockSucursal x WHERE x.ProductoId=@P),0), 5,2,0,0 FROM Productos p WHERE p.Id=@P",
                        BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", sucCentral))

                    ' asegura que exista la fila de la sucursal de VENTA (solo para guardarle su precio; NO es stock)
                    BaseDatos.EjecutarSQLTx(conn, tx, "IF NOT EXISTS (SELECT 1 FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S) INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico,Porcentaje,PrecioVenta) VALUES (@P,@S,0,5,2,0,0)",
                        BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", sucId))

                    ' Both branch rows exist now, so this read finds a value. A pool row created
                    ' just now starts with the global stock minus the sum of the other branch
                    ' rows, so the later recomputation keeps the total. For example, global 10 and
                    ' other rows 4 give a pool row of 6.
                    Dim vStockAnt = BaseDatos.ObtenerValorTx(conn, tx, "SELECT StockActual FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S", BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", sucCentral))
                    ' stockAnt is the pool branch stock before this receipt, used for the
                    ' movement's previous and new values.
                    stockAnt = If(vStockAnt Is Nothing OrElse vStockAnt Is DBNull.Value, 0, Convert.ToInt32(vStockAnt))

                    ' 1) Costo canónico (Productos.Costo). SIEMPRE se actualiza, también en "Actualizar precios".
                    BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE Productos SET Costo=@C WHERE Id=@P", BaseDatos.Param("@C", costo), BaseDatos.Param("@P", prodId))

                    ' 2) Si hay sucursal Reventa (distinta de la de VENTA), se actualiza allí su precio de reventa.
                    If _revSucId > 0 AndAlso _revSucId <> sucId AndAlso reventaNew > 0D Then
                        ' The resale branch row is created on demand with zero stock, just to hold
                        ' the price.
                        BaseDatos.EjecutarSQLTx(conn, tx, "IF NOT EXISTS (SELECT 1 FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S) INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico,Porcentaje,PrecioVenta) VALUES (@P,@S,0,5,2,0,0)",
                            BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", _revSucId))
                        ' Skipped when the resale branch is the sale branch, so P. Venta written
                        ' in step 3 is not overwritten, and skipped when the resale price is 0.
                        BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE ProductoStockSucursal SET PrecioVenta=@Rev, FechaActualizacion=GETDATE() WHERE ProductoId=@P AND SucursalId=@S",
                            BaseDatos.Param("@Rev", reventaNew), BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", _revSucId))
                    End If

                    ' 3) Precio de VENTA (P. Venta) en la sucursal de venta (ya NO se mueve el stock).
                    BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE ProductoStockSucursal SET PrecioVenta=@PV, FechaActualizacion=GETDATE() WHERE ProductoId=@P AND SucursalId=@S",
                        BaseDatos.Param("@PV", pv), BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", sucId))

                    ' 4) Stock: se suma en la sucursal donde vive el stock global del producto.
                    If cant <> 0 AndAlso Not soloPrecios Then BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE ProductoStockSucursal SET StockActual=StockActual+@Cant, FechaActualizacion=GETDATE() WHERE ProductoId=@P AND SucursalId=@S", BaseDatos.Param("@Cant", cant), BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", sucCentral))

                    ' 5) Stock global = suma de las sucursales; precio efectivo = P. Venta.
                    BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE Productos SET StockActual = ISNULL((SELECT SUM(StockActual) FROM ProductoStockSucursal WHERE ProductoId=@P), 0), PrecioEfectivo=@PV WHERE Id=@P",
                        BaseDatos.Param("@P", prodId), BaseDatos.Param("@PV", pv))

                    ' Price history, stock movement and detail line are written only for real
                    ' receipts; price-only saves leave no trace apart from the updated values.
                    If Not soloPrecios Then
                        ' historial de precios (como hace Productos) — solo cuando hubo un ingreso real
                        BaseDatos.RegistrarHistorialPrecioTx(conn, tx, prodId, "Ingreso mercadería")
                        ' Movimiento de stock: se anota sobre la sucursal del stock global.
                        If cant <> 0 Then
                            ' The movement is recorded against the pool branch, not the sale
                            ' branch, with Importe = cost × integer quantity. For example, 3 ×
                            ' 12.50 gives 37.50.
                            BaseDatos.EjecutarSQLTx(conn, tx, "INSERT INTO MovimientosStock (ProductoId,SucursalId,Tipo,Cantidad,StockAnterior,StockNuevo,Motivo,UsuarioId,CostoUnitario,Importe) VALUES (@P,@S,'Entrada',@Cant,@Ant,@Nue,'Ingreso mercadería',@U,@Costo,@Imp)",
                                BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", sucCentral), BaseDatos.Param("@Cant", cant), BaseDatos.Param("@Ant", stockAnt), BaseDatos.Param("@Nue", stockAnt + cant), BaseDatos.Param("@U", Sesion.UsuarioId), BaseDatos.Param("@Costo", costo), BaseDatos.Param("@Imp", Math.Round(costo * cant, 2)))
                        End If

                        ' detalle del ingreso: costo puro (Costo) y costo bien (CostoBien)
                        BaseDatos.EjecutarSQLTx(conn, tx, "INSERT INTO IngresoDetalle (IngresoId,ProductoId,Descripcion,Cantidad,CostoUnitario,CostoBien,ProvPct,Formula,PrecioVenta,Importe,ImporteBien) VALUES (@I,@P,@D,@Cant,@Costo,@CB,@PP,@FM,@PV,@Imp,@ImpB)",
                            BaseDatos.Param("@I", ingId), BaseDatos.Param("@P", prodId), BaseDatos.Param("@D", descProd),
                            BaseDatos.Param("@Cant", cant), BaseDatos.Param("@Costo", costo), BaseDatos.Param("@CB", costoBien), BaseDatos.Param("@PP", provPct),
                            BaseDatos.Param("@FM", If(formula <> "", CObj(formula), DBNull.Value)),
                            BaseDatos.Param("@PV", pv),
                            BaseDatos.Param("@Imp", totE), BaseDatos.Param("@ImpB", totB))
                    End If
                Next
            End Sub)
            ' Reached only when the whole transaction finished. The OK result tells the caller
            ' that data changed.
            MessageBox.Show(If(soloPrecios, "¡Precios actualizados! Se actualizaron costo y precios (sin mover stock).", "¡Ingreso registrado! Se actualizaron costo, stock y precios."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ' Shows only the exception message; nothing was saved, per the transaction.
            MessageBox.Show("No se pudo registrar el ingreso:" & vbCrLf & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ===================== Impresión (lo cargado en la grilla) =====================
    Private _pcols As List(Of DataGridViewColumn)
    ''' <summary>
    ''' Next grid row to print. It persists between PrintPage calls so each page resumes where the
    ''' previous one stopped, and ImprimirIngreso resets it to 0 before printing.
    ''' </summary>
    Private _prow As Integer

    ''' <summary>
    ''' Prints the grid as it is, including unsaved rows. Only visible columns are printed, so
    ''' hidden Ids and percentages never appear on paper.
    ''' </summary>
    Private Sub ImprimirIngreso()
        If dgv Is Nothing OrElse dgv.Rows.Count = 0 Then
            MessageBox.Show("No hay ítems cargados para imprimir.", "Ingreso de mercadería", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The column list is captured once per print job, so every page uses the same columns and
        ' widths.
        _pcols = New List(Of DataGridViewColumn)()
        For Each col As DataGridViewColumn In dgv.Columns
            If col.Visible Then _pcols.Add(col)
        Next
        _prow = 0
        ' Printing happens only if the dialog returns OK. The document is disposed afterwards
        ' whether or not it printed.
        Using pd As New PrintDocument()
            pd.DocumentName = "PRIBERA - Ingreso de mercadería"
            pd.DefaultPageSettings.Landscape = True
            ' PrintPage runs once per page until it sets HasMorePages to False.
            AddHandler pd.PrintPage, AddressOf PrintPageIngreso
            Using dlg As New PrintDialog()
                dlg.Document = pd
                dlg.UseEXDialog = True
                If dlg.ShowDialog(Me) = DialogResult.OK Then pd.Print()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Draws one page: title, date, header row, as many grid rows as fit, and the total only after
    ''' the last row. The title and header row repeat on each page because this code runs on every
    ''' call.
    ''' </summary>
    Private Sub PrintPageIngreso(sender As Object, e As PrintPageEventArgs)
        ' Points scaled to 1/100 inch, as ImpresionTabla does: Mono's printer puts text drawn in
        ' Display units out of place.
        e.Graphics.PageUnit = GraphicsUnit.Point : e.Graphics.ScaleTransform(0.72F, 0.72F)
        ' Scaling points by 0.72 makes one unit equal 1/100 inch (0.72 × 1/72 inch), the same unit
        ' as MarginBounds, so margin coordinates can be used directly.
        Dim fTitulo As New Font("Segoe UI", 14, FontStyle.Bold)
        Dim fCuerpo As New Font("Segoe UI", 8)
        Dim fCabezal As New Font("Segoe UI", 8, FontStyle.Bold)
        Dim m = e.MarginBounds
        Dim y As Integer = m.Top

        e.Graphics.DrawString("Ingreso de mercadería", fTitulo, Brushes.Black, m.Left, y)
        ' The print time, not the receipt or invoice date, is placed 120 units (1.2 inches) left
        ' of the right margin.
        e.Graphics.DrawString(DateTime.Now.ToString("dd/MM/yyyy HH:mm"), fCuerpo, Brushes.Black, m.Right - 120, y + 5)
        y += 34

        Dim alto As Integer = 22
        Dim totalPeso As Single = 0
        ' Column widths are proportional to FillWeight, with a floor of 1. For example, weights 22
        ' and 8 on a 1000-unit width give 733 and 266 after truncation.
        For Each col As DataGridViewColumn In _pcols : totalPeso += Math.Max(1, col.FillWeight) : Next
        If totalPeso <= 0 Then totalPeso = 1
        Dim ancho As New List(Of Integer)
        For Each col As DataGridViewColumn In _pcols
            ancho.Add(CInt((Math.Max(1, col.FillWeight) / totalPeso) * m.Width))
        Next

        Dim fillH As New SolidBrush(Color.FromArgb(230, 238, 245))
        Dim pen As New Pen(Color.FromArgb(190, 200, 210))
        Dim x As Integer = m.Left
        ' Header cells are filled and outlined and their text is inset 3 units so it stays inside
        ' the borders.
        For c As Integer = 0 To _pcols.Count - 1
            Dim r As New Rectangle(x, y, ancho(c), alto)
            e.Graphics.FillRectangle(fillH, r)
            e.Graphics.DrawRectangle(pen, r)
            e.Graphics.DrawString(_pcols(c).HeaderText, fCabezal, Brushes.Black, New RectangleF(r.X + 3, r.Y + 4, r.Width - 6, r.Height - 6))
            x += ancho(c)
        Next
        y += alto

        ' Resumes from _prow. Rows already printed on earlier pages are not drawn again.
        Do While _prow < dgv.Rows.Count
            Dim dr = dgv.Rows(_prow)
            ' Kept as a guard even though the grid never has a new row; it only advances the
            ' index.
            If dr.IsNewRow Then
                _prow += 1 : Continue Do
            End If
            ' A row that would cross the bottom margin ends the page before being drawn; the next
            ' call starts with it. Resources are disposed here because of the early return.
            If y + alto > m.Bottom Then
                e.HasMorePages = True
                fTitulo.Dispose() : fCuerpo.Dispose() : fCabezal.Dispose() : fillH.Dispose() : pen.Dispose()
                Return
            End If
            x = m.Left
            For c As Integer = 0 To _pcols.Count - 1
                Dim rc As New Rectangle(x, y, ancho(c), alto)
                e.Graphics.DrawRectangle(pen, rc)
                ' Cells print their raw values, not the grid's N2 display format, so decimals may
                ' show more or fewer digits than on screen.
                Dim v = dr.Cells(_pcols(c).Name).Value
                e.Graphics.DrawString(If(v Is Nothing, "", v.ToString()), fCuerpo, Brushes.Black, New RectangleF(rc.X + 3, rc.Y + 4, rc.Width - 6, rc.Height - 6))
                x += ancho(c)
            Next
            y += alto
            _prow += 1
        Loop

        y += 10
        ' The purchase total is taken from the label text, so it matches what the screen last
        ' showed. Total bien is not printed.
        If lblTotal IsNot Nothing Then
            Using fTotal As New Font("Segoe UI", 12, FontStyle.Bold)
                e.Graphics.DrawString(lblTotal.Text, fTotal, Brushes.Black, m.Right - 280, y)
            End Using
        End If
        ' Finishes the job. Resources are disposed explicitly at the end, mirroring the
        ' early-return path.
        e.HasMorePages = False
        fTitulo.Dispose() : fCuerpo.Dispose() : fCabezal.Dispose() : fillH.Dispose() : pen.Dispose()
    End Sub

End Class
