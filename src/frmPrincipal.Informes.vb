' Builds the "Informes" tab of the main form in code, as a seven-row TableLayoutPanel holding a
' top bar, a thin accent strip, a KPI panel, the filter rows, a status label, the results grid and
' a totals panel. The grid is then registered under the key "Informes" in grillas and entidades.
' The filters, KPI labels and total labels are form fields: they are configured here and read by
' the handlers further down. Searching starts from the Buscar button, Enter in the product box or
' a report chip. Each of these loads the report and then calls MarcarReporteActivo. The fields
' _tblInformes, _pnlKpisInforme, _pnlResultadoInforme and _fuenteFilaMarcada are set only inside
' AgregarTabInformes, so it must run before any handler that uses them fires.
Option Strict On
Option Explicit On

Partial Public Class frmPrincipal

    Inherits System.Windows.Forms.Form

#Region "ControlesDesignerSincronizados"
#End Region
    ''' <summary>
    ''' Panel <b>Informes de ventas</b>: barra superior, KPIs, filtros del reporte
    ''' y resultados (estado + grilla + totales).
    ''' </summary>
    Private Sub AgregarTabInformes()
        ' ── Paleta ──────────────────────────────────────────────────
        Dim cOsc As Color = Color.FromArgb(15, 23, 42)
        Dim cAzul As Color = Color.FromArgb(59, 130, 246)
        Dim cAzulO As Color = Color.FromArgb(21, 101, 192)
        Dim cFondo As Color = Color.FromArgb(248, 250, 252)
        Dim cPanel As Color = Color.FromArgb(241, 245, 249)
        Dim cTexto As Color = Color.FromArgb(30, 41, 59)
        Dim cBorde As Color = Color.FromArgb(203, 213, 225)
        Dim cGris As Color = Color.FromArgb(71, 85, 105)
        ' Both fonts are created once here and shared by every filter label, combo, text box and
        ' date picker built below.
        Dim fuenteSmall As New Font("Segoe UI", 8.5F)
        Dim fuenteSmallBold As New Font("Segoe UI", 9.0F)

        Dim tabInformes As New TabPage("Informes")
        tabInformes.BackColor = cFondo

        ' Contenedor principal
        Dim mainTbl As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 7, .BackColor = cFondo
        }
        ' Kept in a field so ToggleFiltros can later collapse or restore row 3, the filter row, by
        ' changing its height.
        _tblInformes = mainTbl
        ' Filas: barra superior · barra de tabs · KPIs · filtros · estado · grilla · totales
        mainTbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        mainTbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 3))
        mainTbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
        ' The 152 px filter row is exactly the filter block's height: four 36 px rows plus 4 px
        ' top padding and 4 px bottom padding (144 + 8). ToggleFiltros restores this same number.
        mainTbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 152))
        mainTbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        ' The only percent row, so the grid gets whatever height is left. The absolute rows add up
        ' to 36 + 3 + 52 + 152 + 28 + 52 = 323 px, or 171 px while the filters are hidden.
        mainTbl.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        mainTbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))

        ' Barra superior
        Dim pnlTopBar As New Panel With {.Dock = DockStyle.Fill, .BackColor = cOsc, .Padding = New Padding(16, 0, 16, 0)}
        Dim tblTopBar As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .BackColor = cOsc
        }
        ' Column 0 takes the remaining width for the title. The toggle link and the admin caption
        ' each get a fixed 150 px column.
        tblTopBar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tblTopBar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        tblTopBar.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        tblTopBar.Controls.Add(New Label With {
            .Text = "Informes de ventas", .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI Semibold", 11.5F, FontStyle.Bold),
            .ForeColor = Color.White, .BackColor = cOsc, .TextAlign = ContentAlignment.MiddleLeft
        }, 0, 0)
        ' For non-administrators the text is empty, so column 2 stays as a blank 150 px gap and
        ' the layout does not shift.
        tblTopBar.Controls.Add(New Label With {
            .Text = If(Sesion.EsAdministrador, "Vista administrador", ""),
            .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 8.5F),
            .ForeColor = Color.FromArgb(100, 116, 139), .BackColor = cOsc, .TextAlign = ContentAlignment.MiddleRight
        }, 2, 0)
        ' A Label used as a link. ToggleFiltros casts its sender to Label and swaps this text, so
        ' the sender must stay a Label.
        Dim linkToggleFiltros As New Label With {
            .Text = "▲ Ocultar filtros", .Dock = DockStyle.Fill,
            .Cursor = Cursors.Hand, .Font = New Font("Segoe UI Semibold", 9.0F),
            .ForeColor = Color.FromArgb(147, 197, 253), .BackColor = cOsc,
            .TextAlign = ContentAlignment.MiddleRight
        }
        tblTopBar.Controls.Add(linkToggleFiltros, 1, 0)
        pnlTopBar.Controls.Add(tblTopBar)

        ' Barra de tabs
        Dim pnlTabBar As New Panel With {.Dock = DockStyle.Fill, .BackColor = cAzul}

        ' ── Tarjetas KPI (4 tarjetas con estilo) ────────────────────
        lblKpiVentas.Text = "—" : lblKpiTotal.Text = "—"
        ' KPI labels start with a dash so the painted strip has something to show before the first
        ' search.
        lblKpiCosto.Text = "—" : lblKpiGanancia.Text = "—"

        ' Kept in _pnlKpisInforme so RecolorKPI can invalidate it whenever a KPI text changes.
        Dim pnlResumen As New PanelResumen With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Margin = New Padding(0)}
        _pnlKpisInforme = pnlResumen

        Dim etsKpi() As String = {"VENTAS DEL PERÍODO", "TOTAL FACTURADO", "COSTO", "GANANCIAS"}
        Dim lblsKpi() As Label = {lblKpiVentas, lblKpiTotal, lblKpiCosto, lblKpiGanancia}
        For ikpi As Integer = 0 To 3
            ' Each KPI value and caption is placed in a hidden panel that is never added to the
            ' layout, so these labels are not shown as controls. Their TextChanged only triggers
            ' RecolorKPI, which makes pnlResumen repaint through PintarFranjaKpisInforme.
            Dim cp As New Panel With {.Visible = False}
            Dim lt As New Label With {.Text = etsKpi(ikpi)}
            cp.Controls.Add(lblsKpi(ikpi)) : cp.Controls.Add(lt)
            AddHandler lblsKpi(ikpi).TextChanged, AddressOf RecolorKPI
            AddHandler lt.TextChanged, AddressOf RecolorKPI
        Next
        AddHandler pnlResumen.Paint, AddressOf PintarFranjaKpisInforme

        ' ═══════════════════════════════════════════════════════════════
        ' Filtros: producto y armado del reporte
        ' ═══════════════════════════════════════════════════════════════
        Dim pnlInformeB As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4,
            .BackColor = cPanel, .Padding = New Padding(12, 4, 12, 4),
            .Margin = New Padding(0)
        }
        ' Four equal 36 px rows, one per filter row added at the end of the filter section.
        For bi As Integer = 0 To 3
            pnlInformeB.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        Next

        ' Mostrar/ocultar filtros
        AddHandler linkToggleFiltros.Click, AddressOf ToggleFiltros

        ' ── Helper: fila flow ──────────────────────────────────────
        Dim nuevaFila = Function() As TableLayoutPanel
                            ' A single-row table with no column styles yet; cerrarFila adds the
                            ' columns once the row's controls are in place.
                            Return New TableLayoutPanel With {
                                .Dock = DockStyle.Fill, .RowCount = 1, .BackColor = cPanel}
                        End Function
        ' Celda lista
        Dim agregarCelda = Sub(fi As TableLayoutPanel, ct As Control, ml As Integer)
                               ' The right margin ml is the gap after the control, and 2 px top
                               ' and bottom margins centre it in the row. The order of calls
                               ' decides the left-to-right order.
                               ct.Margin = New Padding(0, 2, ml, 2) : fi.Controls.Add(ct)
                           End Sub
        ' Cierre de fila: una columna de ancho automático por control
        Dim cerrarFila = Sub(fi As TableLayoutPanel)
                             ' This must run after the row's last agregarCelda call: ColumnCount and the
                             ' AutoSize styles only cover the controls present at that moment.
                             fi.ColumnCount = fi.Controls.Count
                             ' One AutoSize style is added per control. For example, grpArmado
                             ' ends with 5 controls (label, combo, label, text box, button), so it
                             ' gets 5 columns and 5 styles. Running cerrarFila twice on the same
                             ' row would stack extra styles.
                             For ci As Integer = 1 To fi.Controls.Count
                                 fi.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
                             Next
                         End Sub
        ' Campo label estándar
        Dim lbs = Function(t As String) As Label
                      ' Small grey caption that sizes to its text, with 5 px on its right before
                      ' the control it labels.
                      Return New Label With {
                          .Text = t, .AutoSize = True, .Font = fuenteSmall,
                          .ForeColor = cGris, .TextAlign = ContentAlignment.MiddleLeft,
                          .Margin = New Padding(0, 3, 5, 3)}
                  End Function
        ' Panel espaciador
        Dim spc = Function() As Panel
                      ' A blank 12 px panel in the filter background colour, used only to widen a
                      ' gap inside a row.
                      Return New Panel With {.Width = 12, .BackColor = cPanel, .Margin = New Padding(0)}
                  End Function

        ' Fila B1: izquierda (armado) / derecha (botones fijos, acoplados a la derecha)
        Dim pnlFilaB1 As New Panel With {.Dock = DockStyle.Fill, .BackColor = cPanel, .Margin = New Padding(0)}
        Dim grpArmado As TableLayoutPanel = nuevaFila()
        Dim tBtnsInf As TableLayoutPanel = nuevaFila()
        ' Docked right with GrowAndShrink, the button group takes exactly the width of its
        ' buttons, and grpArmado fills what is left.
        tBtnsInf.Dock = DockStyle.Right
        tBtnsInf.AutoSize = True
        tBtnsInf.AutoSizeMode = AutoSizeMode.GrowAndShrink

        agregarCelda(grpArmado, lbs("Informe:"), 0)
        cboInformeTipo.DropDownStyle = ComboBoxStyle.DropDownList : cboInformeTipo.Width = 230
        cboInformeTipo.Font = fuenteSmallBold
        ' Both handlers run on every type change, in this order: first the Rubro and Proveedor
        ' combos are enabled or disabled, then the active chip is marked again.
        AddHandler cboInformeTipo.SelectedIndexChanged, AddressOf ActualizarVisibilidadReporte
        AddHandler cboInformeTipo.SelectedIndexChanged, AddressOf ActualizarEstilosReporteInforme
        agregarCelda(grpArmado, cboInformeTipo, 6)
        agregarCelda(grpArmado, lbs("Producto:"), 18)
        txtInformeProducto.Width = 200 : txtInformeProducto.Font = fuenteSmallBold
        txtInformeProducto.BorderStyle = BorderStyle.FixedSingle
        ' Enter in the product box runs the search directly; see txtInformeProducto_KeyDown.
        AddHandler txtInformeProducto.KeyDown, AddressOf txtInformeProducto_KeyDown
        agregarCelda(grpArmado, txtInformeProducto, 6)
        Dim btnBuscarProd As New Button() : btnBuscarProd.Text = "Buscar producto…"
        TemaPribera.EstiloBtnBarra(btnBuscarProd, "manual", cAzulO, False)
        AddHandler btnBuscarProd.Click, Sub() ElegirProductoParaInforme()
        agregarCelda(grpArmado, btnBuscarProd, 6)
        cerrarFila(grpArmado)

        Dim btnBuscar As New Button() : btnBuscar.Text = "Buscar"
        TemaPribera.EstiloBtnBarra(btnBuscar, "actualizar", cAzulO, True) 'principal visual
        AddHandler btnBuscar.Click, AddressOf btnInformeBuscar_Click
        agregarCelda(tBtnsInf, btnBuscar, 12)   ' agregarCelda ya agrega el control al panel

        Dim btnLimpiar As New Button() : btnLimpiar.Text = "Limpiar"
        TemaPribera.EstiloBtnBarra(btnLimpiar, "salir", cAzulO, False)
        AddHandler btnLimpiar.Click, AddressOf btnInformeLimpiar_Click
        agregarCelda(tBtnsInf, btnLimpiar, 6)

        ' The spacer separates the search and clear buttons from the export, print and help
        ' buttons.
        agregarCelda(tBtnsInf, spc(), 12)

        Dim btnExportar As New Button() : btnExportar.Text = "Excel"
        TemaPribera.EstiloBtnBarra(btnExportar, "backup", cAzulO, False)
        ' ExportarGrilla and ImprimirGrilla look up the grid by the key "Informes". That key is
        ' assigned only at the end of this method, and the clicks happen after that.
        AddHandler btnExportar.Click, Sub() ExportarGrilla("Informes")
        agregarCelda(tBtnsInf, btnExportar, 12)

        Dim btnImprimirI As New Button() : btnImprimirI.Text = "Imprimir"
        TemaPribera.EstiloBtnBarra(btnImprimirI, "manual", cAzulO, False)
        AddHandler btnImprimirI.Click, Sub() ImprimirGrilla("Informes")
        agregarCelda(tBtnsInf, btnImprimirI, 6)

        Dim btnAyudaI As New Button() : btnAyudaI.Text = "¿Qué estoy viendo?"
        TemaPribera.EstiloBtnBarra(btnAyudaI, "manual", cAzulO, False)
        AddHandler btnAyudaI.Click, Sub() MostrarConsultaInforme()
        agregarCelda(tBtnsInf, btnAyudaI, 6)
        cerrarFila(tBtnsInf)
        ' grpArmado (Fill) is added before tBtnsInf (Right). WinForms docks later-added controls
        ' first, so the buttons claim their width before the fill is sized.
        pnlFilaB1.Controls.Add(grpArmado)
        pnlFilaB1.Controls.Add(tBtnsInf)

        ' ── Fila B2: Fecha / período
        Dim rB2 = nuevaFila()
        ' Date filtering starts switched on, with a default range from one month ago to today.
        chkInformeFecha.Text = "Fecha" : chkInformeFecha.Checked = True
        chkInformeFecha.AutoSize = True : chkInformeFecha.Font = fuenteSmall : chkInformeFecha.ForeColor = cGris
        agregarCelda(rB2, chkInformeFecha, 0)

        dtpInformeDesde.Format = DateTimePickerFormat.Custom : dtpInformeDesde.CustomFormat = "dd/MM/yyyy"
        ' AddMonths clamps the day: on a 31st, when the previous month is shorter, the start
        ' becomes that month's last day.
        dtpInformeDesde.Value = DateTime.Today.AddMonths(-1) : dtpInformeDesde.Width = 110
        dtpInformeDesde.Font = fuenteSmallBold
        agregarCelda(rB2, dtpInformeDesde, 8)
        agregarCelda(rB2, New Label With {.Text = "→", .AutoSize = True, .Font = fuenteSmallBold, .ForeColor = cGris, .BackColor = cPanel}, 4)
        dtpInformeHasta.Format = DateTimePickerFormat.Custom : dtpInformeHasta.CustomFormat = "dd/MM/yyyy"
        dtpInformeHasta.Value = DateTime.Today : dtpInformeHasta.Width = 110
        dtpInformeHasta.Font = fuenteSmallBold
        agregarCelda(rB2, dtpInformeHasta, 4)

        ' The numbers 0 to 4 pick the range each button applies. The 14 px margin separates the
        ' quick buttons from the "Hasta" picker.
        agregarCelda(rB2, CrearBtnRangoFecha("Hoy", 0), 14)
        agregarCelda(rB2, CrearBtnRangoFecha("Semana", 1), 4)
        agregarCelda(rB2, CrearBtnRangoFecha("Mes", 2), 4)
        agregarCelda(rB2, CrearBtnRangoFecha("Mes pasado", 3), 4)
        agregarCelda(rB2, CrearBtnRangoFecha("Año", 4), 4)

        ' These handlers are attached only after the initial values are set. Because of that,
        ' those assignments do not clear the range marking or toggle Enabled; the pickers keep
        ' their default Enabled, which matches the checked box.
        AddHandler chkInformeFecha.CheckedChanged, AddressOf ActualizarPeriodoInforme
        AddHandler dtpInformeDesde.ValueChanged, AddressOf ActualizarPeriodoInforme
        AddHandler dtpInformeHasta.ValueChanged, AddressOf ActualizarPeriodoInforme

        ' Tipo de servicio
        agregarCelda(rB2, lbs("Tipo de servicio:"), 22)
        cboInformeTipoServ.DropDownStyle = ComboBoxStyle.DropDownList : cboInformeTipoServ.Width = 170
        cboInformeTipoServ.Font = fuenteSmallBold
        agregarCelda(rB2, cboInformeTipoServ, 6)

        cerrarFila(rB2)

        ' ── Fila B3: Agrupar por (armado del reporte)
        Dim rB4 = nuevaFila()
        ' DropDownList on all five combos means a value can only come from the loaded items, never
        ' from free text.
        For Each cbo As ComboBox In New ComboBox() {cboInformeSucursal, cboInformeCliente, cboInformeRubro, cboInformeProveedor, cboInformePrecio}
            cbo.DropDownStyle = ComboBoxStyle.DropDownList : cbo.Font = fuenteSmallBold
        Next
        cboInformeSucursal.Width = 140 : cboInformeCliente.Width = 170 : cboInformeRubro.Width = 140
        cboInformeProveedor.Width = 140 : cboInformePrecio.Width = 150
        CargarCombosInforme()
        agregarCelda(rB4, lbs("Sucursal:"), 0) : agregarCelda(rB4, cboInformeSucursal, 6)
        agregarCelda(rB4, lbs("Cliente:"), 18) : agregarCelda(rB4, cboInformeCliente, 6)
        agregarCelda(rB4, lbs("Rubro:"), 18) : agregarCelda(rB4, cboInformeRubro, 6)
        agregarCelda(rB4, lbs("Proveedor:"), 18) : agregarCelda(rB4, cboInformeProveedor, 6)
        agregarCelda(rB4, lbs("Forma pago:"), 18) : agregarCelda(rB4, cboInformePrecio, 6)
        cerrarFila(rB4)

        ' ── Fila B4: Reporte (chips)
        Dim rB5 = nuevaFila()

        agregarCelda(rB5, lbs("Reporte:"), 0)
        ' The Tag carries the report type that btnInformeAccion_Click reads. Each chip is also
        ' collected in _chipsReporte, together with the kilos button below.
        Dim chipMk = Function(txt As String, tag As String) As Button
                         Dim b As New Button() : b.Text = txt : b.Tag = tag
                         TemaPribera.EstiloBtnBarra(b, "manual", cAzulO, False)
                         AddHandler b.Click, AddressOf btnInformeAccion_Click
                         _chipsReporte.Add(b) : Return b
                     End Function
        agregarCelda(rB5, chipMk("Por forma de pago", "FormaPago"), 8)
        agregarCelda(rB5, chipMk("Por rubro", "Rubro"), 6)
        agregarCelda(rB5, chipMk("Por proveedor", "Proveedor"), 6)
        agregarCelda(rB5, chipMk("Por tipo de servicio", "TipoServicio"), 6)
        agregarCelda(rB5, chipMk("Por día", "Dia"), 6)
        agregarCelda(rB5, chipMk("Ranking de productos", "Producto"), 6)

        ' Informes adicionales
        Dim btnKilos As New Button() : btnKilos.Text = "Kilos comprados x proveedor" : btnKilos.Tag = "KilosCompras"
        TemaPribera.EstiloBtnBarra(btnKilos, "stock", cAzulO, False)
        ' The kilos report appears only with its permission. Its leading spacer copies that
        ' visibility so no empty gap is left at the end of the row.
        btnKilos.Visible = Permisos.PuedeInforme("KilosCompras")
        AddHandler btnKilos.Click, AddressOf btnInformeAccion_Click
        _chipsReporte.Add(btnKilos)

        Dim pnlInformesExtra = spc()
        pnlInformesExtra.Visible = btnKilos.Visible
        agregarCelda(rB5, pnlInformesExtra, 12)
        ' KILOS va en la fila Reporte, separado por el espaciador
        agregarCelda(rB5, btnKilos, 12)
        cerrarFila(rB5)

        ' ═══════════════════════════════════════════════════════════════
        ' Armado de pnlInformeB
        ' ═══════════════════════════════════════════════════════════════
        pnlInformeB.Controls.Add(pnlFilaB1, 0, 0)
        ' Each built row goes into its own 36 px row of the filter block, in display order.
        pnlInformeB.Controls.Add(rB2, 0, 1)
        pnlInformeB.Controls.Add(rB4, 0, 2)
        pnlInformeB.Controls.Add(rB5, 0, 3)

        ' ═══════════════════════════════════════════════════════════════
        '  Resultados
        ' ═══════════════════════════════════════════════════════════════
        ' Etiqueta de estado de búsqueda
        lblInformeBuscando.Dock = DockStyle.Fill
        ' Status bar in row 4 of the main table. The padding indents the text to line up with the
        ' other panels.
        lblInformeBuscando.Margin = New Padding(0)
        lblInformeBuscando.Padding = New Padding(14, 0, 8, 0)
        lblInformeBuscando.BackColor = Color.FromArgb(232, 242, 253)
        lblInformeBuscando.ForeColor = cAzulO
        lblInformeBuscando.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
        lblInformeBuscando.TextAlign = ContentAlignment.MiddleLeft
        ' Long status messages are cut off with an ellipsis instead of wrapping into the fixed 28
        ' px row.
        lblInformeBuscando.AutoEllipsis = True
        lblInformeBuscando.Text = "Elegí un informe y presioná Buscar"


        ' Kept only as a local variable; other code reaches the grid through grillas("Informes")
        ' and the sender of its events.
        Dim dgvInformes As New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None,
            .EnableHeadersVisualStyles = False, .RowHeadersVisible = False,
            .GridColor = Color.FromArgb(226, 232, 240)
        }
        With dgvInformes
            .ColumnHeadersDefaultCellStyle.BackColor = cTexto
            ' CellFormatting gets three handlers in this order: ResaltarNotaCredito,
            ' ResaltarFilaMarcada and InformesCellFormatting. They run in subscription order, so a
            ' later one can override a style set by an earlier one.
            AddHandler .CellFormatting, AddressOf ResaltarNotaCredito
            .ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            .ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 8.5F, FontStyle.Bold)
            .ColumnHeadersDefaultCellStyle.Padding = New Padding(6, 0, 0, 0)
            .ColumnHeadersHeight = 32
            .DefaultCellStyle.Font = New Font("Segoe UI", 9.5F)
            Dim fuenteFila As New Font("Segoe UI", 9.5F, FontStyle.Bold Or FontStyle.Italic)
            ' The bold italic font is created once and kept in a field, so ResaltarFilaMarcada
            ' reuses it for every cell instead of creating a font per cell.
            _fuenteFilaMarcada = fuenteFila
            AddHandler .CellFormatting, AddressOf ResaltarFilaMarcada
            .AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 252)
            .DefaultCellStyle.SelectionBackColor = Color.FromArgb(219, 234, 254)
            .DefaultCellStyle.SelectionForeColor = Color.FromArgb(15, 23, 42)
            .RowTemplate.Height = 27
        End With

        ' Kept in _pnlResultadoInforme so changes to the totals and counter labels can trigger a
        ' repaint through PintarResumenInforme.
        Dim pnlResultadoInforme As New PanelResumen With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(16, 0, 16, 0), .Margin = New Padding(0)}
        _pnlResultadoInforme = pnlResultadoInforme
        AddHandler pnlResultadoInforme.Paint, AddressOf PintarResumenInforme
        lblInformeTotales.ForeColor = Color.FromArgb(100, 116, 139)
        lblInformeTotales.Text = "Elegí un tipo de informe y presioná Buscar"
        lblInformeContador.Text = "0 registros"
        ' A text change on either label, or a colour change on the totals label, invalidates the
        ' result panel so it is painted again.
        AddHandler lblInformeTotales.TextChanged, AddressOf ResultadoInforme_CambioTexto
        AddHandler lblInformeTotales.ForeColorChanged, AddressOf ResultadoInforme_CambioColor
        AddHandler lblInformeContador.TextChanged, AddressOf ResultadoInforme_CambioTexto
        AddHandler dgvInformes.CellFormatting, AddressOf InformesCellFormatting
        AddHandler dgvInformes.Paint, AddressOf InformesGrillaPaint
        ' A double-click opens the sale behind the row, but only on data rows; see
        ' AbrirVentaDesdeInforme.
        AddHandler dgvInformes.CellDoubleClick, AddressOf AbrirVentaDesdeInforme
        ' ── Ensamble final de la pestaña ────────────────────────────
        mainTbl.Controls.Add(pnlTopBar, 0, 0)
        ' The control order matches the row styles: rows 0 to 6 are top bar, accent strip, KPIs,
        ' filters, status, grid and totals.
        mainTbl.Controls.Add(pnlTabBar, 0, 1)
        mainTbl.Controls.Add(pnlResumen, 0, 2)
        mainTbl.Controls.Add(pnlInformeB, 0, 3)
        mainTbl.Controls.Add(lblInformeBuscando, 0, 4)
        mainTbl.Controls.Add(dgvInformes, 0, 5)
        mainTbl.Controls.Add(pnlResultadoInforme, 0, 6)
        tabInformes.Controls.Add(mainTbl)
        tabs.TabPages.Add(tabInformes)
        ' "Informes" is the same key that the export and print lambdas pass. "InformesVentas" is
        ' stored both in entidades and in the grid's Tag.
        grillas("Informes") = dgvInformes
        entidades("Informes") = "InformesVentas"
        dgvInformes.Tag = "InformesVentas"

    End Sub

    ' Controles locales de AgregarTabInformes que usan los manejadores de abajo.
    Private _tblInformes As TableLayoutPanel
    Private _pnlKpisInforme As Control
    Private _pnlResultadoInforme As Control
    ''' <summary>
    ''' Assigned in AgregarTabInformes; ResaltarFilaMarcada reads it on every formatted cell.
    ''' </summary>
    Private _fuenteFilaMarcada As Font

    ''' <summary>
    ''' The load runs first and the marking second, so the chip marked is the one for the report
    ''' that was just loaded.
    ''' </summary>
    Private Sub btnInformeBuscar_Click(sender As Object, e As EventArgs)
        CargarInformeVentas()
        MarcarReporteActivo()
    End Sub

    Private Sub btnInformeLimpiar_Click(sender As Object, e As EventArgs)
        LimpiarFiltrosInforme()
        ' LimpiarFiltrosInforme vuelve al primer tipo: la ficha marcada sigue al informe cargado.
        MarcarReporteActivo()
    End Sub

    Private Sub txtInformeProducto_KeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        ' SuppressKeyPress keeps the Enter key from reaching the text box after the search starts.
        e.SuppressKeyPress = True
        CargarInformeVentas()
        MarcarReporteActivo()
    End Sub

    ' Fichas de reporte: el Tag es el tipo de informe.
    Private Sub btnInformeAccion_Click(sender As Object, e As EventArgs)
        ' Every chip and the kilos button get a string Tag when created, so CStr always receives
        ' text here.
        Dim tag As String = CStr(DirectCast(sender, Button).Tag)
        ' The kilos report has its own loader and leaves cboInformeTipo alone. Other tags are
        ' applied only with permission. Setting SelectedValue fires SelectedIndexChanged when the
        ' value changes, so the combo states are updated before CargarInformeVentas runs.
        ' MarcarReporteActivo runs even when the permission is missing.
        If tag = "KilosCompras" Then
            CargarInformeComprasKilos()
        ElseIf Permisos.PuedeInforme(tag) Then
            cboInformeTipo.SelectedValue = tag
            CargarInformeVentas()
        End If
        MarcarReporteActivo()
    End Sub

    ' Fecha o tilde tocadas a mano: los selectores siguen a la tilde y ninguna ficha de rango
    ' queda marcada. Mientras AplicarRangoInforme escribe los controles la ficha la marca él.
    Private Sub ActualizarPeriodoInforme(sender As Object, e As EventArgs)
        ' The pickers follow the check box on every call, including while AplicarRangoInforme is
        ' writing them.
        dtpInformeDesde.Enabled = chkInformeFecha.Checked
        dtpInformeHasta.Enabled = chkInformeFecha.Checked
        ' _aplicandoRango is set while a range button writes the pickers. Without this check,
        ' those writes would clear the chip that was just applied.
        If _aplicandoRango Then Return
        MarcarRango(-1)
    End Sub

    Private Sub ToggleFiltros(sender As Object, e As EventArgs)
        ' The current height decides the action: 152 means visible, so it goes to 0; 0 means
        ' hidden, so it goes back to 152. This value must match the row style set when the tab is
        ' built.
        Dim visibles As Boolean = _tblInformes.RowStyles(3).Height > 0
        _tblInformes.RowStyles(3).Height = If(visibles, 0, 152)
        DirectCast(sender, Label).Text = If(visibles, "▼ Mostrar filtros", "▲ Ocultar filtros")
    End Sub

    ' Rubro y proveedor sólo filtran los tipos que los leen (los mismos que nombra el aviso de
    ' filtros); el proveedor queda también para el informe de kilos comprados.
    Private Sub ActualizarVisibilidadReporte(sender As Object, e As EventArgs)
        ' With nothing selected, Convert.ToString gives an empty string, so Rubro is disabled and
        ' Proveedor is enabled only through the kilos permission.
        Dim tipo As String = Convert.ToString(cboInformeTipo.SelectedValue)
        ' For example, with type "Rubro" the Rubro combo is disabled, because it is the grouping
        ' itself, while Proveedor stays enabled.
        cboInformeRubro.Enabled = tipo = "Items" OrElse tipo = "Producto" OrElse tipo = "Proveedor"
        cboInformeProveedor.Enabled = tipo = "Items" OrElse tipo = "Producto" OrElse tipo = "Rubro" OrElse Permisos.PuedeInforme("KilosCompras")
    End Sub

    Private Sub ActualizarEstilosReporteInforme(sender As Object, e As EventArgs)
        ' Marks the chip again whenever the report type changes from any source, including the
        ' chip click that sets SelectedValue.
        MarcarReporteActivo()
    End Sub

    Private Sub RecolorKPI(sender As Object, e As EventArgs)
        ' Only the painted KPI strip shows these values, so each text change must trigger a
        ' repaint.
        _pnlKpisInforme.Invalidate()
    End Sub

    Private Sub ResultadoInforme_CambioTexto(sender As Object, e As EventArgs)
        ' Shared by the totals and the counter labels; both are drawn by PintarResumenInforme.
        _pnlResultadoInforme.Invalidate()
    End Sub

    Private Sub ResultadoInforme_CambioColor(sender As Object, e As EventArgs)
        ' The totals colour is also used in the painted panel, so a colour change alone must
        ' trigger a repaint.
        _pnlResultadoInforme.Invalidate()
    End Sub

    ' Fila "Cuenta corriente pagada" del informe por forma de pago, en negrita cursiva.
    Private Sub ResaltarFilaMarcada(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim g As DataGridView = DirectCast(sender, DataGridView)
        ' Skips header cells (RowIndex -1) and any report whose columns do not include "Forma de
        ' pago", so only the payment-type report is affected.
        If e.RowIndex < 0 OrElse Not g.Columns.Contains("Forma de pago") Then Return
        ' The match is exact and ordinal with EtiquetaCtaCtePagada. Because it is checked for each
        ' cell of the row, every cell of the matching row gets the marked font.
        If String.Equals(Convert.ToString(g.Rows(e.RowIndex).Cells("Forma de pago").Value), EtiquetaCtaCtePagada, StringComparison.Ordinal) Then
            e.CellStyle.Font = _fuenteFilaMarcada
        End If
    End Sub

    Private Sub AbrirVentaDesdeInforme(sender As Object, e As DataGridViewCellEventArgs)
        ' A double-click on a column header gives RowIndex -1 and is ignored.
        If e.RowIndex >= 0 Then VerDetalleVentaInforme()
    End Sub

End Class
