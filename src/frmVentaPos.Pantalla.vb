' Builds the point-of-sale "Registrar venta" screen entirely in code. It lays out a header, a top
' bar for branch, customer and pet, and a two-column body: catalog search and quick-add buttons on
' the left, and on the right the cart grid with discount, split-payment and total controls.
' Construir creates each control, keeps the ones other members need in form fields, and wires
' their events to handlers kept elsewhere in the partial class, such as AgregarSeleccion, Cobrar,
' ActualizarMixto and ActualizarTotal. It also starts two Forms timers, one polling for changes
' made elsewhere and one delaying photo loading while the product selection moves. The short subs
' at the end route discount and payment changes and ask for confirmation before a non-empty sale
' is discarded.
Imports JalnoLin.JalnoLin.BD
Imports JalnoLin.JalnoLin.VentasModule
Imports JalnoLin.JalnoLin.Modelos
Imports JalnoLin.JalnoLin.Ventas.VentaService
Imports JalnoLin.JalnoLin.Ventas.CatalogoProductosService
Imports JalnoLin.JalnoLin.Ventas.MotivosFavoritos
Imports JalnoLin.JalnoLin.EstadoService
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.ComponentModel

Partial Public Class frmVentaPos
    Inherits Form


    ' ── Sub-Builders ──
    Private Sub Construir()
        ' Header
        Dim hdr As New Panel() With {.Dock = DockStyle.Top, .Height = 52, .BackColor = cAzulOsc}
        ' The title label fills the 52-pixel header. Its 18-pixel left padding lines the text up
        ' away from the window edge.
        hdr.Controls.Add(New Label() With {
            .Text = "Registrar venta", .Dock = DockStyle.Fill, .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 15, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(18, 0, 0, 0)})

        ' Sucursal, Cliente y Mascota
        Dim topBar As New Panel() With {.Dock = DockStyle.Top, .Height = 86, .BackColor = Color.White, .Padding = New Padding(14, 8, 14, 8)}
        ' DropDownList lets the user pick only listed branches. No items are added here, so the
        ' combo starts empty. The topBar padding affects only docked children, so this and the
        ' other top-bar controls are placed by absolute Location.
        cboSucursal = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200,
                                           .Location = New Point(80, 9), .Font = New Font("Segoe UI", 9.5)}
        ' Cliente: se elige con un clic en el botón grande. El campo de texto queda oculto
        ' y lo usa el autocompletado.
        topBar.Controls.Add(New Label() With {.Text = "Sucursal:", .AutoSize = True, .Location = New Point(0, 12), .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 9)})
        topBar.Controls.Add(cboSucursal)
        topBar.Controls.Add(New Label() With {.Text = "Cliente:", .AutoSize = True, .Location = New Point(0, 54), .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 9)})
        ' The button text shows the no-customer state ("Consumidor Final"). The whole button is
        ' the customer picker, and the click goes straight to BuscarCliente.
        btnCliMasc = New Button() With {.Text = "👤  Consumidor Final — tocá para elegir", .Location = New Point(58, 48), .Width = 330, .Height = 32,
                                        .BackColor = cAzul, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
                                        .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9), .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(8, 0, 0, 0)}
        btnCliMasc.FlatAppearance.BorderSize = 0
        AddHandler btnCliMasc.Click, Sub() BuscarCliente()
        topBar.Controls.Add(btnCliMasc)
        ' The clear-customer button starts hidden and Construir never shows it. Its click resets
        ' both customer and pet through LimpiarClienteMascota.
        btnQuitarCli = New Button() With {.Text = "✕", .Location = New Point(392, 48), .Width = 32, .Height = 32,
                                          .BackColor = Color.White, .ForeColor = Color.FromArgb(185, 45, 45), .FlatStyle = FlatStyle.Flat,
                                          .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold), .Visible = False}
        btnQuitarCli.FlatAppearance.BorderColor = cBorde
        AddHandler btnQuitarCli.Click, Sub() LimpiarClienteMascota()
        topBar.Controls.Add(btnQuitarCli)
        topBar.Controls.Add(New Label() With {.Text = "Mascota:", .AutoSize = True, .Location = New Point(438, 54), .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 9)})
        ' The "Suele comprar" button is a local, not a field, so nothing else can reach it after
        ' construction. Its only behaviour is the MostrarHistorialCompras call.
        Dim btnSuelen As New Button() With {.Text = "🛒  Suele comprar", .Location = New Point(738, 8), .Width = 170, .Height = 28,
                                            .BackColor = cVerde, .ForeColor = Color.White,
                                            .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9)}
        btnSuelen.FlatAppearance.BorderSize = 0
        AddHandler btnSuelen.Click, Sub() MostrarHistorialCompras()
        topBar.Controls.Add(btnSuelen)
        ' Botón de cambio/devolución (visible si el usuario tiene el permiso)
        Dim btnDevol As New Button() With {.Text = "↩  Devolución / N. Crédito", .Location = New Point(915, 8), .Width = 210, .Height = 28,
                                           .BackColor = Color.FromArgb(185, 45, 45), .ForeColor = Color.White,
                                           .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9)}
        btnDevol.FlatAppearance.BorderSize = 0
        AddHandler btnDevol.Click, Sub() AbrirDevolucion()
        ' Visibility comes from Permisos.Puede for this key. The button is created and its click
        ' wired whatever the result, so this line alone decides whether the user sees it.
        btnDevol.Visible = Permisos.Puede("btn:Ventas:Devolucion")
        topBar.Controls.Add(btnDevol)

        ' Botón "Actualizar" (arriba): refresca el panel, por si cambian los combos o productos
        ' (los carga otro operador o se modificaron desde otra ventana).
        btnActualizar = New Button() With {.Text = "🔄  Actualizar", .Location = New Point(1133, 8), .Width = 150, .Height = 28,
                                           .BackColor = cSec, .ForeColor = Color.White,
                                           .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9)}
        btnActualizar.FlatAppearance.BorderSize = 0
        ' Manual reload through ActualizarDesdeBase. The 15-second timer below calls
        ' ChequearCambios instead, which is a separate path.
        AddHandler btnActualizar.Click, Sub() ActualizarDesdeBase()
        topBar.Controls.Add(btnActualizar)
        ' Detector de cambios de otras terminales: cada 15s revisa si hay cambios.
        _tmrCambios = New Timer() With {.Interval = 15000}
        AddHandler _tmrCambios.Tick, Sub() ChequearCambios()
        ' The timer starts during construction, before the form is shown, so the first check runs
        ' 15000 ms after Construir rather than after the form appears.
        _tmrCambios.Start()
        ' Hidden and 10 pixels wide, it still belongs to topBar so its TextChanged handler stays
        ' live. AutoCompleteCustomSource is not filled here, so suggestions depend on entries
        ' added later.
        txtCliente = New TextBox() With {.AutoCompleteMode = AutoCompleteMode.SuggestAppend,
                    .AutoCompleteSource = AutoCompleteSource.CustomSource,
                    .Visible = False,
                    .Location = New Point(0, 40), .Width = 10}
        AddHandler txtCliente.TextChanged, AddressOf ClienteTextoCambiado
        ' The pet combo starts disabled and Construir never enables it. MascotaCambiada reacts to
        ' each selection change once other code fills and enables it.
        cboMascota = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(508, 49), .Width = 230, .Height = 30, .Font = New Font("Segoe UI", 9.5), .Enabled = False}
        AddHandler cboMascota.SelectedIndexChanged, AddressOf MascotaCambiada
        topBar.Controls.Add(txtCliente)
        topBar.Controls.Add(cboMascota)

        ' Panel principal con la grilla para buscar (izq) y la GRID del carrito grande (derecha)
        Dim pnlMain As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = cBg,
            .Padding = New Padding(12)
        }
        ' The two percent columns split the width 46/54 between catalog and cart. For example, at
        ' 1000 pixels of inner width that gives about 460 and 540, and the single 100% row takes
        ' the full height.
        pnlMain.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 46))
        pnlMain.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 54))
        pnlMain.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Columna del catálogo (izquierda)
        Dim pnlBuscar As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .Padding = New Padding(12),
            .Margin = New Padding(0, 0, 8, 0)
        }
        Dim lblBuscarTitulo As New Label() With {.Text = "Buscar producto", .Font = New Font("Segoe UI", 10, FontStyle.Bold), .ForeColor = cAzul, .Dock = DockStyle.Top, .Height = 26}
        ' Docked Top inside pnlBuscar, so its vertical position depends on the add order further
        ' down, not on where it is created.
        txtBuscar = New TextBox() With {
            .Dock = DockStyle.Top, .Height = 32,
            .Font = New Font("Segoe UI", 10.5), .BorderStyle = BorderStyle.FixedSingle
        }
        ' Buscador por palabras
        _acBuscar = BuscadorPalabras.Activar(txtBuscar, Sub(tx As String) ProcesarBusqueda(tx))
        ' Enter in the search box adds the current list selection, so the user can type and
        ' confirm without moving focus to the list.
        AddHandler txtBuscar.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Return Then AgregarSeleccion()
                                      End Sub
        ' Resultados: lista (izq) + foto del producto seleccionado (der)
        Dim pnlResultados As New Panel() With {.Dock = DockStyle.Top, .Height = 170}
        ' The list fills whatever pnlResultados' fixed 170-pixel height leaves after the photo box
        ' takes its right strip.
        lstProductos = New ListBox() With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10), .BorderStyle = BorderStyle.FixedSingle}
        AddHandler lstProductos.DoubleClick, Sub() AgregarSeleccion()
        ' Debounce for the photo. Each selection change stops and restarts this 220 ms timer, so
        ' only a pause in movement loads an image. For example, five arrow presses 100 ms apart
        ' restart it five times, and it fires once, 220 ms after the last press.
        _tmrFoto = New Timer() With {.Interval = 220}
        AddHandler _tmrFoto.Tick, Sub() MostrarFotoSeleccionada()
        AddHandler lstProductos.SelectedIndexChanged, Sub()
                                                          _tmrFoto.Stop()
                                                          _tmrFoto.Start()
                                                      End Sub
        ' Docked Right with a fixed 150-pixel width, and Zoom keeps the image's aspect ratio
        ' inside that box.
        picProducto = New PictureBox() With {.Dock = DockStyle.Right, .Width = 150, .SizeMode = PictureBoxSizeMode.Zoom,
                                              .BackColor = Color.FromArgb(245, 247, 250), .BorderStyle = BorderStyle.FixedSingle, .Margin = New Padding(6, 0, 0, 0)}
        ' This must come after picProducto is assigned, since the placeholder is drawn into it.
        ' The box therefore never appears empty before the first selection.
        MostrarPlaceholderFoto()
        ' The list (Fill) is added before the photo (Right). Because later-added controls dock
        ' first, the photo claims its 150 pixels and the list takes the rest.
        pnlResultados.Controls.Add(lstProductos)
        pnlResultados.Controls.Add(picProducto)
        Dim btnAgregar As New Button() With {
            .Text = "+ Agregar al carrito", .Dock = DockStyle.Top, .Height = 34,
            .BackColor = cAzul, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI Semibold", 9), .Cursor = Cursors.Hand
        }
        btnAgregar.FlatAppearance.BorderSize = 0
        ' The Agregar button, the double-click and Enter in the search box all go through
        ' AgregarSeleccion, so there is one path for adding a catalog item.
        AddHandler btnAgregar.Click, Sub() AgregarSeleccion()
        Dim btnCambio As New Button() With {
            .Text = "↩ Cambio (el cliente devuelve un producto)", .Dock = DockStyle.Top, .Height = 30,
            .BackColor = Color.White, .ForeColor = Color.FromArgb(185, 45, 45), .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI Semibold", 9), .Cursor = Cursors.Hand, .Margin = New Padding(0, 4, 0, 0)
        }
        btnCambio.FlatAppearance.BorderColor = Color.FromArgb(185, 45, 45)
        ' AgregarCambio handles an item the customer hands back, separately from the normal add
        ' path.
        AddHandler btnCambio.Click, Sub() AgregarCambio()
        Dim btnVarios As New Button() With {
            .Text = "+ Varios (monto manual)", .Dock = DockStyle.Top, .Height = 30,
            .BackColor = Color.White, .ForeColor = cAzul, .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI Semibold", 9), .Cursor = Cursors.Hand, .Margin = New Padding(0, 4, 0, 0)
        }
        btnVarios.FlatAppearance.BorderColor = cAzul
        ' The Varios entry uses a manual amount tied to the product id held in _prodVariosId. The
        ' two strings are passed as given.
        AddHandler btnVarios.Click, Sub() AgregarManual("Varios", _prodVariosId, "Varios")
        ' Baño y peluquería se cargan con monto MANUAL.
        Dim btnBano As New Button() With {
            .Text = "+ Baño y peluquería (monto manual)", .Dock = DockStyle.Top, .Height = 30,
            .BackColor = Color.White, .ForeColor = Color.FromArgb(140, 90, 0), .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI Semibold", 9), .Cursor = Cursors.Hand, .Margin = New Padding(0, 4, 0, 0)
        }
        btnBano.FlatAppearance.BorderColor = Color.FromArgb(210, 170, 90)
        ' Same manual-amount path as Varios, but with _prodBanoId, so the two kinds of line are
        ' recorded against different product ids.
        AddHandler btnBano.Click, Sub() AgregarManual("Baño y peluquería", _prodBanoId, "Baño y peluquería")
        Dim btnServ As New Button() With {
            .Text = "+ Servicio", .Dock = DockStyle.Top, .Height = 30,
            .BackColor = Color.White, .ForeColor = cVerde, .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI Semibold", 9), .Cursor = Cursors.Hand, .Margin = New Padding(0, 4, 0, 0)
        }
        btnServ.FlatAppearance.BorderColor = cVerde
        ' Each category button (Servicio, Farmacia, Collares, Juguete) calls its own selector
        ' instead of the generic search.
        AddHandler btnServ.Click, Sub() SeleccionarServicio()
        Dim btnFarm As New Button() With {
            .Text = "+ Farmacia", .Dock = DockStyle.Top, .Height = 30,
            .BackColor = Color.White, .ForeColor = Color.FromArgb(21, 101, 192), .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI Semibold", 9), .Cursor = Cursors.Hand, .Margin = New Padding(0, 4, 0, 0)
        }
        btnFarm.FlatAppearance.BorderColor = Color.FromArgb(21, 101, 192)
        AddHandler btnFarm.Click, Sub() SeleccionarFarmacia()
        ' Collares / Correas / Pretales
        Dim btnColl As New Button() With {
            .Text = "+ Collares / Correas / Pretales", .Dock = DockStyle.Top, .Height = 30,
            .BackColor = Color.White, .ForeColor = Color.FromArgb(124, 45, 18), .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI Semibold", 9), .Cursor = Cursors.Hand, .Margin = New Padding(0, 4, 0, 0)
        }
        btnColl.FlatAppearance.BorderColor = Color.FromArgb(124, 45, 18)
        AddHandler btnColl.Click, Sub() SeleccionarCollares()
        ' Juguete
        Dim btnJuguete As New Button() With {
            .Text = "+ Juguete", .Dock = DockStyle.Top, .Height = 30,
            .BackColor = Color.White, .ForeColor = Color.FromArgb(168, 40, 140), .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI Semibold", 9), .Cursor = Cursors.Hand, .Margin = New Padding(0, 4, 0, 0)
        }
        btnJuguete.FlatAppearance.BorderColor = Color.FromArgb(168, 40, 140)
        AddHandler btnJuguete.Click, Sub() SeleccionarJuguete()
        ' Favoritos: selector de proveedor y panel de accesos.
        Dim lblFav As New Label() With {.Text = "Favoritos (clic para agregar)", .Font = New Font("Segoe UI", 9), .ForeColor = cSec, .Dock = DockStyle.Top, .Height = 26, .Padding = New Padding(0, 8, 0, 0)}
        ' A fixed 40-pixel row holds the supplier selector above the favourites area.
        pnlGrupos = New Panel() With {.Dock = DockStyle.Top, .Height = 40, .BackColor = Color.White, .Padding = New Padding(0, 6, 0, 4)}
        Dim lblProv As New Label() With {.Text = "Proveedor:", .Dock = DockStyle.Left, .Width = 76, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI Semibold", 9), .ForeColor = cAzul}
        ' DropDown, not DropDownList, so the user may type a supplier name. Autocomplete suggests
        ' only from the combo's own items.
        cboGrupo = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDown,
                                        .Font = New Font("Segoe UI", 10), .FlatStyle = FlatStyle.Flat,
                                        .AutoCompleteMode = AutoCompleteMode.SuggestAppend, .AutoCompleteSource = AutoCompleteSource.ListItems}
        ' Picking from the list passes the selected item as text. Convert.ToString turns a Nothing
        ' selection into an empty string rather than failing.
        AddHandler cboGrupo.SelectedIndexChanged, Sub() SeleccionarGrupo(Convert.ToString(cboGrupo.SelectedItem))
        ' Enter applies the typed text even when it matches no list item, since
        ' SelectedIndexChanged would not fire for free text. SuppressKeyPress stops the key from
        ' being processed further, including the system beep.
        AddHandler cboGrupo.KeyDown, Sub(s, e)
                                         If e.KeyCode = Keys.Return Then
                                             SeleccionarGrupo(cboGrupo.Text)
                                             e.SuppressKeyPress = True
                                         End If
                                     End Sub
        ' The combo (Fill) is added before the label (Left), so the label docks first into its 76
        ' pixels and the combo takes the remaining width.
        pnlGrupos.Controls.Add(cboGrupo)
        pnlGrupos.Controls.Add(lblProv)
        ' FlowLayoutPanel with AutoScroll wraps favourite shortcuts and scrolls when they
        ' overflow. No shortcuts are added here.
        pnlAccesos = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .BackColor = Color.White, .AutoScroll = True, .Padding = New Padding(0, 4, 0, 0)}
        ' Reverse add order matters here. The Fill panel goes first so it gets the leftover space,
        ' and the title goes last so it docks at the very top. From top to bottom the column
        ' reads: title, search box, results, Agregar, Cambio, Varios, Baño, Servicio, Farmacia,
        ' Collares, Juguete, favourites label, supplier row, then the shortcuts.
        pnlBuscar.Controls.Add(pnlAccesos)
        pnlBuscar.Controls.Add(pnlGrupos)
        pnlBuscar.Controls.Add(lblFav)
        pnlBuscar.Controls.Add(btnJuguete)
        pnlBuscar.Controls.Add(btnColl)
        pnlBuscar.Controls.Add(btnFarm)
        pnlBuscar.Controls.Add(btnServ)
        pnlBuscar.Controls.Add(btnBano)
        pnlBuscar.Controls.Add(btnVarios)
        pnlBuscar.Controls.Add(btnCambio)
        pnlBuscar.Controls.Add(btnAgregar)
        pnlBuscar.Controls.Add(pnlResultados)
        pnlBuscar.Controls.Add(txtBuscar)
        pnlBuscar.Controls.Add(lblBuscarTitulo)

        ' Columna derecha: CARRITO GRANDE (lo ocupa casi todo)
        Dim pnlCarrito As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle,
            .Padding = New Padding(12)
        }
        Dim lblCarritoTitulo As New Label() With {.Text = "Venta actual", .Font = New Font("Segoe UI", 12, FontStyle.Bold), .ForeColor = cAzul, .Dock = DockStyle.Top, .Height = 30}
        ' Renglón "último cargado": feedback discreto cuando se suma un producto al carrito.
        lblUltimoItem = New Label() With {.Text = "", .Dock = DockStyle.Top, .Height = 22, .Font = New Font("Segoe UI Semibold", 9),
                                           .ForeColor = Color.FromArgb(21, 101, 192), .TextAlign = ContentAlignment.MiddleLeft}
        ' EditOnEnter starts editing as soon as a cell gets focus, which makes the quantity cell
        ' immediately typeable. No blank new row is offered, and Cantidad is the only text column
        ' left editable.
        dgv = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .EditMode = DataGridViewEditMode.EditOnEnter,
            .ScrollBars = ScrollBars.Vertical
        }
        dgv.EnableHeadersVisualStyles = False
        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(30, 41, 59)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold)
        ' The FillWeights add up to 100 (40+11+11+16+15+7), so each acts as a percentage of the
        ' grid width.
        dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Producto", .HeaderText = "Producto", .ReadOnly = True, .FillWeight = 40})
        dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Cantidad", .HeaderText = "Cant.", .FillWeight = 11})
        dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Stock", .HeaderText = "Stock", .ReadOnly = True, .FillWeight = 11})
        dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Precio", .HeaderText = "P. Unit", .ReadOnly = True, .FillWeight = 16})
        dgv.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Subtotal", .HeaderText = "Subtotal", .ReadOnly = True, .FillWeight = 15})
        ' UseColumnTextForButtonValue shows "✕" on every row without storing a value in each cell.
        dgv.Columns.Add(New DataGridViewButtonColumn() With {.Name = "Quitar", .HeaderText = "", .Text = "✕", .UseColumnTextForButtonValue = True, .FillWeight = 7})
        dgv.Columns("Cantidad").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dgv.Columns("Stock").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dgv.Columns("Stock").DefaultCellStyle.ForeColor = cSec   ' stock = dato de apoyo, tono neutro
        dgv.Columns("Precio").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dgv.Columns("Subtotal").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        ' CellValueChanged also fires when code sets a cell value, not only when the user edits.
        ' CarritoCantidadCambiada therefore sees the grid's own updates too.
        AddHandler dgv.CellValueChanged, AddressOf CarritoCantidadCambiada
        ' CellClick also fires for header clicks, with RowIndex -1, and for every column, not just
        ' Quitar. CarritoClick has to tell these cases apart.
        AddHandler dgv.CellClick, AddressOf CarritoClick

        ' Total y botones (abajo del carrito)
        pie = New Panel() With {
            .Dock = DockStyle.Bottom,
            .Height = 300,
            .BackColor = Color.White
        }
        ' Initial text uses a comma decimal, $ 0,00, matching the empty cart.
        lblTotal = New Label() With {.Text = "TOTAL: $ 0,00", .Font = New Font("Segoe UI", 20, FontStyle.Bold), .ForeColor = cAzul, .Dock = DockStyle.Top, .Height = 44, .TextAlign = ContentAlignment.MiddleRight}
        lblRecargo = New Label() With {.Text = "", .Font = New Font("Segoe UI", 9.5), .ForeColor = Color.FromArgb(180, 95, 10), .Dock = DockStyle.Top, .Height = 22, .TextAlign = ContentAlignment.MiddleRight}
        ' Two 50% columns with a fixed 34-pixel height. No payment-type buttons are added here.
        pnlPagoTipos = New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .ColumnCount = 2,
            .AutoSize = False,
            .Padding = New Padding(0),
            .Margin = New Padding(0),
            .Height = 34
        }
        pnlPagoTipos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        pnlPagoTipos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))

        ' Descuento / recargo
        pnlDesc = New Panel() With {.Dock = DockStyle.Top, .Height = 0, .Visible = False, .BackColor = Color.FromArgb(240, 250, 244)}
        pnlDesc.Controls.Add(New Label() With {.Text = "Descuento:", .AutoSize = True, .Location = New Point(4, 11), .ForeColor = cSec, .Font = New Font("Segoe UI", 10)})
        ' Discount accepts negative values down to -1000000 with two decimals. Its value is read
        ' together with cboTipoDescuento to decide percent or amount.
        numDescuento = New NumericUpDown() With {.Location = New Point(86, 8), .Width = 82, .DecimalPlaces = 2, .Minimum = -1000000, .Maximum = 100000000, .Value = 0, .Font = New Font("Segoe UI", 10)}
        cboTipoDescuento = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(172, 8), .Width = 52, .Font = New Font("Segoe UI", 10)}
        ' SelectedIndex is set before the handler is attached below, so no recalculation runs
        ' during construction. Note that index 0 is "%" here but "$" in cboTipoRecargo.
        cboTipoDescuento.Items.AddRange({"%", "$"}) : cboTipoDescuento.SelectedIndex = 0
        ' Every discount or surcharge input goes through ActualizarLuegoDescuento, so the
        ' mixed-payment remainder and the plain total stay in sync with these fields.
        AddHandler numDescuento.ValueChanged, Sub() ActualizarLuegoDescuento()
        AddHandler cboTipoDescuento.SelectedIndexChanged, Sub() ActualizarLuegoDescuento()
        pnlDesc.Controls.Add(numDescuento) : pnlDesc.Controls.Add(cboTipoDescuento)
        pnlDesc.Controls.Add(New Label() With {.Text = "Recargo:", .AutoSize = True, .Location = New Point(244, 11), .ForeColor = cSec, .Font = New Font("Segoe UI", 10)})
        ' The manual surcharge is clamped at 0 minimum, unlike the discount, so it cannot go
        ' negative.
        numRecargoManual = New NumericUpDown() With {.Location = New Point(308, 8), .Width = 82, .DecimalPlaces = 2, .Minimum = 0, .Maximum = 100000000, .Value = 0, .Font = New Font("Segoe UI", 10)}
        AddHandler numRecargoManual.ValueChanged, Sub() ActualizarLuegoDescuento()
        pnlDesc.Controls.Add(numRecargoManual)
        cboTipoRecargo = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(394, 8), .Width = 52, .Font = New Font("Segoe UI", 10)}
        ' Item order is reversed compared with the discount combo, so index 0 means a fixed amount
        ' by default. Code reading SelectedIndex must use each combo's own order.
        cboTipoRecargo.Items.AddRange({"$", "%"}) : cboTipoRecargo.SelectedIndex = 0
        AddHandler cboTipoRecargo.SelectedIndexChanged, Sub() ActualizarLuegoDescuento()
        pnlDesc.Controls.Add(cboTipoRecargo)

        ' Toggles: Descuento / Pago en 2 medios
        btnDescToggle = New Button() With {.Text = "% Descuento", .Dock = DockStyle.Fill, .BackColor = Color.FromArgb(236, 253, 245), .ForeColor = cVerde, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Cursor = Cursors.Hand, .Margin = New Padding(2)}
        btnDescToggle.FlatAppearance.BorderColor = cVerde
        AddHandler btnDescToggle.Click, Sub() ToggleDescuento()
        ' btnMixto starts neutral (white background, secondary text). ToggleMixto flips between
        ' activating split payment and clearing the payment selection.
        btnMixto = New Button() With {.Text = "Pago en 2 medios", .Dock = DockStyle.Fill, .BackColor = Color.White, .ForeColor = cSec, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .Cursor = Cursors.Hand, .Margin = New Padding(2)}
        btnMixto.FlatAppearance.BorderColor = cBorde
        AddHandler btnMixto.Click, Sub() ToggleMixto()
        ' Panel del pago dividido en 2 medios (cuando es mixto: efectivo+débito, etc.)
        pnlMixto = New Panel() With {.Dock = DockStyle.Top, .Height = 0, .Visible = False, .BackColor = Color.FromArgb(255, 251, 235)}
        ' The label states the rule that whatever the two chosen amounts don't cover is assigned
        ' to cash.
        pnlMixto.Controls.Add(New Label() With {.Text = "Pago dividido en 2 medios (el resto va a Efectivo):", .AutoSize = True, .Location = New Point(4, 4), .ForeColor = cAmarilloD, .Font = New Font("Segoe UI", 8, FontStyle.Bold)})
        ' Both method combos are DropDownList with no items yet. Attaching their handlers
        ' afterwards causes no calls during construction.
        cboMixtoA = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(6, 24), .Width = 150, .Font = New Font("Segoe UI", 9.5)}
        numMixtoA = New NumericUpDown() With {.Location = New Point(162, 24), .Width = 110, .DecimalPlaces = 2, .Minimum = 0, .Maximum = 100000000, .Font = New Font("Segoe UI", 9.5, FontStyle.Bold)}
        cboMixtoB = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(6, 52), .Width = 150, .Font = New Font("Segoe UI", 9.5)}
        numMixtoB = New NumericUpDown() With {.Location = New Point(162, 52), .Width = 110, .DecimalPlaces = 2, .Minimum = 0, .Maximum = 100000000, .Font = New Font("Segoe UI", 9.5, FontStyle.Bold)}
        ' lblMixtoResto shows the computed remainder. A fixed size keeps the layout stable as the
        ' text changes length.
        lblMixtoResto = New Label() With {.Text = "", .AutoSize = False, .Location = New Point(6, 80), .Width = 380, .Height = 20, .ForeColor = Color.FromArgb(22, 101, 52), .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
        ' Any change to a method or amount recomputes the split through ActualizarMixto.
        AddHandler cboMixtoA.SelectedIndexChanged, Sub() ActualizarMixto()
        AddHandler cboMixtoB.SelectedIndexChanged, Sub() ActualizarMixto()
        AddHandler numMixtoA.ValueChanged, Sub() ActualizarMixto()
        AddHandler numMixtoB.ValueChanged, Sub() ActualizarMixto()
        pnlMixto.Controls.Add(cboMixtoA) : pnlMixto.Controls.Add(numMixtoA)
        pnlMixto.Controls.Add(cboMixtoB) : pnlMixto.Controls.Add(numMixtoB)
        pnlMixto.Controls.Add(lblMixtoResto)
        ' Toggles en 2 columnas (50/50): Pago en 2 medios | Descuento
        Dim pnlTogglesRow As New TableLayoutPanel() With {.Dock = DockStyle.Top, .ColumnCount = 2, .RowCount = 1,
                                                           .Height = 32, .Margin = New Padding(0), .Padding = New Padding(0)}
        pnlTogglesRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        pnlTogglesRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        ' Split payment goes in the left cell and discount in the right, each taking half the row.
        pnlTogglesRow.Controls.Add(btnMixto, 0, 0)
        pnlTogglesRow.Controls.Add(btnDescToggle, 1, 0)

        ' Pago en domicilio (sin emoji: con uno, la casilla de Mono no dibuja el texto)
        chkDomicilio = New CheckBox() With {
            .Text = "Pago en domicilio (se cobra al entregar)",
            .Dock = DockStyle.Top,
            .AutoSize = False,
            .Height = 32,
            .ForeColor = Color.FromArgb(146, 64, 14),
            .BackColor = Color.FromArgb(255, 247, 224),
            .Font = New Font("Segoe UI Semibold", 9),
            .Padding = New Padding(8, 6, 0, 6),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        ' Domicilio: visible si el usuario tiene el permiso
        chkDomicilio.Visible = Permisos.Puede("btn:Ventas:Domicilio")

        ' Botones (Cancelar | Registrar venta, y a la derecha el botón de imprimir)
        Dim pnlBtnRow As New Panel() With {.Dock = DockStyle.Bottom, .Height = 52}
        ' Cancelar docks Left at 100 pixels. Because it is added last to pnlBtnRow, it docks
        ' before the other buttons.
        Dim btnCancelar As New Button() With {
            .Text = "Cancelar", .Dock = DockStyle.Left, .Width = 100,
            .BackColor = Color.White, .ForeColor = cSec, .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand
        }
        btnCancelar.FlatAppearance.BorderColor = cBorde
        AddHandler btnCancelar.Click, Sub() AccionCancelar()

        Dim btnConfirmar As New Button() With {
            .Text = "Registrar venta", .Dock = DockStyle.Fill,
            .BackColor = cVerde, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .Font = New Font("Segoe UI", 13, FontStyle.Bold)
        }
        btnConfirmar.FlatAppearance.BorderSize = 0
        ' The two register buttons differ only in the Boolean passed to Cobrar: False here, True
        ' on the print button.
        AddHandler btnConfirmar.Click, Sub() Cobrar(False)

        ' Botón Registrar + Imprimir: a la derecha del de confirmar
        Dim btnConfirmarImprimir As New Button() With {
            .Text = "Registrar Vta - Imprimir", .Dock = DockStyle.Right, .Width = 190,
            .BackColor = Color.FromArgb(21, 101, 192), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .Font = New Font("Segoe UI Semibold", 9.5, FontStyle.Bold)
        }
        btnConfirmarImprimir.FlatAppearance.BorderSize = 0
        AddHandler btnConfirmarImprimir.Click, Sub() Cobrar(True)
        ' Add order: Fill first, then Right, then Left. That leaves Cancelar 100 pixels on the
        ' left, Imprimir 190 on the right, and Registrar the middle.
        pnlBtnRow.Controls.Add(btnConfirmar)
        pnlBtnRow.Controls.Add(btnConfirmarImprimir)
        pnlBtnRow.Controls.Add(btnCancelar)

        ' The fixed 122 pixels hold the 52-pixel button row plus the 44-pixel total and the
        ' 22-pixel surcharge line (118 in all). Taller children would be clipped.
        Dim pnlTotales As New Panel() With {.Dock = DockStyle.Bottom, .Height = 122, .BackColor = Color.White}
        pnlTotales.Controls.Add(pnlBtnRow)
        pnlTotales.Controls.Add(lblTotal)
        ' lblRecargo is added after lblTotal, so it docks first and sits above the total.
        pnlTotales.Controls.Add(lblRecargo)

        ' All pie children dock Top in reverse add order, so top to bottom they read: payment
        ' types, home delivery, toggles row, split-payment panel, discount panel. The last two
        ' start hidden with zero height.
        pie.Controls.Add(pnlDesc)
        pie.Controls.Add(pnlMixto)
        pie.Controls.Add(pnlTogglesRow)
        pie.Controls.Add(chkDomicilio)
        pie.Controls.Add(pnlPagoTipos)
        ' The grid (Fill) is added first, so it gets whatever remains between the top labels and
        ' the bottom panels.
        pnlCarrito.Controls.Add(dgv)
        pnlCarrito.Controls.Add(pie)
        ' pnlTotales is added after pie, so it docks first at the very bottom, with pie just above
        ' it.
        pnlCarrito.Controls.Add(pnlTotales)
        pnlCarrito.Controls.Add(lblUltimoItem)
        pnlCarrito.Controls.Add(lblCarritoTitulo)

        ' Explicit cell coordinates place search at column 0 and cart at column 1, matching the
        ' 46/54 column styles.
        pnlMain.Controls.Add(pnlBuscar, 0, 0)
        pnlMain.Controls.Add(pnlCarrito, 1, 0)

        ' Orden de Dock: el último añadido en el container se acomoda primero
        Me.Controls.Add(pnlMain)
        Me.Controls.Add(topBar)
        ' The header is added last, so it sits at the very top, with topBar under it and pnlMain
        ' filling the rest.
        Me.Controls.Add(hdr)

        ' Foco en el cuadro de búsqueda al abrir
        Me.ActiveControl = txtBuscar
        ' Called last, once every pie child exists and the permission-based visibility is set. The
        ' 300-pixel pie height is only a starting value until this runs.
        AjustarAltoPie()
    End Sub

    ' El temporizador de la foto se detiene para que cargue una sola vez.
    Private Sub MostrarFotoSeleccionada()
        _tmrFoto.Stop()
        ' The photo is for whatever is selected when the timer fires, not when the first change
        ' happened.
        MostrarFotoProducto()
    End Sub

    ' El resto del pago dividido depende del descuento y del recargo manual.
    Private Sub ActualizarLuegoDescuento()
        ' The _mixto flag picks exactly one path. The split-payment update already covers the
        ' total when that mode is on.
        If _mixto Then ActualizarMixto() Else ActualizarTotal()
    End Sub

    Private Sub ToggleMixto()
        ' _mixto is the toggle state. Turning it off goes through DeseleccionarFormaPago, not a
        ' dedicated off routine.
        If _mixto Then DeseleccionarFormaPago() Else ActivarMixto()
    End Sub

    Private Sub AccionCancelar()
        ' Short-circuit: an empty cart closes without asking. With items, any answer other than
        ' Yes keeps the form open. The form's Text is used as the dialog caption.
        If _carrito.Count > 0 AndAlso MessageBox.Show("¿Descartar la venta en curso?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Close()
    End Sub

End Class
