' Bulk-adjusts sale percentages and prices for one price list, chosen in cboLista, whose value is
' passed to the database as the sucursal id. VentanaAjustePorcentajes loads the list's active
' products into EstadoAjustePorcentajes.tablaProductos and groups them by category, supplier,
' both, or product. It keeps the typed percentages in porcentajesEscritos under each group's key,
' so they outlive grid rebuilds, and AplicarEnBase writes costo × (1 + %) after backing up current
' prices. The delegate fields are assigned from outside the class, and DialogoMostrado must run
' first so listaAceptada is set before any list change. The small Eventos* classes forward mouse
' enter/leave to a hover callback and clicks to an action.
Imports System.Drawing.Text
Imports System.Text
Partial Public Class frmPrincipal
    Inherits Form

    Partial Friend NotInheritable Class VentanaAjustePorcentajes
        Public grilla As DataGridView
        Public txtBuscar As TextBox
        Public cboAgrupar As ComboBox
        Public colRubro As DataGridViewTextBoxColumn
        Public colProveedor As DataGridViewTextBoxColumn
        Public colProducto As DataGridViewTextBoxColumn
        Public colCantidad As DataGridViewTextBoxColumn
        ''' <summary>
        ''' Formats a percentage for the range column and for the confirmation summary.
        ''' </summary>
        Public formatoPorcentaje As Func(Of Decimal, String)
        ''' <summary>
        ''' Invoked with a grid row after the row is added, edited, filled or cleared.
        ''' </summary>
        Public mostrarPrecioNuevo As Action(Of DataGridViewRow)
        Public lblEstado As Label
        Public cboLista As ComboBox
        ''' <summary>
        ''' Invoked by CargarProductos and by the grouping and search handlers, instead of calling
        ''' ConstruirFilas directly.
        ''' </summary>
        Public reconstruirFilas As Action
        ''' <summary>
        ''' Invoked with a row whenever its "Nuevo" cell changes, before mostrarPrecioNuevo.
        ''' </summary>
        Public guardarEscrito As Action(Of DataGridViewRow)
        ''' <summary>
        ''' The cboLista value last accepted, which a declined list change restores.
        ''' </summary>
        Public listaAceptada As Object
        Public recargar As Action
        Public txtPorcentajeTodas As TextBox
        ''' <summary>
        ''' Maps a group key to a level: pending changes are sorted by it, level 2 is described as
        ''' category / supplier and level 3 as a single product.
        ''' </summary>
        Public nivelDeClave As Func(Of String, Integer)
        ''' <summary>
        ''' Returns the product rows behind a group key, for counting and applying in AplicarEnBase.
        ''' </summary>
        Public filasDeClave As Func(Of String, List(Of DataRow))
        Public contexto As ContextoAjustePorcentajes
        Public compararPendientes As Comparison(Of KeyValuePair(Of String, Decimal))

        ' Construye las filas de la grilla, aplicando el filtro y el ordenamiento de la lista.
        Friend Sub ConstruirFilas()
            ' The grid and the key-to-rows map filasPorClave are rebuilt from scratch on every call. The
            ' written percentages in porcentajesEscritos survive and are reattached by key further down.
            grilla.Rows.Clear()
            ' When no table has been loaded yet, the method returns with an empty grid and leaves
            ' lblEstado unchanged.
            contexto.estado.filasPorClave.Clear()
            If contexto.estado.tablaProductos Is Nothing Then Return

            Dim hayBusqueda As Boolean
            Dim textoBuscado As String
            Dim modo As Integer
            textoBuscado = BuscadorPalabras.TextoBusqueda(txtBuscar).Trim()
            hayBusqueda = textoBuscado <> ""
            ' modo 0 groups by category, 1 by supplier, 2 by both and 3 by product, and any
            ' non-empty search text forces 3.
            modo = If(hayBusqueda, 3, cboAgrupar.SelectedIndex)
            cboAgrupar.Enabled = Not hayBusqueda
            ' Mode 0 hides the supplier column, mode 1 hides the category column, the product
            ' column shows only in mode 3, and the count column shows only outside it.
            colRubro.Visible = modo <> 1
            colProveedor.Visible = modo <> 0
            colProducto.Visible = modo = 3
            colCantidad.Visible = modo <> 3

            Dim datosClave As New Dictionary(Of String, String())
            Dim claves As New List(Of String)
            For Each fila As DataRow In contexto.estado.tablaProductos.Rows
                ' While searching, a row is kept if the text matches its description, supplier
                ' name or code.
                If hayBusqueda AndAlso Not BuscadorPalabras.Coincide(Convert.ToString(fila("Descripcion")), textoBuscado) AndAlso
                   Not BuscadorPalabras.Coincide(Convert.ToString(fila("ProvNombre")), textoBuscado) AndAlso
                   Not BuscadorPalabras.Coincide(Convert.ToString(fila("Codigo")), textoBuscado) Then
                    Continue For
                End If

                Dim rubro As String = Convert.ToString(fila("RubroNombre"))
                Dim proveedor As String = Convert.ToString(fila("ProvNombre"))
                ' Blank names get placeholders, so grouping and sorting never compare empty
                ' strings.
                If rubro.Trim() = "" Then rubro = "(Sin rubro)"
                If proveedor.Trim() = "" Then proveedor = "(Sin proveedor)"

                Dim clave As String
                Select Case modo
                    ' The prefixes keep keys of different modes apart. Category 5 with supplier 12
                    ' gives "C5" in mode 0, "P12" in mode 1 and "C5|P12" in mode 2, so changing
                    ' mode neither merges nor drops values already written in porcentajesEscritos.
                    Case 0 : clave = "C" & Convert.ToString(fila("Cat"))
                    Case 1 : clave = "P" & Convert.ToString(fila("Prov"))
                    Case 2 : clave = "C" & Convert.ToString(fila("Cat")) & "|P" & Convert.ToString(fila("Prov"))
                    Case Else : clave = "I" & Convert.ToString(fila("Id"))
                End Select

                ' The first row met for a key supplies its display texts. Because the query orders
                ' by Descripcion, that is the alphabetically first description of the group.
                If Not contexto.estado.filasPorClave.ContainsKey(clave) Then
                    contexto.estado.filasPorClave(clave) = New List(Of DataRow)
                    claves.Add(clave)
                    datosClave(clave) = New String() {rubro, proveedor, Convert.ToString(fila("Descripcion"))}
                End If
                contexto.estado.filasPorClave(clave).Add(fila)
            Next

            ' With a search, descriptions that start with the text come first, then alphabetical
            ' order. For "caf", "Café molido" sorts before "Azúcar café". Otherwise mode 1 sorts
            ' by supplier and the other modes by category, then supplier, with description as the
            ' last tie-break.
            claves.Sort(Function(a, b)
                            Dim datosA As String() = datosClave(a)
                            Dim datosB As String() = datosClave(b)
                            If hayBusqueda Then
                                Dim empiezaA As Boolean = datosA(2).StartsWith(textoBuscado, StringComparison.CurrentCultureIgnoreCase)
                                Dim empiezaB As Boolean = datosB(2).StartsWith(textoBuscado, StringComparison.CurrentCultureIgnoreCase)
                                If empiezaA <> empiezaB Then
                                    Return If(empiezaA, -1, 1)
                                End If
                                Return String.Compare(datosA(2), datosB(2), StringComparison.CurrentCultureIgnoreCase)
                            End If
                            Dim resultado As Integer
                            If modo = 1 Then
                                resultado = String.Compare(datosA(1), datosB(1), StringComparison.CurrentCultureIgnoreCase)
                            Else
                                resultado = String.Compare(datosA(0), datosB(0), StringComparison.CurrentCultureIgnoreCase)
                                If resultado = 0 Then resultado = String.Compare(datosA(1), datosB(1), StringComparison.CurrentCultureIgnoreCase)
                            End If
                            If resultado = 0 Then resultado = String.Compare(datosA(2), datosB(2), StringComparison.CurrentCultureIgnoreCase)
                            Return resultado
                        End Function)

            For Each clave As String In claves
                Dim filasClave As List(Of DataRow) = contexto.estado.filasPorClave(clave)
                ' Min and max of the current Pc across the group decide the text. All 0 gives
                ' "precio fijo", all 30 gives the single formatted 30, and 30 and 40 give "varios
                ' (" formatted 30 " a " formatted 40 ")".
                Dim minimo As Decimal = Decimal.MaxValue, maximo As Decimal = Decimal.MinValue
                For Each filaProducto As DataRow In filasClave
                    Dim porcentajeFila As Decimal = Convert.ToDecimal(filaProducto("Pc"))
                    If porcentajeFila < minimo Then minimo = porcentajeFila
                    If porcentajeFila > maximo Then maximo = porcentajeFila
                Next
                Dim textoPorcentaje As String
                If minimo = maximo Then
                    textoPorcentaje = If(minimo = 0, "precio fijo", formatoPorcentaje.Invoke(minimo))
                Else
                    textoPorcentaje = "varios (" & formatoPorcentaje.Invoke(minimo) & " a " & formatoPorcentaje.Invoke(maximo) & ")"
                End If

                Dim datos As String() = datosClave(clave)
                Dim escrito As String = ""
                If contexto.estado.porcentajesEscritos.ContainsKey(clave) Then escrito = contexto.estado.porcentajesEscritos(clave)
                ' Values follow column order: the key goes in the first column, then category,
                ' supplier, description, product count, current %, the written %, and an empty
                ' last cell.
                Dim indice As Integer = grilla.Rows.Add(clave, datos(0), datos(1), datos(2), filasClave.Count, textoPorcentaje, escrito, "")
                mostrarPrecioNuevo.Invoke(grilla.Rows(indice))
            Next

            ' The count is of grid rows (keys), not of products, so in mode 0 it is the number of
            ' categories.
            lblEstado.Text = If(hayBusqueda, claves.Count & " productos encontrados", claves.Count & " filas")
            ' porcentajesEscritos counts all written keys, including those hidden by the current
            ' mode or search.
            If contexto.estado.porcentajesEscritos.Count > 0 Then lblEstado.Text &= "   ·   " & contexto.estado.porcentajesEscritos.Count & " % escritos sin aplicar"
        End Sub

        ' Refresca la grilla desde la base de datos y arma las filas.
        Friend Sub CargarProductos()
            ' No selected list means nothing is loaded.
            If cboLista.SelectedValue Is Nothing Then Return
            Dim sucursal As Integer = Convert.ToInt32(cboLista.SelectedValue)
            Try
                ' The INNER JOIN keeps only active products that have a stock row for this
                ' sucursal. ISNULL turns missing categories, suppliers and prices into 0 or '' so
                ' the Convert calls above never see DBNull.
                contexto.estado.tablaProductos = BaseDatos.ObtenerTabla(
                    "SELECT p.Id, ISNULL(p.CategoriaId,0) AS Cat, ISNULL(c.Nombre,'') AS RubroNombre, " &
                    "ISNULL(p.ProveedorId,0) AS Prov, ISNULL(pr.Nombre,'') AS ProvNombre, " &
                    "ISNULL(p.Descripcion,'') AS Descripcion, ISNULL(p.Codigo,'') AS Codigo, p.Costo, " &
                    "ISNULL(p.AplicarFormula,1) AS AplicarFormula, ISNULL(pr.ResultadoFormulaPorcentaje,0) AS Pct, " &
                    "ISNULL(pr.Formula,'') AS Formula, ISNULL(p.PrecioEfectivo,0) AS PrecioEfectivo, " &
                    "ISNULL(pss.Porcentaje,0) AS Pc, ISNULL(pss.PrecioVenta,0) AS PV " &
                    "FROM Productos p " &
                    "LEFT JOIN Categorias c ON c.Id=p.CategoriaId LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId " &
                    "INNER JOIN ProductoStockSucursal pss ON pss.ProductoId=p.Id AND pss.SucursalId=@S " &
                    "WHERE p.Activo=1 ORDER BY p.Descripcion",
                    BaseDatos.Param("@S", sucursal))
            Catch ex As Exception
                ' On failure tablaProductos keeps the previous table, and the grid is not rebuilt.
                MessageBox.Show("No se pudieron leer los productos:" & vbCrLf & ex.Message, "% por rubro / proveedor", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            reconstruirFilas.Invoke()
        End Sub

        ' Al editar la columna "Nuevo", vuelve a procesar la fila (no toca la base).
        Friend Sub GrillaCellEndEdit(s As Object, e As DataGridViewCellEventArgs)
            ' Header row events (RowIndex -1) and columns other than "Nuevo" are ignored.
            If e.RowIndex < 0 OrElse grilla.Columns(e.ColumnIndex).Name <> "Nuevo" Then Return
            guardarEscrito.Invoke(grilla.Rows(e.RowIndex))
            mostrarPrecioNuevo.Invoke(grilla.Rows(e.RowIndex))
        End Sub

        ' Cambio de lista; si hay % escritos sin aplicar, avisa antes de borrarlos.
        Friend Sub CboListaCambio(s As Object, e As EventArgs)
            ' Commits a cell still being edited so its value is counted in porcentajesEscritos before deciding.
            grilla.EndEdit()
            ' Nothing is written, so the change goes through without asking.
            If contexto.estado.porcentajesEscritos.Count > 0 Then
                If MessageBox.Show("Al cambiar de lista se borran los % que escribiste y no aplicaste. ¿Seguir?", "% por rubro / proveedor", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                    ' listaAceptada holds the last accepted list, so declining puts the combo back on it.
                    cboLista.SelectedValue = listaAceptada
                    Return
                End If
                ' The written values are dropped because their keys referred to the previous
                ' list's rows.
                contexto.estado.porcentajesEscritos.Clear()
            End If
            ' The new list becomes the baseline before reloading.
            listaAceptada = cboLista.SelectedValue
            recargar.Invoke()
        End Sub

        ''' <summary>
        ''' Commits a pending cell edit so guardarEscrito stores it before the grid is cleared and
        ''' rebuilt in the new mode.
        ''' </summary>
        Friend Sub CboAgruparCambio(s As Object, e As EventArgs)
            grilla.EndEdit()
            reconstruirFilas.Invoke()
        End Sub

        ''' <summary>
        ''' The texto argument is not read, and ConstruirFilas rereads txtBuscar itself.
        ''' </summary>
        Friend Sub BusquedaCambiada(texto As String)
            ' Same reason as in CboAgruparCambio: the open edit is committed before the rows are
            ' rebuilt.
            grilla.EndEdit()
            reconstruirFilas.Invoke()
        End Sub

        Friend Sub LimpiarBusqueda(s As Object, e As EventArgs)
            ' Focus returns to the box so typing can resume at once.
            txtBuscar.Text = ""
            txtBuscar.Focus()
        End Sub

        ' "Aplicar a todas las filas": pasa el % escrito a todas las filas visibles (no toca la base).
        Friend Sub AplicarATodasLasFilas(s As Object, e As EventArgs)
            Dim porcentaje As Decimal = 0
            ' Invalid text stops here with a hint, and no row is touched.
            If Not LeerPorcentajeCelda(txtPorcentajeTodas.Text, porcentaje) Then
                MessageBox.Show("Escribí un % válido (ej: 30).", "% por rubro / proveedor", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' Commits any open cell edit first, so it is not written back over the bulk value
            ' afterwards.
            grilla.EndEdit()
            For Each fila As DataGridViewRow In grilla.Rows
                ' Hidden rows keep their values. Example: 30.5 is written as "30.5" using the
                ' format in cultura.
                If fila.Visible Then
                    fila.Cells("Nuevo").Value = porcentaje.ToString("0.##", contexto.estado.cultura)
                    guardarEscrito.Invoke(fila)
                    mostrarPrecioNuevo.Invoke(fila)
                End If
            Next
        End Sub

        ' "Borrar todo lo escrito en las filas visibles" (no toca la base hasta aplicar).
        Friend Sub BorrarEscrito(s As Object, e As EventArgs)
            ' Only visible rows are cleared, so hidden rows keep their values. guardarEscrito
            ' receives each emptied row.
            grilla.EndEdit()
            For Each fila As DataGridViewRow In grilla.Rows
                If fila.Visible Then
                    fila.Cells("Nuevo").Value = ""
                    guardarEscrito.Invoke(fila)
                    mostrarPrecioNuevo.Invoke(fila)
                End If
            Next
        End Sub

        ' "Aplicar todo a la base": recalcula y graba todos los % escritos.
        Friend Sub AplicarEnBase(s As Object, e As EventArgs)
            grilla.EndEdit()
            ' Commits the open edit so its value is among the pending ones.
            If cboLista.SelectedValue Is Nothing OrElse contexto.estado.tablaProductos Is Nothing Then Return
            Dim sucursal As Integer = Convert.ToInt32(cboLista.SelectedValue)
            ' The list name is read now and reused in both messages, even though recargar runs at
            ' the end.
            Dim nombreLista As String = cboLista.Text

            Dim pendientes As New List(Of KeyValuePair(Of String, Decimal))
            ' One unparsable value aborts the whole apply before any confirmation or database
            ' work.
            For Each escrito As KeyValuePair(Of String, String) In contexto.estado.porcentajesEscritos
                Dim porcentaje As Decimal
                If Not LeerPorcentajeCelda(escrito.Value, porcentaje) Then
                    MessageBox.Show("Hay un % que no es válido: """ & escrito.Value & """.", "% por rubro / proveedor", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                pendientes.Add(New KeyValuePair(Of String, Decimal)(escrito.Key, porcentaje))
            Next
            If pendientes.Count = 0 Then
                MessageBox.Show("Escribí el % nuevo en al menos una fila.", "% por rubro / proveedor", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            'Resumen corto y exacto de lo que se va a modificar (maximo 20 renglones).
            pendientes.Sort(
                Function(a, b) nivelDeClave.Invoke(a.Key).CompareTo(nivelDeClave.Invoke(b.Key)))
            Dim resumen As New StringBuilder()
            ' A set, so overlapping keys count each product once. "C5" with 10 products plus
            ' "C5|P12" covering 3 of them gives a total of 10, not 13.
            Dim productos As New HashSet(Of Integer)()
            Dim renglones As Integer = 0
            For Each pendiente As KeyValuePair(Of String, Decimal) In pendientes
                Dim filas As List(Of DataRow) = filasDeClave.Invoke(pendiente.Key)
                For Each fila As DataRow In filas
                    productos.Add(Convert.ToInt32(fila("Id")))
                Next
                ' Every pending key is counted, but only the first 20 get a line, and keys with no
                ' rows get none.
                renglones += 1
                If renglones > 20 OrElse filas.Count = 0 Then Continue For
                Dim primera As DataRow = filas(0)
                Dim rubro As String = Convert.ToString(primera("RubroNombre"))
                Dim proveedor As String = Convert.ToString(primera("ProvNombre"))
                If rubro.Trim() = "" Then rubro = "(Sin rubro)"
                If proveedor.Trim() = "" Then proveedor = "(Sin proveedor)"
                Dim descripcion As String
                ' Levels other than 2 and 3 are told apart by the key prefix: "C" means category,
                ' anything else supplier.
                Select Case nivelDeClave.Invoke(pendiente.Key)
                    Case 2 : descripcion = rubro & " / " & proveedor
                    Case 3 : descripcion = "Producto: " & Convert.ToString(primera("Descripcion"))
                    Case Else : descripcion = If(pendiente.Key.StartsWith("C"), "Rubro " & rubro, "Proveedor " & proveedor)
                End Select
                resumen.AppendLine("   • " & descripcion & " → " & formatoPorcentaje.Invoke(pendiente.Value) & If(filas.Count > 1, "  (" & filas.Count & " productos)", ""))
            Next
            ' With 25 pending keys this adds "… y 5 más".
            If renglones > 20 Then resumen.AppendLine("   … y " & (renglones - 20) & " más")
            Dim totalProductos As Integer = productos.Count
            If MessageBox.Show("Lista: " & nombreLista & vbCrLf & vbCrLf & resumen.ToString() & vbCrLf & "Total: " & totalProductos & " productos. Las demás listas no se tocan." & vbCrLf & "Antes se guarda un respaldo de los precios actuales (tabla RespaldoPreciosVenta)." & vbCrLf & vbCrLf & "¿Aplicar?", "% por rubro / proveedor", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

            Dim porcentajePorProducto As New Dictionary(Of Integer, Decimal)
            Dim filaPorProducto As New Dictionary(Of Integer, DataRow)
            ' pendientes was sorted by nivelDeClave. When a product falls under several keys, it takes the
            ' percentage of the key with the highest nivelDeClave value, because that key is assigned last.
            For Each pendiente As KeyValuePair(Of String, Decimal) In pendientes
                For Each fila As DataRow In filasDeClave.Invoke(pendiente.Key)
                    Dim productoId As Integer = Convert.ToInt32(fila("Id"))
                    porcentajePorProducto(productoId) = pendiente.Value : filaPorProducto(productoId) = fila
                Next
            Next
            Dim actualizados As Integer = 0
            Dim sinCosto As Integer = 0
            ' The previous cursor is restored on both the failure and the success paths.
            Dim cursorAnterior As Cursor = contexto.dialogo.Cursor
            contexto.dialogo.Cursor = Cursors.WaitCursor
            Try
                ' The backup table is created on first use.
                BaseDatos.EjecutarSQL("CREATE TABLE IF NOT EXISTS RespaldoPreciosVenta (ProductoId INTEGER NOT NULL, SucursalId INTEGER NOT NULL, PrecioVenta DECIMAL(18,2), Porcentaje DECIMAL(18,6), Fecha DATETIME)")
                ' Only the latest backup is kept, because each apply empties the table first.
                BaseDatos.EjecutarSQL("DELETE FROM RespaldoPreciosVenta")
                ' Every ProductoStockSucursal row is copied, across all sucursales, before any
                ' update runs.
                BaseDatos.EjecutarSQL("INSERT INTO RespaldoPreciosVenta (ProductoId, SucursalId, PrecioVenta, Porcentaje, Fecha) SELECT ProductoId, SucursalId, PrecioVenta, Porcentaje, GETDATE() FROM ProductoStockSucursal")
                ' Recalcula el precio nuevo de cada producto (costo x (1+%)) y graba el % y el precio.
                BaseDatos.EnTransaccion(
                    Sub(conn, tx)
                        For Each item As KeyValuePair(Of Integer, Decimal) In porcentajePorProducto
                            ' Cost comes from frmPrincipal.CostoBienDeFila, given the product's
                            ' first captured row.
                            Dim costo As Decimal = contexto.estado.principal.CostoBienDeFila(filaPorProducto(item.Key))
                            ' A zero or negative cost leaves that product's price and percentage
                            ' as they were, and it is counted in sinCosto.
                            If costo <= 0 Then
                                sinCosto += 1 'sin costo cargado: no se le puede calcular un precio (queda igual)
                                Continue For
                            End If
                            ' Rounded to 2 decimals (Decimal rounding defaults to ties-to-even).
                            ' Cost 100 at 30 gives 130.00, and cost 10.05 at 5 gives 10.5525,
                            ' which rounds to 10.55.
                            Dim precio As Decimal = Math.Round(costo * (1 + item.Value / 100D), 2)
                            BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE ProductoStockSucursal SET Porcentaje=@Pc, PrecioVenta=@Pr, FechaActualizacion=GETDATE() WHERE ProductoId=@P AND SucursalId=@S",
                                                    BaseDatos.Param("@Pc", item.Value), BaseDatos.Param("@Pr", precio), BaseDatos.Param("@P", item.Key), BaseDatos.Param("@S", sucursal))
                            ' The counters are captured by the lambda and read after the
                            ' transaction for the final message.
                            actualizados += 1
                        Next
                    End Sub)
            Catch ex As Exception
                ' porcentajesEscritos is not cleared on failure, so the written values stay for another attempt.
                contexto.dialogo.Cursor = cursorAnterior
                MessageBox.Show("No se pudo aplicar el porcentaje (no se cambió nada):" & vbCrLf & ex.Message, "% por rubro / proveedor", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            contexto.dialogo.Cursor = cursorAnterior
            ' The caller is expected to check this flag after the dialog closes.
            contexto.estado.preciosCambiados = True 'Hubo actualizaciones de precios, hay que refrescar la pantalla principal al cerrar
            ' Cleared only after success, so the reload that follows shows no pending values.
            contexto.estado.porcentajesEscritos.Clear()
            MessageBox.Show("Listo. Precios actualizados en """ & nombreLista & """: " & actualizados & If(sinCosto > 0, vbCrLf & "Sin costo cargado (no se tocaron): " & sinCosto, ""), "% por rubro / proveedor", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Reloads so the grid shows the new Pc values in its range column.
            recargar.Invoke()
        End Sub

        ''' <summary>
        ''' Initial load for the dialog.
        ''' </summary>
        Friend Sub DialogoMostrado(s As Object, e As EventArgs)
            ' Records the current list as the baseline that CboListaCambio reverts to when a change is
            ' declined.
            listaAceptada = cboLista.SelectedValue
            recargar.Invoke()
            txtBuscar.Focus()
        End Sub

    End Class

    ''' <summary>
    ''' Shares the dialog form and its state between the handler objects.
    ''' </summary>
    Friend NotInheritable Class ContextoAjustePorcentajes
        Public dialogo As Form
        Public estado As EstadoAjustePorcentajes

        Public Sub New(anterior As ContextoAjustePorcentajes)
            ' A null argument leaves dialogo unset. estado is never copied and starts as Nothing.
            If anterior IsNot Nothing Then
                dialogo = anterior.dialogo
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Routes the hover and click events of the card's parts, so hovering any part highlights the
    ''' whole card.
    ''' </summary>
    Friend NotInheritable Class EventosCardModulo
        ''' <summary>
        ''' The handlers come in pairs. The MouseEnter ones (Card, Imagen, Titulo, Descripcion) pass True
        ''' to accionHover, while the MouseLeave ones pass False. The four Click handlers all call accion.
        ''' </summary>
        Public card As TableLayoutPanel
        Public accionHover As Action(Of Boolean)
        Public accion As Action

        ''' <summary>
        ''' Light mint while hovered and white otherwise, applied to the whole card panel.
        ''' </summary>
        Friend Sub PintarHover(activo As Boolean)
            card.BackColor = If(activo, Color.FromArgb(240, 255, 250), Color.White)
        End Sub

        Friend Sub CardMouseEnter(s As Object, e As EventArgs)
            EntrarCard()
        End Sub

        ''' <summary>
        ''' The parameterless Entrar/Salir/Clic methods can be called directly, without event
        ''' arguments.
        ''' </summary>
        Friend Sub EntrarCard()
            accionHover.Invoke(True)
        End Sub

        Friend Sub CardMouseLeave(s As Object, e As EventArgs)
            SalirCard()
        End Sub

        Friend Sub SalirCard()
            accionHover.Invoke(False)
        End Sub

        Friend Sub ImagenMouseEnter(s As Object, e As EventArgs)
            EntrarImagen()
        End Sub

        Friend Sub EntrarImagen()
            accionHover.Invoke(True)
        End Sub

        Friend Sub ImagenMouseLeave(s As Object, e As EventArgs)
            SalirImagen()
        End Sub

        Friend Sub SalirImagen()
            accionHover.Invoke(False)
        End Sub

        Friend Sub TituloMouseEnter(s As Object, e As EventArgs)
            EntrarTitulo()
        End Sub

        Friend Sub EntrarTitulo()
            accionHover.Invoke(True)
        End Sub

        Friend Sub TituloMouseLeave(s As Object, e As EventArgs)
            SalirTitulo()
        End Sub

        Friend Sub SalirTitulo()
            accionHover.Invoke(False)
        End Sub

        Friend Sub DescripcionMouseEnter(s As Object, e As EventArgs)
            EntrarDescripcion()
        End Sub

        Friend Sub EntrarDescripcion()
            accionHover.Invoke(True)
        End Sub

        Friend Sub DescripcionMouseLeave(s As Object, e As EventArgs)
            SalirDescripcion()
        End Sub

        Friend Sub SalirDescripcion()
            accionHover.Invoke(False)
        End Sub

        Friend Sub CardClick(s As Object, e As EventArgs)
            ClicCard()
        End Sub

        Friend Sub ClicCard()
            accion.Invoke()
        End Sub

        Friend Sub ImagenClick(s As Object, e As EventArgs)
            ClicImagen()
        End Sub

        Friend Sub ClicImagen()
            accion.Invoke()
        End Sub

        Friend Sub TituloClick(s As Object, e As EventArgs)
            ClicTitulo()
        End Sub

        Friend Sub ClicTitulo()
            accion.Invoke()
        End Sub

        Friend Sub DescripcionClick(s As Object, e As EventArgs)
            ClicDescripcion()
        End Sub

        Friend Sub ClicDescripcion()
            accion.Invoke()
        End Sub
    End Class

    ''' <summary>
    ''' Runs one stored action when the quick-access button is clicked.
    ''' </summary>
    Friend NotInheritable Class EventosBtnAccesoRapido
        Public accion As Action

        Friend Sub BtnClick(s As Object, e As EventArgs)
            ClicBoton()
        End Sub

        Friend Sub ClicBoton()
            accion.Invoke()
        End Sub
    End Class

    ''' <summary>
    ''' Hover-only counterpart of EventosCardModulo: it has no click handlers.
    ''' </summary>
    Friend NotInheritable Class EventosCardValor
        ''' <summary>
        ''' The handlers alternate as well: CardMouseEnter, TituloMouseEnter and SubtituloMouseEnter pass
        ''' True to accionHover, while CardMouseLeave, TituloMouseLeave and SubtituloMouseLeave pass False.
        ''' </summary>
        Public card As TableLayoutPanel
        Public accionHover As Action(Of Boolean)

        ''' <summary>
        ''' Uses the same colours as EventosCardModulo.PintarHover, so both card kinds look alike on
        ''' hover.
        ''' </summary>
        Friend Sub PintarHover(activo As Boolean)
            card.BackColor = If(activo, Color.FromArgb(240, 255, 250), Color.White)
        End Sub

        Friend Sub CardMouseEnter(s As Object, e As EventArgs)
            EntrarCard()
        End Sub

        Friend Sub EntrarCard()
            accionHover.Invoke(True)
        End Sub

        Friend Sub CardMouseLeave(s As Object, e As EventArgs)
            SalirCard()
        End Sub

        Friend Sub SalirCard()
            accionHover.Invoke(False)
        End Sub

        Friend Sub TituloMouseEnter(s As Object, e As EventArgs)
            EntrarTitulo()
        End Sub

        Friend Sub EntrarTitulo()
            accionHover.Invoke(True)
        End Sub

        Friend Sub TituloMouseLeave(s As Object, e As EventArgs)
            SalirTitulo()
        End Sub

        Friend Sub SalirTitulo()
            accionHover.Invoke(False)
        End Sub

        Friend Sub SubtituloMouseEnter(s As Object, e As EventArgs)
            EntrarSubtitulo()
        End Sub

        Friend Sub EntrarSubtitulo()
            accionHover.Invoke(True)
        End Sub

        Friend Sub SubtituloMouseLeave(s As Object, e As EventArgs)
            SalirSubtitulo()
        End Sub

        Friend Sub SalirSubtitulo()
            accionHover.Invoke(False)
        End Sub
    End Class

    ''' <summary>Estado del diálogo "% por rubro / proveedor".</summary>
    Friend NotInheritable Class EstadoAjustePorcentajes
        ' Cultura con que se escriben los porcentajes.
        Public cultura As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        ' Productos de la lista elegida.
        Public tablaProductos As DataTable
        ' Clave de agrupación -> filas de productos.
        Public filasPorClave As New Dictionary(Of String, List(Of DataRow))
        ' Clave -> % escrito y todavía no aplicado.
        Public porcentajesEscritos As New Dictionary(Of String, String)
        ' Hubo cambios de precios: recargar la grilla al cerrar.
        Public preciosCambiados As Boolean
        ''' <summary>
        ''' Used by AplicarEnBase to compute each product's cost through CostoBienDeFila.
        ''' </summary>
        Public principal As frmPrincipal
    End Class

End Class
