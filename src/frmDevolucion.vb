' Records a customer return: the returned goods go back into one branch's stock, and unless the
' user asks otherwise a credit note is written as a Ventas row with Estado 'Devolución' and
' negative amounts. In registered-client mode the user picks a client and then one of that
' client's sales, and the sale's product lines fill the item grid with the quantity still
' returnable. In final-consumer mode the lines come from a filtered in-memory catalog and the
' price can be edited. Each grid edit recomputes the row subtotal and the total label.
' RegistrarDevolucion validates the grid, asks for confirmation and writes the note, its lines,
' branch stock, the product's total stock and a stock movement on one connection and transaction.
' AplicarModo must run after every mode change because it resets the grid, the side panel and the
' refund choices.
Imports System.Data.SQLite

' =============================================================================
'  Devolución / Nota de crédito.
'  Registra una DEVOLUCIÓN de parte de un cliente: repone el stock (igual que
'  un ingreso de mercadería) y registra una nota de crédito dentro de Ventas,
'  con Estado = 'Devolución'. También se puede devolver la mercadería sin
'  nota de crédito.
'
'  Tiene dos modos (botón de radio arriba):
'   - CLIENTE REGISTRADO → busca la venta original, trae sus ítems y la nota de
'     crédito va a la cuenta corriente del cliente (o se devuelve el dinero).
'   - CONSUMIDOR FINAL  → sin venta original: eliges los productos del catálogo
'     y se devuelve el dinero (por defecto en efectivo).
'  El dinero se devuelve con una de las formas de pago cargadas.
' =============================================================================
Public Class frmDevolucion
    Inherits Form

    ''' <summary>
    ''' Fixed colour palette used by the header, buttons, labels and grid styling that Construir
    ''' builds.
    ''' </summary>
    Private ReadOnly cAzul As Color = Color.FromArgb(0, 120, 190)
    Private ReadOnly cAzulOsc As Color = Color.FromArgb(8, 37, 67)
    Private ReadOnly cVerde As Color = Color.FromArgb(34, 150, 90)
    Private ReadOnly cRojo As Color = Color.FromArgb(185, 45, 45)
    Private ReadOnly cSec As Color = Color.FromArgb(100, 116, 139)
    Private ReadOnly cBorde As Color = Color.FromArgb(226, 232, 240)
    Private ReadOnly cBg As Color = Color.FromArgb(248, 250, 252)

    ''' <summary>
    ''' Stays Nothing until ElegirCliente succeeds, and is reset to Nothing whenever consumer mode
    ''' is applied; _clienteTexto is the name shown on the button and in the messages.
    ''' </summary>
    Private _clienteId As Integer? = Nothing
    Private _clienteTexto As String = ""
    ''' <summary>
    ''' Id of the sale whose items are in the grid, or 0 when there is none. VentaSeleccionada
    ''' compares against it to avoid reloading, and RegistrarDevolucion requires it to be above 0 in
    ''' client mode.
    ''' </summary>
    Private _ventaSelId As Integer = 0
    Private _modoConsumidor As Boolean = False
    ''' <summary>
    ''' Raised while the code itself sets the radio buttons, so the CheckedChanged handler does not
    ''' react to those changes.
    ''' </summary>
    Private _cambiandoModo As Boolean = False

    ' Catálogo de productos (buscador del modo consumidor final).
    Private Class ProdDev
        ''' <summary>
        ''' One catalog entry. Precio is the product's cash price, and Costo is copied into the
        ''' hidden CostoU column when the product is added to the grid.
        ''' </summary>
        Public Id As Integer
        Public Descripcion As String = ""
        Public Precio As Decimal
        Public Costo As Decimal
        ''' <summary>
        ''' The ListBox displays entries through ToString, so this text is what the search list
        ''' shows: Descripcion, four spaces, then the price with two decimals.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Descripcion & "    $ " & Precio.ToString("N2")
        End Function
    End Class
    ''' <summary>
    ''' Filled once by the constructor and only filtered afterwards, so catalog changes made while
    ''' the form is open are not seen here.
    ''' </summary>
    Private ReadOnly _productosCat As New List(Of ProdDev)

    Private btnCliente As Button
    Private cboSucursal As ComboBox
    Private cboFormaDev As ComboBox
    ''' <summary>
    ''' Display-only label for crediting the client's current account. It is offered only in client
    ''' mode and is compared with the selected item to set aCuentaCC, but the value stored in
    ''' Ventas.FormaPago is _formaCtaCte.
    ''' </summary>
    Private Const FORMA_A_CUENTA As String = "Nota de crédito (a cuenta corriente)"
    ''' <summary>
    ''' Overwritten with the name of the active payment method that EsFormaCuentaCorriente
    ''' recognises, so credit notes reuse the exact stored spelling. Keeps this default when no
    ''' method matches.
    ''' </summary>
    Private _formaCtaCte As String = "Cuenta corriente" ' forma exacta que hay cargada
    Private dgvVentas As DataGridView
    Private dgvItems As DataGridView
    Private lblTotalDev As Label
    Private rbCliente As RadioButton
    Private rbConsumidor As RadioButton
    Private txtBuscarProd As TextBox
    Private lstProductos As ListBox
    Private pnlLadoVentas As Panel
    Private pnlLadoBuscar As Panel

    ''' <summary>
    ''' The caller can preset the mode. It decides which radio button starts checked and which side
    ''' panel AplicarModo shows.
    ''' </summary>
    Public Sub New(Optional modoConsumidor As Boolean = False)
        _modoConsumidor = modoConsumidor
        Me.Text = "Devolución / Nota de crédito"
        Me.ShowIcon = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.WindowState = FormWindowState.Maximized
        ' ClientSize and MinimumSize only take effect once the user restores the maximized window.
        Me.ClientSize = New Size(1120, 700)
        Me.MinimumSize = New Size(920, 560)
        Me.BackColor = cBg
        Me.Font = New Font("Segoe UI", 9.5F)
        ' The controls must exist before the loaders fill them. AplicarModo goes last because it
        ' fills the search list from the catalog and reloads the refund combo.
        Construir()
        CargarSucursales()
        CargarCatalogo()
        AplicarModo()
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code. WinForms docks the last-added control first, so each
    ''' container adds its Fill control before its Top and Bottom controls; the Top and Bottom
    ''' controls then take their edges and the Fill control gets the space left over.
    ''' </summary>
    Private Sub Construir()
        ' --- Header ---
        Dim pnlH As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = cAzulOsc}
        pnlH.Controls.Add(New Label With {
            .Text = "Devolución / Nota de crédito", .Dock = DockStyle.Fill,
            .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 14.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(16, 0, 0, 0)})

        ' --- Cabecera: tipo, cliente, sucursal de reposición, forma de devolución ---
        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 84,
                                      .BackColor = Color.White, .Padding = New Padding(14, 6, 14, 6)}
        ' Both radio buttons live in pnlTop, so checking one unchecks the other. Only rbConsumidor
        ' has a handler, and it therefore fires for a click on either button.
        rbCliente = New RadioButton With {
            .Text = "Cliente registrado (desde su venta)",
            .Location = New Point(2, 4), .AutoSize = True, .Checked = Not _modoConsumidor,
            .Font = New Font("Segoe UI Semibold", 9.5F), .ForeColor = cAzulOsc}
        rbConsumidor = New RadioButton With {
            .Text = "Consumidor final (elegir productos)",
            .Location = New Point(300, 4), .AutoSize = True, .Checked = _modoConsumidor,
            .Font = New Font("Segoe UI Semibold", 9.5F), .ForeColor = cAzulOsc}
        ' If loaded data would be lost and the user declines, the radio buttons are set back to
        ' the current mode under the _cambiandoModo guard. The CheckedChanged events raised by
        ' that restore return at once and nothing is cleared.
        AddHandler rbConsumidor.CheckedChanged, Sub()
                                                    If _cambiandoModo Then Return
                                                    If HayDatosCargados() AndAlso MessageBox.Show("Si cambiás el tipo de devolución se va a limpiar lo que cargaste." & vbCrLf & "¿Continuar?", Text,
                                                                                                  MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                                                        _cambiandoModo = True
                                                        rbConsumidor.Checked = _modoConsumidor
                                                        rbCliente.Checked = Not _modoConsumidor
                                                        _cambiandoModo = False
                                                        Return
                                                    End If
                                                    ' An accepted switch makes the mode follow
                                                    ' rbConsumidor, and AplicarModo then clears the
                                                    ' grid, the client and the chosen sale.
                                                    _modoConsumidor = rbConsumidor.Checked
                                                    AplicarModo()
                                                End Sub
        pnlTop.Controls.Add(rbCliente)
        pnlTop.Controls.Add(rbConsumidor)
        ' In client mode this button opens the client search. In consumer mode AplicarModo
        ' disables it and uses its text as a plain label.
        btnCliente = New Button With {
            .Text = "👤  Elegir cliente…", .Location = New Point(0, 40), .Width = 430, .Height = 30,
            .BackColor = cAzul, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9.5F),
            .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(8, 0, 0, 0)}
        btnCliente.FlatAppearance.BorderSize = 0
        AddHandler btnCliente.Click, Sub() ElegirCliente()
        pnlTop.Controls.Add(btnCliente)

        pnlTop.Controls.Add(New Label With {.Text = "Repone stock en:", .Location = New Point(448, 47),
                                            .AutoSize = True, .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 9.0F)})
        ' Bound to the active branches by CargarSucursales; its SelectedValue is the Id of the
        ' branch that receives the returned stock.
        cboSucursal = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList,
                                         .Location = New Point(566, 43), .Width = 200,
                                         .Font = New Font("Segoe UI", 9.5F)}
        pnlTop.Controls.Add(cboSucursal)

        pnlTop.Controls.Add(New Label With {.Text = "Se devuelve en:", .Location = New Point(784, 47),
                                            .AutoSize = True, .ForeColor = cSec, .Font = New Font("Segoe UI Semibold", 9.0F)})
        ' Holds plain strings, either FORMA_A_CUENTA or payment method names.
        ' CargarFormasDevolucion refills it on every mode change.
        cboFormaDev = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList,
                                         .Location = New Point(890, 43), .Width = 250,
                                         .Font = New Font("Segoe UI", 9.5F)}
        pnlTop.Controls.Add(cboFormaDev)

        ' --- Cuerpo: TableLayoutPanel (columna izquierda = ventas / búsqueda,
        '             columna derecha = ítems a devolver) ---
        Dim tlp As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1,
                                              .BackColor = cBg, .Padding = New Padding(12)}
        ' The left column takes 40% of the width for the sales list or the product search, and the
        ' right column takes 60% for the items being returned.
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40.0F))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 60.0F))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' Panel lado izquierdo
        Dim pnlLado As New Panel With {.Dock = DockStyle.Fill, .BackColor = cBg, .Margin = New Padding(0, 0, 8, 0)}

        ' --- Panel seleccionar venta (modo cliente registrado) ---
        pnlLadoVentas = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White,
                                        .BorderStyle = BorderStyle.FixedSingle, .Padding = New Padding(8)}
        Dim lblV As New Label With {
            .Text = "Ventas del cliente (elegí una)", .Dock = DockStyle.Top, .Height = 24,
            .Font = New Font("Segoe UI Semibold", 10.0F), .ForeColor = cAzul}
        ' Read-only with single full-row selection; the current row's Id cell drives
        ' VentaSeleccionada.
        dgvVentas = New DataGridView With {
            .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True,
            .RowHeadersVisible = False, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None, .EnableHeadersVisualStyles = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        EstiloEncabezado(dgvVentas)
        dgvVentas.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Id", .HeaderText = "N°", .FillWeight = 16})
        dgvVentas.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Fecha", .HeaderText = "Fecha", .FillWeight = 34})
        dgvVentas.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Total", .HeaderText = "Total", .FillWeight = 24})
        dgvVentas.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "FormaPago", .HeaderText = "Pago", .FillWeight = 26})
        dgvVentas.Columns("Total").DefaultCellStyle.Format = "N2"
        dgvVentas.Columns("Total").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dgvVentas.Columns("Fecha").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
        ' Any change of the current row can reload the items, but VentaSeleccionada skips the
        ' reload when the sale did not change.
        AddHandler dgvVentas.SelectionChanged, AddressOf VentaSeleccionada
        pnlLadoVentas.Controls.Add(dgvVentas)
        pnlLadoVentas.Controls.Add(lblV)

        ' --- Panel buscar producto y agregar (modo consumidor final) ---
        pnlLadoBuscar = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White,
                                        .BorderStyle = BorderStyle.FixedSingle, .Padding = New Padding(8)}
        Dim lblB As New Label With {
            .Text = "Buscá el producto y agregalo a la devolución", .Dock = DockStyle.Top, .Height = 24,
            .Font = New Font("Segoe UI Semibold", 10.0F), .ForeColor = cAzul}
        txtBuscarProd = New TextBox With {.Dock = DockStyle.Top, .Height = 28,
                                          .Font = New Font("Segoe UI", 10.5F), .BorderStyle = BorderStyle.FixedSingle}
        ' Every keystroke refilters the in-memory catalog, so no query runs while typing.
        AddHandler txtBuscarProd.TextChanged, Sub() FiltrarProductos()
        ' Enter adds the selected product, or the first match when none is selected.
        ' SuppressKeyPress keeps the key from reaching the text box.
        AddHandler txtBuscarProd.KeyDown, Sub(s, e)
                                              If e.KeyCode = Keys.Enter Then
                                                  e.SuppressKeyPress = True
                                                  AgregarProductoSel()
                                              End If
                                          End Sub
        ' Does the same as pressing Enter in the search box or double-clicking the list.
        Dim btnAg As New Button With {
            .Text = "＋ Agregar a la devolución", .Dock = DockStyle.Bottom, .Height = 34,
            .BackColor = cVerde, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9.5F)}
        btnAg.FlatAppearance.BorderSize = 0
        AddHandler btnAg.Click, Sub() AgregarProductoSel()
        lstProductos = New ListBox With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 9.5F),
                                         .BorderStyle = BorderStyle.FixedSingle}
        AddHandler lstProductos.DoubleClick, Sub() AgregarProductoSel()
        ' Fill is added first, then Bottom and Top, so the title and search box stay at the top
        ' and the button stays at the bottom.
        pnlLadoBuscar.Controls.Add(lstProductos)
        pnlLadoBuscar.Controls.Add(btnAg)
        pnlLadoBuscar.Controls.Add(txtBuscarProd)
        pnlLadoBuscar.Controls.Add(lblB)

        pnlLado.Controls.Add(pnlLadoVentas)
        pnlLado.Controls.Add(pnlLadoBuscar)

        ' Panel lado derecho
        Dim pnlD As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White,
                                    .BorderStyle = BorderStyle.FixedSingle, .Padding = New Padding(8)}
        Dim lblI As New Label With {
            .Text = "Ítems a devolver (cargá cuánto devolvés de cada uno)", .Dock = DockStyle.Top,
            .Height = 24, .Font = New Font("Segoe UI Semibold", 10.0F), .ForeColor = cAzul}
        ' Only Devolver, plus Precio in consumer mode, can be edited. ProdId and CostoU are hidden
        ' columns that carry the product Id and unit cost to RegistrarDevolucion.
        dgvItems = New DataGridView With {
            .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.CellSelect,
            .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None, .EnableHeadersVisualStyles = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        EstiloEncabezado(dgvItems)
        dgvItems.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "ProdId", .HeaderText = "ProdId", .Visible = False})
        dgvItems.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Producto", .HeaderText = "Producto", .ReadOnly = True, .FillWeight = 42})
        dgvItems.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Vendida", .HeaderText = "Vendida", .ReadOnly = True, .FillWeight = 12})
        ' The quantity the user types; ItemEditado clamps it after every edit.
        dgvItems.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Devolver", .HeaderText = "Devolver", .FillWeight = 12})
        dgvItems.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Precio", .HeaderText = "P. Unit.", .ReadOnly = True, .FillWeight = 16})
        dgvItems.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Subtotal", .HeaderText = "Subtotal", .ReadOnly = True, .FillWeight = 18})
        dgvItems.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "CostoU", .HeaderText = "CostoU", .Visible = False})
        For Each cn In {"Vendida", "Devolver", "Precio", "Subtotal"}
            dgvItems.Columns(cn).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        dgvItems.Columns("Precio").DefaultCellStyle.Format = "N2"
        dgvItems.Columns("Subtotal").DefaultCellStyle.Format = "N2"
        ' The tinted background marks the editable quantity column.
        dgvItems.Columns("Devolver").DefaultCellStyle.BackColor = Color.FromArgb(255, 249, 235)
        ' CellEndEdit fires after a value is committed, so clamping and the subtotal see the final
        ' typed text.
        AddHandler dgvItems.CellEndEdit, AddressOf ItemEditado

        ' Pie derecho: total + botones (Cancelar | Registrar | Devolver sin N.C.)
        Dim pnlFoot As New Panel With {.Dock = DockStyle.Bottom, .Height = 96, .BackColor = Color.White}
        lblTotalDev = New Label With {
            .Text = "Nota de crédito: $ 0,00", .Dock = DockStyle.Top, .Height = 40,
            .Font = New Font("Segoe UI", 17.0F, FontStyle.Bold), .ForeColor = cRojo, .TextAlign = ContentAlignment.MiddleRight}
        Dim pnlBtns As New Panel With {.Dock = DockStyle.Bottom, .Height = 48}
        Dim btnCancel As New Button With {.Text = "Cancelar", .Dock = DockStyle.Left, .Width = 120,
                                          .BackColor = Color.White, .ForeColor = cSec, .FlatStyle = FlatStyle.Flat,
                                          .Cursor = Cursors.Hand}
        btnCancel.FlatAppearance.BorderColor = cBorde
        AddHandler btnCancel.Click, Sub() Close()
        ' Registrar creates a credit note. The orange button calls the same method with
        ' sinNotaCredito True, which only restocks.
        Dim btnReg As New Button With {.Text = "Registrar devolución / N. crédito", .Dock = DockStyle.Fill,
                                       .BackColor = cRojo, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
                                       .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold), .Cursor = Cursors.Hand}
        btnReg.FlatAppearance.BorderSize = 0
        AddHandler btnReg.Click, Sub() RegistrarDevolucion(False)
        Dim btnSinNC As New Button With {
            .Text = "Devolver mercadería" & vbCrLf & "sin nota de crédito", .Dock = DockStyle.Right, .Width = 200,
            .BackColor = Color.FromArgb(217, 119, 6), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI Semibold", 9.5F), .Cursor = Cursors.Hand}
        btnSinNC.FlatAppearance.BorderSize = 0
        AddHandler btnSinNC.Click, Sub() RegistrarDevolucion(True)
        ' btnReg fills whatever is left. btnSinNC is added last, so it is docked first at the far
        ' right, with the 6-pixel spacer between it and btnReg.
        pnlBtns.Controls.Add(btnReg)
        pnlBtns.Controls.Add(btnCancel)
        pnlBtns.Controls.Add(New Panel With {.Dock = DockStyle.Right, .Width = 6})
        pnlBtns.Controls.Add(btnSinNC)
        pnlFoot.Controls.Add(pnlBtns)
        pnlFoot.Controls.Add(lblTotalDev)

        pnlD.Controls.Add(dgvItems)
        pnlD.Controls.Add(pnlFoot)
        pnlD.Controls.Add(lblI)

        tlp.Controls.Add(pnlLado, 0, 0)
        tlp.Controls.Add(pnlD, 1, 0)

        ' The Fill body is added before the two Top panels, so pnlH, added last, docks at the very
        ' top and pnlTop sits under it.
        Me.Controls.Add(tlp)
        Me.Controls.Add(pnlTop)
        Me.Controls.Add(pnlH)
    End Sub

    ''' <summary>
    ''' These header colours only show because both grids are created with EnableHeadersVisualStyles
    ''' False.
    ''' </summary>
    Private Sub EstiloEncabezado(g As DataGridView)
        g.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(30, 41, 59)
        g.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        g.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
        g.RowTemplate.Height = 26
    End Sub

    ''' <summary>
    ''' Puts the whole form into the state given by _modoConsumidor. Every call discards the loaded
    ''' items and the chosen sale; a call in consumer mode also drops the chosen client.
    ''' </summary>
    Private Sub AplicarModo()
        ' Setting Checked raises rbConsumidor.CheckedChanged. The guard makes that handler return,
        ' so it neither prompts nor calls AplicarModo again, and Finally lowers the guard even if
        ' a handler throws.
        _cambiandoModo = True
        Try
            rbCliente.Checked = Not _modoConsumidor
            rbConsumidor.Checked = _modoConsumidor
        Finally
            _cambiandoModo = False
        End Try

        btnCliente.Enabled = Not _modoConsumidor
        If _modoConsumidor Then
            btnCliente.Text = "👤  Consumidor final (sin cuenta corriente)"
            _clienteId = Nothing
            _clienteTexto = ""
        Else
            ' Back in client mode the button shows the remembered client, or the prompt when there
            ' is none.
            btnCliente.Text = If(String.IsNullOrEmpty(_clienteTexto), "👤  Elegir cliente…", "👤  " & _clienteTexto)
        End If

        ' Columnas y paneles según el modo.
        dgvItems.Columns("Vendida").Visible = Not _modoConsumidor
        dgvItems.Columns("Precio").ReadOnly = Not _modoConsumidor  ' en consumidor final el precio lo carga el usuario
        ' Only one side panel is visible at a time; the hidden one keeps its controls but takes no
        ' input.
        pnlLadoVentas.Visible = Not _modoConsumidor
        pnlLadoBuscar.Visible = _modoConsumidor
        If _modoConsumidor Then
            pnlLadoBuscar.BringToFront()
            ' Refills the list from the current search text, so the list is not left empty on
            ' entering consumer mode.
            FiltrarProductos()
            txtBuscarProd.Focus()
        Else
            pnlLadoVentas.BringToFront()
            ' The sales list is rebuilt only when a client is picked, so client mode starts with
            ' an empty list.
            dgvVentas.Rows.Clear()
        End If

        dgvItems.Rows.Clear()
        ' Resetting to 0 lets VentaSeleccionada load a sale again instead of treating it as
        ' already loaded.
        _ventaSelId = 0
        ' The refund choices differ by mode, so they are reloaded on every switch.
        CargarFormasDevolucion()
        ActualizarTotal()
    End Sub

    ' "Se devuelve en:" → a cuenta corriente (solo clientes registrados) o la plata
    ' con cualquier forma de pago cargada.
    Private Sub CargarFormasDevolucion()
        ' Returns when the combo has not been built yet.
        If cboFormaDev Is Nothing Then Return
        cboFormaDev.Items.Clear()
        ' Account credit is listed first in client mode, so index 0 makes it the default there.
        If Not _modoConsumidor Then cboFormaDev.Items.Add(FORMA_A_CUENTA)
        Try
            Dim tFp = BaseDatos.ObtenerTabla(
                "SELECT Nombre FROM FormasPago WHERE Activo=1 ORDER BY Nombre")
            For Each dr As DataRow In tFp.Rows
                Dim nom = Convert.ToString(dr("Nombre")).Trim()
                If nom = "" Then Continue For
                ' Current-account methods are kept out of the refund list. Names arrive sorted and
                ' each match overwrites the last, so the last matching name becomes _formaCtaCte.
                If EsFormaCuentaCorriente(nom) Then
                    _formaCtaCte = nom
                Else
                    cboFormaDev.Items.Add(nom)
                End If
            Next
        Catch
        End Try
        ' Fallback when no refund form could be listed, such as consumer mode with a failed query
        ' or no usable methods. In client mode the list already holds FORMA_A_CUENTA, so no
        ' fallback is added.
        If cboFormaDev.Items.Count = 0 Then cboFormaDev.Items.Add("Efectivo")

        Dim defIdx As Integer = 0
        ' Consumer mode preselects 'Efectivo', ignoring case, when it is present. Otherwise, and
        ' always in client mode, index 0 is selected; for example, [Débito, Efectivo,
        ' Transferencia] selects index 1.
        If _modoConsumidor Then
            For i As Integer = 0 To cboFormaDev.Items.Count - 1
                If String.Equals(Convert.ToString(cboFormaDev.Items(i)), "Efectivo", StringComparison.OrdinalIgnoreCase) Then
                    defIdx = i : Exit For
                End If
            Next
        End If
        cboFormaDev.SelectedIndex = defIdx
    End Sub

    ''' <summary>
    ''' Lower-case substring test in which null counts as empty. 'CUENTA CORRIENTE' and 'Cta. Cte.
    ''' USD' match, while 'Crédito' does not.
    ''' </summary>
    Private Shared Function EsFormaCuentaCorriente(nombre As String) As Boolean
        Dim n = (If(nombre, "")).ToLowerInvariant()
        Return n.Contains("cuenta corriente") OrElse n.Contains("cta cte") OrElse n.Contains("cta. cte")
    End Function

    ' Sucursales activas para reponer el stock (por defecto Casa Central).
    Private Sub CargarSucursales()
        ' A failed query leaves the combo without a data source, and RegistrarDevolucion then
        ' stops at its branch check.
        Try
            Dim t = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Sucursales WHERE Activa=1 ORDER BY Nombre")
            cboSucursal.DisplayMember = "Nombre"
            cboSucursal.ValueMember = "Id"
            ' DisplayMember and ValueMember are set before DataSource so the binding uses them at
            ' once.
            cboSucursal.DataSource = t
            For Each dr As DataRow In t.Rows
                ' Preselects the first branch, in name order, whose name contains 'casa central'.
                ' When none matches, the binding's own selection is kept, and a failing assignment
                ' is ignored.
                If Convert.ToString(dr("Nombre")).ToLowerInvariant().Contains("casa central") Then
                    Try : cboSucursal.SelectedValue = Convert.ToInt32(dr("Id")) : Catch : End Try
                    Exit For
                End If
            Next
        Catch
        End Try
    End Sub

    ' Catálogo de productos activos (base del buscador en modo consumidor final).
    Private Sub CargarCatalogo()
        ' Cleared first so that calling this again does not duplicate entries.
        _productosCat.Clear()
        Try
            ' ISNULL turns a missing price or cost into 0, so Convert.ToDecimal never meets
            ' DBNull. A 0 price has to be edited before a credit note is accepted.
            Dim t = BaseDatos.ObtenerTabla(
                "SELECT Id, Descripcion, ISNULL(PrecioEfectivo,0) AS Precio, ISNULL(Costo,0) AS Costo " &
                "FROM Productos WHERE Activo=1 ORDER BY Descripcion")
            For Each dr As DataRow In t.Rows
                _productosCat.Add(New ProdDev With {
                    .Id = Convert.ToInt32(dr("Id")),
                    .Descripcion = Convert.ToString(dr("Descripcion")),
                    .Precio = Convert.ToDecimal(dr("Precio")),
                    .Costo = Convert.ToDecimal(dr("Costo"))})
            Next
        Catch
        End Try
    End Sub

    Private Sub FiltrarProductos()
        If lstProductos Is Nothing Then Return
        ' The search text is trimmed, and an empty filter lists the whole catalog.
        Dim filtro As String = If(txtBuscarProd Is Nothing, "", txtBuscarProd.Text.Trim())
        ' Case-insensitive substring match anywhere in Descripcion, so 'cha' matches both 'Champú'
        ' and 'Mochila'.
        Dim q = If(filtro = "", _productosCat.AsEnumerable(), _productosCat.Where(Function(p) p.Descripcion.IndexOf(filtro, StringComparison.OrdinalIgnoreCase) >= 0))
        lstProductos.BeginUpdate()
        Try
            lstProductos.Items.Clear()
            ' Shows at most 400 matches, in Descripcion order. BeginUpdate and EndUpdate avoid a
            ' repaint per item, and Finally ends the update even if an error occurs.
            lstProductos.Items.AddRange(q.Take(400).Cast(Of Object)().ToArray())
        Finally
            lstProductos.EndUpdate()
        End Try
    End Sub

    ' Agrega el producto elegido del buscador a la grilla de ítems a devolver.
    Private Sub AgregarProductoSel()
        ' Takes the selected entry, or the first visible one when nothing is selected, so typing a
        ' search and pressing Enter adds the top match. An empty list adds nothing.
        If lstProductos Is Nothing Then Return
        Dim p = TryCast(lstProductos.SelectedItem, ProdDev)
        If p Is Nothing AndAlso lstProductos.Items.Count > 0 Then p = TryCast(lstProductos.Items(0), ProdDev)
        If p Is Nothing Then Return

        ' Si ya está en la lista, suma 1 a la cantidad a devolver.
        For Each dgr As DataGridViewRow In dgvItems.Rows
            ' A product appears at most once in the grid. Adding it again raises Devolver by 1 and
            ' recomputes the subtotal with the row's current, possibly edited, price: at price
            ' 250, going from 2 to 3 units gives 750.
            If Not dgr.IsNewRow AndAlso LeerInt(dgr, "ProdId") = p.Id Then
                Dim nd As Integer = LeerInt(dgr, "Devolver") + 1
                dgr.Cells("Devolver").Value = nd
                dgr.Cells("Subtotal").Value = Math.Round(nd * LeerDec(dgr, "Precio"), 2)
                ActualizarTotal()
                ' Focus returns to the search box with its text selected, so the next search can
                ' be typed straight away.
                txtBuscarProd.Focus() : txtBuscarProd.SelectAll()
                Return
            End If
        Next

        ' Nuevo ítem con el precio del catálogo (el usuario lo puede editar).
        Dim idx As Integer = dgvItems.Rows.Add()
        Dim row = dgvItems.Rows(idx)
        row.Cells("ProdId").Value = p.Id
        row.Cells("Producto").Value = p.Descripcion
        row.Cells("Vendida").Value = ""
        row.Cells("Devolver").Value = 1
        row.Cells("Precio").Value = p.Precio
        row.Cells("Subtotal").Value = Math.Round(p.Precio, 2)
        row.Cells("CostoU").Value = p.Costo
        ActualizarTotal()
        txtBuscarProd.Focus() : txtBuscarProd.SelectAll()
    End Sub

    ''' <summary>
    ''' Opens the client search as a modal dialog. The client is replaced, and that client's sales
    ''' are loaded, only when the dialog returns OK with an Id; cancelling keeps the previous client
    ''' and sale.
    ''' </summary>
    Private Sub ElegirCliente()
        Using f As New frmBuscarCliente()
            If f.ShowDialog(Me) = DialogResult.OK AndAlso f.ClienteId.HasValue Then
                _clienteId = f.ClienteId
                _clienteTexto = f.ClienteTexto
                btnCliente.Text = "👤  " & _clienteTexto
                CargarVentasCliente()
            End If
        End Using
    End Sub

    ' Lista las ventas del cliente que tienen productos para devolver.
    Private Sub CargarVentasCliente()
        ' The previous items and the chosen sale are cleared first, so another client's lines
        ' cannot be registered. _ventaSelId is reset so the new first sale is not mistaken for the
        ' one already loaded.
        dgvItems.Rows.Clear()
        _ventaSelId = 0
        ActualizarTotal()
        If Not _clienteId.HasValue Then Return
        Try
            ' Lists the client's sales newest first. Cancelled sales, credit notes themselves and
            ' sales without any product line are left out, since such sales have nothing to
            ' restock.
            Dim t = BaseDatos.ObtenerTabla(
                "SELECT v.Id, v.Fecha, v.Total, ISNULL(v.FormaPago,'') AS FormaPago " &
                "FROM Ventas v " &
                "WHERE v.ClienteId=@c AND ISNULL(v.Estado,'')<>'Anulada' AND ISNULL(v.Estado,'')<>'Devolución' " &
                "AND EXISTS (SELECT 1 FROM DetalleVentas d WHERE d.VentaId=v.Id AND d.ProductoId IS NOT NULL) " &
                "ORDER BY v.Fecha DESC",
                BaseDatos.Param("@c", _clienteId.Value))
            ' Rows take typed DateTime and Decimal values, so the Fecha and Total column formats
            ' apply.
            dgvVentas.Rows.Clear()
            For Each dr As DataRow In t.Rows
                dgvVentas.Rows.Add(Convert.ToInt32(dr("Id")), Convert.ToDateTime(dr("Fecha")),
                                   Convert.ToDecimal(dr("Total")), Convert.ToString(dr("FormaPago")))
            Next
            ' Under Mono the first row becomes current before its cells hold values, so its items
            ' are loaded here; clicking that row again raises no SelectionChanged.
            VentaSeleccionada(dgvVentas, EventArgs.Empty)
            ' Checked after loading; with no rows, the message explains why the list stays empty.
            If dgvVentas.Rows.Count = 0 Then
                MessageBox.Show("El cliente no tiene ventas con productos para devolver.", Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ' Query or conversion errors are shown, and the form stays usable.
            MessageBox.Show("No se pudieron cargar las ventas: " & ex.Message, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Al elegir una venta de la grilla, cargamos sus ítems en la grilla de devolución.
    Private Sub VentaSeleccionada(sender As Object, e As EventArgs)
        ' Sales play no part in consumer mode, so selection changes there are ignored.
        If _modoConsumidor Then Return
        ' No current row, or an Id cell that is still empty, means there is nothing to load yet.
        If dgvVentas.CurrentRow Is Nothing OrElse dgvVentas.CurrentRow.Cells("Id").Value Is Nothing Then Return
        Dim vid As Integer = Convert.ToInt32(dgvVentas.CurrentRow.Cells("Id").Value)
        ' Loading the same sale again would wipe the quantities typed in Devolver, so repeated
        ' events for that sale are ignored.
        If vid = _ventaSelId Then Return
        _ventaSelId = vid
        CargarItemsVenta(vid)
    End Sub

    ' Carga los productos de una venta en la grilla de devolución (sólo ítems con
    ' producto; los que no tienen ProductoId son servicios y no se devuelven aquí).
    Private Sub CargarItemsVenta(ventaId As Integer)
        ' Rebuilds the grid for one sale. Each product line gets its returnable quantity, Devolver
        ' 0, and the unit price and cost actually charged, so the credit is computed at the
        ' original price.
        dgvItems.Rows.Clear()
        Try
            Dim t = BaseDatos.ObtenerTabla(
                "SELECT d.ProductoId, d.Descripcion, d.Cantidad, d.PrecioUnitario, d.CostoUnitario " &
                "FROM DetalleVentas d WHERE d.VentaId=@v AND d.ProductoId IS NOT NULL ORDER BY d.Descripcion",
                BaseDatos.Param("@v", ventaId))
            For Each dr As DataRow In t.Rows
                Dim idx As Integer = dgvItems.Rows.Add()
                Dim row = dgvItems.Rows(idx)
                row.Cells("ProdId").Value = Convert.ToInt32(dr("ProductoId"))
                row.Cells("Producto").Value = Convert.ToString(dr("Descripcion"))
                ' The sold quantity is stored as a decimal and shown rounded to whole units. Less
                ' what was already returned from this sale, it is the upper limit for Devolver.
                row.Cells("Vendida").Value = Math.Max(0, Convert.ToInt32(Convert.ToDecimal(dr("Cantidad"))) - CantidadYaDevuelta(ventaId, Convert.ToInt32(dr("ProductoId"))))
                ' Quantities start at 0, so a sale that is loaded but left untouched records
                ' nothing; RegistrarDevolucion needs at least one row above 0.
                row.Cells("Devolver").Value = 0
                ' Precio stays read-only in client mode, so this sale price is what the credit
                ' uses.
                row.Cells("Precio").Value = Convert.ToDecimal(dr("PrecioUnitario"))
                row.Cells("Subtotal").Value = 0D
                row.Cells("CostoU").Value = Convert.ToDecimal(dr("CostoUnitario"))
            Next
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar los ítems: " & ex.Message, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Runs even after a load error, so the label matches whatever rows were added.
        ActualizarTotal()
    End Sub

    ' Cantidad ya devuelta de un producto de una venta (con o sin nota de crédito).
    Private Function CantidadYaDevuelta(ventaId As Integer, prodId As Integer) As Integer
        ' Adds two sources. Credit notes for this sale are found through the Observaciones prefix
        ' that RegistrarDevolucion writes, and their negative line quantities are negated. Returns
        ' without a note are Entrada movements tied to this sale whose Motivo starts 'Devolución
        ' sin N. crédito'. The trailing ' ·%' stops sale 1 from matching sale 12. Example: 5 sold,
        ' 2 back on a note and 1 without one gives 3 returned, so Vendida shows 2.
        Dim t = BaseDatos.ObtenerTabla(
            "SELECT ISNULL((SELECT SUM(-d.Cantidad) FROM DetalleVentas d INNER JOIN Ventas v ON v.Id=d.VentaId " &
            "WHERE ISNULL(v.Estado,'')='Devolución' AND d.ProductoId=@p AND v.Observaciones LIKE @o),0) + " &
            "ISNULL((SELECT SUM(m.Cantidad) FROM MovimientosStock m WHERE m.VentaId=@v AND m.ProductoId=@p " &
            "AND m.Tipo='Entrada' AND m.Motivo LIKE 'Devolución sin N. crédito%'),0) AS Dev",
            BaseDatos.Param("@p", prodId), BaseDatos.Param("@v", ventaId),
            BaseDatos.Param("@o", "Devolución de la venta N° " & CStr(ventaId) & " ·%"))
        ' Stock movements for a credit note carry the note's Id and the Motivo 'Devolución', so
        ' the second subquery never counts them twice. A missing or null result counts as nothing
        ' returned.
        If t.Rows.Count = 0 OrElse IsDBNull(t.Rows(0)(0)) Then Return 0
        ' The sum can hold decimals; Convert.ToInt32 rounds it to the nearest whole unit, with
        ' halves going to the even value.
        Return Convert.ToInt32(Convert.ToDecimal(t.Rows(0)(0)))
    End Function

    ' Al editar una cantidad: limitamos a lo vendido y recalculamos subtotal/total.
    Private Sub ItemEditado(sender As Object, e As DataGridViewCellEventArgs)
        ' A negative row index means a header event, which is ignored.
        If e.RowIndex < 0 Then Return
        Dim row = dgvItems.Rows(e.RowIndex)
        ' Text that is not a whole number reads as 0, and negative quantities are raised to 0.
        Dim dev = LeerInt(row, "Devolver")
        If dev < 0 Then dev = 0
        ' In client mode the quantity is capped at Vendida, the amount still returnable: with
        ' Vendida 3, typing 5 stores 3. Consumer mode has no cap.
        If Not _modoConsumidor Then
            Dim vend = LeerInt(row, "Vendida")
            If dev > vend Then dev = vend ' no se puede devolver más de lo vendido
        End If
        ' LeerDec accepts typed prices such as '$ 1.500,50', and negative prices become 0. Writing
        ' the cleaned values back turns the typed text into numbers; for example, 3 units at
        ' 120.50 give a Subtotal of 361.50.
        Dim precio = LeerDec(row, "Precio")
        If precio < 0 Then precio = 0
        row.Cells("Devolver").Value = dev
        row.Cells("Precio").Value = precio
        row.Cells("Subtotal").Value = Math.Round(dev * precio, 2)
        ActualizarTotal()
    End Sub

    ''' <summary>
    ''' Sums the Subtotal cells. ItemEditado and AgregarProductoSel keep each one equal to Devolver
    ''' times Precio, rounded to 2 decimals.
    ''' </summary>
    Private Sub ActualizarTotal()
        Dim tot As Decimal = 0D
        For Each dr As DataGridViewRow In dgvItems.Rows
            If Not dr.IsNewRow Then tot += LeerDec(dr, "Subtotal")
        Next
        lblTotalDev.Text = "Nota de crédito: $ " & tot.ToString("N2")
    End Sub

    ''' <summary>
    ''' Reads a cell as a whole number in the current culture; an empty or null cell, or text such
    ''' as '2,5', gives 0.
    ''' </summary>
    Private Function LeerInt(row As DataGridViewRow, col As String) As Integer
        Dim v = row.Cells(col).Value
        If v Is Nothing OrElse v Is DBNull.Value Then Return 0
        Dim r As Integer
        If Integer.TryParse(Convert.ToString(v), r) Then Return r
        Return 0
    End Function
    ''' <summary>
    ''' A Decimal cell value is returned as it is, and an empty cell gives 0. Anything else,
    ''' typically text the user typed, goes through ParsearPrecio.
    ''' </summary>
    Private Function LeerDec(row As DataGridViewRow, col As String) As Decimal
        Dim v = row.Cells(col).Value
        If v Is Nothing OrElse v Is DBNull.Value Then Return 0D
        If TypeOf v Is Decimal Then Return CDec(v)
        ' Si el usuario pegó un precio con separadores, lo limpiamos.
        Return ParsearPrecio(Convert.ToString(v))
    End Function

    ' "$ 1.500,00" → 1500,00 → 1500.00 (el último separador es el decimal, salvo un punto
    ' seguido de tres cifras sin coma: "1.500" es 1500).
    Private Shared Function ParsearPrecio(s As String) As Decimal
        ' Null, blank or digit-free input gives 0, as does anything Decimal.TryParse rejects.
        If s Is Nothing Then Return 0D
        s = s.Trim()
        If s = "" Then Return 0D
        ' The sign comes only from a leading '-' after trimming. Every character other than
        ' digits, '.' and ',' is then dropped, so '$ 1.500,00' becomes '1.500,00'.
        Dim neg As Boolean = s.StartsWith("-")
        Dim sb As New System.Text.StringBuilder()
        For Each c In s
            If Char.IsDigit(c) OrElse c = "."c OrElse c = ","c Then sb.Append(c)
        Next
        Dim t = sb.ToString()
        If t = "" Then Return 0D
        ' The rightmost separator of either kind is the decimal candidate. A '.' followed by
        ' exactly three digits, with no comma anywhere, counts as a thousands mark: '1.500' gives
        ' 5 - 1 = 4 and reads as 1500, while '12.5' stays 12.5.
        Dim lastSep As Integer = Math.Max(t.LastIndexOf("."c), t.LastIndexOf(","c))
        If lastSep >= 0 AndAlso t(lastSep) = "."c AndAlso t.IndexOf(","c) < 0 AndAlso t.Length - lastSep = 4 Then lastSep = -1
        Dim intPart As String, decPart As String
        If lastSep < 0 Then
            intPart = t : decPart = ""
        Else
            intPart = t.Substring(0, lastSep) : decPart = t.Substring(lastSep + 1)
        End If
        ' Any separator left on either side is a thousands mark and is removed. '1.234.567,8'
        ' gives the integer part '1234567' and the decimal part '8', canonical '1234567.8', which
        ' is parsed with the invariant culture.
        intPart = intPart.Replace(".", "").Replace(",", "")
        decPart = decPart.Replace(".", "").Replace(",", "")
        Dim canon As String = If(decPart = "", intPart, intPart & "." & decPart)
        Dim r As Decimal
        If Decimal.TryParse(canon, System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, r) Then
            If neg Then r = -r
            Return r
        End If
        Return 0D
    End Function

    ' ¿Hay datos ya cargados (cliente elegido o ítems)? Para confirmar al cambiar de modo.
    Private Function HayDatosCargados() As Boolean
        ' A chosen client, or any row in the grid, counts as data the user must confirm losing
        ' before a mode switch.
        If _clienteId.HasValue Then Return True
        For Each dr As DataGridViewRow In dgvItems.Rows
            If Not dr.IsNewRow Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Validates, confirms and writes the return. With sinNotaCredito False it inserts a credit
    ''' note with negative lines and restocks. With True it only restocks and logs the movement
    ''' against the original sale, where CantidadYaDevuelta later finds it.
    ''' </summary>
    Private Sub RegistrarDevolucion(Optional sinNotaCredito As Boolean = False)
        ' Commits a cell that is still being edited, so the loops below read its value.
        dgvItems.EndEdit()

        ' En modo cliente registrado hace falta cliente y venta de origen.
        If Not _modoConsumidor Then
            ' Client mode needs both a client and a sale; consumer mode needs neither.
            If Not _clienteId.HasValue Then
                MessageBox.Show("Elegí un cliente registrado (la nota de crédito va a su cuenta corriente).", Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            If _ventaSelId <= 0 Then
                MessageBox.Show("Elegí la venta de la que querés devolver.", Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        End If

        ' An empty branch list, from a failed load or no active branch, stops here.
        If cboSucursal.SelectedValue Is Nothing OrElse IsDBNull(cboSucursal.SelectedValue) Then
            MessageBox.Show("Elegí la sucursal donde repone el stock.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The total is recomputed from Devolver times Precio, each line rounded to 2 decimals,
        ' rather than read from the label. Rows with 0 units are skipped, and rows without a
        ' positive price count in sinPrecio: 2 × 100 plus 1 × 0 gives items 2, sinPrecio 1 and
        ' totalDev 200.
        Dim totalDev As Decimal = 0D
        Dim items = 0, sinPrecio = 0
        For Each dr As DataGridViewRow In dgvItems.Rows
            If dr.IsNewRow Then Continue For
            Dim d = LeerInt(dr, "Devolver")
            If d <= 0 Then Continue For
            items += 1
            Dim p = LeerDec(dr, "Precio")
            If p <= 0 Then
                sinPrecio += 1
            Else
                totalDev += Math.Round(CDec(d) * p, 2)
            End If
        Next

        If items = 0 Then
            MessageBox.Show("Cargá al menos un ítem con cantidad a devolver.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The price and total checks apply only when a credit note is made, so a return without
        ' one may have prices of 0.
        If Not sinNotaCredito AndAlso sinPrecio > 0 Then
            MessageBox.Show("Hay " & sinPrecio.ToString() & " ítem(s) con precio en 0." & vbCrLf &
                            "Cargá el precio de cada producto a devolver.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If Not sinNotaCredito AndAlso totalDev <= 0 Then
            MessageBox.Show("El total a devolver debe ser mayor a 0.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Forma de devolución: a cuenta corriente (sólo cliente registrado) o plata.
        Dim formaDev As String = If(cboFormaDev Is Nothing OrElse cboFormaDev.SelectedItem Is Nothing,
                                    "", Convert.ToString(cboFormaDev.SelectedItem))
        ' A refund form is required only for a credit note.
        If Not sinNotaCredito AndAlso formaDev = "" Then
            MessageBox.Show("Elegí cómo se devuelve (a cuenta corriente o la forma de pago).", Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Account credit applies only when a client is involved and the account label is selected;
        ' any other choice is a money refund in the chosen form.
        Dim aCuentaCC As Boolean = (Not _modoConsumidor) AndAlso (formaDev = FORMA_A_CUENTA)

        ' Mensaje de confirmación según el tipo de devolución.
        Dim msg As String
        ' Picks one of four confirmation texts, checked in this order: no credit note, consumer
        ' refund, account credit, then client refund in money.
        If sinNotaCredito Then
            msg = "Vas a devolver la mercadería SIN nota de crédito." & vbCrLf &
                  "Se repone el stock de " & items.ToString() & If(items = 1, " producto", " productos") & ", pero NO se devuelve dinero" & vbCrLf &
                  "ni se acredita nada en la cuenta corriente." & vbCrLf & vbCrLf & "¿Confirmás?"
        ElseIf _modoConsumidor Then
            msg = "Vas a registrar una devolución de Consumidor Final por $ " & totalDev.ToString("N2") & vbCrLf &
                  "Se repone el stock y se devuelve el dinero en: " & formaDev & "." & vbCrLf & vbCrLf & "¿Confirmás?"
        ElseIf aCuentaCC Then
            msg = "Vas a registrar una devolución por $ " & totalDev.ToString("N2") & vbCrLf &
                  "Se repone el stock y se acredita esa nota de crédito en la cuenta corriente de " & _clienteTexto & "." & vbCrLf & vbCrLf &
                  "¿Confirmás?"
        Else
            msg = "Vas a registrar una devolución por $ " & totalDev.ToString("N2") & " a " & _clienteTexto & vbCrLf &
                  "Se repone el stock y se devuelve el dinero en: " & formaDev & " (no toca la cuenta corriente)." & vbCrLf & vbCrLf &
                  "¿Confirmás?"
        End If

        ' Nothing has been written yet, so declining leaves the database untouched.
        If MessageBox.Show(msg, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ' The form state is copied into locals before the transaction; the lambda and the success
        ' message use these copies.
        Dim sucursalId As Integer = Convert.ToInt32(cboSucursal.SelectedValue)
        Dim ventaOrigenId As Integer = _ventaSelId
        Dim esConsumidor As Boolean = _modoConsumidor
        ' VB's If operator evaluates only the branch it picks, so _clienteId.Value is read only in
        ' client mode, where the check above ensures a value. Consumer returns store no client Id
        ' and 'Consumidor Final' as the manual name.
        Dim cliValor As Object = If(esConsumidor, DBNull.Value, CObj(_clienteId.Value))
        Dim manValor As Object = If(esConsumidor, CObj("Consumidor Final"), DBNull.Value)
        ' Account credit stores a negative MontoCtaCte, so a 1500 return writes Total -1500 and
        ' MontoCtaCte -1500. A money refund writes MontoCtaCte 0 and puts the chosen form in
        ' FormaPago.
        Dim montoCtaCte As Decimal = If(aCuentaCC, -totalDev, 0D)
        ' For account credit the stored method is the loaded current-account name, not the display
        ' label FORMA_A_CUENTA.
        Dim formaPago As String = If(aCuentaCC, _formaCtaCte, formaDev)
        ' For a client the text starts 'Devolución de la venta N° <id> ·', the exact prefix
        ' CantidadYaDevuelta searches for. If it changes, earlier returns stop reducing Vendida.
        Dim obs As String = If(esConsumidor, "Devolución Consumidor Final", "Devolución de la venta N° " & CStr(ventaOrigenId)) & If(aCuentaCC, " · Nota de crédito a cuenta corriente", " · Devuelto en: " & formaDev)
        Dim sinNC As Boolean = sinNotaCredito
        ' For a return without a credit note the motive starts 'Devolución sin N. crédito', the
        ' prefix CantidadYaDevuelta matches with LIKE; otherwise it is plain 'Devolución'.
        Dim motivo As String = If(sinNC, "Devolución sin N. crédito" & If(ventaOrigenId > 0, " (venta N° " & CStr(ventaOrigenId) & ")", " (Consumidor Final)"), "Devolución")

        Try
            ' Every statement below runs on the conn and tx passed to this callback, so they all
            ' belong to one transaction.
            BaseDatos.EnTransaccion(
            Sub(conn, tx)
                ' Stays 0 when no credit note is made; the movement insert then falls back to the
                ' original sale Id.
                Dim ventaNCId As Integer = 0
                If Not sinNC Then
                    ' 1) Nota de crédito como venta con Estado='Devolución',
                    '    grabada con importes negativos.
                    Dim ncObj = BaseDatos.ObtenerValorTx(conn, tx,
                        "INSERT INTO Ventas (ClienteId,ClienteManual,MascotaId,UsuarioId,SucursalId,FormaPago,Subtotal,Descuento,Impuesto,IIBB,Total,MontoCtaCte,Estado,Observaciones,Fecha) " &
                        "VALUES (@Cli,@Man,NULL,@U,@S,@FP,@Sub,0,0,0,@Tot,@Cc,'Devolución',@Obs,@Fecha); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                        BaseDatos.Param("@Cli", cliValor),
                        BaseDatos.Param("@Man", manValor),
                        BaseDatos.Param("@U", Sesion.UsuarioId),
                        BaseDatos.Param("@S", sucursalId),
                        BaseDatos.Param("@FP", formaPago),
                        BaseDatos.Param("@Sub", -totalDev),
                        BaseDatos.Param("@Tot", -totalDev),
                        BaseDatos.Param("@Cc", montoCtaCte),
                        BaseDatos.Param("@Obs", obs),
                        BaseDatos.Param("@Fecha", DateTime.Now))
                    ' Without the new note's Id the lines could not be linked to it, so an
                    ' exception is thrown instead.
                    If ncObj Is Nothing OrElse ncObj Is DBNull.Value Then
                        Throw New Exception("No se pudo generar la nota de crédito.")
                    End If
                    ventaNCId = Convert.ToInt32(ncObj)
                End If

                ' 2) Ítems: línea negativa + REPOSICIÓN DE STOCK.
                For Each dr As DataGridViewRow In dgvItems.Rows
                    If dr.IsNewRow Then Continue For
                    ' The grid rows are read again here under the same rules as the validation
                    ' loop, and rows with 0 units write nothing.
                    Dim dev = LeerInt(dr, "Devolver")
                    If dev <= 0 Then Continue For
                    Dim prodId = LeerInt(dr, "ProdId")
                    Dim precio = LeerDec(dr, "Precio")
                    ' A negative price is stored as 0, as ItemEditado does.
                    If precio < 0 Then precio = 0
                    Dim costoU = LeerDec(dr, "CostoU")
                    Dim desc = Convert.ToString(dr.Cells("Producto").Value)
                    ' The rounded line amount, for example 3 × 120.50 = 361.50, is stored negated
                    ' as the line Subtotal. The quantity is stored negated too, and
                    ' CantidadYaDevuelta turns it back to positive.
                    Dim importe = Math.Round(CDec(dev) * precio, 2)

                    If Not sinNC Then
                        BaseDatos.EjecutarSQLTx(conn, tx,
                            "INSERT INTO DetalleVentas (VentaId,ProductoId,ServicioId,ProveedorId,Descripcion,Cantidad,PrecioUnitario,CostoUnitario,Subtotal) " &
                            "VALUES (@V,@P,NULL,NULL,@D,@Cant,@PU,@CU,@Sub)",
                            BaseDatos.Param("@V", ventaNCId), BaseDatos.Param("@P", prodId),
                            BaseDatos.Param("@D", desc), BaseDatos.Param("@Cant", -dev),
                            BaseDatos.Param("@PU", precio), BaseDatos.Param("@CU", costoU),
                            BaseDatos.Param("@Sub", -importe))
                    End If

                    ' --- Reposición de stock (la mercadería vuelve al negocio) ---
                    BaseDatos.EjecutarSQLTx(conn, tx,
                        "IF NOT EXISTS (SELECT 1 FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S) " &
                        "INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico) " &
                        "SELECT Id,@S,StockActual - ISNULL((SELECT SUM(StockActual) FROM ProductoStockSucursal WHERE ProductoId=@P),0),StockMinimo,StockCritico FROM Productos WHERE Id=@P",
                        BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", sucursalId))
                    ' The statement above creates the branch row from the product's stock not yet
                    ' held in other branch rows when it does not exist yet, so this read and the UPDATE below find a
                    ' row. The read must stay before the UPDATE so that StockAnterior is the
                    ' pre-return figure. For example, stock 5 and returning 2 records Ant 5 and
                    ' Nue 7.
                    Dim sObj = BaseDatos.ObtenerValorTx(conn, tx,
                        "SELECT StockActual FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S",
                        BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", sucursalId))
                    ' A missing value counts as a previous stock of 0.
                    Dim stockAnt As Integer = If(sObj Is Nothing OrElse sObj Is DBNull.Value, 0, Convert.ToInt32(sObj))
                    ' Adds the returned units to this branch only.
                    BaseDatos.EjecutarSQLTx(conn, tx,
                        "UPDATE ProductoStockSucursal SET StockActual=StockActual+@Cant, FechaActualizacion=GETDATE() WHERE ProductoId=@P AND SucursalId=@S",
                        BaseDatos.Param("@Cant", dev), BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", sucursalId))
                    ' Resets the product's overall StockActual to the sum of its branch rows,
                    ' keeping the old value when that sum is null. For example, with branches
                    ' holding 3 and 7, returning 2 into the first gives 5 + 7 = 12.
                    BaseDatos.EjecutarSQLTx(conn, tx,
                        "UPDATE Productos SET StockActual = ISNULL((SELECT SUM(StockActual) FROM ProductoStockSucursal WHERE ProductoId=@P), StockActual) WHERE Id=@P",
                        BaseDatos.Param("@P", prodId))
                    ' Movimiento de stock, vinculado a la nota de crédito (o a la venta original).
                    BaseDatos.EjecutarSQLTx(conn, tx,
                        "INSERT INTO MovimientosStock (ProductoId,SucursalId,Tipo,Cantidad,StockAnterior,StockNuevo,Motivo,UsuarioId,CostoUnitario,Importe,VentaId) " &
                        "VALUES (@P,@S,'Entrada',@Cant,@Ant,@Nue,@Mot,@U,@CU,@Imp,@V)",
                        BaseDatos.Param("@P", prodId), BaseDatos.Param("@S", sucursalId),
                        BaseDatos.Param("@Cant", dev), BaseDatos.Param("@Ant", stockAnt),
                        BaseDatos.Param("@Nue", stockAnt + dev), BaseDatos.Param("@U", Sesion.UsuarioId),
                        BaseDatos.Param("@CU", costoU), BaseDatos.Param("@Imp", Math.Round(costoU * dev, 2)),
                        BaseDatos.Param("@Mot", motivo),
                        BaseDatos.Param("@V", If(ventaNCId > 0, CObj(ventaNCId), If(ventaOrigenId > 0, CObj(ventaOrigenId), DBNull.Value))))
                Next
            End Sub)

            ' Reached only after EnTransaccion returns without an exception; the text mirrors the
            ' confirmation chosen earlier.
            Dim msgOk As String
            If sinNC Then
                msgOk = "¡Mercadería devuelta!" & vbCrLf & "Se repuso el stock. No se generó nota de crédito ni devolución de dinero."
            ElseIf esConsumidor Then
                msgOk = "¡Devolución registrada!" & vbCrLf & "Se repuso el stock y se registró la devolución de $ " & totalDev.ToString("N2") & " en " & formaDev & " (Consumidor Final)."
            ElseIf aCuentaCC Then
                msgOk = "¡Devolución registrada!" & vbCrLf & "Se repuso el stock y se acreditó $ " & totalDev.ToString("N2") & " en la cuenta corriente de " & _clienteTexto & "."
            Else
                msgOk = "¡Devolución registrada!" & vbCrLf & "Se repuso el stock y se registró la devolución de $ " & totalDev.ToString("N2") & " en " & formaDev & "."
            End If
            MessageBox.Show(msgOk, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' OK tells the caller that a return was recorded before the form closes.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            ' On any error the form stays open with its data, so the user can correct it and try
            ' again.
            MessageBox.Show("No se pudo registrar la devolución:" & vbCrLf & ex.Message, "Error",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
