' Two Windows Forms windows for tray notifications: a settings dialog that reads per-type settings
' from ConfigNotificaciones, lets the user edit them in a grid and writes them back only on
' Guardar, and a borderless popup that shows a message near the bottom-right of the screen. The
' settings dialog builds one grid row per entry of ConfigNotificaciones.Tipos and keeps each row's
' controls in dictionaries keyed by the type name, which the load, enable and save routines all
' index. Construir must run before CargarValores, and ActualizarHabilitados reapplies enabled
' state whenever the suspend checkbox changes. The popup closes itself after twenty seconds unless
' closed earlier, and runs an optional callback when Ver is pressed.
Imports System.Drawing
Imports System.Windows.Forms

'------------------------------------------------------------------
' Ventana de configuración de notificaciones — pura UI, solo
' SETEA la configuración (lectura/escritura sobre ConfigNotificaciones).
' Cancelar = no se guarda nada.
'------------------------------------------------------------------
Public Class frmConfigNotificaciones
    Inherits Form

    ''' <summary>
    ''' Per-type controls, all keyed by the strings in ConfigNotificaciones.Tipos; Construir fills
    ''' them and the later methods index them directly, so a type with no entry throws
    ''' KeyNotFoundException.
    ''' </summary>
    Private ReadOnly _chks As New Dictionary(Of String, CheckBox)
    ' CheckBox global de "suspender todos los avisos".
    Private chkSuspender As CheckBox
    ''' <summary>
    ''' Ranges are 1–1440 for the interval, 0–365 for days ahead and 0–1440 for minutes before; the
    ''' Stock entries of the last two are forced to 0 and kept disabled.
    ''' </summary>
    Private ReadOnly _intervalos As New Dictionary(Of String, NumericUpDown)
    Private ReadOnly _dias As New Dictionary(Of String, NumericUpDown)
    Private ReadOnly _minAntes As New Dictionary(Of String, NumericUpDown)

    ''' <summary>
    ''' Construir indexes this with every entry of Tipos, so any new type needs a caption here
    ''' first.
    ''' </summary>
    Private ReadOnly _titulos As New Dictionary(Of String, String) From {
        {"Turnos", "Turnos de hoy"},
        {"Stock", "Stock bajo / crítico"},
        {"Recordatorios", "Recordatorios próximos"},
        {"Pedidos", "Pedidos pendientes"}
    }

    ''' <summary>
    ''' Window settings come first, then Construir creates the controls and CargarValores fills
    ''' them; CargarValores reads the dictionaries Construir populates, so the two calls cannot be
    ''' swapped.
    ''' </summary>
    Public Sub New()
        Me.Text = "Configuración de notificaciones"
        Me.ShowIcon = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(700, 372)
        Me.BackColor = Color.White
        Me.Font = New Font("Segoe UI", 9.0F)

        Construir()
        CargarValores()
    End Sub

    Private Sub Construir()
        Dim phead As New Panel With {.Dock = DockStyle.Top, .Height = 46,
                                     .BackColor = Color.FromArgb(0, 140, 190)}
        phead.Controls.Add(New Label With {
            .Text = "Notificaciones de la bandeja",
            .Dock = DockStyle.Fill, .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 12.0F),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(18, 0, 0, 0)})

        ' One header row plus one row per type; with four types the row heights add up to 38 +
        ' 4×40 = 198 pixels before padding.
        Dim grid As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 4,
            .RowCount = ConfigNotificaciones.Tipos.Length + 1,
            .Padding = New Padding(18, 14, 18, 8),
            .BackColor = Color.White}
        ' The caption column takes whatever width the three fixed numeric columns (120, 120 and
        ' 130 pixels) leave over.
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120.0F))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130.0F))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        For i As Integer = 0 To ConfigNotificaciones.Tipos.Length - 1
            grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F))
        Next

        Dim fHead As New Font("Segoe UI Semibold", 8.5F, FontStyle.Bold)
        Dim cHead As Color = Color.FromArgb(100, 116, 139)
        grid.Controls.Add(New Label With {.Text = "Aviso", .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft, .Font = fHead, .ForeColor = cHead}, 0, 0)
        grid.Controls.Add(New Label With {.Text = "Resumen cada (min)", .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft, .Font = fHead, .ForeColor = cHead}, 1, 0)
        grid.Controls.Add(New Label With {.Text = "Días anticipación", .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft, .Font = fHead, .ForeColor = cHead}, 2, 0)
        grid.Controls.Add(New Label With {.Text = "Avisar (min antes)", .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft, .Font = fHead, .ForeColor = cHead}, 3, 0)

        ' Starts at 1 because row 0 holds the column header labels.
        Dim fila As Integer = 1
        For Each tipo As String In ConfigNotificaciones.Tipos
            Dim chk As New CheckBox With {.Text = _titulos(tipo), .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleLeft,
                .ForeColor = Color.FromArgb(20, 45, 75)}
            _chks(tipo) = chk
            grid.Controls.Add(chk, 0, fila)

            Dim nudInt As New NumericUpDown With {.Anchor = AnchorStyles.Left Or AnchorStyles.Right,
                .Minimum = 1, .Maximum = 1440, .Value = 60,
                .Margin = New Padding(0, 8, 8, 8)}
            _intervalos(tipo) = nudInt
            grid.Controls.Add(nudInt, 1, fila)

            Dim nudDias As New NumericUpDown With {.Anchor = AnchorStyles.Left Or AnchorStyles.Right,
                .Minimum = 0, .Maximum = 365, .Value = 7,
                .Margin = New Padding(0, 8, 8, 8)}
            ' Stock's days and minutes-before inputs are fixed at 0 and disabled; GuardarClick
            ' reads them regardless, so Stock is always saved with 0 in both.
            If tipo = "Stock" Then
                nudDias.Enabled = False
                nudDias.Value = 0
            End If
            _dias(tipo) = nudDias
            grid.Controls.Add(nudDias, 2, fila)

            Dim nudMin As New NumericUpDown With {.Anchor = AnchorStyles.Left Or AnchorStyles.Right,
                .Minimum = 0, .Maximum = 1440, .Value = 15,
                .Margin = New Padding(0, 8, 8, 8)}
            If tipo = "Stock" Then
                nudMin.Enabled = False
                nudMin.Value = 0
            End If
            _minAntes(tipo) = nudMin
            grid.Controls.Add(nudMin, 3, fila)

            fila += 1
        Next

        ' RightToLeft flow puts the first-added button at the right edge, so the buttons read
        ' Probar aviso, Cancelar, Guardar from left to right.
        Dim pbot As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 54,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(18, 8, 18, 8),
            .BackColor = Color.FromArgb(245, 248, 250)}

        Dim btnGuardar As New Button With {.Text = "Guardar", .Width = 110, .Height = 32,
            .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat}
        btnGuardar.FlatAppearance.BorderSize = 0
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Width = 110, .Height = 32,
            .FlatStyle = FlatStyle.Flat}
        Dim btnPrueba As New Button With {.Text = "Probar aviso", .Width = 120, .Height = 32,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(232, 245, 233),
            .ForeColor = Color.FromArgb(30, 110, 60)}

        AddHandler btnGuardar.Click, AddressOf GuardarClick
        ' Setting DialogResult closes the modally shown form without calling
        ' ConfigNotificaciones.Guardar, so any edits are discarded.
        AddHandler btnCancelar.Click, Sub() Me.DialogResult = DialogResult.Cancel
        AddHandler btnPrueba.Click, Sub()
                                        ' Shown with Show rather than ShowDialog and with no
                                        ' accionVer, so its Ver button only closes it; the sample
                                        ' text is fixed and takes nothing from the grid.
                                        Dim a As New frmAvisoPopup(
                                            "Aviso de prueba",
                                            "Turno en 15 min (10:30): Cliente de prueba" & vbCrLf &
                                            "Pedido: Arnés talle L" & vbCrLf &
                                            "Recordatorio: Vacuna de Coco")
                                        a.Show()
                                    End Sub
        pbot.Controls.Add(btnGuardar)
        pbot.Controls.Add(btnCancelar)
        pbot.Controls.Add(btnPrueba)

        ' Banda "suspender todo" arriba, debajo del header.
        Dim pSusp As New Panel With {.Dock = DockStyle.Top, .Height = 44,
                                     .BackColor = Color.FromArgb(255, 249, 235),
                                     .Padding = New Padding(18, 8, 18, 8)}
        chkSuspender = New CheckBox With {
            .Text = "Suspender todas las notificaciones (no mostrar ningún aviso)",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(140, 90, 0)}
        AddHandler chkSuspender.CheckedChanged, Sub() ActualizarHabilitados()
        pSusp.Controls.Add(chkSuspender)

        ' Docking is laid out from the last-added control back to the first, so phead takes the
        ' top edge before pSusp, pbot takes the bottom, and grid, added first, fills what remains.
        Me.Controls.Add(grid)
        Me.Controls.Add(pbot)
        Me.Controls.Add(pSusp)
        Me.Controls.Add(phead)

        ' Enter triggers Guardar and Esc triggers Cancelar.
        Me.AcceptButton = btnGuardar
        Me.CancelButton = btnCancelar
    End Sub

    '===========================================================
    ' Habilita o deshabilita los controles según el "suspender todo":
    ' si está suspendido no tiene sentido tocar tipos, intervalos ni días.
    '===========================================================
    Private Sub ActualizarHabilitados()
        ' A missing suspend checkbox counts as not suspended, so this works even if called before
        ' Construir creates it.
        Dim activo As Boolean = (chkSuspender Is Nothing OrElse Not chkSuspender.Checked)
        For Each t As String In ConfigNotificaciones.Tipos
            If _chks.ContainsKey(t) Then _chks(t).Enabled = activo
            If _intervalos.ContainsKey(t) Then _intervalos(t).Enabled = activo
            ' "Días anticipación" solo aplica a Turnos y Recordatorios;
            ' siempre deshabilitado para Stock, y para todos los tipos si
            ' está suspendido todo.
            If _dias.ContainsKey(t) Then _dias(t).Enabled = activo AndAlso t <> "Stock"
            If _minAntes.ContainsKey(t) Then _minAntes(t).Enabled = activo AndAlso t <> "Stock"
        Next
    End Sub

    ''' <summary>
    ''' Each stored number is clamped into its control's range before assignment, because
    ''' NumericUpDown.Value throws ArgumentOutOfRangeException outside Minimum..Maximum; a stored
    ''' interval of 2000 becomes Min(1440, Max(1, 2000)) = 1440, and 0 becomes 1.
    ''' </summary>
    Private Sub CargarValores()
        Dim data As Dictionary(Of String, NotifConfig) = ConfigNotificaciones.Cargar()
        For Each t As String In ConfigNotificaciones.Tipos
            ' Cargar must return an entry for every type, otherwise this indexer throws.
            Dim c As NotifConfig = data(t)
            _chks(t).Checked = c.Activo
            _intervalos(t).Value =
                Math.Min(_intervalos(t).Maximum, Math.Max(_intervalos(t).Minimum, CDec(c.IntervaloMinutos)))
            ' Here only Stock's inputs are disabled, since ActualizarHabilitados has not run yet;
            ' loading before the suspend flag is applied keeps a suspended configuration from
            ' skipping these values.
            If _dias(t).Enabled Then
                _dias(t).Value =
                    Math.Min(_dias(t).Maximum, Math.Max(_dias(t).Minimum, CDec(c.DiasAnticipacion)))
            End If
            If _minAntes(t).Enabled Then
                _minAntes(t).Value =
                    Math.Min(_minAntes(t).Maximum, Math.Max(_minAntes(t).Minimum, CDec(c.MinutosAntes)))
            End If
        Next
        If chkSuspender IsNot Nothing Then
            chkSuspender.Checked = ConfigNotificaciones.EstanSuspendidas()
        End If
        ' Setting Checked above only raises CheckedChanged when the value changes. Loading
        ' False over False raises nothing, so this explicit call applies the enabled state
        ' anyway.
        ActualizarHabilitados()
    End Sub

    ''' <summary>
    ''' Builds a fresh NotifConfig per type from the current controls, disabled ones included, so
    ''' suspending everything still keeps each type's settings as shown.
    ''' </summary>
    Private Sub GuardarClick(sender As Object, e As EventArgs)
        Dim data As New Dictionary(Of String, NotifConfig)
        For Each t As String In ConfigNotificaciones.Tipos
            data(t) = New NotifConfig With {
                .Tipo = t,
                .Activo = _chks(t).Checked,
                .IntervaloMinutos = CInt(_intervalos(t).Value),
                .DiasAnticipacion = CInt(_dias(t).Value),
                .MinutosAntes = CInt(_minAntes(t).Value)}
        Next
        ' The suspend flag is stored apart from the per-type records; a missing checkbox saves as
        ' not suspended.
        ConfigNotificaciones.Guardar(data, chkSuspender IsNot Nothing AndAlso chkSuspender.Checked)
        ' Closes the modal dialog with OK so the caller can tell a save from a cancel.
        Me.DialogResult = DialogResult.OK
    End Sub
End Class

'------------------------------------------------------------------
' Popup chico de aviso — pura UI. Se autocierra a los 20s.
'------------------------------------------------------------------
Public Class frmAvisoPopup
    Inherits Form

    ''' <summary>
    ''' Callback run by Ver; when it is Nothing, Ver only closes the popup.
    ''' </summary>
    Private ReadOnly _accionVer As Action
    ''' <summary>
    ''' A Windows Forms timer, so Tick runs on the UI thread and can call Close directly.
    ''' </summary>
    Private ReadOnly _cierre As New Timer()

    Public Sub New(titulo As String, mensaje As String, Optional accionVer As Action = Nothing)
        _accionVer = accionVer
        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.Manual
        Me.ShowInTaskbar = False
        Me.TopMost = True
        ' Size is set before PosicionarAbajoDerecha, which reads Width and Height; StartPosition
        ' Manual makes the window keep the computed Location.
        Me.Size = New Size(360, 158)
        Me.BackColor = Color.White
        Me.Font = New Font("Segoe UI", 9.0F)

        Construir(titulo, mensaje)
        PosicionarAbajoDerecha()

        ' 20000 ms is 20 seconds; stopping inside Tick keeps a second Tick from firing while the
        ' form closes.
        _cierre.Interval = 20000
        AddHandler _cierre.Tick, Sub()
                                      _cierre.Stop()
                                      Me.Close()
                                  End Sub
        _cierre.Start()
        ' Every way of closing (timer, ✕, Cerrar, Ver) raises FormClosed, so the timer is stopped
        ' and released here in one place.
        AddHandler Me.FormClosed, Sub()
                                      _cierre.Stop()
                                      _cierre.Dispose()
                                  End Sub
    End Sub

    Private Sub Construir(titulo As String, mensaje As String)
        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 36,
                                      .BackColor = Color.FromArgb(217, 119, 6)}
        ' The two leading spaces indent the title from the header's left edge.
        Dim lblT As New Label With {.Text = "  " & titulo, .Dock = DockStyle.Fill,
            .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft}
        Dim btnX As New Button With {.Text = "✕", .Dock = DockStyle.Right, .Width = 36,
            .FlatStyle = FlatStyle.Flat, .ForeColor = Color.White,
            .BackColor = Color.FromArgb(217, 119, 6)}
        btnX.FlatAppearance.BorderSize = 0
        AddHandler btnX.Click, Sub() Me.Close()
        header.Controls.Add(lblT)
        header.Controls.Add(btnX)

        Dim lblMsg As New Label With {.Text = mensaje, .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(30, 41, 59), .Font = New Font("Segoe UI", 9.0F),
            .TextAlign = ContentAlignment.TopLeft,
            .Padding = New Padding(12, 10, 12, 6)}

        Dim pbot As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 44,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(10, 6, 10, 8),
            .BackColor = Color.FromArgb(245, 248, 250)}
        Dim btnVer As New Button With {.Text = "Ver", .Width = 96, .Height = 30,
            .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat}
        btnVer.FlatAppearance.BorderSize = 0
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Width = 96, .Height = 30,
            .FlatStyle = FlatStyle.Flat}
        AddHandler btnVer.Click, Sub() EjecutarVer()
        AddHandler btnCerrar.Click, Sub() Me.Close()
        pbot.Controls.Add(btnVer)
        pbot.Controls.Add(btnCerrar)

        ' Same reverse docking order as the settings dialog: header takes the top, pbot the
        ' bottom, and lblMsg fills the space between.
        Me.Controls.Add(lblMsg)
        Me.Controls.Add(pbot)
        Me.Controls.Add(header)
    End Sub

    ''' <summary>
    ''' Stops the timer before running the callback so the timer cannot close the popup mid-action;
    ''' any exception from the callback is caught and the popup still closes.
    ''' </summary>
    Private Sub EjecutarVer()
        _cierre.Stop()
        Try
            If _accionVer IsNot Nothing Then _accionVer()
        Catch
        End Try
        Me.Close()
    End Sub

    ''' <summary>
    ''' Puts the popup 14 pixels in from the bottom-right corner of the primary screen's working
    ''' area, which excludes the taskbar; a 1920×1040 working area at the origin gives x = 1920 −
    ''' 360 − 14 = 1546 and y = 1040 − 158 − 14 = 868.
    ''' </summary>
    Private Sub PosicionarAbajoDerecha()
        Dim wa As Rectangle = Screen.PrimaryScreen.WorkingArea
        Me.Location = New Point(wa.Right - Me.Width - 14, wa.Bottom - Me.Height - 14)
    End Sub

    ''' <summary>
    ''' A borderless form has no frame, so this draws a one-pixel gray outline; Width − 1 and Height
    ''' − 1 keep the right and bottom edges inside the drawable surface.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using p As New Pen(Color.FromArgb(180, 190, 205))
            e.Graphics.DrawRectangle(p, 0, 0, Me.Width - 1, Me.Height - 1)
        End Using
    End Sub
End Class
