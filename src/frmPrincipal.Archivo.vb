' Provides the main form's helpers for maintenance screens: checking whether a supplier may be
' removed, finding which record the user picked, opening the matching edit dialog, recalculating
' product prices from a price list, and opening the combined client-and-pet dialog. Every database
' read or write goes through BaseDatos. User decisions come from MessageBox prompts, and a Yes
' answer becomes a Boolean result. After an edit or a price update, CargarTodo reloads the form's
' data. IdSeleccionado supplies the list id to AplicarListaPrecioSeleccionada, and AbrirAbm routes
' an entity name to the Editar methods of this class.
Imports System.Data.SQLite
Imports System.Text

Partial Public Class frmPrincipal
    Inherits Form

#Region "Validaciones"

    ''' <summary>
    ''' Returns True only when the user confirms in the last prompt, and False as soon as a blocking
    ''' condition is found. Inactive suppliers are offered permanent deletion. For active suppliers,
    ''' the confirmation says their products are deactivated too.
    ''' </summary>
    Private Function ValidarEliminarProveedor(proveedorId As Integer) As Boolean
        Dim activoObj = BaseDatos.ObtenerValor("SELECT Activo FROM Proveedores WHERE Id=@Id", BaseDatos.Param("@Id", proveedorId))
        Dim activo As Boolean = False

        ' A missing row or a NULL Activo leaves activo False, so an unknown supplier id takes the
        ' inactive-deletion path.
        If activoObj IsNot Nothing AndAlso Not IsDBNull(activoObj) Then
            activo = Convert.ToBoolean(activoObj)
        End If

        If Not activo Then
            Dim dtProductos = BaseDatos.ObtenerTabla("SELECT COUNT(*) AS Total FROM Productos WHERE ProveedorId=@Id", BaseDatos.Param("@Id", proveedorId))
            Dim cntProductos As Integer = 0

            If dtProductos.Rows.Count > 0 Then
                cntProductos = Convert.ToInt32(dtProductos.Rows(0)("Total"))
            End If

            ' Any remaining product, active or not, blocks permanent deletion. The count comes
            ' from the single row returned by COUNT(*).
            If cntProductos > 0 Then
                MessageBox.Show("Este proveedor está inactivo pero todavía tiene " & cntProductos & " producto(s) asociados." & vbCrLf & vbCrLf & "Para borrarlo definitivamente, primero reasigná o eliminá esos productos.", "Proveedor con productos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            Return MessageBox.Show("El proveedor está INACTIVO." & vbCrLf & vbCrLf & "¿Querés ELIMINARLO DEFINITIVAMENTE de la base?" & vbCrLf & "Esta acción no se puede deshacer.", "Eliminar proveedor definitivamente", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes
        End If

        ' Para proveedor activo: contar productos activos con stock disponible
        Dim conStock = BaseDatos.ObtenerTabla(
            "SELECT p.Id, p.Descripcion, " &
            "COALESCE((SELECT SUM(ps.StockActual) FROM ProductoStockSucursal ps WHERE ps.ProductoId=p.Id), p.StockActual) AS Stock " &
            "FROM Productos p " &
            "WHERE p.ProveedorId=@Id AND p.Activo=1 " &
            "AND COALESCE((SELECT SUM(ps.StockActual) FROM ProductoStockSucursal ps WHERE ps.ProductoId=p.Id), p.StockActual) > 0 " &
            "ORDER BY p.Descripcion",
            BaseDatos.Param("@Id", proveedorId))
        ' Stock per product is the sum of its ProductoStockSucursal rows. It falls back to
        ' Productos.StockActual only when there are no branch rows, because then SUM yields NULL.
        ' A product whose branch rows sum to 0 is excluded even if its own StockActual is
        ' positive.
        If conStock.Rows.Count > 0 Then
            ' Proveedor activo con productos que tienen stock disponible: advertir
            Dim sb As New StringBuilder()
            ' Lists at most five products. For example, with 8 rows the loop shows rows 0 to 4,
            ' and the next line adds "... y 3 producto(s) más."
            For i As Integer = 0 To Math.Min(5, conStock.Rows.Count) - 1
                Dim r = conStock.Rows(i)
                Dim stk = Convert.ToDecimal(r("Stock")).ToString("N0")
                sb.AppendLine("  • " & Convert.ToString(r("Descripcion")) & "   (stock: " & stk & ")")
            Next
            If conStock.Rows.Count > 5 Then sb.AppendLine("  ... y " & (conStock.Rows.Count - 5) & " producto(s) más.")
            MessageBox.Show(
                "No se puede dar de baja este proveedor." & vbCrLf & vbCrLf &
                "Tiene " & conStock.Rows.Count & " producto(s) con stock disponible:" & vbCrLf &
                vbCrLf & sb.ToString() & vbCrLf &
                "Vendé, ajustá o eliminá el stock de esos productos primero.",
                "Proveedor con stock",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' Proveedor activo con productos sin stock o sin productos activos: baja en cascada
        Dim dtTotal = BaseDatos.ObtenerTabla("SELECT COUNT(*) AS Total FROM Productos WHERE ProveedorId=@Id AND Activo=1", BaseDatos.Param("@Id", proveedorId))
        Dim cntTotal As Integer = 0
        If dtTotal.Rows.Count > 0 Then
            cntTotal = Convert.ToInt32(dtTotal.Rows(0)("Total"))
        End If
        ' Every active product counted here failed the stock > 0 filter above, which is why the
        ' message speaks of stock at zero.
        If cntTotal > 0 Then
            Return MessageBox.Show("Este proveedor tiene " & cntTotal & " producto(s) con stock en 0." & vbCrLf & vbCrLf & "Al darlo de baja, esos productos también se darán de baja automáticamente." & vbCrLf & vbCrLf & "¿Confirmás?",
                               "Dar de baja proveedor", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
        End If

        Return MessageBox.Show("¿Confirmás la baja de este proveedor?",
                               "Proveedores", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
    End Function

#End Region

    ''' <summary>
    ''' Returns the Id of the record selected in the given tab, or 0 when no usable selection
    ''' exists. Order and appointment tabs prefer pedidoSeleccionadoId and turnoSeleccionadoId when
    ''' those are positive. Other tabs read the grid's current row.
    ''' </summary>
    Private Function IdSeleccionado(nombreTab As String) As Integer
        If entidades.ContainsKey(nombreTab) AndAlso entidades(nombreTab) = "Pedidos" AndAlso pedidoSeleccionadoId > 0 Then
            Return pedidoSeleccionadoId
        End If
        If entidades.ContainsKey(nombreTab) AndAlso entidades(nombreTab) = "Turnos" AndAlso turnoSeleccionadoId > 0 Then
            Return turnoSeleccionadoId
        End If

        Dim dg = grillas(nombreTab)
        ' A missing current row, a missing Id column, or a null cell all give 0, the value callers
        ' test with <= 0.
        If dg.CurrentRow Is Nothing OrElse Not dg.Columns.Contains("Id") Then Return 0
        If dg.CurrentRow.Cells("Id").Value Is Nothing OrElse dg.CurrentRow.Cells("Id").Value Is DBNull.Value Then Return 0
        Return Convert.ToInt32(dg.CurrentRow.Cells("Id").Value)
    End Function

    ''' <summary>
    ''' Routes an entity name to its editor, passing id Nothing for a new record. A name that
    ''' matches no case only triggers the reload. Any exception from the editor or the reload is
    ''' shown with the entity name as the caption.
    ''' </summary>
    Private Sub AbrirAbm(entidad As String, Optional id As Integer? = Nothing)
        Try
            Select Case entidad
                Case "Clientes" : EditarCliente(id)
                Case "Mascotas" : EditarMascotaUnificado(id)
                Case "Especies" : EditarEspecie(id)
                Case "Razas" : EditarRaza(id)
                Case "Turnos" : EditarTurno(id, Nothing)
                Case "Productos" : EditarProducto(id)
                Case "Categorias" : EditarCategoria(id)
                Case "Proveedores" : EditarProveedor(id)
                Case "Sucursales" : EditarSucursal(id)
                Case "ListasPrecios" : EditarListaPrecio(id)
                Case "Acuerdos" : EditarAcuerdo(id)
                Case "FormasPago" : EditarFormaPago(id)
                Case "Roles" : EditarRol(id)
                Case "Ventas" : EditarVenta(id)
                Case "Pedidos" : EditarPedido(id, Nothing)
                Case "Recordatorios" : EditarRecordatorio(id)
                Case "Usuarios" : EditarUsuario(id)
                Case "Servicios" : EditarServicio(id)
                Case "TiposServicio" : EditarTipoServicio(id)
            End Select
            CargarTodo()
        Catch ex As Exception
            MessageBox.Show(ex.Message, entidad, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites one price column on all active products with cost, using the selected list's
    ''' margin and rounding, after the user confirms.
    ''' </summary>
    Private Sub AplicarListaPrecioSeleccionada(nombreTab As String)
        Dim listaId = IdSeleccionado(nombreTab)
        If listaId <= 0 Then
            MessageBox.Show("Seleccioná una lista para aplicar.", "Listas de precios", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim t = BaseDatos.ObtenerTabla("SELECT TOP 1 * FROM ListasPrecios WHERE Id=@Id", BaseDatos.Param("@Id", listaId))
        If t.Rows.Count = 0 Then Return

        Dim r = t.Rows(0)
        If Not Convert.ToBoolean(r("Activa")) Then
            MessageBox.Show("La lista seleccionada no está activa.", "Listas de precios", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim tipoPrecio = Controles.ValorTexto(r("TipoPrecio"), "")
        Dim columnaPrecio As String

        ' The list's TipoPrecio chooses which price column is written. "Libre" and unknown types
        ' stop before anything is changed.
        Select Case tipoPrecio
            Case "Efectivo"
                columnaPrecio = "PrecioEfectivo"
            Case "Tarjeta"
                columnaPrecio = "PrecioTarjeta"
            Case "Mayorista"
                columnaPrecio = "PrecioMayorista"
            Case "Libre"
                MessageBox.Show("La lista 'Libre elección' no actualiza precios masivamente. En ventas permite cargar el precio manualmente.", "Listas de precios", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            Case Else
                MessageBox.Show("Tipo de lista inválido.", "Listas de precios", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
        End Select

        Dim nombreLista = Controles.ValorTexto(r("Nombre"), "")
        Dim porcentaje = Convert.ToDecimal(r("Porcentaje"))
        Dim redondeo = Convert.ToDecimal(r("Redondeo"))
        ' Counts with the same filter as the later UPDATE, so the confirmation shows how many rows
        ' the update targets.
        Dim cantidadProductos = Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM Productos WHERE Activo=1 AND Costo > 0"))

        If cantidadProductos = 0 Then
            MessageBox.Show("No hay productos activos con costo cargado para recalcular.", "Listas de precios", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim msg = $"Se actualizarán {cantidadProductos:N0} productos activos usando la lista '{nombreLista}'." & vbCrLf &
                  $"Precio destino: {tipoPrecio}" & vbCrLf &
                  $"Margen sobre costo: {porcentaje:N2}%"

        If MessageBox.Show(msg, "Aplicar lista de precios", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ' The new price is cost plus the list's percentage margin. For example, cost 200 with
        ' Porcentaje 25 gives 200 * 1.25 = 250.
        Dim expr = "Costo * (1 + (@Porcentaje / 100.0))"
        Dim params As New List(Of SQLiteParameter) From {
            BaseDatos.Param("@Porcentaje", porcentaje)
        }

        ' A positive Redondeo rounds to the nearest multiple: 237 with Redondeo 10 gives
        ' ROUND(23.7, 0) * 10 = 240. A Redondeo of 0 or less skips rounding, which also avoids
        ' dividing by zero.
        If redondeo > 0 Then
            expr = "ROUND((" & expr & ") / @Redondeo, 0) * @Redondeo"
            params.Add(BaseDatos.Param("@Redondeo", redondeo))
        End If

        ' The column name comes from the Select Case above, while the margin and rounding values
        ' go in as parameters.
        BaseDatos.EjecutarSQLArray(
            "UPDATE Productos SET " & columnaPrecio & "=CAST(" & expr & " AS DECIMAL(18,2)) WHERE Activo=1 AND Costo > 0",
            params.ToArray())
        ' Stamps the list with its update time only after the product prices have been written.
        BaseDatos.EjecutarSQL("UPDATE ListasPrecios SET FechaActualizacion=GETDATE() WHERE Id=@Id", BaseDatos.Param("@Id", listaId))
        MessageBox.Show("Lista aplicada correctamente.", "Listas de precios", MessageBoxButtons.OK, MessageBoxIcon.Information)
        CargarTodo()
    End Sub

    ''' <summary>
    ''' Passes Nothing as the dialog's second argument. It reloads after the dialog closes, whatever
    ''' the dialog's result.
    ''' </summary>
    Private Sub EditarCliente(id As Integer?)
        Using frm As New frmClienteMascotas(id, Nothing)
            frm.ShowDialog(Me)
        End Using
        CargarTodo()
    End Sub

    ''' <summary>
    ''' Looks up the pet's owner so the combined dialog receives both the client and the pet. A
    ''' failed or empty lookup is swallowed and leaves clienteId Nothing, so the dialog still opens
    ''' with only the pet id. A new pet passes Nothing for both.
    ''' </summary>
    Private Sub EditarMascotaUnificado(id As Integer?)
        Dim clienteId As Integer? = Nothing
        If id.HasValue Then
            ' Obtener ClienteId de la mascota
            Try
                Dim r = BaseDatos.ObtenerValor("SELECT ClienteId FROM Mascotas WHERE Id=@m", BaseDatos.Param("@m", id.Value))
                If r IsNot Nothing AndAlso Not IsDBNull(r) Then clienteId = Convert.ToInt32(r)
            Catch
            End Try
        End If
        Using frm As New frmClienteMascotas(clienteId, id)
            frm.ShowDialog(Me)
        End Using
        CargarTodo()
    End Sub

End Class
