' Builds the order cards for the calendar views and colors them by state: a wide card for a day's
' side list, a fixed-size card for the day window, and a small card for month cells. Each card's
' handlers capture the row's Id and the grid name and then call EditarPedido, CambiarEstadoPedido
' or EliminarPedido. After that, the views are reloaded through CargarGrilla plus
' MostrarPedidosDelDia or LlenarEventosDia. The field fechaActual is set by AbrirEventosPedido and
' read when reloading. The shared flag frmEventosDia.ModoAgenda must be set before a day window is
' filled, because it decides whether turnos are added.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D

Partial Public Class frmPrincipal
    Inherits Form

    ''' <summary>
    ''' Card for the side list of one day. It is docked to the top at a fixed height of 115, with a
    ''' colored left band and five stacked rows. fechaDia travels into the Editar handler so the
    ''' list can be redrawn for that day.
    ''' </summary>
    Private Function CrearTarjetaPedidoLateral(row As DataRow, nombre As String, fechaDia As Date) As Control
        Dim pedidoId = Convert.ToInt32(row("Id"))
        Dim estado = ValorFila(row, "Estado", "")
        Dim fechaHora As DateTime
        ' If Agenda is empty or does not parse under the current culture, the hour is blank and
        ' the first label starts with two spaces.
        Dim horaTexto = If(DateTime.TryParse(ValorFila(row, "Agenda", ""), fechaHora), fechaHora.ToString("HH:mm"), "")
        Dim cliente = ValorFila(row, "Cliente", "Sin cliente")
        Dim producto = ValorFila(row, "Producto", "")
        Dim telefono = ValorFila(row, "Telefono", "")
        Dim saldo As Decimal = DecimalFila(row, "Saldo")
        Dim linea1 As String = estado
        ' A zero balance is left out. For Estado "Pendiente" and a balance of 1500.5, the line
        ' reads "Pendiente  ·  Saldo $1.500,50", because es-AR uses a dot for thousands and a
        ' comma for decimals.
        If saldo <> 0 Then linea1 &= "  ·  Saldo $" & saldo.ToString("N2", CultureInfo.GetCultureInfo("es-AR"))
        Dim colorTexto = ColorTextoPedidoAgenda(estado)
        Dim colorFondo = ColorPedidoAgenda(row)

        Dim tarjeta As New Panel With {.Dock = DockStyle.Top, .Height = 115, .Margin = New Padding(0, 0, 0, 5), .BackColor = colorFondo}
        Dim banda As New Panel With {.Dock = DockStyle.Left, .Width = 4, .BackColor = colorTexto}
        ' The rows are: hour and client (21), product (18), state and balance (17), phone (takes
        ' all leftover height), and buttons (26).
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5, .BackColor = Color.Transparent, .Padding = New Padding(7, 4, 4, 2)}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 21))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 18))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 17))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))

        layout.Controls.Add(New Label With {.Text = horaTexto & "  " & cliente, .Dock = DockStyle.Fill, .Font = New Font("Segoe UI Semibold", 8.5!, FontStyle.Bold), .ForeColor = colorTexto, .AutoEllipsis = True, .BackColor = Color.Transparent}, 0, 0)
        layout.Controls.Add(New Label With {.Text = If(producto.Length > 0, producto, ""), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 8), .ForeColor = Color.FromArgb(30, 41, 59), .AutoEllipsis = True, .BackColor = Color.Transparent}, 0, 1)
        layout.Controls.Add(New Label With {.Text = linea1, .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 7.5!), .ForeColor = Color.FromArgb(70, 85, 105), .AutoEllipsis = True, .BackColor = Color.Transparent}, 0, 2)
        layout.Controls.Add(New Label With {.Text = If(telefono.Length > 0, "Tel: " & telefono, ""), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 7.2!), .ForeColor = Color.FromArgb(100, 115, 135), .AutoEllipsis = True, .BackColor = Color.Transparent}, 0, 3)

        ' The three button columns split the width equally; the first gets 33.34 so the three add
        ' up to 100 percent.
        Dim botones As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .BackColor = Color.Transparent, .Margin = New Padding(0)}
        botones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.34!))
        botones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33!))
        botones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33!))

        Dim btnEditar As New Button With {.Text = "Editar", .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 7.5!), .Margin = New Padding(0, 0, 2, 0), .BackColor = Color.White}
        btnEditar.FlatAppearance.BorderColor = Color.FromArgb(190, 205, 220)
        ' A date is passed with no day window, so AbrirPedido redraws this day's list itself after
        ' editing.
        AddHandler btnEditar.Click, Sub() AbrirPedido(nombre, pedidoId, fechaDia)

        ' Both state buttons write the new Estado straight to the database without asking; the
        ' order stays and only its state changes.
        Dim btnEnt As New Button With {.Text = "Entregado", .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(232, 245, 233), .ForeColor = Color.FromArgb(30, 110, 60), .Font = New Font("Segoe UI", 7.5!), .Margin = New Padding(2, 0, 2, 0)}
        btnEnt.FlatAppearance.BorderColor = Color.FromArgb(160, 200, 170)
        AddHandler btnEnt.Click, Sub()
                                     ' Same as Cancelar: the state changes and the list is reloaded.
                                     CambiarEstadoPedido(nombre, pedidoId, "Entregado") : RecargarGrillaActual()
                                 End Sub

        Dim btnCan As New Button With {.Text = "Cancelar", .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(255, 240, 240), .ForeColor = Color.FromArgb(140, 50, 50), .Font = New Font("Segoe UI", 7.5!), .Margin = New Padding(0)}
        btnCan.FlatAppearance.BorderColor = Color.FromArgb(220, 180, 180)
        AddHandler btnCan.Click, Sub()
                                     CambiarEstadoPedido(nombre, pedidoId, "Cancelado") : RecargarGrillaActual()
                                 End Sub

        botones.Controls.Add(btnEditar, 0, 0)
        botones.Controls.Add(btnEnt, 1, 0)
        botones.Controls.Add(btnCan, 2, 0)
        layout.Controls.Add(botones, 0, 4)

        ' Docked controls are laid out from the last added to the first. Adding the band after the
        ' layout lets the band reserve its 4-pixel strip before the layout fills the rest.
        tarjeta.Controls.Add(layout)
        tarjeta.Controls.Add(banda)
        Return tarjeta
    End Function

    ''' <summary>
    ''' Card for the day window, 748 by 126, with two columns: the details on the left and a
    ''' 148-pixel button column on the right. frmDia is handed to AbrirPedido so that call does not
    ''' redraw the side list.
    ''' </summary>
    Private Function CrearTarjetaPedidoDia(row As DataRow, nombre As String, frmDia As Form) As Control
        Dim pedidoId = Convert.ToInt32(row("Id"))
        Dim fechaHora As DateTime
        Dim horaTexto = If(DateTime.TryParse(ValorFila(row, "Agenda", ""), fechaHora), fechaHora.ToString("HH:mm"), "")
        Dim panel As New TableLayoutPanel With {.Width = 748, .Height = 126, .Margin = New Padding(0, 0, 0, 10), .Padding = New Padding(12), .BackColor = ColorPedidoAgenda(row), .ColumnCount = 2, .RowCount = 1, .CellBorderStyle = TableLayoutPanelCellBorderStyle.Single}
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        panel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 148))

        Dim izquierda As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .BackColor = panel.BackColor}
        izquierda.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        izquierda.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        izquierda.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        izquierda.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim lblCliente As New Label With {.Text = horaTexto & "  " & ValorFila(row, "Cliente", "Sin cliente"), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI Semibold", 9.5!, FontStyle.Bold), .ForeColor = ColorTextoPedidoAgenda(ValorFila(row, "Estado", "")), .AutoEllipsis = True}
        Dim lblProducto As New Label With {.Text = "Producto: " & ValorFila(row, "Producto", ""), .Dock = DockStyle.Fill, .ForeColor = Color.FromArgb(35, 45, 55), .AutoEllipsis = True}
        ' An empty phone is shown as "-". Estado is appended on the same line.
        Dim lblTelefono As New Label With {.Text = "Teléfono: " & If(ValorFila(row, "Telefono", "") = "", "-", ValorFila(row, "Telefono", "")) & "    Estado: " & ValorFila(row, "Estado", ""), .Dock = DockStyle.Fill, .ForeColor = Color.FromArgb(35, 45, 55), .AutoEllipsis = True}
        ' Unlike the side card, this card always shows the balance, including 0,00. It also shows
        ' the "Detalle pedido" column.
        Dim itemSaldo = "Detalle: " & ValorFila(row, "Detalle pedido", "") & "    Saldo: $" & DecimalFila(row, "Saldo").ToString("N2", CultureInfo.GetCultureInfo("es-AR"))
        Dim lblItem As New Label With {.Text = itemSaldo, .Dock = DockStyle.Fill, .ForeColor = Color.FromArgb(35, 45, 55), .AutoEllipsis = True}

        izquierda.Controls.Add(lblCliente, 0, 0)
        izquierda.Controls.Add(lblProducto, 0, 1)
        izquierda.Controls.Add(lblTelefono, 0, 2)
        izquierda.Controls.Add(lblItem, 0, 3)

        Dim derecha As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .BackColor = panel.BackColor}
        ' The 50 percent row is the only sized row, so it takes all the spare height and pushes
        ' both buttons to the bottom of the column.
        derecha.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        derecha.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        derecha.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))

        Dim btnEditar As New Button With {.Text = "Editar", .Dock = DockStyle.Fill}
        Dim btnEliminar As New Button With {.Text = "Eliminar", .Dock = DockStyle.Fill}
        ' These handlers run while the modal day window is open. After editing,
        ' RecargarGrillaPedidos reloads the Pedidos grid and refills every open day window whose
        ' list is named "grillaEventosHoy", so this card is rebuilt with fresh data.
        AddHandler btnEditar.Click, Sub()
                                        AbrirPedido(nombre, pedidoId, fechaActual, frmDia)
                                        RecargarGrillaPedidos("grillaEventosHoy")
                                    End Sub
        ' The reload runs even when the user answers No to the confirmation, which only redraws
        ' the same data.
        AddHandler btnEliminar.Click, Sub()
                                          EliminarPedido(nombre, pedidoId)
                                          RecargarGrillaPedidos("grillaEventosHoy")
                                      End Sub
        ' Only the outer panel gets the double-click. A double-click on one of its labels or
        ' buttons does not reach it.
        AddHandler panel.DoubleClick, Sub()
                                          AbrirPedido(nombre, pedidoId, fechaActual, frmDia)
                                          RecargarGrillaPedidos("grillaEventosHoy")
                                      End Sub

        derecha.Controls.Add(btnEditar, 0, 1)
        derecha.Controls.Add(btnEliminar, 0, 2)

        panel.Controls.Add(izquierda, 0, 0)
        panel.Controls.Add(derecha, 1, 0)
        Return panel
    End Function

    ''' <summary>
    ''' Collects the rows whose Agenda falls on the same calendar date as fechaDia, ignoring the
    ''' time. A row at 18:30 that day matches; a row at 00:00 the next day does not. A null table or
    ''' a table without Agenda gives an empty list, and rows whose Agenda does not parse are
    ''' skipped.
    ''' </summary>
    Private Function FilasPedidosDia(datos As DataTable, fechaDia As Date) As List(Of DataRow)
        Dim lista As New List(Of DataRow)
        If datos Is Nothing OrElse Not datos.Columns.Contains("Agenda") Then Return lista
        For Each row As DataRow In datos.Rows
            Dim f As DateTime
            If DateTime.TryParse(Convert.ToString(row("Agenda")), f) AndAlso f.Date = fechaDia.Date Then lista.Add(row)
        Next
        Return lista
    End Function

    ' The day shown by the Pedidos day list or by the day window.
    Private fechaActual As Date = Date.Today

    ' Opens the day window of the clicked order, on the order's own day (the month-cell card does
    ' not know it, so fecha and modo are unused). Afterwards the Pedidos grid, month and day list
    ' are redrawn.
    Private Sub AbrirEventosPedido(nombre As String, pedidoId As Integer, fecha As Date, modo As String)
        ' COALESCE uses the promised date and falls back to the order date when it is null. .Date
        ' drops the time, so the window and the later reload work on the whole day.
        fechaActual = Convert.ToDateTime(BaseDatos.ObtenerValor("SELECT COALESCE(FechaPrometida, Fecha) FROM Pedidos WHERE Id=@Id", BaseDatos.Param("@Id", pedidoId))).Date
        ' The window is filled before ShowDialog, and Using disposes it once the modal dialog
        ' closes.
        Using f As New frmEventosDia(fechaActual)
            LlenarEventosDia(f)
            f.ShowDialog(Me)
        End Using
        ' After the dialog closes, the list for nombre's grid is redrawn on the order's day, not
        ' on the day it was opened from.
        RecargarDiaPedidos(nombre, fechaActual)
    End Sub

    ' Fills the day window: the day's orders and, with ModoAgenda, its turnos.
    Private Sub LlenarEventosDia(f As frmEventosDia)
        ' The list is cleared first, so refilling the same window rebuilds the cards rather than
        ' adding duplicates.
        f.Lista.Controls.Clear()
        For Each row In FilasPedidosDia(TablaDeGrilla("Pedidos"), f.Fecha)
            f.Lista.Controls.Add(CrearTarjetaPedidoDia(row, "Pedidos", f))
        Next
        ' When the shared ModoAgenda flag is off, only orders are listed.
        If Not frmEventosDia.ModoAgenda Then Return
        ' The Agenda grid is loaded lazily. The first fill of a day window loads it from
        ' vw_AgendaTurnos and takes it off the pending set, so later fills reuse the loaded table.
        If _grillasPendientes.Contains("Agenda") AndAlso grillas.ContainsKey("Agenda") Then
            _grillasPendientes.Remove("Agenda")
            CargarGrilla("Agenda", "vw_AgendaTurnos")
        End If
        For Each row In FilasAgendaDia(TablaDeGrilla("Agenda"), f.Fecha)
            f.Lista.Controls.Add(CrearTarjetaAgendaDia(row, "Agenda", f))
        Next
    End Sub

    ' Edits an order. From the side list (no day window) the day is redrawn here; in the day window
    ' the caller refreshes through RecargarGrillaPedidos.
    Private Sub AbrirPedido(nombre As String, pedidoId As Integer, Optional fecha As Date = Nothing, Optional frmDia As Form = Nothing)
        EditarPedido(pedidoId)
        ' An omitted Date parameter is Nothing, which is Date.MinValue. Callers that pass neither
        ' a date nor a window therefore get no redraw here.
        If frmDia Is Nothing AndAlso fecha <> Nothing Then RecargarDiaPedidos(nombre, fecha)
    End Sub

    ' "grillaEventosHoy" names the day window's list.
    Private Sub RecargarGrillaPedidos(nombreLista As String)
        ' Always reloads the grid named "Pedidos", whatever grid the card came from.
        CargarGrilla("Pedidos", "Pedidos")
        ' Loops over a copy of the open-forms list and refills only the day windows whose list has
        ' the given name.
        For Each f In Application.OpenForms.OfType(Of frmEventosDia)().ToList()
            If f.Lista.Name = nombreLista Then LlenarEventosDia(f)
        Next
    End Sub

    Private Sub RecargarDiaPedidos(nombre As String, fecha As Date)
        CargarGrilla(nombre, "Pedidos")
        ' Redraws the side list for the date part only, using the table just reloaded into
        ' nombre's grid.
        MostrarPedidosDelDia(fecha.Date, TablaDeGrilla(nombre), nombre)
    End Sub

    Private Sub CambiarEstadoPedido(nombre As String, pedidoId As Integer, estado As String)
        ' GETDATE stamps the update time with the database server's clock, not the client's.
        BaseDatos.EjecutarSQL("UPDATE Pedidos SET Estado=@E, FechaActualizacion=GETDATE() WHERE Id=@Id", BaseDatos.Param("@E", estado), BaseDatos.Param("@Id", pedidoId))
    End Sub

    ' Reloads the selected tab's grid; on Pedidos also the side list, so it shows the new state.
    Private Sub RecargarGrillaActual()
        ' The selected tab's text is the key into both grillas and entidades. The grid's Tag holds
        ' the source passed to CargarGrilla.
        Dim t = tabs.SelectedTab.Text
        If Not grillas.ContainsKey(t) Then Return
        CargarGrilla(t, CStr(grillas(t).Tag))
        ' The side list is redrawn for fechaActual, not for the day of the card that was clicked.
        If entidades(t) = "Pedidos" Then MostrarPedidosDelDia(fechaActual, TablaDeGrilla(t), t)
    End Sub

    Private Sub EliminarPedido(nombre As String, pedidoId As Integer)
        ' Only an explicit Yes goes on to delete; No or closing the box leaves the order as it is.
        If MessageBox.Show("¿Confirmás eliminar este pedido?", "Pedidos", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        EliminarEntidad("Pedidos", pedidoId)
    End Sub

    ''' <summary>
    ''' Compact card for a month cell, 118 by 34. Clicking it selects the order in the grid and
    ''' opens the day window for that order with turnos included.
    ''' </summary>
    Private Function CrearTarjetaPedido(row As DataRow, nombre As String) As Control
        Dim pedidoId = Convert.ToInt32(row("Id"))
        Dim estado = ValorFila(row, "Estado", "")
        Dim fechaHora As DateTime
        Dim horaTexto = If(DateTime.TryParse(ValorFila(row, "Agenda", ""), fechaHora), fechaHora.ToString("HH:mm"), "")
        Dim cliente = ValorFila(row, "Cliente", "Sin cliente")
        ' Names longer than 14 characters are cut to 13 plus "...". For example, "Panadería
        ' Central" (17 characters) becomes "Panadería Cen...".
        If cliente.Length > 14 Then cliente = cliente.Substring(0, 13) & "..."

        ' Tag holds the order Id, so code that walks a cell's controls can find which order a card
        ' shows.
        Dim tarjeta As New Panel With {.Tag = pedidoId, .Width = 118, .Height = 34, .Margin = New Padding(0, 1, 0, 3), .BackColor = ColorPedidoAgenda(row), .BorderStyle = BorderStyle.FixedSingle}
        Dim banda As New Panel With {.Dock = DockStyle.Left, .Width = 5, .BackColor = ColorTextoPedidoAgenda(estado)}
        Dim lblHora As New Label With {.Text = horaTexto & "  " & cliente, .Dock = DockStyle.Top, .Height = 17, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI Semibold", 7.5!, FontStyle.Bold), .ForeColor = Color.FromArgb(20, 45, 75), .AutoEllipsis = True, .Padding = New Padding(4, 0, 0, 0)}
        Dim lblEstado As New Label With {.Text = estado, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI", 7.2!), .ForeColor = ColorTextoPedidoAgenda(estado), .AutoEllipsis = True, .Padding = New Padding(4, 0, 0, 0)}

        ' Child labels receive their own mouse events, so the same handlers are attached to the
        ' panel and to both labels to make the whole card respond.
        ' The clicked order becomes the one the tab bar's Editar and Eliminar act on. ModoAgenda is
        ' set on every click, right before the call, so it is in place when the events form opens.
        Dim clickHandler As EventHandler = Sub()
                                               pedidoSeleccionadoId = pedidoId : SeleccionarPedidoEnGrilla(nombre, pedidoId)
                                               frmEventosDia.ModoAgenda = True
                                               AbrirEventosPedido(nombre, pedidoId, fechaActual, "Evento")
                                           End Sub
        ' The double-click handler repeats the click steps exactly: select the order, set
        ' ModoAgenda, then open the day window.
        Dim dobleHandler As EventHandler = Sub()
                                               pedidoSeleccionadoId = pedidoId : SeleccionarPedidoEnGrilla(nombre, pedidoId)
                                               frmEventosDia.ModoAgenda = True
                                               AbrirEventosPedido(nombre, pedidoId, fechaActual, "Evento")
                                           End Sub
        AddHandler tarjeta.Click, clickHandler
        AddHandler lblHora.Click, clickHandler
        AddHandler lblEstado.Click, clickHandler
        AddHandler tarjeta.DoubleClick, dobleHandler
        AddHandler lblHora.DoubleClick, dobleHandler
        AddHandler lblEstado.DoubleClick, dobleHandler

        ' The controls are added fill-first. Because docking lays out the last added control
        ' first, the band takes the left 5 pixels, the hour label takes the top 17, and the state
        ' label fills the rest.
        tarjeta.Controls.Add(lblEstado)
        tarjeta.Controls.Add(lblHora)
        tarjeta.Controls.Add(banda)
        Return tarjeta
    End Function

    ''' <summary>
    ''' Card fill color by order state. The comparison is exact and case-sensitive. Pagado and
    ''' Entregado share one color, and any other state gets the default.
    ''' </summary>
    Private Function ColorPedidoAgenda(row As DataRow) As Color
        Dim estado = ValorFila(row, "Estado", "")
        If estado = "Pendiente" Then
            Return Color.FromArgb(255, 248, 218)
        ElseIf estado = "Encargado" Then
            Return Color.FromArgb(225, 241, 255)
        ElseIf estado = "Reservado" Then
            Return Color.FromArgb(235, 230, 255)
        ElseIf estado = "Pagado" OrElse estado = "Entregado" Then
            Return Color.FromArgb(232, 248, 239)
        ElseIf estado = "Cancelado" Then
            Return Color.FromArgb(255, 232, 232)
        Else
            Return Color.FromArgb(235, 244, 250)
        End If
    End Function

    ''' <summary>
    ''' Text and band color paired with each fill in ColorPedidoAgenda, with the same grouping of
    ''' states and the same default.
    ''' </summary>
    Private Function ColorTextoPedidoAgenda(estado As String) As Color
        Select Case estado
            Case "Pendiente" : Return Color.FromArgb(120, 88, 0)
            Case "Encargado" : Return Color.FromArgb(0, 83, 130)
            Case "Reservado" : Return Color.FromArgb(80, 55, 150)
            Case "Pagado", "Entregado" : Return Color.FromArgb(20, 120, 64)
            Case "Cancelado" : Return Color.FromArgb(170, 35, 35)
            Case Else : Return Color.FromArgb(20, 45, 75)
        End Select
    End Function

    ''' <summary>
    ''' Marks the first grid row whose Id equals pedidoId as selected and makes its Cliente cell
    ''' current, which scrolls the grid to that row. If the grid or its Id column is missing,
    ''' nothing happens; the new-row placeholder is skipped.
    ''' </summary>
    Private Sub SeleccionarPedidoEnGrilla(nombreGrilla As String, pedidoId As Integer)
        If Not grillas.ContainsKey(nombreGrilla) Then Exit Sub
        Dim grilla = grillas(nombreGrilla)
        If grilla Is Nothing OrElse Not grilla.Columns.Contains("Id") Then Exit Sub
        For Each fila As DataGridViewRow In grilla.Rows
            If fila.IsNewRow Then Continue For
            If Convert.ToInt32(fila.Cells("Id").Value) = pedidoId Then
                fila.Selected = True : grilla.CurrentCell = fila.Cells("Cliente") : Exit Sub
            End If
        Next
    End Sub


    ''' <summary>
    ''' Fill colors for turno states, following the same scheme as orders. Cancelado and Ausente
    ''' share the red-family fill, and unknown states get the default.
    ''' </summary>
    Private Function ColorAgenda(row As DataRow) As Color
        Dim estado = ValorFila(row, "Estado", "")
        If estado = "Pendiente" Then
            Return Color.FromArgb(255, 248, 218)
        ElseIf estado = "Confirmado" Then
            Return Color.FromArgb(225, 241, 255)
        ElseIf estado = "En curso" Then
            Return Color.FromArgb(235, 230, 255)
        ElseIf estado = "Atendido" Then
            Return Color.FromArgb(232, 248, 239)
        ElseIf estado = "Cancelado" OrElse estado = "Ausente" Then
            Return Color.FromArgb(255, 232, 232)
        Else
            Return Color.FromArgb(235, 244, 250)
        End If
    End Function

    ''' <summary>
    ''' Text colors that pair with ColorAgenda for each turno state.
    ''' </summary>
    Private Function ColorTextoAgenda(estado As String) As Color
        Select Case estado
            Case "Pendiente" : Return Color.FromArgb(120, 88, 0)
            Case "Confirmado" : Return Color.FromArgb(0, 83, 130)
            Case "En curso" : Return Color.FromArgb(80, 55, 150)
            Case "Atendido" : Return Color.FromArgb(20, 120, 64)
            Case "Cancelado", "Ausente" : Return Color.FromArgb(170, 35, 35)
            Case Else : Return Color.FromArgb(20, 45, 75)
        End Select
    End Function

    ''' <summary>
    ''' Same lookup as SeleccionarPedidoEnGrilla, applied to a turnos grid by turno Id.
    ''' </summary>
    Private Sub SeleccionarTurnoEnGrilla(nombreGrilla As String, turnoId As Integer)
        If Not grillas.ContainsKey(nombreGrilla) Then Exit Sub
        Dim grilla = grillas(nombreGrilla)
        If grilla Is Nothing OrElse Not grilla.Columns.Contains("Id") Then Exit Sub
        For Each fila As DataGridViewRow In grilla.Rows
            If fila.IsNewRow Then Continue For
            If Convert.ToInt32(fila.Cells("Id").Value) = turnoId Then
                fila.Selected = True : grilla.CurrentCell = fila.Cells("Cliente") : Exit Sub
            End If
        Next
    End Sub


End Class
