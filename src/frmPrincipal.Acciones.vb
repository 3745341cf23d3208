' Helpers for the main form that draw bordered invoice rows for printing, read DataRow values with
' fallbacks, refresh the dashboard counters and manage tabs, dialogs, backup, exit, grid styling
' and the edit or delete flow for the selected record. Dashboard data comes from scalar queries
' through BaseDatos and is written into three sets of labels. Modal dialogs and successful
' deletions both end in CargarTodo, so the screen reloads after any change. Deletion of categories
' and suppliers goes through their own validation before EliminarEntidad, and every other entity
' gets a generic yes/no confirmation.
Imports System.Data.SQLite
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Draws the four cells side by side at a fixed 25 px height, each starting where the previous
    ''' one ends. With x=50, colDesc=200, colCant=60 and colPrecio=80, the quantity cell starts at
    ''' 250, the price cell at 310 and the subtotal cell at 390.
    ''' </summary>
    Private Sub DibujarFilaFactura(g As Graphics, desc As String, cant As Decimal, precio As Decimal, subtotal As Decimal, x As Integer, y As Integer, colDesc As Integer, colCant As Integer, colPrecio As Integer, colSub As Integer, lapiz As Pen, fuente As Font)
        DibujarCelda(g, desc, fuente, x, y, colDesc, 25, lapiz)
        DibujarCelda(g, cant.ToString("N2"), fuente, x + colDesc, y, colCant, 25, lapiz)
        DibujarCelda(g, "$ " & precio.ToString("N2"), fuente, x + colDesc + colCant, y, colPrecio, 25, lapiz)
        DibujarCelda(g, "$ " & subtotal.ToString("N2"), fuente, x + colDesc + colCant + colPrecio, y, colSub, 25, lapiz)
    End Sub
    ''' <summary>
    ''' Draws the border first, then the text inside a rectangle inset 4 px from the left and 5 px
    ''' from the top and 8 px narrower and shorter, so the text stays inside the border. With
    ''' alto=25 the text area is 17 px tall.
    ''' </summary>
    Private Sub DibujarCelda(g As Graphics, texto As String, fuente As Font, x As Integer, y As Integer, ancho As Integer, alto As Integer, lapiz As Pen)
        g.DrawRectangle(lapiz, x, y, ancho, alto)
        g.DrawString(texto, fuente, Brushes.Black, New RectangleF(x + 4, y + 5, ancho - 8, alto - 8))
    End Sub
    ''' <summary>
    ''' Returns the default when the row, its table or the column is missing. Otherwise
    ''' Controles.ValorTexto gets the same default.
    ''' </summary>
    Private Function ValorFila(row As DataRow, columna As String, Optional valorPorDefecto As String = "") As String
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(columna) Then Return valorPorDefecto
        Return Controles.ValorTexto(row(columna), valorPorDefecto)
    End Function
    ''' <summary>
    ''' A missing column or a DBNull yields 0. Any other value goes through Convert.ToDecimal, which
    ''' throws if the value is not numeric.
    ''' </summary>
    Private Function DecimalFila(row As DataRow, columna As String) As Decimal
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(columna) Then Return 0D
        If row(columna) Is DBNull.Value Then Return 0D
        Return Convert.ToDecimal(row(columna))
    End Function
    ''' <summary>
    ''' Missing or null dates become an empty string, and other values are shown day first with a
    ''' 24-hour time.
    ''' </summary>
    Private Function FechaFila(row As DataRow, columna As String) As String
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(columna) OrElse row(columna) Is DBNull.Value Then Return ""
        Return Convert.ToDateTime(row(columna)).ToString("dd/MM/yyyy HH:mm")
    End Function
    ''' <summary>
    ''' Runs five COUNT queries and reads today's sales and the license limit, then writes the same
    ''' figures to the summary, home and header labels. Products that are already expired also count
    ''' as "por vencer", because the filter is any date up to 30 days ahead. Likewise, overdue
    ''' pending reminders count as upcoming.
    ''' </summary>
    Private Sub CargarResumen()
        Dim turnos = Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM Turnos WHERE CAST(Inicio AS DATE)=CAST(GETDATE() AS DATE) AND Estado <> 'Cancelado'"))
        Dim stockBajo = Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM Productos WHERE Activo=1 AND StockActual <= StockMinimo"))
        Dim vencProd = Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM Productos WHERE Activo=1 AND TieneVencimiento=1 AND FechaVencimiento IS NOT NULL AND FechaVencimiento <= DATEADD(DAY, 30, GETDATE())"))
        Dim recordatorios = Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM Recordatorios WHERE Estado='Pendiente' AND FechaProgramada <= DATEADD(DAY, 7, GETDATE())"))
        Dim turnosActivos = Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM Turnos WHERE Estado IN ('Pendiente','Confirmado','En curso')"))
        Dim ventasHoy = VentasDeHoy()
        ' InvariantCulture makes the "/" in the pattern come out literally, whatever the machine's
        ' date separator is.
        Dim limiteLic = Convert.ToDateTime(LicenciaService.ObtenerEstado().FechaLimite).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        lblResumen.Text = $"Turnos: {turnos}   Stock: {stockBajo}   Recordatorios: {recordatorios}   Ventas: $ {ventasHoy:N2}   Lic: {limiteLic}"
        lblAlertas.Text = $"Stock a revisar: {stockBajo}   Productos por vencer (30 días): {vencProd}   Turnos activos: {turnosActivos}   Recordatorios próximos: {recordatorios}"
        ' The expiry grid is refreshed only once it has been created.
        If dgvVenc IsNot Nothing Then CargarVencimientos()
        lblHomeTurnos.Text = String.Format("{0:N0}", turnos)
        lblHomeStock.Text = String.Format("{0:N0}", stockBajo)
        lblHomeRecordatorios.Text = String.Format("{0:N0}", recordatorios)
        lblHomeVentas.Text = String.Format("$ {0:N2}", ventasHoy)
        lblHeaderTurnos.Text = String.Format("{0:N0}", turnos)
        lblHeaderStock.Text = String.Format("{0:N0}", stockBajo)
        lblHeaderRecordatorios.Text = String.Format("{0:N0}", recordatorios)
        lblHeaderVentas.Text = String.Format("$ {0:N2}", ventasHoy)
    End Sub
    Private Sub ActualizarFecha()
        lblFecha.Text = Date.Now.ToString("dd/MM/yyyy HH:mm")
    End Sub
    ''' <summary>
    ''' Tabs are matched by their visible caption and the first match wins. An unknown name leaves
    ''' the selection unchanged.
    ''' </summary>
    Private Sub SeleccionarTab(nombre As String)
        For Each page As TabPage In tabs.TabPages
            If page.Text = nombre Then
                tabs.SelectedTab = page
                ActualizarNavActiva(nombre)
                ' A calendar tab reached from the menu, a pill or a notice shows its calendar again.
                If panelCalendarioAgenda.ContainsKey(nombre) Then EjecutarBusquedaAvanzada(nombre, "", "")
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' The Using block disposes the dialog once it closes. CargarTodo runs whatever the dialog
    ''' returned, so an edit saved inside it shows up at once.
    ''' </summary>
    Private Sub MostrarDialogo(frm As Form)
        Using frm
            Controles.AdaptarPantalla(frm)
            frm.ShowDialog(Me)
        End Using
        CargarTodo()
    End Sub
    ''' <summary>
    ''' Creating the default folder under Documents is best effort. If that fails the error is
    ''' ignored and the dialog still opens. Cancelling skips the backup, and backup errors appear in
    ''' a message box instead of propagating.
    ''' </summary>
    Private Sub EjecutarBackup()
        Using dialog As New FolderBrowserDialog()
            dialog.Description = "Elegí la carpeta donde guardar el backup"
            dialog.ShowNewFolderButton = True
            Dim carpetaPorDefecto As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "JalnoLin_Backup")
            Try
                If Not IO.Directory.Exists(carpetaPorDefecto) Then IO.Directory.CreateDirectory(carpetaPorDefecto)
            Catch
            End Try
            dialog.SelectedPath = carpetaPorDefecto
            If dialog.ShowDialog() <> DialogResult.OK Then Exit Sub
            Try
                BaseDatos.HacerBackup(dialog.SelectedPath)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Backup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub
    Private Sub Salir()
        If MessageBox.Show("¿Querés cerrar el sistema?", "Salir", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ' The flag is set before Application.Exit starts closing the forms, so it is already
            ' true while they close.
            cerrarRealmente = True
            ' The tray icon is hidden explicitly so it does not stay in the notification area
            ' after exit.
            trayIcon.Visible = False
            Application.Exit()
        End If
    End Sub
    Private Sub EstiloGrillaPetShop(grilla As DataGridView)
        Dim azulPribera As Color = Color.FromArgb(12, 43, 94)
        Dim grisBorde As Color = Color.FromArgb(226, 232, 240)
        grilla.BackgroundColor = Color.White
        grilla.BorderStyle = BorderStyle.None
        grilla.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        grilla.GridColor = grisBorde
        grilla.RowHeadersVisible = False
        ' Without disabling visual styles, the custom header colors and font would not apply.
        grilla.EnableHeadersVisualStyles = False
        grilla.ColumnHeadersDefaultCellStyle.BackColor = azulPribera
        ' The header selection colors match the normal ones, so clicking a header does not
        ' highlight it.
        grilla.ColumnHeadersDefaultCellStyle.SelectionBackColor = azulPribera
        grilla.ColumnHeadersDefaultCellStyle.SelectionForeColor = Color.White
        grilla.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        grilla.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9.5!, FontStyle.Bold)
        grilla.ColumnHeadersDefaultCellStyle.Padding = New Padding(8, 0, 0, 0)
        grilla.ColumnHeadersHeight = 38
        grilla.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
        grilla.DefaultCellStyle.Padding = New Padding(8, 4, 8, 4)
        grilla.DefaultCellStyle.Font = New Font("Segoe UI", 9.5!)
        grilla.RowTemplate.Height = 38
        grilla.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 250, 253)
        grilla.DefaultCellStyle.SelectionBackColor = Color.FromArgb(227, 244, 250)
        grilla.DefaultCellStyle.SelectionForeColor = azulPribera
    End Sub
    ''' <summary>
    ''' Cell formatting handler that tints every cell of a row from that row's AlertaVisual value.
    ''' Grids without that column and the header row (index -1) are left alone. Values other than
    ''' Rojo, Amarillo or Verde keep the default background.
    ''' </summary>
    Private Sub FormatearStock(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        Dim grilla As DataGridView = CType(sender, DataGridView)
        If Not grilla.Columns.Contains("AlertaVisual") OrElse e.RowIndex < 0 Then Exit Sub
        Dim alerta As String = Convert.ToString(grilla.Rows(e.RowIndex).Cells("AlertaVisual").Value)
        If alerta = "Rojo" Then
            e.CellStyle.BackColor = Color.FromArgb(255, 232, 232)
        ElseIf alerta = "Amarillo" Then
            e.CellStyle.BackColor = Color.FromArgb(255, 248, 218)
        ElseIf alerta = "Verde" Then
            e.CellStyle.BackColor = Color.FromArgb(232, 248, 239)
        End If
    End Sub
    ''' <summary>
    ''' An id of zero or less means nothing is selected. The tab name is mapped to its entity
    ''' through entidades before the edit form opens.
    ''' </summary>
    Private Sub AbrirAbmSeleccionado(nombreTab As String)
        Dim id As Integer = IdSeleccionado(nombreTab)
        If id <= 0 Then
            MessageBox.Show("Seleccioná un registro para editar.", "PRIBERA", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        AbrirAbm(entidades(nombreTab), id)
    End Sub
    ''' <summary>
    ''' Categories and suppliers use their own validation and never see the generic confirmation.
    ''' CargarTodo runs only after EliminarEntidad succeeds, and a failure is reported under the
    ''' entity's name.
    ''' </summary>
    Private Sub EliminarSeleccionado(nombreTab As String)
        Dim id As Integer = IdSeleccionado(nombreTab)
        If id <= 0 Then
            MessageBox.Show("Seleccioná un registro para eliminar.", "PRIBERA", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim entidad As String = entidades(nombreTab)
        If entidad = "Proveedores" Then
            If Not ValidarEliminarProveedor(id) Then Exit Sub
        ElseIf entidad = "Categorias" Then
            If Not ValidarEliminarRubro(id) Then Exit Sub
        ElseIf MessageBox.Show("¿Confirmás la baja del registro seleccionado?", entidad, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Exit Sub
        End If
        Try
            EliminarEntidad(entidad, id)
            CargarTodo()
        Catch ex As Exception
            MessageBox.Show(ex.Message, entidad, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Asks for confirmation to deactivate a category and warns when active products still use it.
    ''' Any query error is swallowed and leaves the count at 0, so the user then gets only the plain
    ''' confirmation, with an empty name if the lookup failed.
    ''' </summary>
    Private Function ValidarEliminarRubro(rubroId As Integer) As Boolean
        Dim nombre As String = ""
        Dim tienen As Integer = 0
        Dim ejemplos As New List(Of String)()
        Try
            Dim nombreObj As Object = BaseDatos.ObtenerValor("SELECT Nombre FROM Categorias WHERE Id=@Id", BaseDatos.Param("@Id", rubroId))
            If nombreObj IsNot Nothing AndAlso Not IsDBNull(nombreObj) Then nombre = Convert.ToString(nombreObj)
            Dim cantidadObj As Object = BaseDatos.ObtenerValor("SELECT COUNT(*) FROM Productos WHERE CategoriaId=@Id AND Activo=1", BaseDatos.Param("@Id", rubroId))
            If cantidadObj IsNot Nothing AndAlso Not IsDBNull(cantidadObj) Then tienen = Convert.ToInt32(cantidadObj)
            If tienen > 0 Then
                ' At most ten product descriptions are listed as examples, in alphabetical order.
                Dim tabla As DataTable = BaseDatos.ObtenerTabla("SELECT TOP 10 Descripcion FROM Productos WHERE CategoriaId=@Id AND Activo=1 ORDER BY Descripcion", BaseDatos.Param("@Id", rubroId))
                For Each fila As DataRow In tabla.Rows : ejemplos.Add("   • " & Convert.ToString(fila("Descripcion"))) : Next
            End If
        Catch
        End Try
        If tienen = 0 Then
            Return MessageBox.Show("¿Confirmás la baja del rubro """ & nombre & """?", "Rubros", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
        End If
        ' With 13 active products, the message lists ten and adds "… y 3 más.". With exactly one
        ' product, the wording becomes singular.
        Dim msg As String = "El rubro """ & nombre & """ tiene " & tienen.ToString("N0") & If(tienen = 1, " producto cargado:", " productos cargados:") & vbCrLf & vbCrLf &
            String.Join(vbCrLf, ejemplos) &
            If(tienen > ejemplos.Count, vbCrLf & "   … y " & (tienen - ejemplos.Count).ToString("N0") & " más.", "") & vbCrLf & vbCrLf &
            "Si lo das de baja, esos productos van a quedar con un rubro inactivo: no va a aparecer para elegir en la ficha del producto ni en los filtros." & vbCrLf &
            "Conviene pasarlos a otro rubro antes." & vbCrLf & vbCrLf &
            "¿Dar de baja el rubro igual?"
        ' Button2 makes "No" the default, so pressing Enter does not confirm the risky
        ' deactivation.
        Return MessageBox.Show(msg, "Rubro con productos", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function
End Class
