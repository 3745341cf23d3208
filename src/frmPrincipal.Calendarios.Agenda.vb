' Draws a month calendar of turnos into a named grid, plus a side panel that lists one chosen
' day's turnos with buttons to edit them or change their status. RenderizarCalendarioAgenda fills
' the grid with a header row and 42 day cells, each built by CrearDiaCalendarioAgenda, which shows
' up to two cards and a count of the rest. Clicking a cell calls MostrarTurnosDelDia, which
' rebuilds that name's day panel from the same DataTable, filtered by FilasAgendaDia. Each
' day-panel action then calls RecargarDiaAgenda, which reloads the data and redraws that day. The
' dictionaries keyed by nombre and fechaCalendarioAgenda are the state shared across these calls.
Option Explicit On

Imports System.Globalization

Partial Public Class frmPrincipal
    Inherits Form

    Private Sub RenderizarCalendarioAgenda(nombre As String, datos As DataTable)
        ' A nombre without a registered calendar is ignored; the same key selects the month label
        ' and the day panel.
        If Not calendariosAgenda.ContainsKey(nombre) Then Exit Sub
        Dim calendario = calendariosAgenda(nombre)
        ' Layout stays suspended while 49 controls are added and resumes once at the end, so the
        ' grid is not relaid after every add.
        calendario.SuspendLayout()
        VaciarControles(calendario)
        ' The month name and four-digit year use Argentine Spanish and are upper-cased. The label
        ' is optional.
        If lblMesAgenda.ContainsKey(nombre) Then lblMesAgenda(nombre).Text = fechaCalendarioAgenda.ToString("MMMM yyyy", CultureInfo.GetCultureInfo("es-AR")).ToUpperInvariant()
        ' The week starts on Monday, which matches the offset computed below.
        Dim dias = {"Lunes", "Martes", "Miércoles", "Jueves", "Viernes", "Sábado", "Domingo"}
        For indice As Integer = 0 To 6
            calendario.Controls.Add(New Label() With {.Text = dias(indice), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold), .ForeColor = Color.FromArgb(8, 37, 67)}, indice, 0)
        Next
        ' DayOfWeek counts Sunday as 0, so adding 6 and taking mod 7 gives Monday 0 through Sunday
        ' 6. For a Wednesday (3), (3+6) Mod 7 = 2, so the grid starts two days earlier, on the
        ' Monday on or before fechaCalendarioAgenda.
        Dim desplazamiento = (CInt(fechaCalendarioAgenda.DayOfWeek) + 6) Mod 7
        Dim inicio = fechaCalendarioAgenda.AddDays(-desplazamiento)
        ' Six weeks of cells fit any month however it falls. Cell i goes to column i Mod 7 and row
        ' 1 + i \ 7, below the header row; i = 15 lands at column 1, row 3.
        For indice As Integer = 0 To 41
            calendario.Controls.Add(CrearDiaCalendarioAgenda(inicio.AddDays(indice), datos, nombre), indice Mod 7, 1 + (indice \ 7))
        Next
        calendario.ResumeLayout()
    End Sub

    Private Function CrearDiaCalendarioAgenda(fechaDia As Date, datos As DataTable, nombre As String) As Control
        ' Today takes priority. Otherwise days in the shown month are white and days spilling in
        ' from neighbouring months are grey.
        Dim colorFondo = If(fechaDia.Date = Date.Today, Color.FromArgb(232, 248, 255), If(fechaDia.Month = fechaCalendarioAgenda.Month, Color.White, Color.FromArgb(245, 247, 249)))
        Dim panel As New Panel() With {.Dock = DockStyle.Fill, .Margin = New Padding(3), .Padding = New Padding(5), .BackColor = colorFondo, .BorderStyle = BorderStyle.FixedSingle}
        Dim encabezado As New Label() With {.Text = fechaDia.Day.ToString(CultureInfo.InvariantCulture), .Dock = DockStyle.Top, .Height = 20, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold), .ForeColor = If(fechaDia.Date = Date.Today, Color.FromArgb(0, 105, 150), Color.FromArgb(45, 55, 65))}
        Dim contenedorTurnos As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True, .BackColor = colorFondo}
        ' Each child control receives its own clicks, so all three get the handler. The lambdas
        ' capture this cell's date and the same table the cell was drawn from.
        AddHandler panel.Click, Sub() MostrarTurnosDelDia(fechaDia, datos, nombre)
        AddHandler encabezado.Click, Sub() MostrarTurnosDelDia(fechaDia, datos, nombre)
        AddHandler contenedorTurnos.Click, Sub() MostrarTurnosDelDia(fechaDia, datos, nombre)
        ' Docked controls are laid out from the last added, so the Top header claims its strip
        ' first and the Fill container takes what is left.
        panel.Controls.Add(contenedorTurnos) : panel.Controls.Add(encabezado)
        ' With no table the cell stays empty but still opens the day panel.
        If datos Is Nothing Then Return panel
        ' Only two cards fit in a cell. With 5 rows, two cards are shown and the label reads "+3
        ' turnos".
        Dim filas = FilasAgendaDia(datos, fechaDia), maximo = Math.Min(2, filas.Count)
        For indice As Integer = 0 To maximo - 1 : contenedorTurnos.Controls.Add(CrearTarjetaAgenda(filas(indice), nombre)) : Next
        If filas.Count > maximo Then contenedorTurnos.Controls.Add(New Label() With {.Text = "+" & Convert.ToString(filas.Count - maximo, CultureInfo.InvariantCulture) & " turnos", .AutoSize = False, .Width = 118, .Height = 18, .ForeColor = Color.FromArgb(0, 105, 150), .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI Semibold", 8, FontStyle.Bold)})
        Return panel
    End Function

    Private Function FilasAgendaDia(datos As DataTable, fechaDia As Date) As List(Of DataRow)
        Dim filas As New List(Of DataRow)()
        ' A missing table or Inicio column yields an empty list, so callers show no turnos instead
        ' of failing.
        If datos Is Nothing OrElse Not datos.Columns.Contains("Inicio") Then Return filas
        For Each row As DataRow In datos.Rows
            Dim inicio As Date
            ' Inicio is parsed as text in the current culture. Null or unparsable values are
            ' skipped, and only the date part is compared, so any time on that day matches.
            If Date.TryParse(Convert.ToString(row("Inicio")), inicio) AndAlso inicio.Date = fechaDia.Date Then filas.Add(row)
        Next
        Return filas
    End Function

    Private Sub MostrarTurnosDelDia(fechaDia As Date, datos As DataTable, nombre As String)
        ' Without a day panel for this nombre, nothing is shown.
        If Not panelDiaTurnos.ContainsKey(nombre) Then Exit Sub
        Dim panel = panelDiaTurnos(nombre)
        Dim filas = FilasAgendaDia(datos, fechaDia)
        ' The panel's Tag may hold the label that titles the day; if it does not, the title is
        ' left alone.
        Dim etiquetaDia = TryCast(panel.Tag, Label)
        ' The long Spanish date starts with a lowercase weekday, so its first character is
        ' upper-cased. The leading spaces indent the text.
        If etiquetaDia IsNot Nothing Then Dim texto = fechaDia.ToString("dddd d 'de' MMMM", CultureInfo.GetCultureInfo("es-AR")) : texto = Char.ToUpperInvariant(texto(0)) & texto.Substring(1) : etiquetaDia.Text = "  " & texto
        VaciarControles(panel)
        Dim boton As New Button() With {.Text = "+ Nuevo turno", .Dock = DockStyle.Top, .Height = 34, .BackColor = Color.FromArgb(0, 120, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 8.5F), .Margin = New Padding(0, 0, 0, 8)}
        boton.FlatAppearance.BorderSize = 0
        AddHandler boton.Click, Sub()
                                    ' Nothing as id opens the dialog for a new turno, on that
                                    ' day at the current time.
                                    EditarTurno(Nothing, fechaDia.Date + Date.Now.TimeOfDay)
                                    ' The day is redrawn after the dialog closes, whether or not
                                    ' anything was saved.
                                    RecargarDiaAgenda(nombre, fechaDia)
                                End Sub
        If filas.Count = 0 Then
            panel.Controls.Add(New Label() With {.Text = "Sin turnos para este día", .Dock = DockStyle.Top, .Height = 50, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.FromArgb(150, 160, 175), .Font = New Font("Segoe UI", 9.5F), .BackColor = Color.Transparent})
        Else
            ' Controls docked Top stack with the last added on top. Adding rows in reverse
            ' therefore shows the first row highest, and the button, added after them, sits above
            ' all.
            For indice As Integer = filas.Count - 1 To 0 Step -1 : panel.Controls.Add(CrearTarjetaTurnoDia(filas(indice), nombre)) : Next
        End If
        panel.Controls.Add(boton)
    End Sub

    Private Function CrearTarjetaTurnoDia(row As DataRow, nombre As String) As Control
        ' Every row needs an Id convertible to Integer; the buttons below act on it.
        Dim turnoId = Convert.ToInt32(row("Id"))
        Dim estado = ValorFila(row, "Estado", ""), inicioTxt = ""
        ' On a failed parse, inicio stays Date.MinValue. The text becomes "HH:mm - HH:mm", or just
        ' " - HH:mm" when only Fin parses.
        Dim inicio As Date : If Date.TryParse(ValorFila(row, "Inicio", ""), inicio) Then inicioTxt = inicio.ToString("HH:mm")
        Dim fin As Date : If Date.TryParse(ValorFila(row, "Fin", ""), fin) Then inicioTxt &= " - " & fin.ToString("HH:mm")
        Dim cliente = ValorFila(row, "Cliente", "Sin cliente"), servicio = ValorFila(row, "Servicio", ""), mascota = ValorFila(row, "Mascota", ""), responsable = ValorFila(row, "Responsable", "")
        ' The text and side-badge colour depend only on Estado, while the background is chosen
        ' from the whole row.
        Dim colorTexto = ColorTextoAgenda(estado), colorFondo = ColorAgenda(row)
        Dim tarjeta As New Panel() With {.Dock = DockStyle.Top, .Height = 115, .Margin = New Padding(0, 0, 0, 5), .BackColor = colorFondo}
        Dim badge As New Panel() With {.Dock = DockStyle.Left, .Width = 4, .BackColor = colorTexto}
        ' Five rows from top to bottom: time and client, service, pet and status, responsible, and
        ' the button strip. The percent row absorbs whatever height the fixed rows leave.
        Dim tabla As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .BackColor = Color.Transparent, .Padding = New Padding(7, 4, 4, 2)}
        tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 21.0F))
        tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 18.0F))
        tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 17.0F))
        tabla.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0F))
        tabla.Controls.Add(New Label() With {.Text = inicioTxt & "  " & cliente, .Dock = DockStyle.Fill, .Font = New Font("Segoe UI Semibold", 8.5F, FontStyle.Bold), .ForeColor = colorTexto, .AutoEllipsis = True, .BackColor = Color.Transparent}, 0, 0)
        tabla.Controls.Add(New Label() With {.Text = If(servicio.Length > 0, servicio, ""), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 8.0F), .ForeColor = Color.FromArgb(30, 41, 59), .AutoEllipsis = True, .BackColor = Color.Transparent}, 0, 1)
        tabla.Controls.Add(New Label() With {.Text = If(mascota.Length > 0, mascota & "  ·  " & estado, estado), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 7.5F), .ForeColor = Color.FromArgb(70, 85, 105), .AutoEllipsis = True, .BackColor = Color.Transparent}, 0, 2)
        tabla.Controls.Add(New Label() With {.Text = If(responsable.Length > 0, responsable, ""), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 7.2F), .ForeColor = Color.FromArgb(100, 115, 135), .AutoEllipsis = True, .BackColor = Color.Transparent}, 0, 3)
        ' The three percentages add up to 100, so the buttons split the width evenly.
        Dim fila As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .BackColor = Color.Transparent, .Margin = New Padding(0)}
        fila.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.34F))
        fila.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        fila.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        ' This keeps the full start timestamp, or Date.MinValue when Inicio did not parse. It is
        ' the day redrawn after the dialog and the status changes.
        Dim fechaDia = If(inicio <> Date.MinValue, inicio, Date.MinValue)
        Dim botonEditar As New Button() With {.Text = "Editar", .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 7.5F), .Margin = New Padding(0, 0, 2, 0), .BackColor = Color.White}
        botonEditar.FlatAppearance.BorderColor = Color.FromArgb(190, 205, 220)
        ' Each card's lambdas capture that card's turnoId and start timestamp, not the loop state.
        AddHandler botonEditar.Click, Sub()
                                          EditarTurno(turnoId)
                                          RecargarDiaAgenda(nombre, fechaDia)
                                      End Sub
        Dim botonHecho As New Button() With {.Text = "Hecho", .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(232, 245, 233), .ForeColor = Color.FromArgb(30, 110, 60), .Font = New Font("Segoe UI", 7.5F), .Margin = New Padding(2, 0, 2, 0)}
        botonHecho.FlatAppearance.BorderColor = Color.FromArgb(160, 200, 170)
        ' Status buttons change only Estado. "Atendido" is the done state of a turno.
        AddHandler botonHecho.Click, Sub()
                                         CambiarEstadoTurno(turnoId, "Atendido")
                                         RecargarDiaAgenda(nombre, fechaDia)
                                     End Sub
        Dim botonCancelar As New Button() With {.Text = "Cancelar", .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(255, 240, 240), .ForeColor = Color.FromArgb(140, 50, 50), .Font = New Font("Segoe UI", 7.5F), .Margin = New Padding(0)}
        botonCancelar.FlatAppearance.BorderColor = Color.FromArgb(220, 180, 180)
        AddHandler botonCancelar.Click, Sub()
                                            ' Cancelling follows the same path as Hecho: it sets
                                            ' Estado and redraws the card's day.
                                            CambiarEstadoTurno(turnoId, "Cancelado")
                                            RecargarDiaAgenda(nombre, fechaDia)
                                        End Sub
        fila.Controls.Add(botonEditar, 0, 0) : fila.Controls.Add(botonHecho, 1, 0) : fila.Controls.Add(botonCancelar, 2, 0)
        tabla.Controls.Add(fila, 0, 4)
        ' Same docking order as the day cell: the Fill table is added first so the 4-pixel Left
        ' badge is laid out before it.
        tarjeta.Controls.Add(tabla) : tarjeta.Controls.Add(badge)
        Return tarjeta
    End Function

    ' Reloads the grid (which redraws the month) and shows the day again with the new rows.
    Private Sub RecargarDiaAgenda(nombre As String, fecha As Date)
        ' The view name is fixed, so this reload always reads vw_AgendaTurnos.
        CargarGrilla(nombre, "vw_AgendaTurnos")
        ' The day is read from the grid's current table, not from the table captured when the card
        ' was built. fecha.Date drops the time, so a card's full timestamp selects its whole day.
        MostrarTurnosDelDia(fecha.Date, TablaDeGrilla(nombre), nombre)
    End Sub

    Private Sub CambiarEstadoTurno(id As Integer, estado As String)
        ' The value and id go in as parameters, and only Estado changes. The number of affected
        ' rows is not checked.
        BaseDatos.EjecutarSQL("UPDATE Turnos SET Estado=@E WHERE Id=@Id", BaseDatos.Param("@E", estado), BaseDatos.Param("@Id", id))
    End Sub

End Class
