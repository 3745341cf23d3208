Imports System.Data.SQLite

Partial Public Class frmPrincipal
    Inherits Form

    ' ============================================================
    '   CONSULTAS — Ventas y Cuenta corriente (filtros avanzados)
    ' ============================================================
    ' · Ventas: rango de fechas (Hoy/Semana/Mes/Mes pasado/Año + desde/hasta)
    '   y filtros por Sucursal, Forma pago, Rubro, Proveedor y Tipo de servicio.
    ' · Cuenta corriente: barra propia con Fecha y Rubro/Proveedor.

    ' — Barra de filtros de Ventas —

    ' Barra de filtros de Ventas: rango de fechas con chips y combos de filtro.
    ' Al tocar las fechas a mano se desmarcan los chips de rango.
    Private Function CrearBarraFiltrosVentas(nombre As String, origen As String) As Control
        Dim bg As Color = Color.FromArgb(241, 245, 249)
        Dim pnl As New FlowLayoutPanel With {
            .Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True, .BackColor = bg, .Padding = New Padding(8, 4, 8, 8)}
        ' While this is True, date changes do not unmark the range chips. Any code that sets the
        ' dates must raise it too.
        _vtaCargandoFiltros = True
        chkVtaFecha = New CheckBox With {.Text = "Fecha", .Checked = True, .AutoSize = True, .Margin = New Padding(0, 8, 6, 0), .Font = New Font("Segoe UI", 9.0!)}
        ' Sales open with the date filter on, from one month back to today.
        dtpVtaDesde = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Width = 104, .Value = Date.Today.AddMonths(-1), .Margin = New Padding(0, 5, 0, 0)}
        dtpVtaHasta = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Width = 104, .Value = Date.Today, .Margin = New Padding(0, 5, 0, 0)}
        ' Los combos se achican para que entren los filtros
        ' (sucursal, forma de pago, rubro, proveedor y tipo de servicio).
        cboVtaSucursal = NuevoComboFiltro(130)
        cboVtaFormaPago = NuevoComboFiltro(150)
        cboVtaRubro = NuevoComboFiltro(160)
        cboVtaProveedor = NuevoComboFiltro(170)
        cboVtaTipoServ = NuevoComboFiltro(160)
        LlenarComboFiltro(cboVtaSucursal, "SELECT Id, Nombre AS Texto FROM Sucursales WHERE Activa=1 ORDER BY Id", "Todas")
        LlenarComboFiltro(cboVtaFormaPago, "SELECT Id, Nombre AS Texto FROM FormasPago WHERE Activo=1 ORDER BY Nombre", "Todas")
        ' RUBRO: arranca en Consultorio (servicios); se puede pasar a Todos.
        LlenarComboFiltro(cboVtaRubro, "SELECT Id, Nombre AS Texto FROM Categorias WHERE Activa=1 ORDER BY Nombre", "Todos", "Consultorio (servicios)", -1)
        LlenarComboFiltro(cboVtaProveedor, "SELECT Id, Nombre AS Texto FROM Proveedores WHERE Activo=1 ORDER BY Nombre", "Todos")
        LlenarComboFiltro(cboVtaTipoServ, "SELECT Id, Nombre AS Texto FROM TiposServicio WHERE Activo=1 ORDER BY Nombre", "Todos")
        pnl.Controls.Add(chkVtaFecha)
        pnl.Controls.Add(dtpVtaDesde)
        pnl.Controls.Add(New Label With {.Text = "→", .AutoSize = True, .Margin = New Padding(4, 8, 4, 0)})
        pnl.Controls.Add(dtpVtaHasta)
        ' The list is emptied so that rebuilding the bar does not keep chips from an earlier
        ' panel.
        _chipsRangoVta.Clear()
        ' Los chips de rango van separados de las fechas.
        Dim chipHoy = CrearChipRangoVenta("Hoy", 0, nombre, origen)
        chipHoy.Margin = New Padding(14, 4, 0, 0)
        pnl.Controls.Add(chipHoy)
        pnl.Controls.Add(CrearChipRangoVenta("Semana", 1, nombre, origen))
        pnl.Controls.Add(CrearChipRangoVenta("Mes", 2, nombre, origen))
        pnl.Controls.Add(CrearChipRangoVenta("Mes pasado", 3, nombre, origen))
        pnl.Controls.Add(CrearChipRangoVenta("Año", 4, nombre, origen))
        pnl.Controls.Add(GrupoFiltro("Sucursal:", cboVtaSucursal, 22, bg))
        Dim grpFp = GrupoFiltro("Forma pago:", cboVtaFormaPago, 18, bg)
        pnl.Controls.Add(grpFp)
        ' The break after Forma pago starts a new row for Rubro, Proveedor and Tipo de servicio.
        pnl.SetFlowBreak(grpFp, True)  ' rubro, proveedor y tipo de servicio, en secuencia debajo
        pnl.Controls.Add(GrupoFiltro("Rubro:", cboVtaRubro, 0, bg))
        pnl.Controls.Add(GrupoFiltro("Proveedor:", cboVtaProveedor, 18, bg))
        pnl.Controls.Add(GrupoFiltro("Tipo de servicio:", cboVtaTipoServ, 18, bg))
        Dim btnLimpiar = NuevoBotonFiltro("Limpiar", 96, Sub() VtaLimpiarFiltros())
        btnLimpiar.Margin = New Padding(18, 4, 0, 0)
        pnl.Controls.Add(btnLimpiar)
        ' "¿Qué estoy viendo?": explica el filtro, el rango y el criterio de la grilla actual.
        Dim btnQue = NuevoBotonFiltro("¿Qué estoy viendo?", 140, Sub() ExplicarVentas(nombre))
        btnQue.Margin = New Padding(8, 4, 0, 0)
        btnQue.ForeColor = Color.FromArgb(0, 105, 160)
        pnl.Controls.Add(btnQue)
        Dim refrescarRango As EventHandler = Sub(s, e)
                                                 If Not _vtaCargandoFiltros Then MarcarRangoVenta(-1)
                                             End Sub
        ' refrescarRango is added before VtaFiltroCambio, so a manual date change unmarks the
        ' chips before the grid reloads.
        AddHandler chkVtaFecha.CheckedChanged, refrescarRango
        AddHandler dtpVtaDesde.ValueChanged, refrescarRango
        AddHandler dtpVtaHasta.ValueChanged, refrescarRango
        AddHandler chkVtaFecha.CheckedChanged, AddressOf VtaFiltroCambio
        AddHandler dtpVtaDesde.ValueChanged, AddressOf VtaFiltroCambio
        AddHandler dtpVtaHasta.ValueChanged, AddressOf VtaFiltroCambio
        ' SelectionChangeCommitted fires only on a user pick, not when SelectedIndex is set in
        ' code, so filling or resetting these combos does not reload the grid.
        AddHandler cboVtaSucursal.SelectionChangeCommitted, AddressOf VtaFiltroCambio
        AddHandler cboVtaFormaPago.SelectionChangeCommitted, AddressOf VtaFiltroCambio
        AddHandler cboVtaRubro.SelectionChangeCommitted, AddressOf VtaFiltroCambio
        AddHandler cboVtaProveedor.SelectionChangeCommitted, AddressOf VtaFiltroCambio
        AddHandler cboVtaTipoServ.SelectionChangeCommitted, AddressOf VtaFiltroCambio
        _vtaCargandoFiltros = False
        Return pnl
    End Function

    ' Una etiqueta con su combo al lado: agrupa cada combo con su título.
    Private Function GrupoFiltro(texto As String, ctl As Control, margenIzq As Integer, fondo As Color) As Control
        Dim g As New FlowLayoutPanel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = False, .Margin = New Padding(margenIzq, 0, 0, 0), .Padding = New Padding(0), .BackColor = fondo}
        Dim lbl = NuevoLabelFiltro(texto)
        lbl.Margin = New Padding(0, 9, 6, 0)  ' centra la etiqueta con el combo de al lado
        g.Controls.Add(lbl)
        g.Controls.Add(ctl)
        Return g
    End Function

    Private Function CrearChipRangoVenta(texto As String, modo As Integer, nombre As String, origen As String) As Button
        Dim btn As New Button With {.Text = texto, .Tag = modo, .Margin = New Padding(4, 4, 0, 0)}
        TemaPribera.EstiloChip(btn, 26)
        AddHandler btn.Click, Sub(s, e)
                                  MarcarRangoVenta(modo)
                                  ' The chip is marked before the reload. Nothing is passed as the
                                  ' sender.
                                  VtaFiltroCambio(Nothing, e)
                              End Sub
        _chipsRangoVta.Add(btn)
        Return btn
    End Function

    ' Modo del chip de rango marcado (-1 = ninguno); lo lee VtaFiltroCambio.
    Private _vtaRangoMarcado As Integer = -1

    ' Cualquier filtro de la barra recarga la grilla de Ventas (SqlGrillaVentas lee la barra).
    ' Sin sender es un chip de rango: sus fechas pasan a los selectores.
    Private Sub VtaFiltroCambio(sender As Object, e As EventArgs)
        If _vtaCargandoFiltros Then Return
        If sender Is Nothing Then
            Dim desde, hasta As Date
            RangoDeFechas(_vtaRangoMarcado, desde, hasta)
            _vtaCargandoFiltros = True
            dtpVtaDesde.Value = desde
            dtpVtaHasta.Value = hasta
            chkVtaFecha.Checked = True
            _vtaCargandoFiltros = False
        End If
        CargarGrilla("Ventas", "Ventas")
    End Sub

    Private Sub VtaLimpiarFiltros()
        _vtaCargandoFiltros = True
        chkVtaFecha.Checked = True
        dtpVtaDesde.Value = Date.Today.AddMonths(-1)
        dtpVtaHasta.Value = Date.Today
        For Each cbo In {cboVtaSucursal, cboVtaFormaPago, cboVtaRubro, cboVtaProveedor, cboVtaTipoServ}
            cbo.SelectedIndex = 0
        Next
        _vtaCargandoFiltros = False
        MarcarRangoVenta(-1)
        CargarGrilla("Ventas", "Ventas")
    End Sub

    ' Chip seleccionado = el que corresponde al RANGO de fechas de la grilla
    ' (0 Hoy · 1 Semana · 2 Mes · 3 Mes pasado · 4 Año; -1 = ningún chip,
    ' p.ej. al ajustar fechas a mano).
    Private Sub MarcarRangoVenta(modo As Integer)
        _vtaRangoMarcado = modo
        For Each b In _chipsRangoVta
            ' Tag holds the chip's modo as a boxed Integer. With -1 no chip matches, so all are
            ' unmarked.
            TemaPribera.MarcarChip(b, CInt(b.Tag) = modo)
        Next
    End Sub

    ' Rango de fechas exacto de cada modo de los chips (semana que arranca el lunes).
    Private Shared Sub RangoDeFechas(modo As Integer, ByRef desde As Date, ByRef hasta As Date)
        Dim hoy = Date.Today : desde = hoy : hasta = hoy
        Select Case modo
            ' Monday-start week: (DayOfWeek + 6) Mod 7 is the number of days since Monday.
            ' Wednesday (3) gives (3+6) Mod 7 = 2, so desde is two days back; Sunday (0) gives 6;
            ' Monday gives 0.
            Case 1 : desde = hoy.AddDays(-((CInt(hoy.DayOfWeek) + 6) Mod 7))
            Case 2 : desde = New Date(hoy.Year, hoy.Month, 1)
            ' Previous month: desde is day 1 of last month and hasta is the day before day 1 of
            ' this month, which is last month's final day whatever its length. Any unknown modo,
            ' and 0, leave both dates on today.
            Case 3 : desde = New Date(hoy.Year, hoy.Month, 1).AddMonths(-1) : hasta = New Date(hoy.Year, hoy.Month, 1).AddDays(-1)
            Case 4 : desde = New Date(hoy.Year, 1, 1)
        End Select
    End Sub

    ' Formato/ancho de las columnas de la grilla de ventas.
    Private Sub FormatearGrillaVentas(g As DataGridView)
        ' A missing grid is a no-op.
        If g Is Nothing Then Exit Sub
        g.DefaultCellStyle.Padding = New Padding(6, 2, 6, 2)
        For Each c As DataGridViewColumn In g.Columns
            Select Case c.Name
                Case "Fecha"
                    c.DefaultCellStyle.Format = "dd/MM/yy HH:mm"
                    c.FillWeight = 100 : c.MinimumWidth = 98
                Case "Sucursal"
                    c.FillWeight = 80 : c.MinimumWidth = 56
                Case "Cliente"
                    c.FillWeight = 170 : c.MinimumWidth = 104
                Case "Mascota"
                    c.FillWeight = 80 : c.MinimumWidth = 56
                Case "FormaPago"
                    c.HeaderText = "Forma de pago"
                    c.FillWeight = 115 : c.MinimumWidth = 80
                Case "Items"
                    c.HeaderText = "Ítems"
                    ' columna angosta de recuento: todo al centro, encabezado incluido.
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    c.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    c.HeaderCell.Style.Padding = New Padding(0)
                    c.FillWeight = 45 : c.MinimumWidth = 48
                ' These Case names must match the SQL aliases: CostoProveedor, and Recargo, which
                ' is v.Impuesto.
                Case "CostoProveedor", "Subtotal", "Descuento", "Recargo", "Total", "Margen"
                    If c.Name = "CostoProveedor" Then c.HeaderText = "Costo"
                    c.DefaultCellStyle.Format = "N2"
                    c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    c.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                    c.HeaderCell.Style.Padding = New Padding(0, 0, 6, 0)
                    ' Descuento/Recargo son más angostos; el resto pesa más.
                    Dim chica = (c.Name = "Descuento" OrElse c.Name = "Recargo")
                    c.FillWeight = If(chica, 70, 85)
                    ' Minimum widths: Descuento/Recargo 78, Total 96, Subtotal 92, Costo/Margen
                    ' 84.
                    c.MinimumWidth = If(chica, 78, If(c.Name = "Total", 96, If(c.Name = "Subtotal", 92, 84)))
                Case "Cobro"
                    c.FillWeight = 75 : c.MinimumWidth = 66
                Case "Estado"
                    c.FillWeight = 85 : c.MinimumWidth = 80
                Case "Observaciones"
                    c.FillWeight = 70 : c.MinimumWidth = 50
            End Select
        Next
        ' Total is set in bold after the loop, and only if the grid has that column.
        If g.Columns.Contains("Total") Then g.Columns("Total").DefaultCellStyle.Font = New Font("Segoe UI Semibold", 9.5!)
    End Sub

    ' Armado del SQL de la grilla de Ventas según los filtros. Sin filtro de
    ' fecha se limita a TOP 1000. El Cobro sale del flag PagoEnDomicilio.
    Private Function SqlGrillaVentas(prm As List(Of SQLiteParameter)) As String
        Dim where As New List(Of String)
        ' If the bar has not been built yet, chkVtaFecha is Nothing and the query runs with no
        ' date filter.
        Dim porFecha As Boolean = (chkVtaFecha IsNot Nothing AndAlso chkVtaFecha.Checked)
        If porFecha Then
            where.Add("v.Fecha BETWEEN @VDesde AND @VHasta")
            prm.Add(BaseDatos.Param("@VDesde", dtpVtaDesde.Value.Date))
            ' BETWEEN includes both ends, so hasta is moved to 23:59:59 of the chosen day to take
            ' in that whole day's sales.
            prm.Add(BaseDatos.Param("@VHasta", dtpVtaHasta.Value.Date.AddDays(1).AddSeconds(-1)))
        End If
        ' Only a positive sucursal id filters. The number is concatenated into the SQL, not passed
        ' as a parameter.
        Dim vs = ValorComboFiltro(cboVtaSucursal) : If vs > 0 Then where.Add("v.SucursalId=" & vs)
        If cboVtaFormaPago IsNot Nothing AndAlso cboVtaFormaPago.SelectedIndex > 0 Then
            ' Ventas stores the payment method as text, so it matches on the selected name with
            ' LIKE. Any FormaPago containing that text counts.
            where.Add("v.FormaPago LIKE @VFp") : prm.Add(BaseDatos.Param("@VFp", "%" & cboVtaFormaPago.Text & "%"))
        End If
        ' The rubro value goes through as is, so the -1 given to "Consultorio (servicios)" also
        ' reaches CondRubroProveedorVenta.
        where.AddRange(CondRubroProveedorVenta(ValorComboFiltro(cboVtaRubro), ValorComboFiltro(cboVtaProveedor)))
        If cboVtaTipoServ IsNot Nothing AndAlso cboVtaTipoServ.SelectedIndex > 0 Then
            ' EXISTS keeps one row per sale even when several of its lines match the service type.
            where.Add("EXISTS (SELECT 1 FROM DetalleVentas dx INNER JOIN Servicios sx ON sx.Id=dx.ServicioId WHERE dx.VentaId=v.Id AND sx.Tipo=@VTipoServ)")
            prm.Add(BaseDatos.Param("@VTipoServ", cboVtaTipoServ.Text))
        End If
        ' TOP 1000 is added only when there is no date filter; with one, every sale in the range
        ' comes back.
        Return "SELECT " & If(porFecha, "", "TOP 1000 ") & "v.Id, v.Fecha, ISNULL(su.Nombre,'') AS Sucursal, " &
                "COALESCE(c.Apellido + ', ' + c.Nombre, v.ClienteManual, 'Consumidor final') AS Cliente, m.Nombre AS Mascota, v.FormaPago, " &
                "ISNULL(d.Items,0) AS Items, ISNULL(d.Costo,0) AS CostoProveedor, v.Subtotal, v.Descuento, v.Impuesto AS [Recargo], v.Total, " &
                "v.Total-ISNULL(d.Costo,0) AS Margen, " &
                "CASE WHEN ISNULL(v.PagoEnDomicilio,0)=1 THEN 'PENDIENTE (domicilio)' ELSE 'Cobrado' END AS Cobro, " &
                "v.Estado, v.Observaciones " &
                "FROM Ventas v " &
                "LEFT JOIN Sucursales su ON su.Id=v.SucursalId " &
                "LEFT JOIN Clientes c ON c.Id=v.ClienteId " &
                "LEFT JOIN Mascotas m ON m.Id=v.MascotaId " &
                "LEFT JOIN (SELECT VentaId, COUNT(*) AS Items, SUM(Cantidad*CostoUnitario) AS Costo FROM DetalleVentas GROUP BY VentaId) d ON d.VentaId=v.Id" &
                If(where.Count > 0, " WHERE " & String.Join(" AND ", where), "") &
                " ORDER BY v.Fecha DESC"
    End Function

    ' Barra propia de la Cuenta corriente: Fecha (período) · Rubro · Proveedor.
    ' Saldo actual del cliente, que va en el encabezado de la impresión.

    Private Sub ImprimirDetalleVenta(gr As DataGridView, titulo As String, Optional subtitulo As String = "")
        ' Las columnas "Costo bien" y "Ganancia" se ocultan para la impresión
        ' y se vuelven a mostrar después.
        Dim ocultas As New List(Of DataGridViewColumn)
        ' Only columns that are present and visible are hidden and recorded, so a column already
        ' hidden stays hidden after printing.
        For Each nombre In {"Costo bien", "Ganancia"}
            If gr.Columns.Contains(nombre) AndAlso gr.Columns(nombre).Visible Then
                gr.Columns(nombre).Visible = False
                ocultas.Add(gr.Columns(nombre))
            End If
        Next
        Try
            ImprimirDataGridView(gr, titulo, subtitulo)
        Finally
            For Each c In ocultas : c.Visible = True : Next
        End Try
    End Sub

    Private Sub ImprimirCuentaCorriente()
        ' Imprime la grilla VISIBLE (ya filtrada por Mostrar/Grupo/Buscar y con
        ' el filtro por cliente si hay uno). El encabezado: el cliente puntual o,
        ' si no, qué mostraba la lista.
        If dgvCc Is Nothing OrElse dgvCc.Rows.Count = 0 Then
            MessageBox.Show("No hay nada para imprimir con los filtros elegidos.", "Cuenta corriente", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' With no single client, the header describes the list: total, group and search text.
        If Not _ccClienteId.HasValue Then
            Dim partes As New List(Of String)
            If lblCcTotal IsNot Nothing AndAlso lblCcTotal.Text.Trim() <> "" Then partes.Add(lblCcTotal.Text.Trim())
            If cboCcGrupo IsNot Nothing AndAlso cboCcGrupo.SelectedIndex > 0 Then partes.Add("Grupo: " & cboCcGrupo.Text)
            If txtCcBuscar IsNot Nothing AndAlso txtCcBuscar.Text.Trim() <> "" Then partes.Add("Búsqueda: " & txtCcBuscar.Text.Trim())
            ' If cboCcMostrar was never built, the title falls back to "Quién debe".
            ImprimirDataGridView(dgvCc, "Cuenta corriente — " & If(cboCcMostrar IsNot Nothing, cboCcMostrar.Text, "Quién debe"), String.Join("   ·   ", partes))
            Exit Sub
        End If
        ' The balance comes from _ccSaldoActual, so it must be set when the client's account is
        ' loaded.
        Dim partesCliente As New List(Of String) From {"Saldo actual: $ " & _ccSaldoActual.ToString("N2")}
        If chkCcFecha IsNot Nothing AndAlso chkCcFecha.Checked Then partesCliente.Add("Del " & dtpCcDesde.Value.ToString("dd/MM/yyyy") & " al " & dtpCcHasta.Value.ToString("dd/MM/yyyy"))
        If cboCcRubro IsNot Nothing AndAlso cboCcRubro.SelectedIndex > 0 Then partesCliente.Add("Rubro: " & cboCcRubro.Text)
        If cboCcProveedor IsNot Nothing AndAlso cboCcProveedor.SelectedIndex > 0 Then partesCliente.Add("Proveedor: " & cboCcProveedor.Text)
        ImprimirDataGridView(dgvCc, "Cuenta corriente — " & _ccClienteNombre, String.Join("   ·   ", partesCliente))
    End Sub

    ' Barra propia de la cuenta corriente: la Fecha (período) y el
    ' Rubro/Proveedor (todos opcionales).
    Private Function CrearBarraFiltrosCc() As Control
        Dim bg As Color = Color.FromArgb(241, 245, 249)
        Dim pnl As New FlowLayoutPanel With {
            .Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True, .BackColor = bg, .Padding = New Padding(8, 2, 8, 6)}
        _ccCargandoFiltros = True
        ' Unlike Ventas, the account opens with no period filter.
        chkCcFecha = New CheckBox With {.Text = "Fecha", .Checked = False, .AutoSize = True, .Margin = New Padding(0, 8, 4, 0), .Font = New Font("Segoe UI", 9.0!)}
        dtpCcDesde = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Width = 104, .Value = Date.Today.AddMonths(-1), .Margin = New Padding(0, 5, 0, 0)}
        dtpCcHasta = New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy", .Width = 104, .Value = Date.Today, .Margin = New Padding(0, 5, 0, 0)}
        cboCcRubro = NuevoComboFiltro(170)
        cboCcProveedor = NuevoComboFiltro(170)
        ' El RUBRO arranca en "Consultorio (servicios)" y se puede pasar a Todos.
        LlenarComboFiltro(cboCcRubro, "SELECT Id, Nombre AS Texto FROM Categorias WHERE Activa=1 ORDER BY Nombre", "Todos", "Consultorio (servicios)", -1)
        LlenarComboFiltro(cboCcProveedor, "SELECT Id, Nombre AS Texto FROM Proveedores WHERE Activo=1 ORDER BY Nombre", "Todos")
        pnl.Controls.Add(chkCcFecha)
        pnl.Controls.Add(dtpCcDesde)
        pnl.Controls.Add(New Label With {.Text = "→", .AutoSize = True, .Margin = New Padding(4, 8, 4, 0)})
        pnl.Controls.Add(dtpCcHasta)
        pnl.Controls.Add(NuevoLabelFiltro("Rubro:"))
        pnl.Controls.Add(cboCcRubro)
        pnl.Controls.Add(NuevoLabelFiltro("Proveedor:"))
        pnl.Controls.Add(cboCcProveedor)
        pnl.Controls.Add(NuevoBotonFiltro("Limpiar", 70, Sub()
                                                             ' The flag stops each reset below from firing its
                                                             ' own CargarCuentaCorriente; the single reload comes
                                                             ' at the end.
                                                             _ccCargandoFiltros = True
                                                             chkCcFecha.Checked = False
                                                             dtpCcDesde.Value = Date.Today.AddMonths(-1)
                                                             dtpCcHasta.Value = Date.Today
                                                             ' Setting SelectedIndex 0 on an empty combo would
                                                             ' throw, hence the Items.Count check.
                                                             If cboCcRubro.Items.Count > 0 Then cboCcRubro.SelectedIndex = 0
                                                             If cboCcProveedor.Items.Count > 0 Then cboCcProveedor.SelectedIndex = 0
                                                             _ccCargandoFiltros = False
                                                             CargarCuentaCorriente()
                                                         End Sub))
        Dim refrescar As EventHandler = Sub(s, e)
                                            If Not _ccCargandoFiltros Then CargarCuentaCorriente()
                                        End Sub
        AddHandler chkCcFecha.CheckedChanged, refrescar
        AddHandler dtpCcDesde.ValueChanged, refrescar
        AddHandler dtpCcHasta.ValueChanged, refrescar
        ' SelectedIndexChanged also fires when the index is set in code, which is why Limpiar and
        ' the build raise _ccCargandoFiltros first.
        AddHandler cboCcRubro.SelectedIndexChanged, refrescar
        AddHandler cboCcProveedor.SelectedIndexChanged, refrescar
        _ccCargandoFiltros = False
        Return pnl
    End Function

End Class
