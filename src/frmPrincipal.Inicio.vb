' Builds the start screen and its tab host for the main form, plus helpers that create styled
' buttons, separators and clickable cards. ConstruirTabs sets up the tab control with its header
' strip shrunk to one pixel and adds the pages in a fixed order, starting with the Inicio page
' built by AgregarTabInicio. The Inicio page nests TableLayoutPanels: a welcome banner, four
' metric cards, module and quick-access panels, and a strip of value cards. Every card action is a
' lambda that calls SeleccionarTab with a page caption, or calls AbrirAbm or EditarVenta, so the
' captions given to AgregarTab must match the strings used here.
Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates a full-width blue button docked at the top, with its icon drawn by CrearIconoMenu in
    ''' the same white as the text.
    ''' </summary>
    Private Function CrearBotonVentaDestacado() As Button
        Dim colorVenta As Color = Color.FromArgb(21, 101, 192)
        Dim colorVentaHover As Color = Color.FromArgb(17, 85, 160)
        Dim colorBlanco As Color = Color.White
        Dim boton As New Button() With {
            .Text = "  NUEVA VENTA",
            .Dock = DockStyle.Top,
            .Height = 50,
            .BackColor = colorVenta,
            .ForeColor = colorBlanco,
            .FlatStyle = FlatStyle.Flat,
            .TextAlign = ContentAlignment.MiddleLeft,
            .TextImageRelation = TextImageRelation.ImageBeforeText,
            .ImageAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(12, 0, 0, 0),
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .Cursor = Cursors.Hand,
            .Image = CrearIconoMenu("carrito", colorBlanco),
            .Margin = New Padding(0)
        }
        ' Hides the flat-style border and darkens the fill on hover, from (21,101,192) to
        ' (17,85,160), which stands in for the default hover feedback.
        boton.FlatAppearance.BorderSize = 0
        boton.FlatAppearance.MouseOverBackColor = colorVentaHover
        ' The lambda ignores the click arguments and passes Nothing to EditarVenta, so every click
        ' takes the same path with no sale preselected.
        AddHandler boton.Click, Sub() EditarVenta(Nothing)
        Return boton
    End Function

    ''' <summary>
    ''' Returns a 13 px white strip with a 1 px grey line docked at its bottom, which leaves 12 px
    ''' of space above the line and none below it.
    ''' </summary>
    Private Function CrearSeparadorMenu() As Control
        Dim wrap As New Panel() With {.Dock = DockStyle.Top, .Height = 13, .BackColor = Color.White}
        Dim linea As New Panel() With {
            .Dock = DockStyle.Bottom,
            .Height = 1,
            .BackColor = Color.FromArgb(226, 232, 240)
        }
        wrap.Controls.Add(linea)
        Return wrap
    End Function

    ''' <summary>
    ''' The order of the calls sets the page order, so Inicio is always index 0 and is the page a
    ''' TabControl shows first.
    ''' </summary>
    Private Sub ConstruirTabs()
        tabs.Dock = DockStyle.Fill
        tabs.Appearance = TabAppearance.Normal
        tabs.SizeMode = TabSizeMode.Fixed
        ' With SizeMode Fixed, an item size of (0,1) makes the tab headers one pixel high, so
        ' users cannot pick pages from a visible strip and switching depends on code selecting a
        ' page.
        tabs.ItemSize = New Size(0, 1)

        AgregarTabInicio()
        ' The first argument is the page caption; the home cards pass these same strings
        ' ("Agenda", "Producto", "Mascotas", "Usuarios", "AFIP / ARCA", "Recordatorios") to
        ' SeleccionarTab, so a rename has to change both places.
        AgregarTab("Agenda", "vw_AgendaTurnos", "Turnos", True)
        AgregarTab("Clientes", "Clientes", "Clientes", True)
        AgregarTab("Mascotas", "Mascotas", "Mascotas", True)
        AgregarTab("Especies", "Especies", "Especies", True)
        AgregarTab("Razas", "Razas", "Razas", True)
        AgregarTab("Producto", "Productos", "Productos", True)
        AgregarTab("Rubros", "Categorias", "Categorias", True)
        AgregarTab("Proveedores", "Proveedores", "Proveedores", True)
        AgregarTab("Sucursales", "Sucursales", "Sucursales", True)
        AgregarTab("Listas de precios", "ListasPrecios", "ListasPrecios", True)
        AgregarTab("Formas de pago", "FormasPago", "FormasPago", True)
        AgregarTab("Ventas", "Ventas", "Ventas", True)
        AgregarTabCuentaCorriente()
        AgregarTabCajaGastos()
        AgregarTab("Pedidos", "Pedidos", "Pedidos", True)
        ' The Informes page exists only when Permisos.PuedeAlgunInforme() returns True, so later
        ' pages shift down one index when it is left out.
        If Permisos.PuedeAlgunInforme() Then AgregarTabInformes()
        AgregarTab("Recordatorios", "vw_RecordatoriosPendientes", "Recordatorios", True)
        AgregarTabStockExistencias()
        AgregarTabVencimientos()
        AgregarTabIngresos()
        AgregarTab("Servicios", "Servicios", "Servicios", True)
        AgregarTab("Tipos de servicio", "TiposServicio", "TiposServicio", True)
        AgregarTab("Usuarios", "Usuarios", "Usuarios", True)
        AgregarTab("Roles", "Roles", "Roles", True)
        AgregarTab("AFIP / ARCA", "FacturasAfip", "FacturasAfip", False)
        ' The tab control is added to the form only after all its pages are in place.
        Controls.Add(tabs)
    End Sub

    Private Sub AgregarTabInicio()
        Dim colorFondo As Color = Color.FromArgb(248, 250, 252)
        Dim colorVerde As Color = Color.FromArgb(29, 158, 117)
        Dim colorVerdeOscuro As Color = Color.FromArgb(15, 110, 86)
        Dim colorAmarillo As Color = Color.FromArgb(245, 158, 11)
        Dim colorAzul As Color = Color.FromArgb(59, 130, 246)
        Dim colorRojo As Color = Color.FromArgb(239, 68, 68)

        Dim pagina As New TabPage("Inicio") With {.BackColor = colorFondo}
        Dim panelInicio As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = colorFondo}

        ' The fixed height equals the four absolute rows plus the vertical padding:
        ' 112+142+316+114 = 684, plus 16+16 = 716. A row height change needs this total updated,
        ' or the bottom row gets clipped or extra space appears. Docking it Top inside the
        ' AutoScroll panel gives that panel a fixed content height to scroll over on short
        ' windows.
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 716,
            .ColumnCount = 1,
            .RowCount = 4,
            .BackColor = colorFondo,
            .Padding = New Padding(24, 16, 24, 16)
        }
        With layout
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 112))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 142))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 316))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 114))
        End With

        ' Bienvenida dentro de card verde oscuro
        Dim bienvenidaCard As New Panel() With {.Dock = DockStyle.Fill, .BackColor = colorVerdeOscuro,
            .Margin = New Padding(0, 0, 0, 12), .Padding = New Padding(28, 14, 28, 14)}
        ' TableLayoutPanel interior para texto izquierda + logo derecha
        Dim layoutBienvenida As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .BackColor = colorVerdeOscuro, .ColumnCount = 2, .RowCount = 1}
        ' A 70/30 split puts the two text lines on the left and the large logo label on the right.
        layoutBienvenida.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 70))
        layoutBienvenida.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30))

        ' Columna izquierda: texto apilado en 2 filas
        Dim layoutTexto As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = colorVerdeOscuro}
        ' The title gets a fixed 38 px row and the subtitle takes the remaining height of the
        ' card.
        layoutTexto.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        layoutTexto.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' AutoEllipsis cuts long text with an ellipsis instead of wrapping it when the banner is
        ' narrow.
        layoutTexto.Controls.Add(New Label() With {
            .Text = "Sistema para pet shops, baños y veterinarias",
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI Semibold", 16, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = colorVerdeOscuro,
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True
        }, 0, 0)

        layoutTexto.Controls.Add(New Label() With {
            .Text = "Administrá turnos, stock, ventas y facturación electrónica desde un solo lugar.",
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 9.5F),
            .ForeColor = Color.FromArgb(209, 250, 229),
            .BackColor = colorVerdeOscuro,
            .TextAlign = ContentAlignment.TopLeft,
            .AutoEllipsis = True
        }, 0, 1)

        ' Logo PRIBERA a la derecha — texto grande oscuro, más grande que el título
        Dim logoLabel As New Label() With {
            .Text = "PRIBERA",
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI Black", 40, FontStyle.Bold),
            .ForeColor = Color.FromArgb(12, 86, 65),
            .BackColor = colorVerdeOscuro,
            .TextAlign = ContentAlignment.MiddleRight,
            .AutoEllipsis = True
        }
        layoutBienvenida.Controls.Add(layoutTexto, 0, 0)
        layoutBienvenida.Controls.Add(logoLabel, 1, 0)

        bienvenidaCard.Controls.Add(layoutBienvenida)

        ' The bottom margin of 12, like the margins on the banner and central rows, is what puts a
        ' gap between the stacked rows of the outer layout.
        Dim tarjetas As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .BackColor = colorFondo, .Margin = New Padding(0, 0, 0, 12)}
        For i As Integer = 0 To 3
            tarjetas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        Next
        ' The number labels are form fields handed to the card builder, so the same Label
        ' instances stay reachable from the form after the card is built.
        tarjetas.Controls.Add(CrearCardMetricaHome("Turnos hoy", lblHomeTurnos, Color.FromArgb(34, 197, 94), "agenda", "agendados hoy"), 0, 0)
        tarjetas.Controls.Add(CrearCardMetricaHome("Stock a revisar", lblHomeStock, colorAmarillo, "stock", "con stock bajo"), 1, 0)
        tarjetas.Controls.Add(CrearCardMetricaHome("Recordatorios", lblHomeRecordatorios, colorAzul, "recordatorios", "pendientes próx."), 2, 0)
        tarjetas.Controls.Add(CrearCardMetricaHome("Ventas hoy", lblHomeVentas, colorRojo, "ventas", "facturadas hoy"), 3, 0)

        Dim layoutCentral As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .BackColor = colorFondo, .Margin = New Padding(0, 0, 0, 12)}
        layoutCentral.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 62))
        layoutCentral.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 38))

        Dim panelModulos As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = Color.White, .Margin = New Padding(0, 0, 10, 0), .Padding = New Padding(14, 10, 14, 10)}
        panelModulos.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        panelModulos.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        panelModulos.Controls.Add(New Label() With {.Text = "Módulos principales", .Dock = DockStyle.Fill, .Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold), .ForeColor = Color.FromArgb(26, 26, 26), .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)

        ' The grid has two columns by three rows but gets only five module cards, so cell (1,2)
        ' stays empty.
        Dim grillaModulos As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 3, .BackColor = Color.White}
        grillaModulos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        grillaModulos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        For i As Integer = 0 To 2
            grillaModulos.RowStyles.Add(New RowStyle(SizeType.Percent, 33.33F))
        Next
        ' Each card's action only switches pages through SeleccionarTab with a caption string.
        grillaModulos.Controls.Add(CrearCardModulo("Agenda de turnos", "Turnos y calendario", Color.FromArgb(34, 197, 94), "agenda", Sub() SeleccionarTab("Agenda")), 0, 0)
        grillaModulos.Controls.Add(CrearCardModulo("Stock con alertas", "Inventario y productos", colorAmarillo, "stock", Sub() SeleccionarTab("Producto")), 1, 0)
        grillaModulos.Controls.Add(CrearCardModulo("Ficha de mascotas", "Historia y seguimiento", Color.FromArgb(20, 184, 166), "mascotas", Sub() SeleccionarTab("Mascotas")), 0, 1)
        grillaModulos.Controls.Add(CrearCardModulo("Multiusuario por rol", "Accesos y permisos", Color.FromArgb(139, 92, 246), "usuarios", Sub() SeleccionarTab("Usuarios")), 1, 1)
        grillaModulos.Controls.Add(CrearCardModulo("Facturación AFIP", "ARCA / comprobantes", colorRojo, "arca", Sub() SeleccionarTab("AFIP / ARCA")), 0, 2)
        panelModulos.Controls.Add(grillaModulos, 0, 1)

        Dim panelAccesos As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = Color.White, .Padding = New Padding(14, 10, 14, 10)}
        panelAccesos.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        panelAccesos.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        panelAccesos.Controls.Add(New Label() With {.Text = "Accesos rápidos", .Dock = DockStyle.Fill, .Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold), .ForeColor = Color.FromArgb(26, 26, 26), .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        ' There are six equal rows for the six buttons: 100/6 ≈ 16.67%.
        Dim botones As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 6, .BackColor = Color.White}
        For i As Integer = 0 To 5
            botones.RowStyles.Add(New RowStyle(SizeType.Percent, 16.67F))
        Next
        ' These quick actions open forms through AbrirAbm with Nothing, instead of switching
        ' pages; "Nueva venta" goes this way rather than through EditarVenta like the highlighted
        ' button.
        botones.Controls.Add(CrearBtnAccesoRapido("Nuevo turno", colorVerde, "agenda", Sub() AbrirAbm("Turnos", Nothing)), 0, 0)
        botones.Controls.Add(CrearBtnAccesoRapido("Nuevo cliente", colorVerde, "clientes", Sub() AbrirAbm("Clientes", Nothing)), 0, 1)
        botones.Controls.Add(CrearBtnAccesoRapido("Agregar mascota", colorVerde, "mascotas", Sub() AbrirAbm("Mascotas", Nothing)), 0, 2)
        botones.Controls.Add(CrearBtnAccesoRapido("Nueva venta", colorVerde, "ventas", Sub() AbrirAbm("Ventas", Nothing)), 0, 3)
        ' This button targets the "Informes" caption, whose page is created only when the
        ' permission check in ConstruirTabs passed.
        botones.Controls.Add(CrearBtnAccesoRapido("Ver informes", colorVerde, "backup", Sub() SeleccionarTab("Informes")), 0, 4)
        botones.Controls.Add(CrearBtnAccesoRapido("Ver recordatorios", colorVerde, "recordatorios", Sub() SeleccionarTab("Recordatorios")), 0, 5)
        panelAccesos.Controls.Add(botones, 0, 1)
        layoutCentral.Controls.Add(panelModulos, 0, 0)
        layoutCentral.Controls.Add(panelAccesos, 1, 0)

        Dim layoutValor As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1, .BackColor = colorFondo}
        For i As Integer = 0 To 3
            layoutValor.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        Next
        layoutValor.Controls.Add(CrearCardValor("Más orden", "En tu negocio", "backup"), 0, 0)
        layoutValor.Controls.Add(CrearCardValor("Más tiempo", "Para lo importante", "recordatorios"), 1, 0)
        layoutValor.Controls.Add(CrearCardValor("Más control", "Sobre tus datos", "conexion"), 2, 0)
        layoutValor.Controls.Add(CrearCardValor("Mejores clientes", "Con seguimiento", "clientes"), 3, 0)

        ' The children are placed in rows 0 to 3 of the outer layout, matching the four RowStyles
        ' defined above.
        layout.Controls.Add(bienvenidaCard, 0, 0)
        layout.Controls.Add(tarjetas, 0, 1)
        layout.Controls.Add(layoutCentral, 0, 2)
        layout.Controls.Add(layoutValor, 0, 3)

        panelInicio.Controls.Add(layout)
        pagina.Controls.Add(panelInicio)
        ' The page is added last, after its whole control tree is built.
        tabs.TabPages.Add(pagina)
    End Sub

    ''' <summary>
    ''' Builds a white metric card with a coloured bar on the left, an uppercase caption and a large
    ''' figure. The caller's Label is restyled and reset to "0" here. Because a WinForms control has
    ''' one parent, passing the same Label to a second call moves it out of the first card.
    ''' </summary>
    Private Function CrearMetrica(ByVal titulo As String, ByVal valor As Label, ByVal color As Color) As Control
        Dim card As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 2,
            .Margin = New Padding(0, 0, 12, 0),
            .BackColor = Color.White,
            .Padding = New Padding(0)
        }
        ' The 5 px bar is docked inside a 7 px absolute column, which leaves a 2 px gap before the
        ' text column.
        Dim accent As New Panel() With {.Dock = DockStyle.Left, .Width = 5, .BackColor = color}
        card.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 7))
        card.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        card.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        card.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        card.Controls.Add(accent, 0, 0)
        ' Spanning both rows lets the bar cover the full card height, next to both the caption and
        ' the figure.
        card.SetRowSpan(accent, 2)
        ' ToUpperInvariant gives the same uppercase caption on every system culture; the bottom
        ' alignment places it just above the figure.
        card.Controls.Add(New Label() With {.Text = titulo.ToUpperInvariant(), .Dock = DockStyle.Fill, .Margin = New Padding(16, 10, 12, 0), .ForeColor = Color.FromArgb(91, 107, 124), .Font = New Font("Segoe UI Semibold", 8.5F, FontStyle.Bold), .AutoEllipsis = True, .TextAlign = ContentAlignment.BottomLeft}, 1, 0)
        valor.Text = "0"
        valor.Dock = DockStyle.Fill
        valor.Margin = New Padding(16, 0, 12, 10)
        valor.Font = New Font("Segoe UI Semibold", 24, FontStyle.Bold)
        valor.ForeColor = color
        valor.TextAlign = ContentAlignment.MiddleLeft
        card.Controls.Add(valor, 1, 1)
        Return card
    End Function

    ''' <summary>
    ''' Builds a light-blue clickable card with a title above a subtitle, split 55/45 by height.
    ''' </summary>
    Private Function CrearAccesoInicio(ByVal titulo As String, ByVal subtitulo As String, ByVal accion As Action) As Control
        Dim card As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 12, 12),
            .BackColor = Color.FromArgb(232, 246, 250),
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(14, 8, 12, 8),
            .Cursor = Cursors.Hand
        }
        card.RowStyles.Add(New RowStyle(SizeType.Percent, 55))
        card.RowStyles.Add(New RowStyle(SizeType.Percent, 45))
        Dim lblTitulo As New Label() With {.Text = titulo, .Dock = DockStyle.Fill, .ForeColor = Color.FromArgb(8, 37, 67), .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold), .TextAlign = ContentAlignment.BottomLeft, .AutoEllipsis = True, .Cursor = Cursors.Hand}
        Dim lblSub As New Label() With {.Text = subtitulo, .Dock = DockStyle.Fill, .ForeColor = Color.FromArgb(17, 84, 112), .Font = New Font("Segoe UI", 9, FontStyle.Regular), .TextAlign = ContentAlignment.TopLeft, .AutoEllipsis = True, .Cursor = Cursors.Hand}
        card.Controls.Add(lblTitulo, 0, 0)
        card.Controls.Add(lblSub, 0, 1)
        ' Labels fill the cell and take their own clicks, so the card and both labels get the
        ' handler; otherwise clicks on the text would not run the action. A Nothing action would
        ' fail only when clicked, not when the card is built.
        AddHandler card.Click, Sub() accion()
        AddHandler lblTitulo.Click, Sub() accion()
        AddHandler lblSub.Click, Sub() accion()
        Return card
    End Function
End Class
