' Main window of the application: the constructor builds the tabs, alerts, menu and header, loads
' data, and then sets up a tray icon so the program keeps running after the window is closed.
' Closing the window by the user only hides it; the tray menu can restore it, open the
' notification settings or quit. A one-minute timer runs two checks in turn. RevisarNotificaciones
' counts pending items for each enabled type and throttles each type by its own interval.
' RevisarVencimientos looks for agenda items that fall in a sliding time window starting at
' ultimaRevisionVencidos. Both checks report through a single replaceable popup and a tray
' balloon, and they set tabObjetivoNotif and fechaObjetivoNotif for AbrirDesdeAviso to use.
Imports System.Data
Imports System.Data.SQLite
Imports System.Drawing.Printing

Partial Public Class frmPrincipal
    Inherits Form

    Private ReadOnly tabs As New TabControl()
    Private ReadOnly grillas As New Dictionary(Of String, DataGridView)
    Private ReadOnly calendariosPedidos As New Dictionary(Of String, TableLayoutPanel)
    Private ReadOnly lblMesPedidos As New Dictionary(Of String, Label)
    Private ReadOnly panelDiaPedidos As New Dictionary(Of String, Panel)
    Private ReadOnly calendariosAgenda As New Dictionary(Of String, TableLayoutPanel)
    Private ReadOnly lblMesAgenda As New Dictionary(Of String, Label)
    Private ReadOnly panelCalendarioAgenda As New Dictionary(Of String, Control)
    Private ReadOnly calendariosRecordatorios As New Dictionary(Of String, TableLayoutPanel)
    Private ReadOnly lblMesRecordatorios As New Dictionary(Of String, Label)
    Private ReadOnly panelCalendarioRecordatorios As New Dictionary(Of String, Control)
    Private ReadOnly panelCalendarioPedidos As New Dictionary(Of String, Control)
    Private ReadOnly panelDiaRecordatorios As New Dictionary(Of String, Panel)
    Private ReadOnly panelDiaTurnos As New Dictionary(Of String, Panel)
    ''' <summary>
    ''' Holds the first day of the month shown by the reminders calendar, starting at the current
    ''' month.
    ''' </summary>
    Private fechaCalendarioRecordatorios As New Date(Date.Today.Year, Date.Today.Month, 1)
    Private ReadOnly entidades As New Dictionary(Of String, String)
    Private ReadOnly lblResumen As New Label()
    Private ReadOnly lblFecha As New Label()
    Private ReadOnly lblAlertas As New Label()
    Private ReadOnly picLogoEncabezado As New PictureBox()
    Private ReadOnly lblMarcaEncabezado As New Label()
    Private ReadOnly lblSubmarcaEncabezado As New Label()
    Private ReadOnly reloj As New Timer()
    Private ReadOnly trayIcon As New NotifyIcon()
    Private ReadOnly timerNotif As New Timer()
    ''' <summary>
    ''' Holds, per notification type, the time it was last evaluated. RevisarNotificaciones compares
    ''' it against that type's IntervaloMinutos, and AbrirConfigNotificaciones clears it.
    ''' </summary>
    Private ReadOnly ultimoAvisoNotif As New Dictionary(Of String, DateTime)
    ''' <summary>
    ''' Tab and date that AbrirDesdeAviso uses when a popup or balloon is clicked.
    ''' RevisarNotificaciones sets the date to MinValue, while RevisarVencimientos sets it to the
    ''' time of the last matching row.
    ''' </summary>
    Private tabObjetivoNotif As String = ""
    Private fechaObjetivoNotif As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Start of the next window scanned by RevisarVencimientos. It is advanced to the current time
    ''' on every call, and OnShown resets it once when the window first appears.
    ''' </summary>
    Private ultimaRevisionVencidos As DateTime = DateTime.Now
    ''' <summary>
    ''' While this is False, a close started by the user is turned into hiding the window in the
    ''' tray.
    ''' </summary>
    Private cerrarRealmente As Boolean = False
    ''' <summary>
    ''' Guards OnShown so that the initial notification pass and the reset of the window start
    ''' happen only once.
    ''' </summary>
    Private avisoInicialHecho As Boolean = False
    ''' <summary>
    ''' Only one popup is kept alive: MostrarPopupAviso closes the previous one before creating a
    ''' new one.
    ''' </summary>
    Private popupAviso As frmAvisoPopup
    Private ReadOnly lblHomeTurnos As New Label()
    Private ReadOnly lblHomeStock As New Label()
    Private ReadOnly lblHomeRecordatorios As New Label()
    Private ReadOnly lblHomeVentas As New Label()
    Private ReadOnly chkInformeFecha As New CheckBox()
    Private ReadOnly dtpInformeDesde As New DateTimePicker()
    Private ReadOnly dtpInformeHasta As New DateTimePicker()
    Private ReadOnly cboInformeRubro As New ComboBox()
    Private ReadOnly cboInformeCliente As New ComboBox()
    Private ReadOnly cboInformeSucursal As New ComboBox()
    Private ReadOnly cboInformeProveedor As New ComboBox()
    Private ReadOnly cboInformePrecio As New ComboBox()
    Private ReadOnly cboInformeTipo As New ComboBox()
    Private ReadOnly lblInformeTotales As New Label()
    Private ReadOnly lblInformeContador As New Label()
    Private ReadOnly txtInformeBuscar As New TextBox()
    Private ReadOnly txtInformeProducto As New TextBox()
    Private ReadOnly lblInformeBuscando As New Label()
    Private _sqlInforme As String = ""
    Private _sqlKpiInforme As String = ""
    Private ReadOnly _paramsInforme As New List(Of KeyValuePair(Of String, Object))
    Private ReadOnly cboInformeTipoServ As New ComboBox()
    Private ReadOnly lblKpiVentas As New Label()
    Private ReadOnly lblKpiTotal As New Label()
    Private ReadOnly lblKpiTicket As New Label()
    Private ReadOnly lblKpiCosto As New Label()
    Private ReadOnly lblKpiGanancia As New Label()
    Private ReadOnly lblKpiMargen As New Label()
    Private ReadOnly txtBuscarGrilla As New Dictionary(Of String, TextBox)
    Private ReadOnly cboEstadoGrilla As New Dictionary(Of String, ComboBox)
    Private ReadOnly lblConteoProductos As New Dictionary(Of String, Label)
    Private printRowIndex As Integer
    Private printColumns As List(Of DataGridViewColumn)
    Private printGrid As DataGridView
    Private printTitle As String
    Private comprobanteVentaId As Integer
    Private fechaCalendarioPedidos As New Date(Date.Today.Year, Date.Today.Month, 1)
    Private fechaCalendarioAgenda As New Date(Date.Today.Year, Date.Today.Month, 1)
    Private pedidoSeleccionadoId As Integer
    Private turnoSeleccionadoId As Integer
    Private navBtns As New Dictionary(Of String, Button)
    Private dgvStock As DataGridView
    Private dtpStockDesde As DateTimePicker
    Private dtpStockHasta As DateTimePicker
    Private cboStockRubro As ComboBox
    Private cboStockTipo As ComboBox
    Private cboStockProducto As ComboBox
    Private cboStockVista As ComboBox
    Private lblStockTotales As Label
    Private txtBuscarStock As TextBox
    Private dgvStockLista As DataGridView
    Private txtStockListaBuscar As TextBox
    Private dtpStockFecha As DateTimePicker
    Private ReadOnly lblStockTotCosto, lblStockMargen, lblStockTotVenta As New Label()
    Private dgvCc As DataGridView
    Private lblCcTotal, lblCcTitulo, lblCcAyuda As Label
    Private btnCcPago, btnCcVerCuenta, btnCcVolver As Button
    Private txtCcBuscar As TextBox
    Private cboCcGrupo, cboCcMostrar As ComboBox
    Private pnlCcFiltrosLista, pnlCcFiltrosCuenta As Control
    Private _ccClienteId As Integer? = Nothing
    Private _ccClienteNombre As String = ""
    Private _ccDatosLista As DataTable = Nothing
    Private ReadOnly _ccMascotas As New Dictionary(Of Integer, String)
    Private ReadOnly _fuenteCcNegrita As New Font("Segoe UI Semibold", 9.5F)
    Private chkVtaFecha As CheckBox
    Private dtpVtaDesde, dtpVtaHasta As DateTimePicker
    Private cboVtaSucursal, cboVtaFormaPago, cboVtaRubro, cboVtaProveedor, cboVtaTipoServ As ComboBox
    Private ReadOnly _chipsRangoVta As New List(Of Button)
    Private _vtaCargandoFiltros As Boolean = False
    Private chkCcFecha As CheckBox
    Private dtpCcDesde, dtpCcHasta As DateTimePicker
    Private cboCcRubro, cboCcProveedor As ComboBox
    Private _ccCargandoFiltros As Boolean = False
    Private _ccSaldoActual As Decimal = 0D
    Private dgvGastos As DataGridView
    Private dtpGastos As DateTimePicker
    Private _tipoInformeCargado As String = ""
    Private dtpGastosHasta As DateTimePicker, cboGastosSucursal As ComboBox
    Private _gastosCargando As Boolean = False
    Private lblGastosResumen As Label
    Private dgvVenc As DataGridView
    Private dgvIngresos As DataGridView
    Private lblIngTotal As Label
    Private dtpIngDesde, dtpIngHasta As DateTimePicker
    Private cboIngProveedor, cboIngSucursal As ComboBox
    Private txtIngBuscar As TextBox
    Private ReadOnly menuBtns As New Dictionary(Of String, Button)
    Private ReadOnly lblVxBadge As New Label()
    Private ReadOnly lblHeaderTurnos, lblHeaderStock, lblHeaderRecordatorios, lblHeaderVentas As New Label()
    Private ReadOnly lblVtaKpiCant, lblVtaKpiTotal, lblVtaKpiCosto, lblVtaKpiGanancia As New Label()
    Private Const EtiquetaCtaCtePagada As String = "Cuenta corriente pagada"
    Private ReadOnly _chipsRango As New List(Of Button)
    Private ReadOnly _chipsReporte As New List(Of Button)
    Private _aplicandoRango As Boolean = False
    Private ReadOnly _grillasPendientes As New HashSet(Of String)
    Private _ccPendiente As Boolean = False
    Private _gastosPendiente As Boolean = False
    Private _tabsEnganchadas As Boolean = False
    Private _sucCasaCentralId As Integer = 0
    Private Shared ReadOnly ColumnasDeCosto As String() = {"Costo", "CostoProveedor", "Margen", "Margen %", "Costo bien", "Diferencia", "Ganancia línea", "Ganancia"}

    ''' <summary>
    ''' Permissions for the session role are loaded before any part of the interface is built. The
    ''' tray and its notification timer are configured last, after CargarTodo has loaded the data.
    ''' </summary>
    Public Sub New()
        Text = "JalnoLin v1.1.1"
        StartPosition = FormStartPosition.CenterScreen
        WindowState = FormWindowState.Maximized
        MinimumSize = New Size(1100, 700)
        Me.Font = New Font("Segoe UI", 9.0F)
        Me.BackColor = Color.White
        Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Permisos.Cargar(Sesion.Rol)
        ConstruirTabs()
        ConstruirAlertas()
        ConstruirMenu()
        ConstruirEncabezado()
        ' The clock ticks every 30 000 ms (30 seconds) and only refreshes the displayed date.
        reloj.Interval = 30000
        AddHandler reloj.Tick, Sub() ActualizarFecha()
        reloj.Start()
        CargarTodo()
        ConfigurarBandeja()
    End Sub

    ''' <summary>
    ''' Sets up the tray icon, its context menu and the notification timer. Two handlers are
    ''' attached to the same Tick, so each minute the interval-based pass runs first and the
    ''' agenda-window pass runs second.
    ''' </summary>
    Private Sub ConfigurarBandeja()
        Try
            ' Falls back to the generic application icon when the form has no icon or reading it
            ' fails.
            trayIcon.Icon = If(Me.Icon, System.Drawing.SystemIcons.Application)
        Catch
            trayIcon.Icon = System.Drawing.SystemIcons.Application
        End Try
        trayIcon.Text = "JalnoLin"
        trayIcon.Visible = True
        Dim menu As New ContextMenuStrip()
        menu.Items.Add("Abrir", Nothing, Sub() RestaurarVentana())
        menu.Items.Add("Configurar notificaciones...", Nothing, Sub() AbrirConfigNotificaciones())
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add("Salir", Nothing, Sub() Salir())
        trayIcon.ContextMenuStrip = menu
        AddHandler trayIcon.DoubleClick, Sub() RestaurarVentana()
        ' Clicking the balloon goes to the same handler as the popup, so both use the tab and date
        ' stored by the last check.
        AddHandler trayIcon.BalloonTipClicked, Sub() AbrirDesdeAviso()

        ' El timer arranca recién al abrir la app; el primer repaso lo hace OnShown
        AddHandler timerNotif.Tick, Sub() RevisarNotificaciones()
        ' El aviso de "minutos antes" de la agenda se repasa en el mismo timer.
        AddHandler timerNotif.Tick, Sub() RevisarVencimientos()
        ' 60 000 ms gives one tick per minute. RevisarVencimientos relies on consecutive ticks so
        ' that its windows join up without gaps.
        timerNotif.Interval = 60000
        timerNotif.Start()
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If Not avisoInicialHecho Then
            avisoInicialHecho = True
            ' Base de pendientes al abrir la app (turnos / recordatorios / pedidos):
            ' el repaso NO mira los meses anteriores, sólo lo que vence desde ahora.
            ultimaRevisionVencidos = DateTime.Now
            ' Passing True forces every active type to be counted now, whatever its interval or
            ' previous notice time.
            RevisarNotificaciones(True)
        End If
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only a close started by the user is intercepted. Other reasons, such as a Windows
        ' shutdown, or a close after cerrarRealmente is set, fall through to a real close.
        If Not cerrarRealmente AndAlso e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True ' la cruz deja la app abierta en la bandeja
            ' Hiding also takes the window off the taskbar, so the tray icon is the only way back
            ' in. ShowInTaskbar is left alone: changing it recreates the window, which under Mono
            ' stays on screen and rebuilds the grids' columns (hidden ones show again).
            Me.Hide()
            ' A failure to show the balloon is ignored, so hiding the window never depends on it.
            Try
                trayIcon.ShowBalloonTip(2500, "JalnoLin",
                    "Sigo funcionando en la bandeja. Doble clic para abrir.", ToolTipIcon.Info)
            Catch
            End Try
        Else
            ' Hides the tray icon before the form closes, so no orphan icon is left in the
            ' notification area.
            trayIcon.Visible = False
            MyBase.OnFormClosing(e)
        End If
    End Sub

    Private Sub RestaurarVentana()
        Me.Show()
        WindowState = FormWindowState.Maximized
        Activate()
        BringToFront()
    End Sub

    ''' <summary>
    ''' ShowDialog blocks until the settings form is closed. Clearing the last-notice times makes
    ''' the next tick treat every active type as never notified, so new settings take effect at
    ''' once.
    ''' </summary>
    Private Sub AbrirConfigNotificaciones()
        Using f As New frmConfigNotificaciones()
            f.ShowDialog(Me)
        End Using
        ultimoAvisoNotif.Clear()
    End Sub

    ''' <summary>
    ''' For each type listed in ConfigNotificaciones.Tipos, the pass counts what is pending within
    ''' DiasAnticipacion days and builds one line per type that has pending items. Example: with
    ''' IntervaloMinutos 30 and a last notice at 10:00, the 10:29 tick skips the type and the 10:30
    ''' tick counts it again. Any exception ends the pass silently for that tick.
    ''' </summary>
    Private Sub RevisarNotificaciones(Optional ByVal inicial As Boolean = False)
        Try
            If ConfigNotificaciones.EstanSuspendidas() Then Return
            Dim cfg As Dictionary(Of String, NotifConfig) = ConfigNotificaciones.Cargar()
            Dim ahora As DateTime = DateTime.Now
            Dim lineas As New List(Of String)()
            Dim primerTab As String = ""
            For Each tipo As String In ConfigNotificaciones.Tipos
                Dim c As NotifConfig = cfg(tipo)
                If Not c.Activo Then Continue For
                Dim notificar As Boolean = inicial
                If Not notificar Then
                    If Not ultimoAvisoNotif.ContainsKey(tipo) Then
                        notificar = True
                    ElseIf (ahora - ultimoAvisoNotif(tipo)).TotalMinutes >= c.IntervaloMinutos Then
                        notificar = True
                    End If
                End If
                If Not notificar Then Continue For
                ' The timestamp is stored even when the count turns out to be zero, so the
                ' interval restarts whether or not anything was shown.
                ultimoAvisoNotif(tipo) = ahora
                Dim n As Integer = ContarPendienteNotif(tipo, c.DiasAnticipacion)
                If n > 0 Then
                    lineas.Add(TextoNotif(tipo, n))
                    ' The target tab comes from the first type, in Tipos order, that has pending
                    ' items.
                    If primerTab = "" Then primerTab = TabDeNotif(tipo)
                End If
            Next
            If lineas.Count > 0 Then
                tabObjetivoNotif = primerTab : fechaObjetivoNotif = DateTime.MinValue
                ' Ventanita real de aviso (queda visible aunque no mires el tray)
                MostrarPopupAviso("Pendientes", String.Join(vbCrLf, lineas))
                ' Y el globito de Windows por las dudas (a veces Windows lo bloquea)
                Try
                    trayIcon.ShowBalloonTip(6000, "Pendientes",
                        String.Join(vbCrLf, lineas), ToolTipIcon.Info)
                Catch
                End Try
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each pass scans the half-open window (desde + antes, ahora + antes]. Example: desde 10:00,
    ''' ahora 10:01 and 30 minutes before gives items timed after 10:30 and up to 10:31. Each item
    ''' therefore enters exactly one window as ticks follow each other.
    ''' </summary>
    Private Function RevisarVencimientos() As Boolean
        ' Aviso de agenda por "minutos antes del vencimiento": chequea TODO lo
        ' que entró en la ventana desde el último repaso. Devuelve True si avisó.
        Try
            If ConfigNotificaciones.EstanSuspendidas() Then Return False
            Dim cfg As Dictionary(Of String, NotifConfig) = ConfigNotificaciones.Cargar()
            Dim ahora As DateTime = DateTime.Now
            Dim desde As DateTime = ultimaRevisionVencidos
            ' The window start is advanced before any query runs. If a query throws, that time
            ' span is not scanned again on later ticks.
            ultimaRevisionVencidos = ahora
            ' Returns without warning when there is no valid start, or when the clock has not
            ' moved forward or has gone back. The next pass then starts from the current time.
            If desde = DateTime.MinValue OrElse desde >= ahora Then Return False

            Dim lineas As New List(Of String)()
            Dim modulo As String = "", fecha As DateTime = DateTime.MinValue

            If cfg("Turnos").Activo Then
                Dim antes As Integer = cfg("Turnos").MinutosAntes
                Dim dt As DataTable = BaseDatos.ObtenerTabla(
                        "SELECT t.Inicio AS F, ISNULL(cl.Apellido + ', ' + cl.Nombre, ISNULL(t.ClienteManual,'Sin cliente')) AS Detalle FROM Turnos t LEFT JOIN Clientes cl ON cl.Id=t.ClienteId WHERE t.Estado = 'Pendiente' AND t.Inicio > @D AND t.Inicio <= @H ORDER BY t.Inicio",
                        New SQLiteParameter() {BaseDatos.Param("@D", desde.AddMinutes(antes)), BaseDatos.Param("@H", ahora.AddMinutes(antes))})
                For Each r As DataRow In dt.Rows
                    lineas.Add(PrefijoAviso("Turno", antes, Convert.ToDateTime(r("F"))) & Convert.ToString(r("Detalle")))
                    ' Overwritten on every row, so the last row of the last enabled section wins.
                    ' The sections run in the order Turnos, Recordatorios, Pedidos.
                    modulo = "Agenda" : fecha = Convert.ToDateTime(r("F"))
                Next
            End If

            If cfg("Recordatorios").Activo Then
                Dim antes As Integer = cfg("Recordatorios").MinutosAntes
                ' Both pending and overdue reminders are included, as long as their scheduled time
                ' falls inside the window.
                Dim dt As DataTable = BaseDatos.ObtenerTabla(
                        "SELECT FechaProgramada AS F, ISNULL(Tipo,'') + ' - ' + ISNULL(Mensaje,'') AS Detalle FROM Recordatorios WHERE Estado IN ('Pendiente','Vencido') AND FechaProgramada > @D AND FechaProgramada <= @H ORDER BY FechaProgramada",
                        New SQLiteParameter() {BaseDatos.Param("@D", desde.AddMinutes(antes)), BaseDatos.Param("@H", ahora.AddMinutes(antes))})
                For Each r As DataRow In dt.Rows
                    lineas.Add(PrefijoAviso("Recordatorio", antes, Convert.ToDateTime(r("F"))) & Convert.ToString(r("Detalle")))
                    modulo = "Recordatorios" : fecha = Convert.ToDateTime(r("F"))
                Next
            End If

            If cfg("Pedidos").Activo Then
                Dim antes As Integer = cfg("Pedidos").MinutosAntes
                Dim dt As DataTable = BaseDatos.ObtenerTabla(
                        "SELECT p.FechaPrometida AS F, ISNULL(cl.Apellido + ', ' + cl.Nombre, ISNULL(p.ClienteManual,'Sin cliente')) + ' - ' + ISNULL(p.Descripcion,'') AS Detalle FROM Pedidos p LEFT JOIN Clientes cl ON cl.Id=p.ClienteId WHERE p.Estado IN ('Pendiente','Reservado','Encargado') AND p.FechaPrometida > @D AND p.FechaPrometida <= @H ORDER BY p.FechaPrometida",
                        New SQLiteParameter() {BaseDatos.Param("@D", desde.AddMinutes(antes)), BaseDatos.Param("@H", ahora.AddMinutes(antes))})
                For Each r As DataRow In dt.Rows
                    lineas.Add(PrefijoAviso("Pedido", antes, Convert.ToDateTime(r("F"))) & Convert.ToString(r("Detalle")))
                    modulo = "Pedidos" : fecha = Convert.ToDateTime(r("F"))
                Next
            End If

            If lineas.Count = 0 Then Return False
            tabObjetivoNotif = modulo : fechaObjetivoNotif = fecha
            Dim txt As String = String.Join(vbCrLf, lineas)
            ' Caps the message at four lines. Example: six matches give the first four lines
            ' followed by "y más...". The popup and the balloon both receive this shortened text.
            If lineas.Count > 4 Then
                txt = String.Join(vbCrLf, lineas.GetRange(0, 4)) & vbCrLf & "y más..."
            End If
            MostrarPopupAviso("Aviso de agenda", txt)
            Try
                trayIcon.ShowBalloonTip(10000, "Aviso de agenda", txt, ToolTipIcon.Warning)
            Catch
            End Try
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A value of antes that is zero or negative drops the "en N min" part. The time is formatted
    ''' on a 24-hour clock.
    ''' </summary>
    Private Function PrefijoAviso(ByVal tipo As String, ByVal antes As Integer, ByVal fecha As DateTime) As String
        ' "Turno en 30 min (14:30): " / "Turno (14:30): " según la anticipación
        Dim hora As String = fecha.ToString("HH:mm")
        If antes > 0 Then Return tipo & " en " & antes.ToString() & " min (" & hora & "): "
        Return tipo & " (" & hora & "): "
    End Function

    ''' <summary>
    ''' Builds a new non-modal popup each time and wires it to AbrirDesdeAviso. Because it is not
    ''' modal, the timer keeps running while the popup is open. Errors while closing the previous
    ''' popup are ignored, so a new one is always attempted.
    ''' </summary>
    Private Sub MostrarPopupAviso(ByVal titulo As String, ByVal texto As String)
        Try
            If popupAviso IsNot Nothing AndAlso Not popupAviso.IsDisposed Then popupAviso.Close()
        Catch
        End Try
        popupAviso = New frmAvisoPopup(titulo, texto, AddressOf AbrirDesdeAviso)
        popupAviso.Show()
    End Sub

End Class
