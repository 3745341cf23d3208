Imports System.ComponentModel
Imports System.Data.SQLite

Partial Public Class frmPrincipal
    Inherits Form

    ' ---------- Pestaña "Ventas" ----------

    ' ===== Tablero de KPIs (Ventas, Total vendido, Ganancia, etc.) sobre el Historial =====
    Private Sub ExplicarVentas(nombre As String)
        ' Each block is a heading with its lines; the list keeps insertion order, which is the
        ' order MostrarExplicacion receives them in.
        Dim bloques As New List(Of KeyValuePair(Of String, List(Of String)))()
        Dim verCostos As Boolean = VerCostosEnVentas()
        ' Index 0 of each filter combo is taken as no filter, so both no selection (-1) and the
        ' first entry yield "", which the messages below read as "all".
        Dim txt As Func(Of ComboBox, String) =
            Function(cb As ComboBox) If(cb Is Nothing OrElse cb.SelectedIndex <= 0, "", cb.Text.Trim())
        Dim L As List(Of String)

        L = New List(Of String)()
        L.Add("Una fila por cada venta. Las notas de crédito (devoluciones) aparecen en rojo.")
        L.Add("Para cada venta: fecha, sucursal, cliente, mascota, forma de pago, cantidad de ítems, subtotal, descuento, recargo, total, si está cobrada y el estado." & If(verCostos, " También el costo y el margen.", ""))
        L.Add("Doble clic (o ""Ver"") en una venta para ver su detalle.")
        bloques.Add(New KeyValuePair(Of String, List(Of String))("¿Qué muestra?", L))

        L = New List(Of String)()
        ' The date range is described only when the checkbox exists and is checked; otherwise the
        ' message states the 1000-sale cap for an unbounded period.
        If chkVtaFecha IsNot Nothing AndAlso chkVtaFecha.Checked Then
            L.Add("Período: del " & dtpVtaDesde.Value.ToString("dd/MM/yyyy") & " al " & dtpVtaHasta.Value.ToString("dd/MM/yyyy") & " (los dos días incluidos, hasta las 23:59).")
        Else
            L.Add("Período: todas las fechas (se muestran las últimas 1000 ventas).")
        End If
        Dim sucT As String = txt(cboVtaSucursal)
        L.Add("Sucursal: " & If(sucT = "", "todas", sucT) & ".")
        ' nF counts only the optional filters below; period and branch are always described, so
        ' they never add to it. When it stays 0, a single "no other filters" line is added at the
        ' end.
        Dim nF As Integer = 0
        Dim pagoT As String = txt(cboVtaFormaPago)
        If pagoT <> "" Then L.Add("Forma de pago: " & pagoT & " (incluye los pagos divididos que usan esa forma, por ejemplo ""Efectivo + Transferencia"").") : nF += 1
        Dim rubT As String = txt(cboVtaRubro)
        If rubT <> "" Then
            ' A ValorComboFiltro result of -1 selects the Consultorio wording, which speaks of
            ' services rather than products of a rubro.
            If ValorComboFiltro(cboVtaRubro) = -1 Then
                L.Add("Rubro: Consultorio → solo las ventas que tienen algún servicio. Se muestra la venta completa.")
            Else
                L.Add("Rubro: " & rubT & " → solo las ventas que tienen al menos un producto de ese rubro. Se muestra la venta completa (con todos sus ítems).")
            End If
            nF += 1
        End If
        Dim provT As String = txt(cboVtaProveedor)
        If provT <> "" Then L.Add("Proveedor: " & provT & " → solo las ventas que tienen al menos un producto de ese proveedor. Se muestra la venta completa.") : nF += 1
        Dim tservT As String = txt(cboVtaTipoServ)
        If tservT <> "" Then L.Add("Tipo de servicio: " & tservT & " → solo las ventas que incluyen un servicio de ese tipo. Se muestra la venta completa.") : nF += 1
        Dim busq As String = ""
        ' Reading the search text is wrapped so any failure just leaves busq empty and the
        ' explanation still opens, without a search line.
        Try
            If txtBuscarGrilla.ContainsKey(nombre) Then busq = BuscadorPalabras.TextoBusqueda(txtBuscarGrilla(nombre)).Trim()
        Catch
        End Try
        If busq <> "" Then L.Add("Búsqueda: """ & busq & """ → solo las filas que tienen ese texto en el cliente, la mascota, la sucursal, la forma de pago, el estado u observaciones.") : nF += 1
        If nF = 0 Then L.Add("Sin otros filtros (forma de pago, rubro, proveedor, tipo de servicio o búsqueda).")
        bloques.Add(New KeyValuePair(Of String, List(Of String))("Filtros que estás usando", L))

        L = New List(Of String)()
        L.Add("Ventas: cantidad de ventas de la grilla (sin las anuladas ni las notas de crédito).")
        L.Add("Total vendido: la suma de los totales. Las notas de crédito RESTAN y las anuladas no se cuentan.")
        L.Add("Las ventas con pago en domicilio todavía no cobrado SÍ se cuentan.")
        If CostosEnResumenArriba() Then
            L.Add("Costo: lo que costó la mercadería vendida (costo de cada ítem al momento de la venta × cantidad).")
            L.Add("Ganancia: total vendido − costo.")
        End If
        L.Add("Los montos cambian solos al tocar cualquier filtro o escribir en el buscador.")
        bloques.Add(New KeyValuePair(Of String, List(Of String))("Los montos de arriba", L))

        L = New List(Of String)()
        Try
            ' The count comes from the bound table's DefaultView or from the DataView itself, so
            ' it reflects the active RowFilter; a failure here drops only this line, not the
            ' dialog.
            Dim nFilas As Integer = 0
            If grillas.ContainsKey(nombre) Then
                Dim g = grillas(nombre)
                If TypeOf g.DataSource Is DataTable Then
                    nFilas = CType(g.DataSource, DataTable).DefaultView.Count
                ElseIf TypeOf g.DataSource Is DataView Then
                    nFilas = CType(g.DataSource, DataView).Count
                Else
                    nFilas = g.Rows.Count
                End If
            End If
            ' Singular only for exactly one row: 1 gives "1 fila en la grilla", 1234 gives "1.234
            ' filas" or "1,234 filas" depending on the current culture's group separator.
            L.Add(If(nFilas = 1, nFilas.ToString("N0") & " fila en la grilla.", nFilas.ToString("N0") & " filas en la grilla."))
        Catch : End Try
        L.Add("Para totales por día, por forma de pago, por rubro, etc., usá Informes.")
        bloques.Add(New KeyValuePair(Of String, List(Of String))("Resultado", L))

        MostrarExplicacion("¿Qué estoy viendo?", "Ventas", bloques)
    End Sub

    Private Function CrearKpisVentas() As Control
        ' Four equal columns of 25% each hold the cards for count, total, cost and profit, in that
        ' order.
        Dim kpis As New TableLayoutPanel() With {
            .Dock = DockStyle.Top, .Height = 72, .ColumnCount = 4, .RowCount = 1,
            .BackColor = Color.FromArgb(241, 245, 249), .Padding = New Padding(8, 4, 8, 6)}
        For i As Integer = 0 To 3
            kpis.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25.0F))
        Next
        ' Labels start as a dash until ActualizarKpisVentas fills them, so the strip shows no
        ' figures before the first load.
        lblVtaKpiCant.Text = "—"
        lblVtaKpiTotal.Text = "—"
        lblVtaKpiCosto.Text = "—"
        lblVtaKpiGanancia.Text = "—"
        kpis.Controls.Add(CrearTarjetaKpi("VENTAS", lblVtaKpiCant, Color.FromArgb(59, 130, 246)), 0, 0)
        kpis.Controls.Add(CrearTarjetaKpi("TOTAL VENDIDO", lblVtaKpiTotal, Color.FromArgb(34, 130, 71)), 1, 0)
        kpis.Controls.Add(CrearTarjetaKpi("COSTO", lblVtaKpiCosto, Color.FromArgb(217, 119, 6)), 2, 0)
        kpis.Controls.Add(CrearTarjetaKpi("GANANCIA", lblVtaKpiGanancia, Color.FromArgb(21, 101, 192)), 3, 0)
        ' When costs are not shown, the cost and profit cards, reached as the labels' parents, are
        ' removed and the two remaining cards are spread over two 50% columns.
        If Not CostosEnResumenArriba() Then
            kpis.Controls.Remove(lblVtaKpiCosto.Parent)
            kpis.Controls.Remove(lblVtaKpiGanancia.Parent)
            kpis.ColumnStyles.Clear()
            kpis.ColumnCount = 2
            kpis.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
            kpis.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50.0F))
        End If
        Return kpis
    End Function

    Private Sub ActualizarKpisVentas(tabla As DataTable)
        Try
            Dim cant As Integer = 0
            Dim total As Decimal = 0D, costo As Decimal = 0D, ganancia As Decimal = 0D
            ' Walks DefaultView rather than Rows, so only rows left visible by the current filter
            ' and search are added up.
            For Each drv As DataRowView In tabla.DefaultView
                ' Without an Estado column, estado is "" and every row counts as a sale.
                Dim estado As String = If(tabla.Columns.Contains("Estado"), Convert.ToString(drv("Estado")), "")
                ' Annulled rows add nothing at all; credit notes are left out of the count only,
                ' and their Total, CostoProveedor and Margen still enter the sums as stored.
                ' Example: rows in states Cobrada, Devolución and Anulada give cant 1 and sums
                ' over the first two rows.
                If String.Equals(estado, "Anulada", StringComparison.OrdinalIgnoreCase) Then Continue For
                If Not String.Equals(estado, "Devolución", StringComparison.OrdinalIgnoreCase) Then cant += 1
                ' A missing column contributes 0, so a table without cost columns leaves costo and
                ' ganancia at 0.
                If tabla.Columns.Contains("Total") Then total += DecKpi(drv("Total"))
                If tabla.Columns.Contains("CostoProveedor") Then costo += DecKpi(drv("CostoProveedor"))
                If tabla.Columns.Contains("Margen") Then ganancia += DecKpi(drv("Margen"))
            Next
            lblVtaKpiCant.Text = cant.ToString("N0")
            lblVtaKpiTotal.Text = "$ " & total.ToString("N2")
            ' Cost and profit get figures only when CostosEnResumenArriba allows, matching the
            ' cards CrearKpisVentas keeps; any exception leaves all labels with their previous
            ' text.
            If CostosEnResumenArriba() Then
                lblVtaKpiCosto.Text = "$ " & costo.ToString("N2")
                lblVtaKpiGanancia.Text = "$ " & ganancia.ToString("N2")
            Else
                lblVtaKpiCosto.Text = "—"
                lblVtaKpiGanancia.Text = "—"
            End If
        Catch
        End Try
    End Sub

    ''' <summary>Total vendido HOY (fecha actual). Incluye ventas con delivery todavía no cobrado.</summary>
    Private Function VentasDeHoy() As Decimal
        ' Today is the half-open range from midnight today to midnight tomorrow, so a sale at
        ' 23:59:59 counts and one at 00:00 tomorrow does not. Only Anulada is excluded, and a null
        ' Estado is compared as empty, so such sales are kept.
        Dim v = BaseDatos.ObtenerValor(
            "SELECT ISNULL(SUM(Total),0) FROM Ventas " &
            "WHERE ISNULL(Estado,'') NOT IN ('Anulada') AND Fecha >= @HoyD AND Fecha < @HoyH",
            BaseDatos.Param("@HoyD", Date.Today),
            BaseDatos.Param("@HoyH", Date.Today.AddDays(1)))
        ' No result or a DBNull becomes 0.
        If v Is Nothing OrElse IsDBNull(v) Then Return 0D
        Return Convert.ToDecimal(v)
    End Function

    ''' <summary>Refresca el número "Ventas hoy" (encabezado e inicio).</summary>
    Private Sub ActualizarVentasHoy()
        Try
            ' One query feeds both the header and home labels; if it throws, both keep their
            ' previous text.
            Dim t As Decimal = VentasDeHoy()
            lblHeaderVentas.Text = String.Format("$ {0:N2}", t)
            lblHomeVentas.Text = String.Format("$ {0:N2}", t)
        Catch
        End Try
    End Sub

    ' ===== Filtros rápidos y historial por pestaña =====

    ''' <summary>
    ''' Devuelve la <see cref="DataTable"/> subyacente a la grilla (sea que su
    ''' DataSource sea una DataTable o un DataView con filtro). Útil para
    ''' actualizar totales (footer) y para reaplicar el buscador al refrescar.
    ''' </summary>
    Private Function TablaDeGrilla(nombre As String) As DataTable
        ' An unknown grid name or any DataSource other than a DataTable or DataView gives Nothing,
        ' so callers must check for it.
        If Not grillas.ContainsKey(nombre) Then Return Nothing
        Dim ds As Object = grillas(nombre).DataSource
        If TypeOf ds Is DataTable Then Return DirectCast(ds, DataTable)
        If TypeOf ds Is DataView Then Return DirectCast(ds, DataView).Table
        Return Nothing
    End Function

    Private Sub FiltrarGrilla(nombre As String, Optional texto As String = Nothing)
        If grillas.ContainsKey(nombre) Then
            Dim g = grillas(nombre)
            Dim t As String
            ' An explicit texto wins over the search box; passing Nothing reads that tab's box,
            ' and a tab without a box means no search.
            If texto IsNot Nothing Then
                t = texto.Trim()
            Else
                t = If(txtBuscarGrilla.ContainsKey(nombre),
                        BuscadorPalabras.TextoBusqueda(txtBuscarGrilla(nombre)).Trim(), "")
            End If
            ' Only DataView-bound grids are filtered here; a grid bound directly to a DataTable is
            ' left as it is.
            Dim dv As DataView = TryCast(g.DataSource, DataView)
            If dv Is Nothing Then Return

            If t = "" Then
                dv.RowFilter = ""
            Else
                ' Filtro "por palabras" sobre cada columna de texto, con OR entre las columnas.
                Dim partes As New List(Of String)()
                For Each col As DataColumn In dv.Table.Columns
                    If col.DataType Is GetType(String) Then
                        partes.Add(BuscadorPalabras.FiltroLike(col.ColumnName, t))
                    End If
                Next
                ' With no string columns the filter is cleared rather than set to an empty
                ' expression, so every row shows.
                dv.RowFilter = If(partes.Count > 0, String.Join(" OR ", partes), "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hace que el buscador de productos muestre PRIMERO los que <b>empiezan</b>
    ''' con el texto buscado, conservando el orden que ya
    ''' pidió el cliente (columnas, click en encabezado) como segundo criterio.
    ''' </summary>
    ''' <param name="grilla">La pestaña/grilla correspondiente (puede ser
    ''' <c>Nothing</c>).</param>
    ''' <param name="tabla">DataTable de la grilla.</param>
    ''' <param name="colTexto">Columna de texto por la que se ordena por inicio.</param>
    ''' <param name="texto">Texto del buscador (puede estar vacío).</param>
    ''' <param name="ordenPorDefecto">Orden a respetar cuando NO hay búsqueda
    ''' (sin incluir la columna interna _OrdenBusqueda).</param>
    Private Sub OrdenarPorComienzo(grilla As DataGridView, tabla As DataTable,
                                   colTexto As String, texto As String, ordenPorDefecto As String)
        Try
            Dim dv As DataView = tabla.DefaultView
            Dim sortActual As String = If(dv.Sort, "")

            ' La preferencia de orden del cliente (encabezados) se guarda como ordenBase;
            ' solo se toma del DataView si NO es ya el orden interno de búsqueda.
            If Not sortActual.StartsWith("[_OrdenBusqueda]") Then
                ' The user's order is kept in the table's ExtendedProperties under SortBase, so it
                ' survives while the view is sorted by the internal column and can be restored
                ' later. A sort that already starts with the internal column never overwrites it.
                tabla.ExtendedProperties("SortBase") = sortActual
            End If

            Const colOrden As String = "_OrdenBusqueda"
            ' Orden tal como lo dejó el cliente.
            Dim ordenBase As String = Convert.ToString(tabla.ExtendedProperties("SortBase"))

            ' Brackets and wildcards are dropped and quotes doubled, so the text can sit inside
            ' the LIKE literal: "O'Hara*" becomes "O''Hara".
            Dim busq As String = (If(texto, "")).Trim().
                Replace("[", "").Replace("]", "").Replace("*", "").Replace("%", "").Replace("'", "''")
            If busq = "" Then
                ' Sin búsqueda: restituir el orden que pidió el cliente.
                If sortActual.StartsWith("[_OrdenBusqueda]") Then dv.Sort = ordenBase
                Return
            End If

            If Not tabla.Columns.Contains(colOrden) Then
                ' The column is created once, with a constant 0 expression, and hidden in the grid
                ' when the grid already shows it.
                tabla.Columns.Add(colOrden, GetType(Integer), "0")
                If grilla IsNot Nothing AndAlso grilla.Columns.Contains(colOrden) Then grilla.Columns(colOrden).Visible = False
            End If
            ' Each search rewrites the expression. Example: colTexto "Nombre" and text "ali" give
            ' IIF([Nombre] LIKE 'ali%', 0, 1), so rows whose name starts with ali get 0 and all
            ' others get 1.
            tabla.Columns(colOrden).Expression = "IIF([" & colTexto & "] LIKE '" & busq & "%', 0, 1)"

            ' Sorting first by that 0/1 value puts the matches on top, then orders each group by
            ' the saved user sort or, if none was saved, by ordenPorDefecto.
            dv.Sort = "[" & colOrden & "] ASC, " & If(ordenBase <> "", ordenBase, ordenPorDefecto)
        Catch
        End Try
    End Sub

    Private Sub FiltrarGrillaInformes()
        If grillas.ContainsKey("Informes") Then
            Dim g = grillas("Informes")
            Dim texto As String = txtInformeBuscar.Text.Trim()
            Dim dv As DataView = TryCast(g.DataSource, DataView)
            If dv Is Nothing Then Return

            ' An empty box clears the filter and restores the label's default color, but leaves
            ' the label text as it was.
            If texto = "" Then
                dv.RowFilter = ""
                lblInformeTotales.ForeColor = Color.FromArgb(30, 41, 59)
                Return
            End If

            ' Brackets go first, so [, % and * each match themselves in the LIKE pattern.
            Dim esc As String = texto.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
            ' Example: "50%" becomes "50[%]", and each string column gets [Col] LIKE '%50[%]%';
            ' the terms are joined with OR, so a match in any column keeps the row.
            Dim exprs As New List(Of String)()
            For Each col As DataColumn In dv.Table.Columns
                If col.DataType Is GetType(String) Then
                    exprs.Add($"[{col.ColumnName}] LIKE '%{esc}%'")
                End If
            Next
            dv.RowFilter = If(exprs.Count > 0, String.Join(" OR ", exprs), "")

            ' Visible rows are counted after filtering; the total is the table's full row count,
            ' whatever the filter.
            Dim visibles As Integer = dv.Count
            Dim total As Integer = If(dv.Table IsNot Nothing, dv.Table.Rows.Count, 0)
            ' NO tapar el total de la derecha. Se actualiza solo la parte
            ' "Mostrando X de Y", partiendo del texto actual por el separador.
            Dim txt As String = lblInformeTotales.Text
            ' Example: from "  Mostrando 3 de 10   |  $ 1.500,00" the part after the bar is kept,
            ' so only the count before it changes; a text without "|" loses its right part.
            Dim corte As Integer = txt.IndexOf("|")
            Dim restoDer As String = If(corte >= 0, "   |  " & txt.Substring(corte + 1).Trim(), "")
            lblInformeTotales.Text = $"  Mostrando {visibles} de {total}   {restoDer}"
            ' Blue marks an active filter; clearing the box sets the default color back.
            lblInformeTotales.ForeColor = Color.FromArgb(59, 130, 246)
        End If
    End Sub

    Private Sub BuscarHistorialRecordatorios(nombre As String, texto As String, Optional campo As String = "")
        If grillas.ContainsKey(nombre) Then
            Dim grilla = grillas(nombre)
            Dim t As String = texto.Trim()
            Dim tieneCalendario As Boolean = panelCalendarioRecordatorios.ContainsKey(nombre)

            ' A grid bound straight to a DataTable is rebound to its DefaultView, so this search
            ' and later ones can set RowFilter on it.
            Dim dv As DataView = TryCast(grilla.DataSource, DataView)
            If dv Is Nothing Then
                Dim dt As DataTable = TryCast(grilla.DataSource, DataTable)
                If dt IsNot Nothing Then
                    dv = dt.DefaultView
                    grilla.DataSource = dv
                End If
            End If

            ' An empty search clears the filter, shows the calendar panel if this tab has one
            ' and hides the grid. The tab keeps its caption either way: SeleccionarTab, CargarTodo
            ' and CargarTabSiPendiente find it by that name.
            If t = "" Then
                If dv IsNot Nothing Then dv.RowFilter = ""
                If tieneCalendario Then panelCalendarioRecordatorios(nombre).Visible = True
                ' The grid is hidden even when this tab has no calendar panel.
                grilla.Visible = False
            Else
                ' If the source is neither a DataView nor a DataTable, non-empty text changes
                ' nothing, not even visibility.
                If dv IsNot Nothing Then
                    If tieneCalendario Then panelCalendarioRecordatorios(nombre).Visible = False
                    grilla.Visible = True

                    ' Brackets go first, so [, % and * each match themselves in the LIKE pattern.
                    Dim esc As String = t.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
                    Dim exprs As New List(Of String)()
                    ' A named campo that exists limits the search to that column; an empty or
                    ' unknown campo falls back to the fixed list, of which only the columns
                    ' present are used.
                    If campo.Length > 0 AndAlso dv.Table.Columns.Contains(campo) Then
                        exprs.Add($"[{campo}] LIKE '%{esc}%'")
                    Else
                        For Each nombreCol In New String() {"Cliente", "Mascota", "Tipo", "Estado", "Canal", "Mensaje"}
                            If dv.Table.Columns.Contains(nombreCol) Then
                                exprs.Add($"[{nombreCol}] LIKE '%{esc}%'")
                            End If
                        Next
                    End If
                    ' If none of the listed columns exist, the filter is cleared and all rows
                    ' show.
                    dv.RowFilter = If(exprs.Count > 0, String.Join(" OR ", exprs), "")
                End If
            End If
        End If
    End Sub

    Private Sub BuscarHistorialPedidos(nombre As String, texto As String, Optional campo As String = "")
        If grillas.ContainsKey(nombre) Then
            Dim grilla = grillas(nombre)
            Dim t As String = texto.Trim()
            Dim tieneCalendario As Boolean = panelCalendarioPedidos.ContainsKey(nombre)

            ' As for reminders, a DataTable source becomes its DefaultView so RowFilter can be
            ' set.
            Dim dv As DataView = TryCast(grilla.DataSource, DataView)
            If dv Is Nothing Then
                Dim dt As DataTable = TryCast(grilla.DataSource, DataTable)
                If dt IsNot Nothing Then
                    dv = dt.DefaultView
                    grilla.DataSource = dv
                End If
            End If

            ' With no text the calendar view returns and the grid is hidden. As for reminders,
            ' the tab keeps its caption.
            If t = "" Then
                If dv IsNot Nothing Then dv.RowFilter = ""
                If tieneCalendario Then panelCalendarioPedidos(nombre).Visible = True
                ' The grid is hidden even when this tab has no calendar panel.
                grilla.Visible = False
            Else
                ' If the source is neither a DataView nor a DataTable, non-empty text changes
                ' nothing, and the selected id is kept.
                If dv IsNot Nothing Then
                    If tieneCalendario Then panelCalendarioPedidos(nombre).Visible = False
                    grilla.Visible = True
                    ' While the grid is shown, its row is the pedido Editar and Eliminar act on.
                    pedidoSeleccionadoId = 0

                    ' Brackets go first, so [, % and * each match themselves in the LIKE pattern.
                    Dim esc As String = t.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
                    Dim exprs As New List(Of String)()
                    ' A named campo that exists limits the search to that column; otherwise only
                    ' the listed columns present in the table are searched.
                    If campo.Length > 0 AndAlso dv.Table.Columns.Contains(campo) Then
                        exprs.Add($"[{campo}] LIKE '%{esc}%'")
                    Else
                        ' Bracketing each name keeps columns with spaces, such as "Detalle
                        ' pedido", valid in the filter expression.
                        For Each nombreCol In New String() {"Cliente", "Producto", "Detalle pedido", "Estado", "Canal", "Telefono", "Observaciones"}
                            If dv.Table.Columns.Contains(nombreCol) Then
                                exprs.Add($"[{nombreCol}] LIKE '%{esc}%'")
                            End If
                        Next
                    End If
                    ' If none of the listed columns exist, the filter is cleared and all rows
                    ' show.
                    dv.RowFilter = If(exprs.Count > 0, String.Join(" OR ", exprs), "")
                End If
            End If
        End If
    End Sub

End Class
