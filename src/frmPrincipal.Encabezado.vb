' Builds the main window's top header and navigation bar, and handles what happens when a tray
' notification is opened. AbrirDesdeAviso reads the fields tabObjetivoNotif and
' fechaObjetivoNotif, which must be set before it runs. It restores the window, selects the target
' tab and moves that tab's calendar to the event's day. TextoNotif, TabDeNotif and
' ContarPendienteNotif share the type keys "Turnos", "Stock", "Recordatorios" and "Pedidos",
' turning each key into a message, a tab name and a database count. ConstruirEncabezado lays out
' the header with brand, metric cards and date, then a separator and the nav buttons. It registers
' each button in navBtns under the same tab names that SeleccionarTab receives.
Partial Public Class frmPrincipal
    Inherits Form

    ' ============================================================
    ' AVISOS AL ABRIR DESDE LA BANDEJA
    ' ============================================================
    Private Sub AbrirDesdeAviso()
        ' The window is restored before any early return, so opening a notification brings the
        ' window forward even when there is no tab or date to go to.
        RestaurarVentana()
        ' An empty tab name means the notification only restores the window.
        If tabObjetivoNotif = "" Then Return
        SeleccionarTab(tabObjetivoNotif)

        ' Navegar la grilla de esa tab al día del evento
        If fechaObjetivoNotif = DateTime.MinValue Then Return
        ' Each case checks that the tab's grid exists before using it. Any exception while
        ' rendering is swallowed, so the tab selected above stays selected even if moving to the
        ' day fails.
        Try
            Select Case tabObjetivoNotif
                Case "Agenda"
                    If Not grillas.ContainsKey("Agenda") Then Return
                    ' The calendar's month field is set to the first day of the event's month
                    ' before rendering, because rendering draws that month. An event on the 17th
                    ' sets the field to the 1st of the same month, and MostrarTurnosDelDia then
                    ' shows the 17th itself.
                    fechaCalendarioAgenda = New DateTime(fechaObjetivoNotif.Year, fechaObjetivoNotif.Month, 1)
                    Dim dtAg As DataTable = TablaDeGrilla("Agenda")
                    RenderizarCalendarioAgenda("Agenda", dtAg)
                    MostrarTurnosDelDia(fechaObjetivoNotif, dtAg, "Agenda")
                ' Same order as Agenda: set the month field, render the calendar, then show the
                ' day's orders.
                Case "Pedidos"
                    If Not grillas.ContainsKey("Pedidos") Then Return
                    fechaCalendarioPedidos = New DateTime(fechaObjetivoNotif.Year, fechaObjetivoNotif.Month, 1)
                    Dim dtPd As DataTable = TablaDeGrilla("Pedidos")
                    RenderizarCalendarioPedidos("Pedidos", dtPd)
                    MostrarPedidosDelDia(fechaObjetivoNotif, dtPd, "Pedidos")
                ' Same order again, for reminders.
                Case "Recordatorios"
                    If Not grillas.ContainsKey("Recordatorios") Then Return
                    fechaCalendarioRecordatorios = New DateTime(fechaObjetivoNotif.Year, fechaObjetivoNotif.Month, 1)
                    Dim dtRc As DataTable = TablaDeGrilla("Recordatorios")
                    RenderizarCalendarioRecordatorios("Recordatorios", dtRc)
                    MostrarRecordatoriosDelDia(fechaObjetivoNotif, dtRc, "Recordatorios")
            End Select
        Catch
        End Try
    End Sub

    ' ============================================================
    ' HELPERS DE LA BANDEJA DE NOTIFICACIONES
    ' ============================================================
    Private Function TextoNotif(tipo As String, cant As Integer) As String
        ' Concatenates the count with a singular phrase only when cant is exactly 1. For example,
        ' 1 gives "1 turno para hoy", while 0 and 3 take the plural, as in "3 turnos para hoy".
        ' Unknown types get a generic plural text.
        Select Case tipo
            Case "Turnos" : Return cant & If(cant = 1, " turno para hoy", " turnos para hoy")
            Case "Stock" : Return cant & If(cant = 1, " producto con stock bajo", " productos con stock bajo")
            Case "Recordatorios" : Return cant & If(cant = 1, " recordatorio próximo", " recordatorios próximos")
            Case "Pedidos" : Return cant & If(cant = 1, " pedido pendiente", " pedidos pendientes")
            Case Else : Return cant & " pendientes"
        End Select
    End Function

    ''' <summary>
    ''' The returned names match the third column of navItems and the cases in AbrirDesdeAviso.
    ''' "Stock" maps to the "Producto" tab, and an unknown type gives an empty string, which
    ''' AbrirDesdeAviso treats as having no target tab.
    ''' </summary>
    Private Function TabDeNotif(tipo As String) As String
        Select Case tipo
            Case "Turnos" : Return "Agenda"
            Case "Stock" : Return "Producto"
            Case "Recordatorios" : Return "Recordatorios"
            Case "Pedidos" : Return "Pedidos"
            Case Else : Return ""
        End Select
    End Function

    Private Function ContarPendienteNotif(tipo As String, dias As Integer) As Integer
        Try
            Select Case tipo
                ' Bounds are whole dates, so @D = dias + 1 makes the window inclusive of day dias.
                ' With dias = 2 the range runs from today's midnight up to, but not including, the
                ' start of the third day ahead: today, tomorrow and the day after.
                Case "Turnos"
                    ' Contar TODOS los turnos pendientes desde hoy hasta dentro del Nº días configurado.
                    Return Convert.ToInt32(BaseDatos.ObtenerValor(
                        "SELECT COUNT(*) FROM Turnos WHERE Estado = 'Pendiente' " &
                        "AND Inicio >= CAST(GETDATE() AS DATE) " &
                        "AND Inicio < DATEADD(DAY, @D, CAST(GETDATE() AS DATE))",
                        BaseDatos.Param("@D", dias + 1)))
                ' Stock ignores dias. It counts active products whose current stock is at or below
                ' their minimum, so a product exactly at its minimum already counts.
                Case "Stock"
                    Return Convert.ToInt32(BaseDatos.ObtenerValor(
                        "SELECT COUNT(*) FROM Productos WHERE Activo=1 AND StockActual <= StockMinimo"))
                ' There is no lower bound and the upper bound keeps the current time of day.
                ' Overdue reminders, both 'Pendiente' and 'Vencido', are always included, along
                ' with those due within dias days from now.
                Case "Recordatorios"
                    Return Convert.ToInt32(BaseDatos.ObtenerValor(
                        "SELECT COUNT(*) FROM Recordatorios WHERE Estado IN ('Pendiente','Vencido') AND FechaProgramada <= DATEADD(DAY, @D, GETDATE())",
                        BaseDatos.Param("@D", dias)))
                ' Open orders without a promised date are always counted. Dated ones count only if
                ' due within dias days from now.
                Case "Pedidos"
                    Return Convert.ToInt32(BaseDatos.ObtenerValor(
                        "SELECT COUNT(*) FROM Pedidos WHERE Estado IN ('Pendiente','Reservado','Encargado') " &
                        "AND (FechaPrometida IS NULL OR FechaPrometida <= DATEADD(DAY, @D, GETDATE()))",
                        BaseDatos.Param("@D", dias)))
            End Select
        Catch
            ' Any query failure reports zero pending, so the tray shows no items rather than an
            ' error.
            Return 0
        End Try
        ' Reached for type keys not handled above.
        Return 0
    End Function

    ' ============================================================
    ' CONSTRUCCIÓN DEL ENCABEZADO (marca + logo + fecha + tabs)
    ' ============================================================
    Private Sub ConstruirEncabezado()
        ' Colours are local to this method. ROJO is the brand colour used for the logo frame and
        ' for the active nav button's fill and border.
        Dim FONDO = Color.White
        Dim FONDO_SUB = Color.FromArgb(226, 232, 240)
        Dim ROJO = Color.FromArgb(29, 158, 117)
        Dim GRIS_SUBTEXTO = Color.FromArgb(100, 116, 139)
        Dim GRIS_TEXTO = Color.FromArgb(15, 23, 42)
        Dim ACENTO_1 = Color.FromArgb(245, 158, 11)
        Dim ACENTO_2 = Color.FromArgb(59, 130, 246)
        Dim ACENTO_3 = Color.FromArgb(239, 68, 68)

        ' ---- Contenedor principal (header + nav) ----
        Dim contenedorPrincipal As New TableLayoutPanel With {.Dock = DockStyle.Top, .Height = 148}
        contenedorPrincipal.BackColor = FONDO
        contenedorPrincipal.ColumnCount = 1
        contenedorPrincipal.RowCount = 3
        contenedorPrincipal.Padding = New Padding(0)
        With contenedorPrincipal
            ' The row heights 96 + 1 + 51 add up to the container's Height of 148, so changing one
            ' means changing the other.
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 96))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 1))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 51))
        End With

        ' ---- Header superior ----
        Dim headerPanel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1}
        headerPanel.BackColor = FONDO
        headerPanel.Padding = New Padding(16, 6, 16, 4)
        With headerPanel
            ' The brand block gets a fixed 270 pixels and the date 130. The metric cards take all
            ' remaining width.
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 270))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        End With

        ' Bloque marca: logo grande + textos
        Dim bloqueMarca As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        bloqueMarca.BackColor = FONDO
        With bloqueMarca
            ' A fixed 62-pixel column holds the logo frame, and the texts take the rest.
            .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 62))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        End With

        Dim marcoLogo As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 4, 10, 4)
        }
        marcoLogo.BackColor = ROJO
        ' Zoom keeps the logo's proportions. Matching its background to the frame hides any empty
        ' margins.
        picLogoEncabezado.Dock = DockStyle.Fill
        picLogoEncabezado.SizeMode = PictureBoxSizeMode.Zoom
        picLogoEncabezado.BackColor = ROJO
        marcoLogo.Controls.Add(picLogoEncabezado)

        ' Bloque textos: marca + submarca vertical
        Dim bloqueTextos As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        bloqueTextos.BackColor = FONDO
        With bloqueTextos
            .RowStyles.Add(New RowStyle(SizeType.Percent, 55))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 45))
        End With

        lblMarcaEncabezado.Text = "JalnoLin"
        lblMarcaEncabezado.Dock = DockStyle.Fill
        lblMarcaEncabezado.Font = New Font("Segoe UI Semibold", 16, FontStyle.Bold)
        lblMarcaEncabezado.ForeColor = GRIS_TEXTO
        lblMarcaEncabezado.TextAlign = ContentAlignment.BottomLeft
        lblMarcaEncabezado.AutoEllipsis = True

        ' Falls back to "Usuario" when the session has no name.
        Dim nombreUsuario = If(Sesion.Nombre <> "", Sesion.Nombre, "Usuario")
        lblSubmarcaEncabezado.Text = nombreUsuario
        lblSubmarcaEncabezado.Dock = DockStyle.Fill
        lblSubmarcaEncabezado.Font = New Font("Segoe UI", 9.5)
        lblSubmarcaEncabezado.ForeColor = GRIS_SUBTEXTO
        lblSubmarcaEncabezado.TextAlign = ContentAlignment.TopLeft
        lblSubmarcaEncabezado.AutoEllipsis = True

        bloqueTextos.Controls.Add(lblMarcaEncabezado, 0, 0)
        bloqueTextos.Controls.Add(lblSubmarcaEncabezado, 0, 1)

        bloqueMarca.Controls.Add(marcoLogo, 0, 0)
        bloqueMarca.Controls.Add(bloqueTextos, 1, 0)

        ' Bloque métricas en mini-tarjetas.
        Dim bloqueMetricas As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1}
        bloqueMetricas.BackColor = FONDO
        With bloqueMetricas
            ' Four equal 25% columns, one per metric card added below.
            For i As Integer = 0 To 3
                .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
            Next
        End With

        ' The header's own label fields are passed in, so code that refreshes the metrics updates
        ' these cards directly.
        bloqueMetricas.Controls.Add(CrearMetricaHeader("Turnos hoy", lblHeaderTurnos, Color.FromArgb(34, 197, 94)), 0, 0)
        bloqueMetricas.Controls.Add(CrearMetricaHeader("Stock", lblHeaderStock, ACENTO_1), 1, 0)
        bloqueMetricas.Controls.Add(CrearMetricaHeader("Recordatorios", lblHeaderRecordatorios, ACENTO_2), 2, 0)
        bloqueMetricas.Controls.Add(CrearMetricaHeader("Ventas", lblHeaderVentas, ACENTO_3), 3, 0)

        lblFecha.ForeColor = GRIS_SUBTEXTO
        lblFecha.TextAlign = ContentAlignment.MiddleRight
        lblFecha.Dock = DockStyle.Fill
        lblFecha.Font = New Font("Segoe UI", 8)
        ' Called after lblFecha is styled, so the first date text appears with its final font and
        ' alignment.
        ActualizarFecha()

        headerPanel.Controls.Add(bloqueMarca, 0, 0)
        headerPanel.Controls.Add(bloqueMetricas, 1, 0)
        headerPanel.Controls.Add(lblFecha, 2, 0)

        ' ---- Separador entre header y nav ----
        Dim resumenPanel As New Panel With {.Dock = DockStyle.Fill}
        ' This panel sits in the 1-pixel row, so its background colour shows as a thin separator
        ' line.
        resumenPanel.BackColor = FONDO_SUB

        ' ---- Nav podios (icono pegado al texto) ----
        Dim navPanel As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        navPanel.BackColor = FONDO
        navPanel.FlowDirection = FlowDirection.LeftToRight
        ' Without wrapping, the buttons stay on one row inside the 51-pixel nav band.
        navPanel.WrapContents = False
        navPanel.Padding = New Padding(14, 6, 14, 0)

        ' (title, modulo, tab)
        Dim navItems As String()() = {
            New String() {"Inicio", "inicio", "Inicio"},
            New String() {"Agenda", "agenda", "Agenda"},
            New String() {"Clientes / Mascotas", "clientes", "Clientes"},
            New String() {"Productos", "stock", "Producto"},
            New String() {"Ventas", "ventas", "Ventas"},
            New String() {"Recordatorios", "recordatorios", "Recordatorios"}
        }

        ' Cleared first so that rebuilding the header does not leave stale buttons registered.
        navBtns.Clear()
        For Each item As String() In navItems
            ' The "Inicio" button starts out highlighted, since that is the active tab when the
            ' header is first built.
            Dim esActivo = (item(2) = "Inicio")
            Dim btn As New Button With {
                .Text = " " & item(0),
                .Height = 36,
                .AutoSize = True,
                .MinimumSize = New Size(94, 36),
                .Margin = New Padding(0, 0, 6, 0)
            }
            btn.BackColor = If(esActivo, ROJO, FONDO)
            btn.ForeColor = If(esActivo, Color.White, GRIS_SUBTEXTO)
            btn.FlatStyle = FlatStyle.Flat
            btn.TextAlign = ContentAlignment.MiddleCenter
            btn.Font = New Font("Segoe UI Semibold", 9)
            ' The icon is tinted with the same colour as the text, white when active and grey
            ' otherwise.
            btn.Image = CrearIconoMenu(item(1), If(esActivo, Color.White, GRIS_SUBTEXTO))
            btn.ImageAlign = ContentAlignment.MiddleLeft
            btn.TextImageRelation = TextImageRelation.ImageBeforeText
            btn.Padding = New Padding(8, 0, 8, 0)
            btn.FlatAppearance.BorderColor = If(esActivo, ROJO, FONDO_SUB)
            btn.FlatAppearance.BorderSize = 1
            ' The click lambda captures this per-iteration local, so each button selects its own
            ' tab.
            Dim tabAsignado As String = item(2)
            AddHandler btn.Click, Sub() SeleccionarTab(tabAsignado)
            ' Buttons are keyed by tab name, the same string SeleccionarTab receives.
            navBtns(item(2)) = btn
            navPanel.Controls.Add(btn)
        Next

        ' El resumen del día no se muestra en el header.
        lblResumen.Visible = False

        contenedorPrincipal.Controls.Add(headerPanel, 0, 0)
        contenedorPrincipal.Controls.Add(resumenPanel, 0, 1)
        contenedorPrincipal.Controls.Add(navPanel, 0, 2)
        ' The container docks to the top of the form, so other docked content fills the space
        ' below it.
        Me.Controls.Add(contenedorPrincipal)
    End Sub

End Class
