' Loads a named grid from a query picked by its source name, formats it per source and, for
' Pedidos, Agenda and Recordatorios, draws a month calendar from the same DataTable. Two builder
' functions assemble the calendar controls: a month bar, a 7x7 day grid and a day-detail panel.
' They store those pieces in dictionaries keyed by the grid name so later calls can find them by
' that name. The month buttons shift a form-level date and redraw from the table already bound to
' the grid, so a calendar shows whatever rows CargarGrilla last loaded for that name.
Imports System.Data.SQLite
Imports JalnoLin.JalnoLin.Datos.AccesoDatos

Partial Public Class frmPrincipal
    Inherits Form

    ''' <summary>
    ''' nombre is the key into grillas, lblConteoProductos and the calendar dictionaries, while
    ''' origen chooses the query; InformesVentas is handed entirely to CargarInformeVentas and
    ''' returns before any query or binding runs.
    ''' </summary>
    Private Sub CargarGrilla(nombre As String, origen As String)
        If origen = "InformesVentas" Then
            CargarInformeVentas()
            Return
        End If
        ' The list stays empty for every source except Ventas, where SqlGrillaVentas receives it
        ' and may fill it; it is passed to ObtenerTabla in every case.
        Dim parametros As New List(Of SQLiteParameter)
        Dim sql As String
        Select Case origen
            Case "vw_AgendaTurnos"
                ' Only the first 500 turnos by start time come back, and the agenda calendar drawn
                ' later sees only those rows.
                sql = "SELECT TOP 500 Id, Inicio, Fin, Estado, Tipo, Servicio, Mascota, Especie, Cliente, Telefono, WhatsApp, Responsable, Sucursal FROM vw_AgendaTurnos ORDER BY Inicio"
            Case "Clientes"
                ' The Grupo subquery yields the group's name, or an empty string when the client
                ' has no matching group; active clients are listed first.
                sql = "SELECT Id, Apellido, Nombre, DNI, Telefono, WhatsApp, Email, Localidad, ISNULL((SELECT g.Nombre FROM GruposClientes g WHERE g.Id=Clientes.GrupoId),'') AS Grupo, Activo FROM Clientes ORDER BY Activo DESC, Apellido, Nombre"
            Case "Mascotas"
                ' Clients join with INNER JOIN, so a pet whose ClienteId matches no client is left
                ' out, while missing species or breed only leave those columns null.
                sql = "SELECT m.Id, m.Nombre, e.Nombre AS Especie, r.Nombre AS Raza, c.Apellido + ', ' + c.Nombre AS Cliente, m.Sexo, m.PesoKg, m.Castrado, m.Activa FROM Mascotas m LEFT JOIN Especies e ON e.Id=m.EspecieId LEFT JOIN Razas r ON r.Id=m.RazaId INNER JOIN Clientes c ON c.Id=m.ClienteId ORDER BY m.Activa DESC, m.Id DESC"
            Case "Especies"
                sql = "SELECT Id, Nombre FROM Especies ORDER BY Nombre"
            Case "Razas"
                sql = "SELECT r.Id, e.Nombre AS Especie, r.Nombre AS Raza FROM Razas r LEFT JOIN Especies e ON e.Id=r.EspecieId ORDER BY e.Nombre, r.Nombre"
            Case "Productos"
                sql = SqlGrillaProductos()
            Case "Categorias"
                sql = "SELECT Id, Nombre, Descripcion, Activa FROM Categorias ORDER BY Activa DESC, Nombre"
            Case "Proveedores"
                sql = "SELECT Id, Nombre, Cuit, Contacto, Telefono, WhatsApp, Email, Domicilio, Localidad, Provincia, CondicionIva AS [Condicion IVA], PlazoPago AS [Plazo pago], Formula, Web, Activo FROM Proveedores ORDER BY Activo DESC, Nombre"
            Case "Sucursales"
                sql = "SELECT s.Id, s.Nombre, s.Domicilio, s.Telefono, lp.Nombre AS [Lista precio], s.Activa FROM Sucursales s LEFT JOIN ListasPrecios lp ON lp.Id=s.ListaPrecioId ORDER BY s.Activa DESC, s.Nombre"
            Case "ProductoCostosProveedor"
                sql = "SELECT TOP 500 h.Id, h.Fecha, p.Codigo, p.Descripcion AS Producto, pr.Nombre AS Proveedor, h.Costo, h.CodigoProveedor, h.Observaciones FROM ProductoCostosProveedor h INNER JOIN Productos p ON p.Id=h.ProductoId INNER JOIN Proveedores pr ON pr.Id=h.ProveedorId ORDER BY h.Fecha DESC, h.Id DESC"
            Case "ListasPrecios"
                sql = "SELECT Id, Nombre, TipoPrecio AS Tipo, Porcentaje AS [Margen %], Redondeo, FechaActualizacion, Activa FROM ListasPrecios ORDER BY Activa DESC, TipoPrecio, Nombre"
            Case "Acuerdos"
                sql = "SELECT Id, Nombre, Porcentaje AS [Porcentaje %], Observacion, Activo FROM Acuerdos ORDER BY Activo DESC, Nombre"
            Case "FormasPago"
                sql = "SELECT Id, Nombre, TieneCosto AS [Tiene costo], Porcentaje AS [Porcentaje %], MontoFijo AS [Monto fijo], Observacion, Activo FROM FormasPago ORDER BY Activo DESC, Nombre"
            Case "Roles"
                sql = "SELECT Id, Nombre, Activo FROM Roles ORDER BY Activo DESC, Nombre"
            Case "Ventas"
                sql = SqlGrillaVentas(parametros)
            Case "Pedidos"
                ' Open orders (Pendiente, Encargado, Reservado) rank 0 and sort first, then by
                ' promised date falling back to order date, then newest first; Saldo is Total
                ' minus Pagado, e.g. 1000 and 300 give 700, and Cliente falls back to the manual
                ' name and then to 'Sin cliente'.
                sql = "SELECT TOP 300 pe.Id, COALESCE(pe.FechaPrometida, pe.Fecha) AS Agenda, pe.Fecha AS [Fecha pedido], COALESCE(c.Apellido + ', ' + c.Nombre, pe.ClienteManual, 'Sin cliente') AS Cliente, COALESCE(pe.Telefono, c.Telefono, c.WhatsApp, '') AS Telefono, ISNULL(p.Descripcion, pe.Descripcion) AS Producto, pe.Descripcion AS [Detalle pedido], pe.Cantidad, pe.Total, pe.Pagado AS [Pagado / seña], pe.Total - pe.Pagado AS Saldo, pe.FechaPrometida AS [Fecha prometida], pe.Estado, pe.Canal, pe.Observaciones FROM Pedidos pe LEFT JOIN Clientes c ON c.Id=pe.ClienteId LEFT JOIN Productos p ON p.Id=pe.ProductoId ORDER BY CASE WHEN pe.Estado IN ('Pendiente','Encargado','Reservado') THEN 0 ELSE 1 END, COALESCE(pe.FechaPrometida, pe.Fecha), pe.Fecha DESC"
            Case "Usuarios"
                ' A null VerCostos is read as 0, so the column shows 'No' unless the flag is
                ' exactly 1.
                sql = "SELECT Id, Nombre, Usuario, Rol, CASE WHEN ISNULL(VerCostos,0)=1 THEN 'Sí' ELSE 'No' END AS [Ve costo y margen], FechaCreacion, Activo FROM Usuarios ORDER BY Activo DESC, Nombre"
            Case "Servicios"
                ' Stock is shown only when ControlaStock is 1, otherwise null; Ganancia treats a
                ' null cost as 0, e.g. PrecioBase 1500 gives 1500. The text from
                ' ColumnasSucursalesServiciosSql sits between "AS Ganancia" and ", s.Activo", so
                ' it must be empty or start with a comma.
                sql = "SELECT s.Id, s.Nombre, s.Tipo, s.DuracionMinutos, CASE WHEN ISNULL(s.ControlaStock,0)=1 THEN s.StockActual ELSE NULL END AS Stock, ISNULL(s.Costo,0) AS Costo, s.PrecioBase - ISNULL(s.Costo,0) AS Ganancia" & ColumnasSucursalesServiciosSql() & ", s.Activo FROM Servicios s ORDER BY s.Activo DESC, s.Tipo, s.Nombre"
            Case "TiposServicio"
                sql = "SELECT Id, Nombre, Activo FROM TiposServicio ORDER BY Activo DESC, Nombre"
            Case "FacturasAfip"
                sql = "SELECT TOP 200 Id, VentaId, PuntoVenta, TipoComprobante, NumeroComprobante, Cae, VencimientoCae, ImporteTotal, Estado, FechaSolicitud, FechaAnulacion, MotivoAnulacion FROM FacturasAfip ORDER BY FechaSolicitud DESC"
            Case "vw_RecordatoriosPendientes"
                ' A reminder with no client or no pet still appears, with an empty string in that
                ' column.
                sql = "SELECT r.Id, r.FechaProgramada, r.Tipo, r.Mensaje, IFNULL(c.Apellido || ', ' || c.Nombre, '') AS Cliente, IFNULL(m.Nombre, '') AS Mascota, r.Canal, r.Estado FROM Recordatorios r LEFT JOIN Clientes c ON c.Id=r.ClienteId LEFT JOIN Mascotas m ON m.Id=r.MascotaId ORDER BY r.FechaProgramada"
            Case Else
                ' Any other origen is read as a whole table or view of that exact name, so the
                ' caller must pass a valid object name.
                sql = "SELECT * FROM " & origen
        End Select
        ' The calendar steps below for Pedidos, vw_AgendaTurnos and vw_RecordatoriosPendientes
        ' take this same DataTable.
        Dim dt As DataTable = BaseDatos.ObtenerTabla(sql, parametros.ToArray())
        ' The advanced search of Agenda, Pedidos and Recordatorios filters the grid's rows; the
        ' reloaded rows keep its filter.
        Dim filtroBusqueda As String = If(origen = "vw_AgendaTurnos" OrElse origen = "Pedidos" OrElse origen = "vw_RecordatoriosPendientes", TablaDeGrilla(nombre)?.DefaultView.RowFilter, Nothing)
        ' Rebinding replaces the previous table; the search filter above was read from that
        ' previous table before this line discarded it.
        grillas(nombre).DataSource = dt
        ' Cost hiding runs after the Ventas formatting, on the grid as formatted.
        If origen = "Ventas" Then
            FormatearGrillaVentas(grillas(nombre))
            OcultarCostosSiNoCorresponde(grillas(nombre))
        End If
        ' Id stays in the DataTable and the bound rows even though its column is hidden, so code
        ' working on rows can still read it.
        If grillas(nombre).Columns.Contains("Id") Then grillas(nombre).Columns("Id").Visible = False
        If origen = "Productos" Then
            FormatearGrillaProductos(grillas(nombre))
            ' The count is written only when a label was registered under this grid name.
            If lblConteoProductos.ContainsKey(nombre) Then
                Try
                    ' The count covers the whole Productos table, whatever rows the grid query
                    ' returned.
                    Dim totalProductos As Object = BaseDatos.ObtenerValor("SELECT COUNT(*) FROM Productos", New SQLiteParameter() {})
                    ' A null or DBNull result counts as 0; N0 adds culture group separators, e.g.
                    ' 1234 gives "  1,234 productos" in English formats, while exactly 1 gives the
                    ' singular "producto".
                    Dim cantidadProductos As Integer = If(totalProductos IsNot Nothing AndAlso Not IsDBNull(totalProductos), Convert.ToInt32(totalProductos), 0)
                    lblConteoProductos(nombre).Text = "  " & cantidadProductos.ToString("N0") & If(cantidadProductos = 1, " producto", " productos")
                Catch
                    lblConteoProductos(nombre).Text = ""
                End Try
            End If
        End If
        If origen = "Pedidos" Then
            FormatearGrillaPedidos(grillas(nombre))
            ' The calendar receives the same DataTable just bound, so it is drawn from freshly
            ' queried rows.
            RenderizarCalendarioPedidos(nombre, dt)
        End If
        If origen = "vw_AgendaTurnos" Then
            FormatearGrillaAgenda(grillas(nombre))
            RenderizarCalendarioAgenda(nombre, dt)
        End If
        If origen = "vw_RecordatoriosPendientes" Then
            RenderizarCalendarioRecordatorios(nombre, dt)
        End If
        ' The headers are set explicitly to Activo and Activa whenever those columns exist.
        If grillas(nombre).Columns.Contains("Activo") Then grillas(nombre).Columns("Activo").HeaderText = "Activo"
        If grillas(nombre).Columns.Contains("Activa") Then grillas(nombre).Columns("Activa").HeaderText = "Activa"
        ' The saved advanced-search filter is assigned after this call, so it is the last value
        ' written to the view's RowFilter.
        RefiltrarGrilla(nombre)
        ' filtroBusqueda is Nothing for other sources, or when the grid had no previous table, and
        ' then the view keeps whatever RefiltrarGrilla left.
        If filtroBusqueda IsNot Nothing Then dt.DefaultView.RowFilter = filtroBusqueda
    End Sub

    ''' <summary>
    ''' Builds the Pedidos calendar: a navigation bar on top and a 65/35 body with the month grid on
    ''' the left and the selected day's list on the right. The grid, month label and list go into
    ''' calendariosPedidos, lblMesPedidos and panelDiaPedidos under nombre; calling it again with
    ''' the same name overwrites those entries.
    ''' </summary>
    Private Function CrearCalendarioPedidos(nombre As String) As Control
        Dim colorAcento As Color = Color.FromArgb(0, 120, 190)
        Dim contenedor As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White
        }

        ' Barra de navegacion del mes.
        Dim barra As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .Height = 42,
            .ColumnCount = 5,
            .RowCount = 1,
            .BackColor = Color.White
        }
        ' Fixed 42 and 70 px columns on both sides of a 100% middle column keep the month label
        ' centred in the remaining width.
        barra.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 42))
        barra.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        barra.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        barra.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        barra.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 42))

        Dim btnPrev As New Button With {.Text = "◀", .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = colorAcento, .Font = New Font("Segoe UI", 10)}
        btnPrev.FlatAppearance.BorderSize = 0
        Dim btnHoy As New Button With {.Text = "Hoy", .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = colorAcento, .Font = New Font("Segoe UI Semibold", 9)}
        btnHoy.FlatAppearance.BorderSize = 0
        Dim lblMes As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI Semibold", 12, FontStyle.Bold), .ForeColor = Color.FromArgb(8, 37, 67)}
        Dim btnNext As New Button With {.Text = "▶", .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = colorAcento, .Font = New Font("Segoe UI", 10)}
        btnNext.FlatAppearance.BorderSize = 0

        barra.Controls.Add(btnPrev, 0, 0)
        barra.Controls.Add(btnHoy, 1, 0)
        barra.Controls.Add(lblMes, 2, 0)
        ' An empty label fills the 70 px column opposite Hoy, so both sides of the month label
        ' stay the same width.
        barra.Controls.Add(New Label(), 3, 0)
        barra.Controls.Add(btnNext, 4, 0)

        ' Area principal: calendario a la izquierda, detalle del dia a la derecha.
        Dim cuerpo As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = Color.White
        }
        cuerpo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 65))
        cuerpo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35))
        cuerpo.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Grilla del calendario.
        Dim miniCal As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 7,
            .RowCount = 7,
            .BackColor = Color.White,
            .Padding = New Padding(0, 8, 0, 0),
            .Margin = New Padding(0, 0, 6, 0)
        }
        ' Seven equal columns, one per weekday: 100 / 7 ≈ 14.2857% each.
        For i As Integer = 0 To 6
            miniCal.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 14.2857F))
        Next
        ' One fixed 28 px header row plus six week rows of 100 / 6 ≈ 16.6667%; six rows are enough
        ' because a month can touch at most six calendar weeks.
        miniCal.RowStyles.Add(New RowStyle(SizeType.Absolute, 28)) ' fila de dias de semana
        For i As Integer = 1 To 6
            miniCal.RowStyles.Add(New RowStyle(SizeType.Percent, 16.6667F))
        Next

        ' Panel de detalle del dia seleccionado.
        Dim panelDia As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(247, 249, 252),
            .Margin = New Padding(6, 0, 0, 0)
        }
        Dim tituloDia As New Label With {
            .Dock = DockStyle.Top,
            .Height = 46,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold),
            .ForeColor = Color.FromArgb(8, 37, 67),
            .BackColor = Color.FromArgb(230, 240, 250),
            .Padding = New Padding(12, 0, 0, 0),
            .Text = "  Seleccioná un día"
        }
        Dim lista As New Panel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.FromArgb(247, 249, 252),
            .Padding = New Padding(8, 8, 8, 8)
        }
        ' Same docking rule as the outer container: the Fill list goes in first so the Top title
        ' takes its 46 px and the list fills the rest.
        panelDia.Controls.Add(lista)
        panelDia.Controls.Add(tituloDia)

        cuerpo.Controls.Add(miniCal, 0, 0)
        cuerpo.Controls.Add(panelDia, 1, 0)

        ' The lambdas capture nombre so these buttons redraw their own grid, but
        ' fechaCalendarioPedidos is one form-level field, so every Pedidos calendar shares the
        ' same displayed month.
        AddHandler btnPrev.Click, Sub() CambiarMesPedidos(nombre, -1)
        AddHandler btnHoy.Click, Sub() VolverHoyPedidos(nombre)
        AddHandler btnNext.Click, Sub() CambiarMesPedidos(nombre, 1)

        calendariosPedidos(nombre) = miniCal
        lblMesPedidos(nombre) = lblMes
        panelDiaPedidos(nombre) = lista
        ' Storing the title in Tag lets any code that holds only the list from panelDiaPedidos
        ' reach and retitle the day header.
        lista.Tag = tituloDia ' referencia al titulo del día, para actualizarlo

        ' Se agrega el Fill primero y luego la barra Top para que no se superpongan.
        contenedor.Controls.Add(cuerpo)
        contenedor.Controls.Add(barra)
        Return contenedor
    End Function

    ''' <summary>
    ''' Builds the Agenda calendar with the same layout as the Pedidos one, but wires the buttons to
    ''' the Agenda navigation. Its grid, month label and day list are registered in
    ''' calendariosAgenda, lblMesAgenda and panelDiaTurnos under nombre.
    ''' </summary>
    Private Function CrearCalendarioAgenda(nombre As String) As Control
        Dim colorAcento As Color = Color.FromArgb(0, 120, 190)
        Dim contenedor As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.White
        }

        ' Barra de navegacion del mes.
        Dim barra As New TableLayoutPanel With {
            .Dock = DockStyle.Top,
            .Height = 42,
            .ColumnCount = 5,
            .RowCount = 1,
            .BackColor = Color.White
        }
        ' Same 42/70/100%/70/42 column split as the Pedidos bar, centring the month label between
        ' equal-width sides.
        barra.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 42))
        barra.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        barra.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        barra.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        barra.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 42))

        Dim btnPrev As New Button With {.Text = "◀", .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = colorAcento, .Font = New Font("Segoe UI", 10)}
        btnPrev.FlatAppearance.BorderSize = 0
        Dim btnHoy As New Button With {.Text = "Hoy", .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = colorAcento, .Font = New Font("Segoe UI Semibold", 9)}
        btnHoy.FlatAppearance.BorderSize = 0
        Dim lblMes As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .Font = New Font("Segoe UI Semibold", 12, FontStyle.Bold), .ForeColor = Color.FromArgb(8, 37, 67)}
        Dim btnNext As New Button With {.Text = "▶", .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = colorAcento, .Font = New Font("Segoe UI", 10)}
        btnNext.FlatAppearance.BorderSize = 0

        barra.Controls.Add(btnPrev, 0, 0)
        barra.Controls.Add(btnHoy, 1, 0)
        barra.Controls.Add(lblMes, 2, 0)
        barra.Controls.Add(New Label(), 3, 0)
        barra.Controls.Add(btnNext, 4, 0)

        ' Area principal: calendario a la izquierda, detalle del dia a la derecha.
        Dim cuerpo As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .BackColor = Color.White
        }
        cuerpo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 65))
        cuerpo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35))
        cuerpo.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Grilla del calendario.
        Dim miniCal As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 7,
            .RowCount = 7,
            .BackColor = Color.White,
            .Padding = New Padding(0, 8, 0, 0),
            .Margin = New Padding(0, 0, 6, 0)
        }
        For i As Integer = 0 To 6
            miniCal.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 14.2857F))
        Next
        ' Weekday header row at a fixed 28 px; the six week rows below share the rest of the
        ' height equally.
        miniCal.RowStyles.Add(New RowStyle(SizeType.Absolute, 28)) ' fila de dias de semana
        For i As Integer = 1 To 6
            miniCal.RowStyles.Add(New RowStyle(SizeType.Percent, 16.6667F))
        Next

        ' Panel de detalle del dia seleccionado.
        Dim panelDia As New Panel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(247, 249, 252),
            .Margin = New Padding(6, 0, 0, 0)
        }
        Dim tituloDia As New Label With {
            .Dock = DockStyle.Top,
            .Height = 46,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold),
            .ForeColor = Color.FromArgb(8, 37, 67),
            .BackColor = Color.FromArgb(230, 240, 250),
            .Padding = New Padding(12, 0, 0, 0),
            .Text = "  Seleccioná un día"
        }
        Dim lista As New Panel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.FromArgb(247, 249, 252),
            .Padding = New Padding(8, 8, 8, 8)
        }
        ' The list is added before the title so that, after docking, the title sits on top and the
        ' list fills below it.
        panelDia.Controls.Add(lista)
        panelDia.Controls.Add(tituloDia)

        cuerpo.Controls.Add(miniCal, 0, 0)
        cuerpo.Controls.Add(panelDia, 1, 0)

        ' fechaCalendarioAgenda is a single form-level field, so all Agenda calendars move
        ' together even though each lambda captures its own nombre.
        AddHandler btnPrev.Click, Sub() CambiarMesAgenda(nombre, -1)
        AddHandler btnHoy.Click, Sub() VolverHoyAgenda(nombre)
        AddHandler btnNext.Click, Sub() CambiarMesAgenda(nombre, 1)

        calendariosAgenda(nombre) = miniCal
        lblMesAgenda(nombre) = lblMes
        panelDiaTurnos(nombre) = lista
        ' The day list carries its title label in Tag, so code that reaches the list through
        ' panelDiaTurnos can update the header.
        lista.Tag = tituloDia ' referencia al titulo del día, para actualizarlo

        ' Se agrega el Fill primero y luego la barra Top para que no se superpongan.
        contenedor.Controls.Add(cuerpo)
        contenedor.Controls.Add(barra)
        Return contenedor
    End Function

    ' ◀ / ▶ of the Pedidos bar: the month moves and is redrawn with the grid's rows. The date stays
    ' on day 1, because the renderer starts on the Monday before it.
    Private Sub CambiarMesPedidos(nombre As String, delta As Integer)
        ' Starting from day 1, AddMonths always lands on day 1, e.g. 1 Jan with +1 gives 1 Feb, so
        ' no month-end clamping can shift the date.
        fechaCalendarioPedidos = fechaCalendarioPedidos.AddMonths(delta)
        ' Redraws from the table already bound to the grid; changing the month runs no new query,
        ' so rows outside the loaded set never appear.
        RenderizarCalendarioPedidos(nombre, TablaDeGrilla(nombre))
    End Sub

    ' Hoy: back to the current month, and the day list shows today.
    Private Sub VolverHoyPedidos(nombre As String)
        fechaCalendarioPedidos = New Date(Date.Today.Year, Date.Today.Month, 1)
        RenderizarCalendarioPedidos(nombre, TablaDeGrilla(nombre))
        ' The day list for today is filled after the month redraw, using the same bound table.
        MostrarPedidosDelDia(Date.Today, TablaDeGrilla(nombre), nombre)
    End Sub

    ''' <summary>
    ''' Moves the shared agenda date by delta months (-1 or +1 from the bar) and redraws from the
    ''' grid's bound rows without querying the database.
    ''' </summary>
    Private Sub CambiarMesAgenda(nombre As String, delta As Integer)
        fechaCalendarioAgenda = fechaCalendarioAgenda.AddMonths(delta)
        RenderizarCalendarioAgenda(nombre, TablaDeGrilla(nombre))
    End Sub

    ''' <summary>
    ''' Resets the agenda to the first of the current month, redraws it, and then lists today's
    ''' turnos from the same bound table.
    ''' </summary>
    Private Sub VolverHoyAgenda(nombre As String)
        fechaCalendarioAgenda = New Date(Date.Today.Year, Date.Today.Month, 1)
        RenderizarCalendarioAgenda(nombre, TablaDeGrilla(nombre))
        MostrarTurnosDelDia(Date.Today, TablaDeGrilla(nombre), nombre)
    End Sub

End Class
