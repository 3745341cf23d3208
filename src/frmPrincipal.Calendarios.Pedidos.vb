' Builds the calendar and agenda pieces of the main form: appointment cards for the day window and
' the monthly agenda grid, plus a six-week order calendar with a side panel that lists one day's
' orders. Each card or cell captures its row id or date in closures, so its click handlers call
' the edit, cancel or new-order routines and then reload the view they affect. Rendering relies on
' form-level state shared with other code: the per-name dictionaries calendariosPedidos,
' lblMesPedidos and panelDiaPedidos, the shown month in fechaCalendarioPedidos, and fechaActual
' and turnoSeleccionadoId, which clicks update.
Option Strict Off
Option Explicit On
Imports System.Globalization
Imports JalnoLin.Clases
Imports System.Data.SQLite

Partial Public Class frmPrincipal
    Inherits Form

    ''' <summary>
    ''' Builds the wide card used in the day window. A fluid left column holds four text rows and a
    ''' fixed 148-pixel right column holds the Editar and Cancelar buttons. The background comes
    ''' from ColorAgenda and the title colour from the row's Estado.
    ''' </summary>
    Private Function CrearTarjetaAgendaDia(row As DataRow, nombre As String, frmDia As Form) As Control

        Dim citaId As Integer = Convert.ToInt32(row("Id"))
        Dim inicioItem = ValorFila(row, "Inicio", "")
        Dim finItem = ValorFila(row, "Fin", "")
        Dim inicioDt As DateTime
        Dim finDt As DateTime
        ' An unparseable start leaves horario empty, and the end time is still appended. So Inicio
        ' "09:00" with Fin "09:30" gives "09:00 - 09:30", while a bad Inicio with Fin "09:30"
        ' gives " - 09:30".
        Dim horario As String = If(DateTime.TryParse(inicioItem, inicioDt), inicioDt.ToString("HH:mm"), "")
        If DateTime.TryParse(finItem, finDt) Then horario &= " - " & finDt.ToString("HH:mm")

        Dim tarjeta As New TableLayoutPanel() With {
        .Width = 790,
        .Height = 126,
        .Margin = New Padding(0, 0, 0, 10),
        .Padding = New Padding(12),
        .BackColor = ColorAgenda(row),
        .ColumnCount = 2,
        .RowCount = 1,
        .CellBorderStyle = TableLayoutPanelCellBorderStyle.Single
    }
        ' The first column takes all width left after the fixed 148-pixel action column.
        tarjeta.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tarjeta.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 148))

        Dim datosCita As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .ColumnCount = 1,
        .RowCount = 4,
        .BackColor = tarjeta.BackColor
    }
        datosCita.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        datosCita.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        datosCita.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        datosCita.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim estado As String = ValorFila(row, "Estado", "")
        datosCita.Controls.Add(New Label() With {
        .Text = horario & "  " & ValorFila(row, "Cliente", "Sin cliente"),
        .Dock = DockStyle.Fill,
        .Font = New Font("Segoe UI Semibold", 9.5, FontStyle.Bold),
        .ForeColor = ColorTextoAgenda(estado),
        .AutoEllipsis = True
    }, 0, 0)
        datosCita.Controls.Add(New Label() With {
        .Text = "Servicio: " & ValorFila(row, "Servicio", ""),
        .Dock = DockStyle.Fill,
        .ForeColor = Color.FromArgb(35, 45, 55),
        .AutoEllipsis = True
    }, 0, 1)
        datosCita.Controls.Add(New Label() With {
        .Text = "Mascota: " & ValorFila(row, "Mascota", "") & "    Estado: " & estado,
        .Dock = DockStyle.Fill,
        .ForeColor = Color.FromArgb(35, 45, 55),
        .AutoEllipsis = True
    }, 0, 2)
        ' Shows Telefono when it is non-empty and otherwise falls back to WhatsApp.
        datosCita.Controls.Add(New Label() With {
        .Text = "Responsable: " & ValorFila(row, "Responsable", "") & "    Tel: " & If(ValorFila(row, "Telefono", "") <> "", ValorFila(row, "Telefono", ""), ValorFila(row, "WhatsApp", "")),
        .Dock = DockStyle.Fill,
        .ForeColor = Color.FromArgb(35, 45, 55),
        .AutoEllipsis = True
    }, 0, 3)

        Dim acciones As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .ColumnCount = 1,
        .RowCount = 3,
        .BackColor = tarjeta.BackColor
    }
        ' The 50% first row is empty spacing that pushes the two 32-pixel buttons to the bottom of
        ' the column.
        acciones.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        acciones.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        acciones.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        Dim btnEditar As New Button() With {.Text = "Editar", .Dock = DockStyle.Fill}
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Dock = DockStyle.Fill}
        AddHandler btnEditar.Click, Sub()
                                        ' The dialog is modal, so the reload below runs only after
                                        ' it closes.
                                        EditarTurno(citaId)
                                        CargarCitasDia(frmDia, nombre)
                                        ' The day window is closed even though CargarCitasDia has
                                        ' just refilled it, so the refreshed main grid is what
                                        ' stays visible.
                                        frmDia.Close()
                                    End Sub
        AddHandler btnCancelar.Click, Sub()
                                          ' Cancelling only changes the appointment's state to
                                          ' "Cancelado" and does not delete the row, so it is
                                          ' still listed with that state after the reload.
                                          CambiarEstadoTurno(citaId, "Cancelado")
                                          CargarCitasDia(frmDia, nombre)
                                          frmDia.Close()
                                      End Sub
        ' Both inner panels fill their cells, so this double-click fires only on the card's own
        ' padding and borders.
        AddHandler tarjeta.DoubleClick, Sub()
                                            EditarTurno(citaId)
                                            CargarCitasDia(frmDia, nombre)
                                            frmDia.Close()
                                        End Sub
        acciones.Controls.Add(btnEditar, 0, 1)
        acciones.Controls.Add(btnCancelar, 0, 2)

        tarjeta.Controls.Add(datosCita, 0, 0)
        tarjeta.Controls.Add(acciones, 1, 0)
        Return tarjeta

    End Function

    ' Reloads the Agenda grid and, when the day window is open, its list.
    Private Sub CargarCitasDia(frmDia As Form, nombre As String)
        CargarGrilla(nombre, "vw_AgendaTurnos")
        ' TryCast limits the list refresh to frmEventosDia windows. The IsDisposed check skips a
        ' window that has already been closed, which leaves only the grid reload.
        Dim dia = TryCast(frmDia, frmEventosDia)
        If dia IsNot Nothing AndAlso Not dia.IsDisposed Then LlenarEventosDia(dia)
    End Sub

    ''' <summary>
    ''' Builds the compact 118x34 card shown inside a cell of the monthly agenda grid. The
    ''' appointment id is kept in Tag.
    ''' </summary>
    Private Function CrearTarjetaAgenda(row As DataRow, nombre As String) As Control

        Dim citaId As Integer = Convert.ToInt32(row("Id"))
        Dim estado As String = ValorFila(row, "Estado", "")
        Dim inicioItem = ValorFila(row, "Inicio", "")
        Dim horario As String = ""
        Dim inicioDt As DateTime
        If DateTime.TryParse(inicioItem, inicioDt) Then horario = inicioDt.ToString("HH:mm")
        Dim clienteTxt = ValorFila(row, "Cliente", "Sin cliente")
        ' Names longer than 14 characters are cut to 13 plus "...". A 20-character name becomes 16
        ' characters, while a name of exactly 14 is kept whole.
        If clienteTxt.Length > 14 Then clienteTxt = clienteTxt.Substring(0, 13) & "..."

        Dim tarjeta As New Panel() With {
        .Tag = citaId,
        .Width = 118,
        .Height = 34,
        .Margin = New Padding(0, 1, 0, 3),
        .BackColor = ColorAgenda(row),
        .BorderStyle = BorderStyle.FixedSingle
    }

        Dim franjaEstado As New Panel() With {
        .Dock = DockStyle.Left,
        .Width = 5,
        .BackColor = ColorTextoAgenda(estado)
    }
        Dim linea1 As New Label() With {
        .Text = horario & "  " & clienteTxt,
        .Dock = DockStyle.Top,
        .Height = 17,
        .TextAlign = ContentAlignment.MiddleLeft,
        .Font = New Font("Segoe UI Semibold", 7.5, FontStyle.Bold),
        .ForeColor = Color.FromArgb(20, 45, 75),
        .AutoEllipsis = True,
        .Padding = New Padding(4, 0, 0, 0)
    }
        Dim linea2 As New Label() With {
        .Text = estado,
        .Dock = DockStyle.Fill,
        .TextAlign = ContentAlignment.MiddleLeft,
        .Font = New Font("Segoe UI", 7.2),
        .ForeColor = ColorTextoAgenda(estado),
        .AutoEllipsis = True,
        .Padding = New Padding(4, 0, 0, 0)
    }

        ' The clicked turno becomes the one the tab bar's Editar and Eliminar act on. It is set
        ' after the reload, which rebinds the grid and moves its selection.
        Dim abrirEditar As EventHandler = Sub()
                                               EditarTurno(citaId)
                                               ' If Inicio did not parse, inicioDt is still
                                               ' DateTime.MinValue, and that value is what the day
                                               ' reload receives.
                                               RecargarDiaAgenda(nombre, inicioDt)
                                               SeleccionarTurnoEnGrilla(nombre, citaId) : turnoSeleccionadoId = citaId
                                           End Sub
        ' Same steps as abrirEditar, so a single click and a double-click behave alike on the card
        ' and on both labels.
        Dim editarCita As EventHandler = Sub()
                                              EditarTurno(citaId)
                                              RecargarDiaAgenda(nombre, inicioDt)
                                              SeleccionarTurnoEnGrilla(nombre, citaId) : turnoSeleccionadoId = citaId
                                          End Sub
        AddHandler tarjeta.Click, abrirEditar
        AddHandler linea1.Click, abrirEditar
        AddHandler linea2.Click, abrirEditar
        AddHandler tarjeta.DoubleClick, editarCita
        AddHandler linea1.DoubleClick, editarCita
        AddHandler linea2.DoubleClick, editarCita
        ' WinForms docks the last-added control first. The left strip therefore claims the full
        ' height, then linea1 takes the top, and linea2 fills what remains, which is why the Fill
        ' label is added first.
        tarjeta.Controls.Add(linea2)
        tarjeta.Controls.Add(linea1)
        tarjeta.Controls.Add(franjaEstado)
        Return tarjeta

    End Function

    ''' <summary>
    ''' Rebuilds the order calendar registered under nombre as a header row of weekday names above
    ''' 42 day cells. It does nothing when no layout is registered for that name.
    ''' </summary>
    Private Sub RenderizarCalendarioPedidos(nombre As String, datos As DataTable)

        If Not calendariosPedidos.ContainsKey(nombre) Then Exit Sub
        Dim layout = calendariosPedidos(nombre)
        ' Layout is suspended while every child is removed and about 49 controls are added, and it
        ' is recalculated once at ResumeLayout.
        layout.SuspendLayout()
        VaciarControles(layout)
        If lblMesPedidos.ContainsKey(nombre) Then lblMesPedidos(nombre).Text = fechaCalendarioPedidos.ToString("MMMM yyyy", CultureInfo.GetCultureInfo("es-AR")).ToUpperInvariant()

        Dim dias = {"Lunes", "Martes", "Miércoles", "Jueves", "Viernes", "Sábado", "Domingo"}

        For index As Integer = 0 To 6
            layout.Controls.Add(New Label() With {
            .Text = dias(index),
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold),
            .ForeColor = Color.FromArgb(8, 37, 67)
        }, index, 0)
        Next

        ' Converts .NET's Sunday-first DayOfWeek to a Monday-first offset: Sunday (0) becomes 6
        ' and Monday (1) becomes 0. For a Wednesday (3) the offset is 2, so primerDia is the
        ' Monday two days earlier.
        Dim inicio = (CInt(fechaCalendarioPedidos.DayOfWeek) + 6) Mod 7
        Dim primerDia = fechaCalendarioPedidos.AddDays(-inicio)
        ' 42 cells are six full weeks. Cell dia goes to column dia Mod 7 and row 1 + dia \ 7, so
        ' cell 15 lands in column 1, row 3, under the header row 0.
        For dia As Integer = 0 To 41
            layout.Controls.Add(CrearDiaCalendarioPedido(primerDia.AddDays(dia), datos, nombre), dia Mod 7, 1 + dia \ 7)
        Next

        layout.ResumeLayout()

    End Sub

    Private Function CrearDiaCalendarioPedido(fechaDia As Date, datos As DataTable, nombre As String) As Control

        Dim esHoy = fechaDia.Date = Date.Today
        ' Only the month number is compared. Cells from the neighbouring months in the six-week
        ' span get the grey background.
        Dim esMesActual = fechaDia.Month = fechaCalendarioPedidos.Month
        ' Today's highlight takes priority over the in-month and out-of-month backgrounds.
        Dim fondo As Color = If(esHoy, Color.FromArgb(232, 248, 255), If(esMesActual, Color.White, Color.FromArgb(245, 247, 249)))
        Dim dia As New Panel() With {
        .Dock = DockStyle.Fill,
        .Margin = New Padding(3),
        .Padding = New Padding(5),
        .BackColor = fondo,
        .BorderStyle = BorderStyle.FixedSingle
    }
        Dim lblDia As New Label() With {
        .Text = fechaDia.Day.ToString(CultureInfo.InvariantCulture),
        .Dock = DockStyle.Top,
        .Height = 20,
        .TextAlign = ContentAlignment.MiddleLeft,
        .Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold),
        .ForeColor = If(esHoy, Color.FromArgb(0, 105, 150), Color.FromArgb(45, 55, 65))
    }

        Dim cuerpo As New FlowLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .FlowDirection = FlowDirection.TopDown,
        .WrapContents = False,
        .AutoScroll = True,
        .BackColor = fondo
    }

        ' Clicks on the cell, its day number or its empty body all open the side panel for that
        ' date.
        AddHandler dia.Click, Sub() MostrarPedidosDelDia(fechaDia, datos, nombre)
        AddHandler lblDia.Click, Sub() MostrarPedidosDelDia(fechaDia, datos, nombre)
        AddHandler cuerpo.Click, Sub() MostrarPedidosDelDia(fechaDia, datos, nombre)
        ' The body is added before the label, so the Top-docked number is placed first and the
        ' body fills the space under it.
        dia.Controls.Add(cuerpo)
        dia.Controls.Add(lblDia)
        ' Without data the cell shows only its day number.
        If datos Is Nothing Then Return dia

        Dim filas = FilasPedidosDia(datos, fechaDia)
        ' At most two order cards fit in a cell. With 5 orders, two cards are shown and the label
        ' below reads "+3 pedidos".
        Dim maximo = Math.Min(2, filas.Count)
        For index As Integer = 0 To maximo - 1
            cuerpo.Controls.Add(CrearTarjetaPedido(filas(index), nombre))
        Next

        If filas.Count > maximo Then
            Dim cantidad = filas.Count - maximo
            cuerpo.Controls.Add(New Label() With {
            .Text = "+" & Convert.ToString(cantidad, CultureInfo.InvariantCulture) & " pedidos",
            .AutoSize = False,
            .Width = 118,
            .Height = 18,
            .ForeColor = Color.FromArgb(0, 105, 150),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI Semibold", 8, FontStyle.Bold)
        })
        End If
        Return dia

    End Function

    Private Sub MostrarPedidosDelDia(fechaDia As Date, datos As DataTable, nombre As String)

        ' The clicked date is stored in fechaActual before the panel lookup, so it is recorded
        ' even when no side panel exists for nombre.
        fechaActual = fechaDia
        If Not panelDiaPedidos.ContainsKey(nombre) Then Exit Sub
        Dim detalle = panelDiaPedidos(nombre)
        Dim filas = FilasPedidosDia(datos, fechaDia)
        ' The side panel keeps its title label in Tag. When Tag holds no Label, the title is left
        ' unchanged.
        Dim titulo = TryCast(detalle.Tag, Label)
        If titulo IsNot Nothing Then
            Dim cultura = CultureInfo.GetCultureInfo("es-AR")
            Dim texto = fechaDia.ToString("dddd d 'de' MMMM", cultura)
            ' es-AR day names are lowercase, so only the first character is raised, for example
            ' "lunes …" becomes "Lunes …".
            texto = Char.ToUpperInvariant(texto(0)) & texto.Substring(1)
            titulo.Text = "  " & texto
        End If

        VaciarControles(detalle)
        Dim nuevoPedido As New Button() With {
        .Text = "+ Nuevo pedido",
        .Dock = DockStyle.Top,
        .Height = 34,
        .BackColor = Color.FromArgb(0, 120, 190),
        .ForeColor = Color.White,
        .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI Semibold", 8.5),
        .Margin = New Padding(0, 0, 0, 8)
    }
        nuevoPedido.FlatAppearance.BorderSize = 0
        ' After the editor returns, the day is reloaded so the new order appears in the calendar
        ' and the panel.
        AddHandler nuevoPedido.Click, Sub()
                                          ' The new order's promised date defaults to this day.
                                          EditarPedido(Nothing, fechaDia)
                                          RecargarDiaPedidos(nombre, fechaDia)
                                      End Sub

        If filas.Count = 0 Then
            detalle.Controls.Add(New Label() With {
            .Text = "Sin pedidos para este día",
            .Dock = DockStyle.Top,
            .Height = 50,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.FromArgb(150, 160, 175),
            .Font = New Font("Segoe UI", 9.5),
            .BackColor = Color.Transparent
        })
        Else
            ' Rows are added from last to first. For cards docked at the top, the last one added
            ' sits highest, so the first row ends up uppermost.
            For index As Integer = filas.Count - 1 To 0 Step -1
                detalle.Controls.Add(CrearTarjetaPedidoLateral(filas(index), nombre, fechaDia))
            Next
        End If

        ' The button is added last, so its Top docking is applied first and it stays above the
        ' cards or the empty-day label.
        detalle.Controls.Add(nuevoPedido)

    End Sub

End Class
