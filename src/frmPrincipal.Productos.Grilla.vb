' Builds and styles the main form's product, order and schedule grids, and supplies the suggestion
' lists for product search. FormatearGrillaProductos adds a "_Sel" checkbox column, makes every
' other column read-only and hooks three handlers. A header click toggles all checks, a
' dirty-state change commits a check at once, and cell formatting colours rows from the hidden
' AlertaVisual value and shows Peso as grams or kilograms. EliminarProductosSeleccionados reads
' those checks, confirms, deletes by Id and reloads. Order grids get date and money formats, and
' each row is coloured from Estado and the Agenda date.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Data.SQLite

Partial Public Class frmPrincipal
    Inherits Form

    ''' <summary>
    ''' Returns up to 200 values in one "Texto" column for the chosen search mode. An unknown or
    ''' null mode returns an empty table with that column and runs no query.
    ''' </summary>
    Private Function OpcionesBusquedaProductoPrincipal(ByVal buscarPor As String) As DataTable
        Dim resultado As New DataTable()
        resultado.Columns.Add("Texto", GetType(String))

        ' SQL expression for the trimmed text after the first " - " in Descripcion, or '' when
        ' there is none. For example, "Alimento - Labrador" yields "Labrador"; the +3 skips the
        ' three characters of the separator.
        Dim expresionRaza As String =
            "CASE WHEN CHARINDEX(' - ', p.Descripcion)>0 " &
            "THEN LTRIM(RTRIM(SUBSTRING(p.Descripcion, CHARINDEX(' - ', p.Descripcion)+3, LEN(p.Descripcion)))) " &
            "ELSE '' END"

        Dim sql As String = ""

        ' Null counts as empty, and matching ignores case and surrounding spaces, so " Raza "
        ' selects the breed list.
        Select Case (If(buscarPor, "")).Trim().ToLowerInvariant()

            Case "raza"
                ' The inner DISTINCT removes repeated breeds before empty ones are dropped and the
                ' first 200 are taken in alphabetical order.
                sql = "SELECT TOP 200 Raza AS Texto FROM " &
                      "(SELECT DISTINCT " & expresionRaza & " AS Raza FROM Productos p WHERE p.Activo=1) q " &
                      "WHERE Raza<>'' ORDER BY Raza"

            Case "producto"
                ' There is no DISTINCT here, so two active products with the same description both
                ' appear.
                sql = "SELECT TOP 200 p.Descripcion AS Texto FROM Productos p WHERE p.Activo=1 ORDER BY p.Descripcion"

            Case "codigo"
                sql = "SELECT TOP 200 p.Codigo AS Texto FROM Productos p WHERE p.Activo=1 AND p.Codigo<>'' ORDER BY p.Codigo"

            Case "proveedor"
                ' DISTINCT is needed because many products share one supplier; the inner join
                ' lists only suppliers that have active products.
                sql = "SELECT DISTINCT TOP 200 pr.Nombre AS Texto FROM Productos p " &
                      "INNER JOIN Proveedores pr ON pr.Id=p.ProveedorId " &
                      "WHERE p.Activo=1 AND pr.Nombre<>'' ORDER BY pr.Nombre"

            Case "rubro"
                sql = "SELECT DISTINCT TOP 200 c.Nombre AS Texto FROM Productos p " &
                      "INNER JOIN Categorias c ON c.Id=p.CategoriaId " &
                      "WHERE p.Activo=1 AND c.Nombre<>'' ORDER BY c.Nombre"

            Case Else
                Return resultado
        End Select

        Return BaseDatos.ObtenerTabla(sql)
    End Function

    ''' <summary>
    ''' Selects and scrolls to the row whose Id equals productoId in the grid registered under
    ''' nombreGrilla. Nothing changes when the grid, its Id column or a matching row is absent.
    ''' </summary>
    Private Sub SeleccionarProductoEnGrilla(ByVal nombreGrilla As String, ByVal productoId As Integer)
        If Not grillas.ContainsKey(nombreGrilla) Then Return
        Dim grilla = grillas(nombreGrilla)
        If grilla Is Nothing OrElse Not grilla.Columns.Contains("Id") Then Return

        For Each row As DataGridViewRow In grilla.Rows
            ' The placeholder row for new entries holds no product, so it is skipped.
            If row.IsNewRow Then Continue For
            If Convert.ToInt32(row.Cells("Id").Value) = productoId Then
                row.Selected = True
                ' This lookup expects a "Descripcion producto" column in the grid.
                grilla.CurrentCell = row.Cells("Descripcion producto")
                grilla.FirstDisplayedScrollingRowIndex = Math.Max(0, row.Index)
                ' Only the first matching row is selected.
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Can run again on the same grid: the checkbox column is inserted once, and each handler is
    ''' removed before being added so it is attached only once.
    ''' </summary>
    Private Sub FormatearGrillaProductos(ByVal grilla As DataGridView)
        grilla.ReadOnly = False

        ' On later calls the existing "_Sel" column is kept, so the column and its two handlers
        ' are not added twice.
        If Not grilla.Columns.Contains("_Sel") Then
            Dim colSel As New DataGridViewCheckBoxColumn()
            colSel.Name = "_Sel"
            colSel.HeaderText = "✓"
            colSel.Width = 34
            colSel.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            colSel.FillWeight = 1
            colSel.ReadOnly = False
            colSel.ToolTipText = "Clic en cabecera: seleccionar / quitar todos"
            grilla.Columns.Insert(0, colSel)

            RemoveHandler grilla.ColumnHeaderMouseClick, AddressOf GrillaProductosHeaderClick
            AddHandler grilla.ColumnHeaderMouseClick, AddressOf GrillaProductosHeaderClick

            RemoveHandler grilla.CurrentCellDirtyStateChanged, AddressOf GrillaProductosDirty
            AddHandler grilla.CurrentCellDirtyStateChanged, AddressOf GrillaProductosDirty
        End If

        ' The grid itself stays editable so the checkbox can be ticked, while this loop locks
        ' every other column.
        For Each col As DataGridViewColumn In grilla.Columns
            col.ReadOnly = (col.Name <> "_Sel")
        Next

        If grilla.Columns.Contains("Id") Then grilla.Columns("Id").Visible = False
        If grilla.Columns.Contains("Codigo") Then grilla.Columns("Codigo").Visible = False

        For Each nombreMoneda As String In {"Costo sin IVA", "Costo con Acuerdo"}
            If grilla.Columns.Contains(nombreMoneda) Then grilla.Columns(nombreMoneda).DefaultCellStyle.Format = "N2"
        Next

        ' Columns named after active branches get two decimals, right alignment, green text and a
        ' narrower fill weight.
        For Each nombreSucursal As String In NombresSucursalesActivas()
            If grilla.Columns.Contains(nombreSucursal) Then
                grilla.Columns(nombreSucursal).DefaultCellStyle.Format = "N2"
                grilla.Columns(nombreSucursal).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                grilla.Columns(nombreSucursal).DefaultCellStyle.ForeColor = Color.FromArgb(22, 101, 52)
                grilla.Columns(nombreSucursal).FillWeight = 90
            End If
        Next

        For Each nombreAcuerdo As String In NombresAcuerdosActivos()
            If grilla.Columns.Contains(nombreAcuerdo) Then
                grilla.Columns(nombreAcuerdo).DefaultCellStyle.Format = "N2"
                grilla.Columns(nombreAcuerdo).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next

        ' This sits outside the one-time block so it runs on every call, and removing first keeps
        ' a single subscription.
        RemoveHandler grilla.CellFormatting, AddressOf GrillaProductosCellFormatting
        AddHandler grilla.CellFormatting, AddressOf GrillaProductosCellFormatting

        ' AlertaVisual is hidden from view but is still read by AplicarColorAlertaProducto to
        ' colour each row.
        If grilla.Columns.Contains("AlertaVisual") Then grilla.Columns("AlertaVisual").Visible = False
        If grilla.Columns.Contains("Descripcion producto") Then grilla.Columns("Descripcion producto").FillWeight = 180
    End Sub

    ''' <summary>
    ''' A checkbox edit stays pending until the cell loses focus. Committing it here makes the value
    ''' visible right away to the header toggle and to deletion.
    ''' </summary>
    Private Sub GrillaProductosDirty(ByVal sender As Object, ByVal e As EventArgs)
        Dim grilla = TryCast(sender, DataGridView)
        If grilla IsNot Nothing AndAlso grilla.IsCurrentCellDirty Then
            grilla.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    ''' <summary>
    ''' A click on the "_Sel" header checks every row if any row is unchecked, and unchecks all only
    ''' when all are checked. For example, with 3 rows and 2 checked, all become checked; a second
    ''' click clears them.
    ''' </summary>
    Private Sub GrillaProductosHeaderClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs)
        Dim grilla = TryCast(sender, DataGridView)
        If grilla Is Nothing OrElse Not grilla.Columns.Contains("_Sel") Then Return
        If e.ColumnIndex <> grilla.Columns("_Sel").Index Then Return

        Dim marcar As Boolean = False
        For Each row As DataGridViewRow In grilla.Rows
            ' A cell that was never touched holds Nothing, which Convert.ToBoolean reads as False,
            ' so the row counts as unchecked.
            If Not Convert.ToBoolean(row.Cells("_Sel").Value) Then
                marcar = True
                Exit For
            End If
        Next

        For Each row As DataGridViewRow In grilla.Rows
            row.Cells("_Sel").Value = marcar
        Next
        grilla.Invalidate()
    End Sub

    ''' <summary>
    ''' Deletes the checked products of the grid registered under nombreTab after a Yes
    ''' confirmation, then reloads the form's data.
    ''' </summary>
    Private Sub EliminarProductosSeleccionados(ByVal nombreTab As String)
        If Not grillas.ContainsKey(nombreTab) Then Return
        Dim grilla = grillas(nombreTab)
        If Not grilla.Columns.Contains("_Sel") OrElse Not grilla.Columns.Contains("Id") Then Return

        Dim ids As New List(Of Integer)()
        For Each row As DataGridViewRow In grilla.Rows
            If Convert.ToBoolean(row.Cells("_Sel").Value) Then
                Dim productoId As Integer
                ' Ids that are not numeric or are not positive are left out, so such rows are
                ' never sent for deletion.
                If Integer.TryParse(Convert.ToString(row.Cells("Id").Value), productoId) AndAlso productoId > 0 Then
                    ids.Add(productoId)
                End If
            End If
        Next

        If ids.Count = 0 Then
            MessageBox.Show("Marcá al menos un producto con el tilde (✓) para eliminar.", "Eliminar productos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Picks a singular or plural wording; for example, 3 Ids gives "Vas a eliminar 3
        ' productos…".
        Dim mensaje As String = If(ids.Count = 1, "Vas a eliminar 1 producto de la base de datos de forma permanente. ¿Confirmás?", "Vas a eliminar " & ids.Count & " productos de la base de datos de forma permanente. ¿Confirmás?")
        If MessageBox.Show(mensaje, "Eliminar productos", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return

        Try
            Dim idsTexto As New List(Of String)()
            For Each productoId As Integer In ids
                idsTexto.Add(productoId.ToString())
            Next
            ' For example, Ids 4, 9 and 12 become "4,9,12".
            Dim idsCsv = String.Join(",", idsTexto.ToArray())
            BorrarProductosDeBd(idsCsv)
            ' The reload runs only if the deletion did not throw; any exception is shown in a
            ' message box and the grid is left as it was.
            CargarTodo()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Productos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs for each cell the grid paints, so the alert colour set per cell covers the whole row.
    ''' </summary>
    Private Sub GrillaProductosCellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        Dim grilla = TryCast(sender, DataGridView)
        If grilla Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return

        AplicarColorAlertaProducto(grilla, e.RowIndex, e.CellStyle)

        If grilla.Columns(e.ColumnIndex).Name = "Peso" Then
            ' Setting FormattingApplied tells the grid the value is already the final text, so the
            ' column's own format is not applied on top.
            e.Value = FormatearPesoProducto(e.Value)
            e.FormattingApplied = True
        End If
    End Sub

    ''' <summary>
    ''' Maps "Rojo", "Amarillo" and "Verde" to background and text colours; any other value,
    ''' including empty, gives white with dark blue text.
    ''' </summary>
    Private Sub AplicarColorAlertaProducto(ByVal grilla As DataGridView, ByVal rowIndex As Integer, ByVal estilo As DataGridViewCellStyle)
        If grilla Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= grilla.Rows.Count OrElse Not grilla.Columns.Contains("AlertaVisual") Then Return

        Dim alerta As String = Convert.ToString(grilla.Rows(rowIndex).Cells("AlertaVisual").Value)

        If alerta = "Rojo" Then
            estilo.BackColor = Color.FromArgb(255, 232, 232)
            estilo.ForeColor = Color.FromArgb(90, 20, 20)
        ElseIf alerta = "Amarillo" Then
            estilo.BackColor = Color.FromArgb(255, 248, 218)
            estilo.ForeColor = Color.FromArgb(80, 65, 15)
        ElseIf alerta = "Verde" Then
            estilo.BackColor = Color.FromArgb(232, 248, 239)
            estilo.ForeColor = Color.FromArgb(20, 70, 42)
        Else
            estilo.BackColor = Color.White
            estilo.ForeColor = Color.FromArgb(20, 45, 75)
        End If
    End Sub

    ''' <summary>
    ''' Weights under 1 are shown in grams and others in kilograms, in es-AR format. For example,
    ''' 0.25 gives "250 GR" and 1.5 gives "1,5 KG". Null, zero, negative or unconvertible values
    ''' give an empty string.
    ''' </summary>
    Private Function FormatearPesoProducto(ByVal valor As Object) As String
        If valor Is Nothing OrElse valor Is DBNull.Value Then Return ""

        Dim peso As Decimal
        Try
            ' The invariant culture makes text such as "1.5" read the dot as a decimal point.
            peso = Convert.ToDecimal(valor, Globalization.CultureInfo.InvariantCulture)
        Catch
            Return ""
        End Try

        If peso <= 0D Then Return ""

        If peso < 1D Then
            ' Rounds to whole grams, so 0.0004 shows as "0 GR".
            Return Math.Round(peso * 1000D, 0).ToString("N0", Globalization.CultureInfo.GetCultureInfo("es-AR")) & " GR"
        End If

        Return peso.ToString("0.###", Globalization.CultureInfo.GetCultureInfo("es-AR")) & " KG"
    End Function

    ''' <summary>
    ''' Hides Id, formats dates to the minute and money to two decimals, and hooks the colouring
    ''' handler once per grid.
    ''' </summary>
    Private Sub FormatearGrillaPedidos(ByVal grilla As DataGridView)
        If grilla Is Nothing Then Return
        If grilla.Columns.Contains("Id") Then grilla.Columns("Id").Visible = False

        For Each nombre As String In New String() {"Agenda", "Fecha pedido", "Fecha prometida"}
            If grilla.Columns.Contains(nombre) Then grilla.Columns(nombre).DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
        Next

        For Each nombreMoneda As String In New String() {"Total", "Pagado / seña", "Saldo"}
            If grilla.Columns.Contains(nombreMoneda) Then
                grilla.Columns(nombreMoneda).DefaultCellStyle.Format = "N2"
                grilla.Columns(nombreMoneda).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next

        ' Agenda is moved to the second display position whatever its position in the data.
        If grilla.Columns.Contains("Agenda") Then grilla.Columns("Agenda").DisplayIndex = 1
        If grilla.Columns.Contains("Cliente") Then grilla.Columns("Cliente").FillWeight = 140
        If grilla.Columns.Contains("Producto") Then grilla.Columns("Producto").FillWeight = 180
        If grilla.Columns.Contains("Detalle pedido") Then grilla.Columns("Detalle pedido").FillWeight = 170

        RemoveHandler grilla.CellFormatting, AddressOf GrillaPedidosCellFormatting
        AddHandler grilla.CellFormatting, AddressOf GrillaPedidosCellFormatting
    End Sub

    ''' <summary>
    ''' Hides Id and shows Inicio and Fin as day/month/year with hours and minutes.
    ''' </summary>
    Private Sub FormatearGrillaAgenda(ByVal grilla As DataGridView)
        If grilla Is Nothing Then Return
        If grilla.Columns.Contains("Id") Then grilla.Columns("Id").Visible = False

        For Each nombre As String In New String() {"Inicio", "Fin"}
            If grilla.Columns.Contains(nombre) Then grilla.Columns(nombre).DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
        Next
    End Sub

    Private Sub GrillaPedidosCellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        Dim grilla = TryCast(sender, DataGridView)
        If grilla Is Nothing OrElse e.RowIndex < 0 Then Return

        AplicarColorAgendaPedido(grilla, e.RowIndex, e.CellStyle)
    End Sub

    ''' <summary>
    ''' Colours rows in priority order: Cancelado grey, Entregado or Pagado green. Active orders are
    ''' red when their agenda date is before today and yellow when it is today; all others are
    ''' white. For example, a Pendiente order dated yesterday is red, and one dated tomorrow is
    ''' white.
    ''' </summary>
    Private Sub AplicarColorAgendaPedido(ByVal grilla As DataGridView, ByVal rowIndex As Integer, ByVal estilo As DataGridViewCellStyle)
        If grilla Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= grilla.Rows.Count OrElse Not grilla.Columns.Contains("Estado") Then Return

        Dim fila = grilla.Rows(rowIndex)
        Dim estado As String = Convert.ToString(fila.Cells("Estado").Value)

        Dim fechaAgenda As DateTime
        ' The date is parsed with the current culture; a value that cannot be parsed counts as
        ' having no agenda, so the row falls through to white.
        Dim tieneAgenda = grilla.Columns.Contains("Agenda") AndAlso DateTime.TryParse(Convert.ToString(fila.Cells("Agenda").Value), fechaAgenda)
        ' Only these three states count as still open for the overdue and due-today colours.
        Dim esActivo = (estado = "Pendiente" OrElse estado = "Encargado" OrElse estado = "Reservado")

        If estado = "Cancelado" Then
            estilo.BackColor = Color.FromArgb(238, 240, 242)
            estilo.ForeColor = Color.FromArgb(95, 100, 105)
        ElseIf estado = "Entregado" OrElse estado = "Pagado" Then
            estilo.BackColor = Color.FromArgb(232, 248, 239)
            estilo.ForeColor = Color.FromArgb(20, 70, 42)
        ElseIf esActivo AndAlso tieneAgenda AndAlso fechaAgenda.Date < DateTime.Today Then
            estilo.BackColor = Color.FromArgb(255, 232, 232)
            estilo.ForeColor = Color.FromArgb(90, 20, 20)
        ElseIf esActivo AndAlso tieneAgenda AndAlso fechaAgenda.Date = DateTime.Today Then
            estilo.BackColor = Color.FromArgb(255, 248, 218)
            estilo.ForeColor = Color.FromArgb(80, 65, 15)
        Else
            estilo.BackColor = Color.White
            estilo.ForeColor = Color.FromArgb(20, 45, 75)
        End If
    End Sub

End Class
