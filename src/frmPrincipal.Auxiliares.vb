' Helpers for the main form: lazy loading of tab grids, the report screen's date-range and report
' chips, lookup combos, the header logo, cost hiding and filter-bar controls. CargarTodo loads
' only the grid of the visible tab and puts the other grid names in _grillasPendientes; the
' SelectedIndexChanged handler, CargarTabSiPendiente, then loads each one on its first visit. The
' current-account and expenses tabs use the flags _ccPendiente and _gastosPendiente instead.
' Filter combos put Id 0 (or DBNull) on an "all" row; ValorComboFiltro reads the choice back as an
' integer for CondRubroProveedorVenta.
Imports System.Data.SQLite
Imports System.IO

'  VENTAS HELPERS

Partial Public Class frmPrincipal
    Inherits Form

    ' Informes

    ' Doble clic en cuenta corriente: registra un pago (vista general) o abre el comprobante (vista de un cliente)
    Private Sub CcDobleClic(sender As Object, e As DataGridViewCellEventArgs)
        ' Header clicks have RowIndex -1 and are ignored; the action uses the grid's current row.
        If e.RowIndex < 0 OrElse dgvCc.CurrentRow Is Nothing Then Return
        Dim r = dgvCc.CurrentRow
        ' With no client selected, the grid is the general view and each row carries a ClienteId,
        ' so a double click registers a payment for that client; a null or DBNull id does nothing.
        If Not _ccClienteId.HasValue Then
            If dgvCc.Columns.Contains("ClienteId") Then
                Dim cid = r.Cells("ClienteId").Value
                If cid IsNot Nothing AndAlso Not IsDBNull(cid) Then RegistrarPagoCc(Convert.ToInt32(cid))
            End If
        Else
            ' In a single-client view, the Tipo text picks the action: payment rows, including
            ' voided ones, open the payment editor and any other row opens the sale detail;
            ' Comprobante must parse to a positive integer or nothing happens.
            Dim tipo = "" : If dgvCc.Columns.Contains("Tipo") AndAlso r.Cells("Tipo").Value IsNot Nothing Then tipo = Convert.ToString(r.Cells("Tipo").Value)
            Dim compr As Integer = 0
            If dgvCc.Columns.Contains("Comprobante") AndAlso r.Cells("Comprobante").Value IsNot Nothing AndAlso Not IsDBNull(r.Cells("Comprobante").Value) Then Integer.TryParse(Convert.ToString(r.Cells("Comprobante").Value), compr)
            If compr > 0 Then
                If tipo = "Pago" OrElse tipo = "Pago anulado" Then EditarPagoCc(compr) Else VerDetalleVenta(compr)
            End If
        End If
    End Sub

    ' Carga diferida por pestaña: se carga sólo la activa y el resto
    ' se construye en su primer acceso (queda en _grillasPendientes).

    Private Sub InformesGrillaPaint(sender As Object, e As PaintEventArgs)
        ' The paint handler only draws on an empty grid. It centres the message but clamps it to
        ' at least 10 px from the left and 50 px from the top; with a grid 800 wide and text 300
        ' wide, x is 250, while on a grid 200 wide (200-300)/2 = -50, so x becomes 10.
        Dim dgv As DataGridView = DirectCast(sender, DataGridView)
        If dgv.Rows.Count > 0 Then Return
        Dim mensaje As String = "No hay registros para los filtros seleccionados"
        Using fuente As New Font("Segoe UI", 11.0F, FontStyle.Italic)
            Dim tam As SizeF = e.Graphics.MeasureString(mensaje, fuente)
            Dim x As Single = Math.Max(10.0F, (dgv.Width - tam.Width) / 2.0F)
            Dim y As Single = Math.Max(50.0F, (dgv.Height - tam.Height) / 2.0F)
            e.Graphics.DrawString(mensaje, fuente, Brushes.Gray, x, y)
        End Using
    End Sub

    ''' <summary>
    ''' Tag keeps the mode so MarcarRango can compare it; the click lambda captures modo, and the
    ''' button is registered in _chipsRango.
    ''' </summary>
    Private Function CrearBtnRangoFecha(texto As String, modo As Integer) As Button
        Dim btn As New Button() With {.Text = texto, .Tag = modo}
        TemaPribera.EstiloChip(btn, 28)
        AddHandler btn.Click, Sub() AplicarRangoInforme(modo)
        _chipsRango.Add(btn)
        Return btn
    End Function

    ''' <summary>
    ''' Mode 1 is the week to date, 2 the month to date, 3 the whole previous month and 4 the year
    ''' to date; any other mode leaves both ends at today.
    ''' </summary>
    Private Sub AplicarRangoInforme(modo As Integer)
        Dim hoy As Date = Date.Today
        Dim desde As Date = hoy
        Dim hasta As Date = hoy
        Select Case modo
            Case 1
                ' Weeks start on Monday: Sunday (0) gives (0+6) Mod 7 = 6 days back and Wednesday
                ' (3) gives 2 days back.
                desde = hoy.AddDays(-((CInt(hoy.DayOfWeek) + 6) Mod 7))
            Case 2
                desde = New Date(hoy.Year, hoy.Month, 1)
            Case 3
                ' The range runs from the first of the previous month to the day before the first
                ' of this month, so AddMonths and AddDays handle month lengths and the wrap from
                ' January back to December.
                desde = New Date(hoy.Year, hoy.Month, 1).AddMonths(-1)
                hasta = New Date(hoy.Year, hoy.Month, 1).AddDays(-1)
            Case 4
                desde = New Date(hoy.Year, 1, 1)
        End Select

        ' The flag is True only while the checkbox and both pickers are set; Finally lowers it
        ' even if setting a value throws.
        _aplicandoRango = True
        Try
            chkInformeFecha.Checked = True
            dtpInformeDesde.Value = desde
            dtpInformeHasta.Value = hasta
        Finally
            _aplicandoRango = False
        End Try
        ' The order matters: the range chips are marked, the report is reloaded, and only then are
        ' the report chips marked, so they read _tipoInformeCargado as it stands after
        ' CargarInformeVentas.
        MarcarRango(modo)
        CargarInformeVentas()
        MarcarReporteActivo()
    End Sub

    Private Sub MarcarRango(modo As Integer)
        For Each btn As Button In _chipsRango
            TemaPribera.MarcarChip(btn, CInt(btn.Tag) = modo)
        Next
    End Sub

    Private Sub MarcarReporteActivo()
        ' A null loaded type becomes "", which highlights no chip; otherwise Tag is compared
        ' without regard to case.
        Dim actual As String = If(_tipoInformeCargado, "")
        For Each btn As Button In _chipsReporte
            TemaPribera.MarcarChip(btn, actual <> "" AndAlso String.Equals(Convert.ToString(btn.Tag), actual, StringComparison.OrdinalIgnoreCase))
        Next
    End Sub

    Private Sub PrepararComboInforme(combo As ComboBox)
        combo.Dock = DockStyle.Fill
        combo.DropDownStyle = ComboBoxStyle.DropDownList
    End Sub

    Private Sub CargarCombosInforme()
        Dim tipos As New DataTable()
        tipos.Columns.Add("Id", GetType(String))
        tipos.Columns.Add("Texto", GetType(String))
        ' Permisos.Informes is a two-column array holding the id and the display text;
        ' KilosCompras is never offered, and other reports are listed only when PuedeInforme
        ' allows them.
        For i As Integer = 0 To Permisos.Informes.GetLength(0) - 1
            Dim id As String = Permisos.Informes(i, 0)
            If id <> "KilosCompras" AndAlso Permisos.PuedeInforme(id) Then
                tipos.Rows.Add(id, Permisos.Informes(i, 1))
            End If
        Next
        cboInformeTipo.DataSource = tipos
        cboInformeTipo.ValueMember = "Id"
        cboInformeTipo.DisplayMember = "Texto"

        CargarComboInforme(cboInformeSucursal, BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Sucursales WHERE Activa=1 ORDER BY Id"), True)
        ' Loading the service types is guarded on its own, so a failure there leaves that combo as
        ' it was while the other combos still load.
        Try
            CargarComboInforme(cboInformeTipoServ, BaseDatos.ObtenerTabla("SELECT Nombre AS Id, Nombre AS Texto FROM TiposServicio WHERE Activo=1 ORDER BY Nombre"), True)
        Catch
        End Try
        ' The text is built as "Apellido, Nombre" with + concatenation.
        CargarComboInforme(cboInformeCliente, BaseDatos.ObtenerTabla("SELECT Id, Apellido + ', ' + Nombre AS Texto FROM Clientes WHERE Activo=1 ORDER BY Apellido, Nombre"), True)
        CargarComboInforme(cboInformeRubro, BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Categorias WHERE Activa=1 ORDER BY Nombre"), True)
        CargarComboInforme(cboInformeProveedor, BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Proveedores WHERE Activo=1 ORDER BY Nombre"), True)
        ' Payment forms come from the distinct non-empty values already stored in Ventas.
        CargarComboInforme(cboInformePrecio, BaseDatos.ObtenerTabla("SELECT DISTINCT FormaPago AS Id, FormaPago AS Texto FROM Ventas WHERE FormaPago IS NOT NULL AND FormaPago<>'' ORDER BY FormaPago"), True)
    End Sub

    Private Sub CargarComboInforme(combo As ComboBox, datos As DataTable, permiteTodos As Boolean)
        If permiteTodos Then
            Dim fila As DataRow = datos.NewRow()
            fila("Id") = DBNull.Value
            fila("Texto") = "Todos"
            datos.Rows.InsertAt(fila, 0)
        End If
        combo.DataSource = datos
        combo.ValueMember = "Id"
        combo.DisplayMember = "Texto"
    End Sub

    Private Sub CargarTodo()
        ' _tabsEnganchadas makes sure the tab handler is attached only once, however many times
        ' CargarTodo runs.
        If Not _tabsEnganchadas Then
            AddHandler tabs.SelectedIndexChanged, Sub() CargarTabSiPendiente()
            _tabsEnganchadas = True
        End If

        ' Pestaña activa primero (lo que el usuario va a ver al instante)
        Dim seleccionado As String = If(tabs.SelectedTab Is Nothing, "", tabs.SelectedTab.Text)
        Dim fallos As New List(Of String)
        ' Grid keys must equal the tab captions. Only the matching grid loads now; a grid whose
        ' load fails is collected for the warning and is not added to the pending set.
        For Each kv In grillas
            If kv.Key = seleccionado Then
                Try
                    CargarGrilla(kv.Key, kv.Value.Tag)
                    _grillasPendientes.Remove(kv.Key)
                Catch
                    fallos.Add(kv.Key)
                End Try
            Else
                _grillasPendientes.Add(kv.Key)
            End If
        Next

        ' Failures in the logo or the summary are swallowed and do not block the rest.
        Try : CargarLogoEncabezado() : Catch : End Try
        Try : CargarResumen() : Catch : End Try

        ' CC y Gastos se difieren hasta que el usuario entre a su pestaña.
        If seleccionado = "Cuenta corriente" Then
            Try
                If dgvCc IsNot Nothing Then CargarCuentaCorriente()
            Catch
            End Try
            _ccPendiente = False
        Else
            _ccPendiente = True
        End If

        If seleccionado = "Caja / Gastos" Then
            Try
                If dgvGastos IsNot Nothing Then CargarGastosDia()
            Catch
            End Try
            _gastosPendiente = False
        Else
            _gastosPendiente = True
        End If

        ' All failed grids are reported together in one warning.
        If fallos.Count > 0 Then
            MessageBox.Show("No se pudieron cargar algunas listas (posible demora o conexión lenta):" & vbCrLf & String.Join(", ", fallos) & vbCrLf & vbCrLf & "Podés tocar Actualizar en esas pestañas para reintentar.", "PRIBERA", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub CargarTabSiPendiente()
        If tabs.SelectedTab Is Nothing Then Return
        Dim t = tabs.SelectedTab.Text

        ' The name is removed before loading, so a failed load is not retried on later visits; the
        ' user has to press Actualizar.
        If _grillasPendientes.Contains(t) AndAlso grillas.ContainsKey(t) Then
            _grillasPendientes.Remove(t)
            ' The previous cursor is saved and restored in Finally, whatever the outcome.
            Dim cur = Cursor.Current
            Cursor.Current = Cursors.WaitCursor
            Try
                CargarGrilla(t, grillas(t).Tag)
            Catch ex As Exception
                MessageBox.Show("No se pudo cargar " & t & ": " & ex.Message & vbCrLf & "Tocá Actualizar para reintentar.", "PRIBERA", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                Cursor.Current = cur
            End Try
        End If

        ' The flag makes this a one-time load on the first visit; later refreshes must come from
        ' elsewhere.
        If t = "Cuenta corriente" AndAlso _ccPendiente Then
            _ccPendiente = False
            Try
                If dgvCc IsNot Nothing Then CargarCuentaCorriente()
            Catch
            End Try
        End If

        If t = "Caja / Gastos" AndAlso _gastosPendiente Then
            _gastosPendiente = False
            Try
                If dgvGastos IsNot Nothing Then CargarGastosDia()
            Catch
            End Try
        End If
    End Sub

    Private Sub CargarLogoEncabezado()
        Try
            ' The first configuration row by Id is used; a missing column, a null value, bytes
            ' that cannot be decoded or any exception all fall through to the VX badge.
            Dim dt = BaseDatos.ObtenerTabla("SELECT TOP 1 Logo FROM ConfiguracionEmpresa ORDER BY Id")
            If dt.Rows.Count > 0 AndAlso dt.Columns.Contains("Logo") AndAlso Not IsDBNull(dt.Rows(0)("Logo")) Then
                Dim img As Image = ImagenDesdeBytes(CType(dt.Rows(0)("Logo"), Byte()))
                If img IsNot Nothing Then
                    ' The old image is disposed before it is replaced, on both the logo path and
                    ' the badge path.
                    If picLogoEncabezado.Image IsNot Nothing Then picLogoEncabezado.Image.Dispose()
                    picLogoEncabezado.Image = img
                    Return
                End If
            End If
        Catch
        End Try
        If picLogoEncabezado.Image IsNot Nothing Then picLogoEncabezado.Image.Dispose()
        ' Sin logo cargado se muestra el distintivo VX
        picLogoEncabezado.Image = CrearBadgeVX()
    End Sub

    Private Sub AplicarIconoBoton(btn As Button, icono As String, color As Color)
        btn.Image = CrearIconoMenu(icono, color)
        btn.ImageAlign = ContentAlignment.MiddleLeft
        btn.TextAlign = ContentAlignment.MiddleLeft
        btn.TextImageRelation = TextImageRelation.ImageBeforeText
        btn.Padding = New Padding(4, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Draws a 62×88 green bitmap with a white "VX" centred in it; the caller owns the bitmap.
    ''' </summary>
    Private Function CrearBadgeVX() As Bitmap
        Dim bmp As New Bitmap(62, 88)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
            g.Clear(Color.FromArgb(29, 158, 117))
            Using fuente As Font = New Font("Segoe UI Black", 18.0F, FontStyle.Bold)
                Dim formato As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                g.DrawString("VX", fuente, Brushes.White, New RectangleF(0.0F, 0.0F, 62.0F, 88.0F), formato)
            End Using
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Returns Nothing for empty or undecodable bytes. GDI+ images from Image.FromStream need their
    ''' stream to stay open, so the image is copied into a new Bitmap before the stream is disposed.
    ''' </summary>
    Private Function ImagenDesdeBytes(bytes As Byte()) As Image
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
        Try
            Using ms As New MemoryStream(bytes)
                Using img As Image = Image.FromStream(ms)
                    Return New Bitmap(img)
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function VerCostosEnVentas() As Boolean
        Return Permisos.PuedeVerCostos()
    End Function

    Private Shared Function CostosEnResumenArriba() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Columns listed in ColumnasDeCosto are hidden only when they exist; this method never makes
    ''' them visible again.
    ''' </summary>
    Private Sub OcultarCostosSiNoCorresponde(grilla As DataGridView)
        If grilla Is Nothing OrElse VerCostosEnVentas() Then Return
        For Each col As String In ColumnasDeCosto
            If grilla.Columns.Contains(col) Then grilla.Columns(col).Visible = False
        Next
    End Sub

    ''' <summary>
    ''' Segments split on '|' whose lowercase text contains "costo", "margen" or "ganancia" are
    ''' dropped and the rest are rejoined with five spaces before '|'. For example, "Total: 100 |
    ''' Costo: 60 | Items: 3" becomes "Total: 100     | Items: 3".
    ''' </summary>
    Private Shared Function QuitarCostosDeTexto(texto As String) As String
        If String.IsNullOrEmpty(texto) OrElse VerCostosEnVentas() Then Return texto
        Dim partes As New List(Of String)
        For Each parte As String In texto.Split("|"c)
            Dim minus As String = parte.ToLowerInvariant()
            If Not minus.Contains("costo") AndAlso Not minus.Contains("margen") AndAlso Not minus.Contains("ganancia") Then
                partes.Add(parte.TrimEnd())
            End If
        Next
        Return String.Join("     |", partes)
    End Function

    ''' <summary>
    ''' Each cell of a row whose Estado is "Devolución" (case-insensitive) is formatted, so the
    ''' whole row turns red, and its selection colours are reversed.
    ''' </summary>
    Private Sub ResaltarNotaCredito(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim dgv As DataGridView = TryCast(sender, DataGridView)
        If dgv Is Nothing OrElse e.RowIndex < 0 OrElse Not dgv.Columns.Contains("Estado") Then Return
        Dim estado As Object = dgv.Rows(e.RowIndex).Cells("Estado").Value
        If estado IsNot Nothing AndAlso Not IsDBNull(estado) AndAlso String.Equals(Convert.ToString(estado), "Devolución", StringComparison.OrdinalIgnoreCase) Then
            e.CellStyle.ForeColor = Color.FromArgb(185, 28, 28)
            e.CellStyle.BackColor = Color.FromArgb(254, 242, 242)
            e.CellStyle.SelectionForeColor = Color.White
            e.CellStyle.SelectionBackColor = Color.FromArgb(185, 28, 28)
        End If
    End Sub

    ''' <summary>
    ''' Row 0 has Id 0 as the "all" entry, and an optional extra row with extraId comes second. The
    ''' query must return Id and Texto columns; if it fails, only these first rows remain. The
    ''' members are set before DataSource is bound.
    ''' </summary>
    Private Sub LlenarComboFiltro(cbo As ComboBox, sql As String, textoTodos As String, Optional extraTexto As String = Nothing, Optional extraId As Integer = 0)
        Dim tabla As New DataTable()
        tabla.Columns.Add("Id", GetType(Integer))
        tabla.Columns.Add("Texto", GetType(String))
        tabla.Rows.Add(0, textoTodos)
        If extraTexto IsNot Nothing Then
            tabla.Rows.Add(extraId, extraTexto)
        End If
        Try
            Dim datos As DataTable = BaseDatos.ObtenerTabla(sql)
            For Each fila As DataRow In datos.Rows
                tabla.Rows.Add(Convert.ToInt32(fila("Id")), Convert.ToString(fila("Texto")))
            Next
        Catch
        End Try
        cbo.DisplayMember = "Texto"
        cbo.ValueMember = "Id"
        cbo.DataSource = tabla
    End Sub

    Private Shared Function ValorComboFiltro(cbo As ComboBox) As Integer
        ' Returns 0 for no combo, no selection, DBNull, a DataRowView (seen when the value member
        ' is not yet applied) or text that is not an integer.
        If cbo Is Nothing OrElse cbo.SelectedValue Is Nothing OrElse IsDBNull(cbo.SelectedValue) OrElse TypeOf cbo.SelectedValue Is DataRowView Then Return 0
        Dim valor As Integer
        If Integer.TryParse(Convert.ToString(cbo.SelectedValue), valor) Then Return valor
        Return 0
    End Function

    ''' <summary>
    ''' Each condition is an EXISTS on the sale aliased as v, so the calling query must use that
    ''' alias. idRubro -1 means sales with any service line, and the ids are concatenated as
    ''' integers. The category and supplier conditions are independent, so different detail lines
    ''' can satisfy each one.
    ''' </summary>
    Private Shared Function CondRubroProveedorVenta(idRubro As Integer, idProveedor As Integer) As List(Of String)
        Dim conds As New List(Of String)
        If idRubro > 0 Then
            conds.Add("EXISTS (SELECT 1 FROM DetalleVentas dx INNER JOIN Productos px ON px.Id=dx.ProductoId WHERE dx.VentaId=v.Id AND px.CategoriaId=" & idRubro & ")")
        End If
        If idRubro = -1 Then
            conds.Add("EXISTS (SELECT 1 FROM DetalleVentas dx WHERE dx.VentaId=v.Id AND dx.ServicioId IS NOT NULL)")
        End If
        If idProveedor > 0 Then
            conds.Add("EXISTS (SELECT 1 FROM DetalleVentas dx INNER JOIN Productos px ON px.Id=dx.ProductoId WHERE dx.VentaId=v.Id AND px.ProveedorId=" & idProveedor & ")")
        End If
        Return conds
    End Function

    Private Function NuevoLabelFiltro(texto As String) As Label
        Return New Label() With {.Text = texto, .AutoSize = True, .Margin = New Padding(12, 9, 4, 0), .ForeColor = Color.FromArgb(71, 85, 105), .Font = New Font("Segoe UI", 9.0F)}
    End Function

    Private Function NuevoComboFiltro(ancho As Integer) As ComboBox
        Return New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = ancho, .Margin = New Padding(0, 5, 0, 0), .Font = New Font("Segoe UI", 9.0F)}
    End Function

    Private Function NuevoBotonFiltro(texto As String, ancho As Integer, accion As Action) As Button
        Dim btn As New Button() With {.Text = texto, .Width = ancho, .Height = 26, .Margin = New Padding(6, 4, 0, 0), .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = Color.FromArgb(71, 85, 105), .Font = New Font("Segoe UI", 8.5F), .Cursor = Cursors.Hand}
        ' The width grows to fit the text plus 52 px: text 100 px wide with ancho 120 gives 152.
        btn.Width = Math.Max(ancho, TextRenderer.MeasureText(texto, btn.Font).Width + 52)
        btn.FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225)
        AddHandler btn.Click, Sub() accion()
        Return btn
    End Function

End Class
