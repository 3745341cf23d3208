' Builds and drives a month-view reminder calendar: a navigation header, a 7×7 grid of day cells
' and a side panel listing one day's reminders. CrearCalendarioRecordatorios creates the controls
' once and registers the grid, month label and side panel in dictionaries keyed by nombre.
' RenderizarCalendarioRecordatorios refills the grid for the month in fechaCalendarioRecordatorios
' and stores the table in datosCalendarioRecordatorios. Navigation buttons, day cells and chips
' redraw from that stored table, and cells and chips call MostrarRecordatoriosDelDia to fill the
' side panel. Rendering and showing a day return silently for a nombre that was never created, so
' creation must come first.
Option Explicit On

Partial Public Class frmPrincipal
    Inherits Form

    ''' <summary>
    ''' Last table passed to RenderizarCalendarioRecordatorios. It is a single field, not keyed by
    ''' nombre, so all calendars share it. Click handlers read it when they run rather than
    ''' capturing it, so they always use the latest data.
    ''' </summary>
    Private datosCalendarioRecordatorios As DataTable

    ''' <summary>
    ''' Returns an empty layout. The grid stays blank until RenderizarCalendarioRecordatorios is
    ''' called with the same nombre.
    ''' </summary>
    Private Function CrearCalendarioRecordatorios(nombre As String) As Control
        Dim azulBrand = Color.FromArgb(59, 130, 246)
        Dim contenedor As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White
        }
        ' Five columns: 42 px for previous and 70 px for Hoy, a stretching month label, an empty
        ' 70 px spacer and 42 px for next. The spacer matches the Hoy column so the label stays
        ' centered.
        Dim header As New TableLayoutPanel() With {
            .Dock = DockStyle.Top, .Height = 42,
            .ColumnCount = 5, .RowCount = 1, .BackColor = Color.White
        }
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 42))
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        header.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 42))

        Dim btnAnterior As New Button() With {
            .Text = "◀", .Dock = DockStyle.Fill,
            .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = azulBrand, .Font = New Font("Segoe UI", 10)}
        btnAnterior.FlatAppearance.BorderSize = 0
        ' AddMonths keeps the day valid (a 31st moves to the last day of a shorter month).
        ' Rendering only uses the year and month, so the day does not matter.
        AddHandler btnAnterior.Click, Sub()
                                          fechaCalendarioRecordatorios = fechaCalendarioRecordatorios.AddMonths(-1)
                                          RenderizarCalendarioRecordatorios(nombre, datosCalendarioRecordatorios)
                                      End Sub

        Dim btnHoy As New Button() With {
            .Text = "Hoy", .Dock = DockStyle.Fill,
            .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = azulBrand, .Font = New Font("Segoe UI Semibold", 9)}
        btnHoy.FlatAppearance.BorderSize = 0
        AddHandler btnHoy.Click, Sub()
                                     fechaCalendarioRecordatorios = Date.Today
                                     RenderizarCalendarioRecordatorios(nombre, datosCalendarioRecordatorios)
                                 End Sub

        Dim lblMes As New Label() With {
            .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI Semibold", 12, FontStyle.Bold), .ForeColor = Color.FromArgb(30, 41, 59)}

        Dim btnSiguiente As New Button() With {
            .Text = "▶", .Dock = DockStyle.Fill,
            .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = azulBrand, .Font = New Font("Segoe UI", 10)}
        btnSiguiente.FlatAppearance.BorderSize = 0
        AddHandler btnSiguiente.Click, Sub()
                                           fechaCalendarioRecordatorios = fechaCalendarioRecordatorios.AddMonths(1)
                                           RenderizarCalendarioRecordatorios(nombre, datosCalendarioRecordatorios)
                                       End Sub

        header.Controls.Add(btnAnterior, 0, 0)
        header.Controls.Add(btnHoy, 1, 0)
        header.Controls.Add(lblMes, 2, 0)
        header.Controls.Add(New Label(), 3, 0)
        header.Controls.Add(btnSiguiente, 4, 0)

        Dim splitMain As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .BackColor = Color.White
        }
        splitMain.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 65))
        splitMain.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35))
        splitMain.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Row 0 holds weekday headers at a fixed 28 px, and rows 1–6 share the rest equally. Six
        ' weeks always fit a month: at most 6 leading days plus 31 days is 37, which is within the
        ' 42 cells.
        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 7, .RowCount = 7,
            .BackColor = Color.White,
            .CellBorderStyle = TableLayoutPanelCellBorderStyle.Single,
            .Margin = New Padding(0, 4, 6, 0)
        }
        For c As Integer = 0 To 6 : tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0 / 7)) : Next
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        For f As Integer = 1 To 6 : tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0 / 6)) : Next

        Dim pnlSel As New Panel() With {
            .Dock = DockStyle.Fill, .BackColor = Color.FromArgb(247, 249, 252), .Margin = New Padding(6, 4, 0, 0), .Padding = New Padding(0)}
        Dim lblSel As New Label() With {
            .Dock = DockStyle.Top, .Height = 46, .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold),
            .ForeColor = Color.FromArgb(30, 41, 59),
            .BackColor = Color.FromArgb(237, 242, 250),
            .Padding = New Padding(12, 0, 0, 0),
            .Text = "  Seleccioná un día"
        }
        Dim pnlChips As New Panel() With {
            .Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Color.FromArgb(247, 249, 252), .Padding = New Padding(8, 8, 8, 8)}
        ' WinForms docks the last-added control first. The Top label therefore claims the top edge
        ' and the Fill panel takes what remains; the same order is used for contenedor and each
        ' day cell.
        pnlSel.Controls.Add(pnlChips) : pnlSel.Controls.Add(lblSel)

        splitMain.Controls.Add(tlp, 0, 0)
        splitMain.Controls.Add(pnlSel, 1, 0)

        ' These registrations are how the render and day-view methods find this calendar's
        ' controls. The chips panel's Tag carries the day-title label, so
        ' MostrarRecordatoriosDelDia can reach it from the panel alone.
        calendariosRecordatorios(nombre) = tlp
        lblMesRecordatorios(nombre) = lblMes
        panelDiaRecordatorios(nombre) = pnlChips
        pnlChips.Tag = lblSel

        contenedor.Controls.Add(splitMain)
        contenedor.Controls.Add(header)

        Return contenedor
    End Function

    ''' <summary>
    ''' Clears and rebuilds the whole grid: 7 header labels plus 42 day cells. SuspendLayout defers
    ''' layout until ResumeLayout so that adding the 49 controls does not relayout each time.
    ''' </summary>
    Private Sub RenderizarCalendarioRecordatorios(nombre As String, datos As DataTable)
        If Not calendariosRecordatorios.ContainsKey(nombre) Then Return
        datosCalendarioRecordatorios = datos
        Dim tlp = calendariosRecordatorios(nombre)
        tlp.SuspendLayout() : VaciarControles(tlp)

        If lblMesRecordatorios.ContainsKey(nombre) Then
            lblMesRecordatorios(nombre).Text =
                fechaCalendarioRecordatorios.ToString("MMMM yyyy", Globalization.CultureInfo.GetCultureInfo("es-AR")).ToUpperInvariant()
        End If

        Dim dias = New String() {"Lunes", "Martes", "Miércoles", "Jueves", "Viernes", "Sábado", "Domingo"}
        For c As Integer = 0 To 6
            Dim esFds = c >= 5
            tlp.Controls.Add(New Label() With {
                .Text = dias(c),
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleCenter,
                .Font = New Font("Segoe UI Semibold", 8),
                .BackColor = If(esFds, Color.FromArgb(245, 247, 252), Color.FromArgb(248, 250, 252)),
                .ForeColor = If(esFds, Color.FromArgb(100, 116, 180), Color.FromArgb(71, 85, 105))
            }, c, 0)
        Next

        ' Weeks start on Monday. DayOfWeek counts Sunday as 0, so (d+6) Mod 7 maps Monday to 0 and
        ' Sunday to 6. A month starting on Sunday gives 6, so the grid starts on the Monday six
        ' days earlier.
        Dim primerDiaMes = New Date(fechaCalendarioRecordatorios.Year, fechaCalendarioRecordatorios.Month, 1)
        Dim inicio = (CInt(primerDiaMes.DayOfWeek) + 6) Mod 7
        Dim primerDiaGrilla = primerDiaMes.AddDays(-inicio)

        ' Cell i goes to column i Mod 7 and row 1 + i \ 7, below the header row. For example, i =
        ' 9 goes to column 2, row 2.
        For i As Integer = 0 To 41
            Dim fechaDia = primerDiaGrilla.AddDays(i)
            tlp.Controls.Add(CrearDiaCalendarioRecordatorios(fechaDia, datos, nombre), i Mod 7, 1 + i \ 7)
        Next

        tlp.ResumeLayout()
    End Sub

    Private Function CrearDiaCalendarioRecordatorios(fechaDia As Date, datos As DataTable, nombre As String) As Control
        ' Today's highlight takes priority over the grey shading for days outside the viewed
        ' month.
        Dim esHoy = fechaDia.Date = Date.Today
        ' Comparing only the month number is enough. The grid spans at most 42 days, so a
        ' spill-over day from an adjacent month never has the same month number as the viewed
        ' month.
        Dim esMesActual = fechaDia.Month = fechaCalendarioRecordatorios.Month
        Dim bg As Color = If(esHoy, Color.FromArgb(255, 250, 220),
               If(esMesActual, Color.White, Color.FromArgb(246, 248, 250)))

        Dim pnlDia As New Panel() With {
            .Dock = DockStyle.Fill, .Margin = New Padding(2), .Padding = New Padding(4, 4, 2, 2),
            .BackColor = bg
        }
        Dim lblNum As New Label() With {
            .Text = fechaDia.Day.ToString(Globalization.CultureInfo.InvariantCulture),
            .Dock = DockStyle.Top, .Height = 20, .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI Semibold", 9, If(esHoy, FontStyle.Bold, FontStyle.Regular)),
            .ForeColor = If(esHoy, Color.FromArgb(175, 115, 0), If(esMesActual, Color.FromArgb(30, 41, 59), Color.FromArgb(190, 200, 210))),
            .BackColor = bg
        }

        Dim pnlChips As New Panel() With {
            .Dock = DockStyle.Fill, .AutoScroll = False, .BackColor = bg
        }
        ' Each child control receives its own clicks, so the same handler is attached to the cell,
        ' the number label and the chips panel. Clicking anywhere in the cell then opens that day.
        AddHandler pnlDia.Click, Sub() MostrarRecordatoriosDelDia(fechaDia, datosCalendarioRecordatorios, nombre)
        AddHandler lblNum.Click, Sub() MostrarRecordatoriosDelDia(fechaDia, datosCalendarioRecordatorios, nombre)
        AddHandler pnlChips.Click, Sub() MostrarRecordatoriosDelDia(fechaDia, datosCalendarioRecordatorios, nombre)

        pnlDia.Controls.Add(pnlChips)
        pnlDia.Controls.Add(lblNum)

        ' With no data, the cells are still drawn and clickable but show no chips.
        If datos Is Nothing Then Return pnlDia

        Dim filas = FilasRecordatoriosDia(datos, fechaDia)
        ' At most 3 chips are shown. For example, 5 reminders give 3 chips plus a "+2 más" label.
        Dim maxChips = Math.Min(3, filas.Count)
        If filas.Count > maxChips Then
            pnlChips.Controls.Add(New Label() With {
                .Text = "  +" & (filas.Count - maxChips) & " más",
                .Dock = DockStyle.Top, .AutoSize = False, .Height = 14,
                .Font = New Font("Segoe UI", 7),
                .ForeColor = Color.FromArgb(100, 116, 139),
                .BackColor = bg,
                .TextAlign = ContentAlignment.MiddleLeft
            })
        End If

        ' Chips are added in reverse order because Top-docked controls stack with the last-added
        ' one on top. This puts filas(0) first and leaves the earlier-added "+N más" label at the
        ' bottom.
        For j As Integer = maxChips - 1 To 0 Step -1
            pnlChips.Controls.Add(CrearChipRecordatorio(filas(j), nombre))
        Next

        Return pnlDia
    End Function

    ''' <summary>
    ''' Returns the rows whose FechaProgramada falls on the same calendar day, in table order. A
    ''' missing column gives an empty list. Rows with a null value or text that Date.TryParse
    ''' (current culture) cannot read are skipped.
    ''' </summary>
    Private Function FilasRecordatoriosDia(datos As DataTable, fechaDia As Date) As List(Of DataRow)
        Dim lst As New List(Of DataRow)()
        If datos Is Nothing OrElse Not datos.Columns.Contains("FechaProgramada") Then Return lst
        For Each row As DataRow In datos.Rows
            Dim fechaProg As Date
            If Not IsDBNull(row("FechaProgramada")) AndAlso
               Date.TryParse(Convert.ToString(row("FechaProgramada")), fechaProg) AndAlso
               fechaProg.Date = fechaDia.Date Then
                lst.Add(row)
            End If
        Next
        Return lst
    End Function

    Private Function CrearChipRecordatorio(row As DataRow, nombre As String) As Control
        ' Null values become empty strings. The Estado, Tipo, Cliente, FechaProgramada and Id
        ' columns must exist, because the DataRow indexer throws for an unknown column name.
        Dim estado = If(Not IsDBNull(row("Estado")), Convert.ToString(row("Estado")), "")
        Dim tipo = If(Not IsDBNull(row("Tipo")), Convert.ToString(row("Tipo")), "")
        Dim cliente = If(Not IsDBNull(row("Cliente")), Convert.ToString(row("Cliente")), "")
        ' Keeps only the text before the first comma, so "A, B" becomes "A".
        Dim nombreCorto = If(cliente.Contains(","), cliente.Split(","c)(0).Trim(), cliente)

        Dim colorChip = ColorRecordatorio(estado)
        Dim chip As New Label() With {
            .Text = "  " & tipo & If(nombreCorto.Length > 0, " · " & nombreCorto, ""),
            .Dock = DockStyle.Top, .AutoSize = False, .Height = 17,
            .Font = New Font("Segoe UI", 7.2),
            .BackColor = colorChip,
            .ForeColor = colorChip.White(),
            .Margin = New Padding(0, 0, 0, 2),
            .AutoEllipsis = True,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Cursor = Cursors.Hand
        }
        ' Parsed once, when the chip is built, and captured by the handler. It stays Date.MinValue
        ' if the value is null or unparseable.
        Dim fechaRec As Date = Date.MinValue
        If Not IsDBNull(row("FechaProgramada")) Then Date.TryParse(Convert.ToString(row("FechaProgramada")), fechaRec)
        AddHandler chip.Click, Sub()
                                   ' The clicked reminder becomes the grid row the tab bar's Editar
                                   ' acts on.
                                   SeleccionarTurnoEnGrilla(nombre, Convert.ToInt32(row("Id")))
                                   ' The handler first moves the calendar to the reminder's month
                                   ' and redraws it, then fills the side panel for that day.
                                   fechaCalendarioRecordatorios = fechaRec.Date
                                   RenderizarCalendarioRecordatorios(nombre, datosCalendarioRecordatorios)
                                   MostrarRecordatoriosDelDia(fechaRec.Date, datosCalendarioRecordatorios, nombre)
                               End Sub
        Return chip
    End Function

    ''' <summary>
    ''' Any other or empty state, including an unrecognized spelling, falls back to the default
    ''' blue.
    ''' </summary>
    Private Function ColorRecordatorio(estado As String) As Color
        Select Case estado
            Case "Pendiente" : Return Color.FromArgb(180, 122, 0)
            Case "Enviado" : Return Color.FromArgb(34, 148, 85)
            Case "Cancelado" : Return Color.FromArgb(155, 65, 65)
            Case "Vencido" : Return Color.FromArgb(105, 110, 125)
            Case Else : Return Color.FromArgb(59, 130, 246)
        End Select
    End Function

    ''' <summary>
    ''' Replaces the side panel's content with a "new reminder" button followed by one card per
    ''' reminder, or by an empty-state label.
    ''' </summary>
    Private Sub MostrarRecordatoriosDelDia(fechaDia As Date, datos As DataTable, nombre As String)
        If Not panelDiaRecordatorios.ContainsKey(nombre) Then Return
        Dim pnlChips = panelDiaRecordatorios(nombre)
        Dim filas = FilasRecordatoriosDia(datos, fechaDia)

        Dim lblSel = TryCast(pnlChips.Tag, Label)
        If lblSel IsNot Nothing Then
            Dim ci = Globalization.CultureInfo.GetCultureInfo("es-AR")
            ' Spanish day names come out lowercase, so the next line capitalizes only the first
            ' character.
            Dim txt = fechaDia.ToString("dddd d 'de' MMMM", ci)
            txt = Char.ToUpperInvariant(txt(0)) & txt.Substring(1)
            lblSel.Text = "  " & txt
        End If

        VaciarControles(pnlChips)

        Dim btnNuevo As New Button() With {
            .Text = "+ Nuevo recordatorio",
            .Dock = DockStyle.Top, .Height = 34,
            .BackColor = Color.FromArgb(59, 130, 246),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI Semibold", 8.5),
            .Margin = New Padding(0, 0, 0, 8)
        }
        btnNuevo.FlatAppearance.BorderSize = 0
        ' Passes Nothing as the id, so the handler opens a new reminder rather than an existing
        ' one, with fechaDia as its day.
        AddHandler btnNuevo.Click, Sub() AbrirFormularioRecordatorio(Nothing, fechaDia)

        If filas.Count = 0 Then
            pnlChips.Controls.Add(New Label() With {
                .Text = "Sin recordatorios",
                .Dock = DockStyle.Top, .Height = 50,
                .TextAlign = ContentAlignment.MiddleCenter,
                .ForeColor = Color.FromArgb(150, 160, 175),
                .Font = New Font("Segoe UI", 9.5),
                .BackColor = Color.Transparent
            })
        Else
            ' Added in reverse so that, with Top docking, filas(0) ends up first. The button is
            ' added last, so it docks above all the cards.
            For i As Integer = filas.Count - 1 To 0 Step -1
                pnlChips.Controls.Add(CrearTarjetaRecordatorioDia(filas(i), nombre, Nothing))
            Next
        End If

        pnlChips.Controls.Add(btnNuevo)
    End Sub

    ' "+ Nuevo recordatorio": the new reminder starts on the chosen day, at the current time.
    Private Sub AbrirFormularioRecordatorio(id As Integer?, fecha As Date)
        EditarRecordatorio(id, fecha.Date + Date.Now.TimeOfDay)
        ' Always reloads the "Recordatorios" calendar, whatever nombre the panel came from. This
        ' runs once EditarRecordatorio returns.
        RecargarDiaRecordatorios("Recordatorios", fecha)
    End Sub

    ' Reloads the grid (which redraws the month) and shows the day again with the new rows.
    Private Sub RecargarDiaRecordatorios(nombre As String, fechaDia As Date)
        CargarGrilla(nombre, "vw_RecordatoriosPendientes")
        ' The freshly loaded table from TablaDeGrilla is passed directly, so the panel shows rows
        ' from the reload rather than the earlier stored table.
        MostrarRecordatoriosDelDia(fechaDia.Date, TablaDeGrilla(nombre), nombre)
    End Sub

    Private Function FechaRecordatorio(idR As Integer) As Date
        ' Reads the scheduled value by Id using a bound parameter and drops the time of day.
        Return Convert.ToDateTime(BaseDatos.ObtenerValor("SELECT FechaProgramada FROM Recordatorios WHERE Id=@Id", BaseDatos.Param("@Id", idR))).Date
    End Function

End Class
