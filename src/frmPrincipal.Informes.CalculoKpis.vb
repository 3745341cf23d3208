' Builds the summary shown above the report grid: a banner describing the current report and its
' active filters, and four KPI cards (count, total, cost and profit) whose values and titles
' depend on the report type. KPI values come from one of two paths. ActualizarKpisSegunInforme
' sums them in memory from the loaded DataTable, while ActualizarKpisDesdeConsulta wraps the
' report SQL in an aggregate query. GuardarConsultaInforme stores the last report SQL and its
' parameter values in form fields, which ConsultaLegible later reads to print the query with
' values inlined. Both KPI paths blank cost and profit when CostosEnResumenArriba returns False.
Imports System.Data.SQLite

Partial Public Class frmPrincipal
    Inherits Form

    ' Última consulta de informe armada por el último Buscar.
    ' Consulta usada para los KPIs del informe.

    Private Function SucursalCasaCentralId() As Integer
        ' The id is cached once positive, so the queries run only until a branch has been found; a
        ' failed or empty lookup leaves the field unchanged and the next call tries again.
        If _sucCasaCentralId > 0 Then Return _sucCasaCentralId
        Try
            ' Prefers the lowest-Id active branch whose name contains "casa central" in any letter
            ' case.
            Dim v = BaseDatos.ObtenerValor("SELECT TOP 1 Id FROM Sucursales WHERE Activa=1 AND LOWER(Nombre) LIKE '%casa central%' ORDER BY Id")
            If v Is Nothing OrElse IsDBNull(v) Then
                ' Falls back to the lowest-Id active branch when no name matches.
                v = BaseDatos.ObtenerValor("SELECT TOP 1 Id FROM Sucursales WHERE Activa=1 ORDER BY Id")
            End If
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then _sucCasaCentralId = Convert.ToInt32(v)
        Catch
        End Try
        ' Any database error is swallowed, so the caller gets whatever the cache already held.
        Return _sucCasaCentralId
    End Function

    Private Sub ActualizarTextoBuscando(ByVal tipo As String)
        Try
            Dim rotulo As String = tipo
            ' Permisos.Informes is read as a two-column table of key and label; the last row whose
            ' key matches wins, and an unmatched type keeps its own name as the label.
            For i As Integer = 0 To Permisos.Informes.GetLength(0) - 1
                If String.Equals(Permisos.Informes(i, 0), tipo, StringComparison.OrdinalIgnoreCase) Then rotulo = Permisos.Informes(i, 1)
            Next
            If tipo = "KilosCompras" Then rotulo = "Kilos comprados por proveedor"
            ' Lista de filtros activos para el texto del banner
            Dim Cond As New List(Of String)
            ' Fecha
            If chkInformeFecha.Checked Then
                ' Cond always starts with exactly one date entry, which the count check below
                ' relies on.
                Cond.Add("Del " & dtpInformeDesde.Value.ToString("dd/MM/yyyy") & " al " & dtpInformeHasta.Value.ToString("dd/MM/yyyy"))
            Else
                Cond.Add("Todas las fechas")
            End If
            ' Helper local: agrega una condición si el combo tiene valor
            Dim agregarCondicion = Sub(cbo As ComboBox, prefijo As String)
                                       ' A combo with no SelectedValue, or on its "Todos" row (DBNull), counts as
                                       ' no filter.
                                       If cbo IsNot Nothing AndAlso cbo.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cbo.SelectedValue) Then
                                           ' The combo's displayed text is shown, not its value.
                                           Cond.Add(prefijo & ": " & cbo.Text)
                                       End If
                                   End Sub
            ' Sucursal: en todos los informes
            agregarCondicion(cboInformeSucursal, "Sucursal")
            ' KilosCompras only ever shows branch and supplier filters.
            If tipo = "KilosCompras" Then
                agregarCondicion(cboInformeProveedor, "Proveedor")
            Else
                agregarCondicion(cboInformeCliente, "Cliente")
                ' Rubro: en Items, Producto y Proveedor
                If tipo = "Items" OrElse tipo = "Producto" OrElse tipo = "Proveedor" Then agregarCondicion(cboInformeRubro, "Rubro")
                ' Proveedor: en Items, Producto y Rubro
                If tipo = "Items" OrElse tipo = "Producto" OrElse tipo = "Rubro" Then agregarCondicion(cboInformeProveedor, "Proveedor")
                agregarCondicion(cboInformePrecio, "Forma de pago")
                agregarCondicion(cboInformeTipoServ, "Tipo de servicio")
                Dim prodTxt As String = If(txtInformeProducto Is Nothing, "", txtInformeProducto.Text.Trim())
                If prodTxt <> "" Then Cond.Add("Producto: """ & prodTxt & """")
            End If
            ' Example: a "Ventas" report with all dates and no combo set gives "Todas las fechas ·
            ' sin otros filtros".
            If Cond.Count = 1 AndAlso tipo <> "KilosCompras" Then Cond.Add("sin otros filtros")
            ' Any error while building the text is swallowed and leaves the previous banner in
            ' place.
            lblInformeBuscando.Text = "Estás viendo: " & " " & rotulo & "     ·     " & String.Join("     ·     ", Cond.ToArray()) & "     (doble clic en una fila = detalle)"
        Catch
        End Try
    End Sub


    ' Interpreta el valor de un KPI como Decimal sin fallar
    Private Shared Function DecKpi(ByVal v As Object) As Decimal
        If v Is Nothing OrElse IsDBNull(v) Then Return 0D
        Dim d As Decimal
        ' Values are round-tripped through their string form, so anything non-numeric counts as 0
        ' instead of throwing.
        If Decimal.TryParse(Convert.ToString(v), d) Then Return d
        Return 0D
    End Function


    ' Cambia el título de la tarjeta KPI del label de valor: los demás Label del mismo contenedor
    Private Shared Sub SetTituloKpi(ByVal lblValor As Label, ByVal texto As String)
        If lblValor Is Nothing OrElse lblValor.Parent Is Nothing Then Exit Sub
        For Each c As Control In lblValor.Parent.Controls
            ' Every other Label in the card's container receives the title, so a card must hold
            ' only its value label and title label(s).
            If c IsNot lblValor AndAlso TypeOf c Is Label Then c.Text = texto
        Next
    End Sub

    ''' <summary>
    ''' Fills the KPI cards by summing columns of the already loaded table; columns are looked up by
    ''' display name, so renaming a column in a report query silently drops it from the totals.
    ''' </summary>
    Private Sub ActualizarKpisSegunInforme(ByVal dt As DataTable, ByVal tipo As String)
        ' Títulos por defecto (ventas)
        Dim cVentas As String = "VENTAS DEL PERÍODO", cTotal As String = "TOTAL FACTURADO", cCosto As String = "COSTO", cGanancia As String = "GANANCIAS"
        ' The Try lets every branch, including an exception, fall through to the title updates at
        ' the end; Exit Try jumps straight there.
        Try
            ' With no table, values keep their previous text but titles revert to the sales
            ' defaults.
            If dt Is Nothing Then Exit Try
            If tipo = "KilosCompras" Then
                Dim vent = 0D, unid = 0D, kilos = 0D, tot = 0D
                For Each r As DataRow In dt.Rows
                    ' A missing column adds nothing, so its card shows 0.
                    If dt.Columns.Contains("Ingresos") Then vent += DecKpi(r("Ingresos"))
                    If dt.Columns.Contains("Unidades") Then unid += DecKpi(r("Unidades"))
                    If dt.Columns.Contains("Kilos") Then kilos += DecKpi(r("Kilos"))
                    If dt.Columns.Contains("Total $") Then tot += DecKpi(r("Total $"))
                Next
                ' The cards are repurposed: the cost card shows kilos and the profit card shows
                ' units.
                cVentas = "INGRESOS DE MERCADERÍA" : cTotal = "TOTAL COMPRADO" : cCosto = "KILOS COMPRADOS" : cGanancia = "UNIDADES COMPRADAS"
                lblKpiVentas.Text = vent.ToString("N0")
                lblKpiTotal.Text = "$ " & tot.ToString("N2")
                lblKpiCosto.Text = kilos.ToString("N2") & " kg"
                lblKpiGanancia.Text = unid.ToString("N0")
                Exit Try
            End If
            ' Informes con totales de venta: llenar con las columnas estándar de totales
            If dt.Columns.Contains("Total vendido") OrElse tipo = "Items" Then
                ' Column preference is "Total vendido", then "Total línea", then "Subtotal".
                Dim colTot As String = If(dt.Columns.Contains("Total vendido"), "Total vendido", If(dt.Columns.Contains("Total línea"), "Total línea", "Subtotal"))
                Dim totD = 0D, costD = 0D, margD = 0D, vndD = 0D
                Dim ventasSet As New HashSet(Of String)
                For Each r As DataRow In dt.Rows
                    If dt.Columns.Contains(colTot) Then totD += DecKpi(r(colTot))
                    If dt.Columns.Contains("Costo") Then costD += DecKpi(r("Costo"))
                    If dt.Columns.Contains("Margen") Then margD += DecKpi(r("Margen"))
                    ' If a table had both margin columns, both would be added into margD.
                    If dt.Columns.Contains("Ganancia línea") Then margD += DecKpi(r("Ganancia línea"))
                    ' A VentaId column takes precedence over quantity columns; values are
                    ' stringified, so a null id becomes an empty key and all null ids count as one
                    ' sale.
                    If dt.Columns.Contains("VentaId") Then
                        ventasSet.Add(Convert.ToString(r("VentaId")))
                    ElseIf dt.Columns.Contains("Cant. vendida") Then
                        vndD += DecKpi(r("Cant. vendida"))
                    ElseIf dt.Columns.Contains("Cant. items") Then
                        vndD += DecKpi(r("Cant. items"))
                    End If
                Next
                ' Si falta la columna de costo o de margen, se deriva del total
                If Not dt.Columns.Contains("Costo") Then costD = totD - margD
                If Not dt.Columns.Contains("Margen") AndAlso Not dt.Columns.Contains("Ganancia línea") Then margD = totD - costD
                ' VENTAS: si hay columna VentaId -> ventas únicas, si no, unidades (productos vendidos)
                If dt.Columns.Contains("VentaId") Then
                    ' Counts distinct sales, so five line rows belonging to two sales show 2.
                    lblKpiVentas.Text = ventasSet.Count.ToString("N0")
                Else
                    cVentas = If(dt.Columns.Contains("Cant. vendida"), "UNIDADES VENDIDAS", "ÍTEMS VENDIDOS")
                    lblKpiVentas.Text = vndD.ToString("N0")
                End If
                'Totales
                cTotal = "TOTAL VENDIDO"
                lblKpiTotal.Text = "$ " & totD.ToString("N2")
                lblKpiCosto.Text = "$ " & costD.ToString("N2")
                lblKpiGanancia.Text = "$ " & margD.ToString("N2")
                ' When costs are not shown in the summary, the computed cost and profit are
                ' replaced by a dash.
                If Not CostosEnResumenArriba() Then lblKpiCosto.Text = "—" : lblKpiGanancia.Text = "—"
            End If
        Catch
        End Try
        ' Asignar los títulos de los KPIs al tipo actual
        SetTituloKpi(lblKpiVentas, cVentas)
        SetTituloKpi(lblKpiTotal, cTotal)
        SetTituloKpi(lblKpiCosto, cCosto)
        SetTituloKpi(lblKpiGanancia, cGanancia)
    End Sub


    ' Guarda la última consulta de informe (SQL + parámetros).
    Private Sub GuardarConsultaInforme(ByVal sql As String, ByVal prms As IEnumerable(Of Common.DbParameter), ByVal notaKpi As String)
        ' These fields hold the latest report query; ConsultaLegible reads the parameter list, and
        ' ActualizarKpisDesdeConsulta replaces the KPI note on success.
        _sqlInforme = sql
        _sqlKpiInforme = notaKpi
        _paramsInforme.Clear()
        If prms IsNot Nothing Then
            For Each p In prms
                ' Only name and value pairs are kept, not the parameter objects themselves.
                _paramsInforme.Add(New KeyValuePair(Of String, Object)(p.ParameterName, p.Value))
            Next
        End If
    End Sub

    ' Recalcula los KPIs con una consulta de totales sobre la consulta del informe
    Private Function ActualizarKpisDesdeConsulta(ByVal sql As String, ByVal prms As List(Of SQLiteParameter), ByVal tipo As String) As Boolean
        Try
            ' Drops a leading TOP n so the totals cover every matching row, not just the displayed
            ' limit; "SELECT TOP 500 a FROM t" becomes "SELECT a FROM t".
            Dim baseSql As String = System.Text.RegularExpressions.Regex.Replace(sql, "^\s*SELECT\s+TOP\s+\d+\s+", "SELECT ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' The last ORDER BY is cut because ordering is meaningless inside the aggregate
            ' subquery; a match at position 0 is ignored.
            Dim idx As Integer = baseSql.LastIndexOf(" ORDER BY ", StringComparison.OrdinalIgnoreCase)
            If idx > 0 Then baseSql = baseSql.Substring(0, idx)
            ' Expresiones de los KPIs según el tipo
            Dim cVentas As String = "VENTAS", cTotal As String = "TOTAL VENDIDO", cCosto As String = "COSTO", cGanancia As String = "GANANCIA"
            Dim kV As String, kT As String, kC As String, kG As String
            ' Each report type maps to the column names its own query produces, referenced through
            ' the subquery alias x.
            Select Case tipo
                Case "Ventas"
                    ' Every row counts as one sale except rows whose Estado is 'Devolución'.
                    kV = "SUM(CASE WHEN x.Estado='Devolución' THEN 0 ELSE 1 END)"
                    kT = "SUM(x.Total)"
                    kC = "SUM(x.Costo)"
                    kG = "SUM(x.Margen)"
                Case "Producto"
                    kV = "SUM(x.[Cant. vendida])"
                    kT = "SUM(x.[Total vendido])"
                    kC = "SUM(x.Costo)"
                    kG = "SUM(x.Margen)"
                    cVentas = "UNIDADES VENDIDAS"
                Case "Rubro", "Proveedor", "TipoServicio"
                    kV = "SUM(x.[Cant. items])"
                    kT = "SUM(x.[Total vendido])"
                    kC = "SUM(x.Costo)"
                    kG = "SUM(x.Margen)"
                    cVentas = "ÍTEMS VENDIDOS"
                Case "Cliente"
                    kV = "SUM(x.Ventas)"
                    kT = "SUM(x.[Total comprado])"
                    kC = "SUM(x.Costo)"
                    kG = "SUM(x.Margen)"
                    cTotal = "TOTAL COMPRADO"
                Case "FormaPago", "Vendedor", "Dia", "Mes"
                    kV = "SUM(x.Ventas)"
                    kT = "SUM(x.Total)"
                    kC = "SUM(x.Costo)"
                    kG = "SUM(x.Margen)"
                ' Any other type is treated as line-level data: distinct sales are counted and
                ' cost is derived as line total minus line profit.
                Case Else
                    kV = "COUNT(DISTINCT x.VentaId)"
                    kT = "SUM(x.[Total línea])"
                    kC = "SUM(x.[Total línea] - x.[Ganancia línea])"
                    kG = "SUM(x.[Ganancia línea])"
            End Select
            ' The report becomes a subquery; ISNULL turns an empty result's null sums into 0, and
            ' the K0 to K3 aliases are read back below.
            Dim finalSql As String = "SELECT ISNULL(" & kV & ",0) AS K0, ISNULL(" & kT & ",0) AS K1, ISNULL(" & kC & ",0) AS K2, ISNULL(" & kG & ",0) AS K3 FROM (" & baseSql & ") x"
            Dim prmsList As New List(Of SQLiteParameter)
            ' Parameters are rebuilt from name and value instead of reusing the caller's objects.
            For Each p In prms : prmsList.Add(BaseDatos.Param(p.ParameterName, p.Value)) : Next
            Dim dt As DataTable = BaseDatos.ObtenerTabla(finalSql, prmsList.ToArray())
            ' False, returned here or on any exception, tells the caller the cards were not
            ' updated.
            If dt.Rows.Count = 0 Then Return False
            Dim ventas = DecKpi(dt.Rows(0)("K0"))
            Dim tot = DecKpi(dt.Rows(0)("K1"))
            Dim cost = DecKpi(dt.Rows(0)("K2")) : Dim gan = DecKpi(dt.Rows(0)("K3"))
            ' actualizamos valores del KPI
            lblKpiVentas.Text = ventas.ToString("N0")
            lblKpiTotal.Text = "$ " & tot.ToString("N2")
            ' Costo y ganancia se ocultan si no se muestran costos en el resumen
            lblKpiCosto.Text = "$ " & cost.ToString("N2")
            lblKpiGanancia.Text = "$ " & gan.ToString("N2")
            If Not CostosEnResumenArriba() Then
                lblKpiCosto.Text = "—"
                lblKpiGanancia.Text = "—"
            End If
            ' Títulos
            SetTituloKpi(lblKpiVentas, cVentas)
            SetTituloKpi(lblKpiTotal, cTotal)
            SetTituloKpi(lblKpiCosto, cCosto)
            SetTituloKpi(lblKpiGanancia, cGanancia)
            ' Guardar la consulta de KPIs usada
            _sqlKpiInforme = finalSql
            Return True
        Catch
            Return False
        End Try
    End Function


    ' Reescribe la consulta guardada con los valores de los parámetros
    ' inlineados, en un formato legible
    Private Function ConsultaLegible(ByVal sql As String) As String
        ' Parameter values come from _paramsInforme, not from the sql argument, so they must
        ' belong to the same query.
        If String.IsNullOrEmpty(sql) Then Return ""
        Dim t As String = sql
        Dim prms As New List(Of KeyValuePair(Of String, Object))(_paramsInforme)
        ' Longer names go first so that, for example, @desde1 is replaced before @desde would
        ' corrupt it.
        prms.Sort(Function(a, b) b.Key.Length.CompareTo(a.Key.Length))
        For Each p In prms
            Dim lit As String
            Dim v = p.Value
            If v Is Nothing OrElse IsDBNull(v) Then
                lit = "NULL"
            ElseIf TypeOf v Is Date Then
                ' Dates are written in an invariant year-month-day form so the output does not
                ' depend on the machine's culture.
                lit = "'" & DirectCast(v, Date).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
            ElseIf TypeOf v Is String Then
                ' Embedded single quotes are doubled so the literal stays well-formed.
                lit = "'" & DirectCast(v, String).Replace("'", "''") & "'"
            ElseIf TypeOf v Is Boolean Then
                lit = If(DirectCast(v, Boolean), "1", "0")
            Else
                ' Numbers use invariant formatting, giving a dot as the decimal separator.
                lit = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
            End If
            t = t.Replace(p.Key, lit)
        Next
        ' Salto de línea antes de las cláusulas para que se lea bien
        For Each op In {" FROM ", " LEFT JOIN ", " INNER JOIN ", " WHERE ", " GROUP BY ", " ORDER BY ", " UNION "}
            ' Each clause keyword starts a new line; " WHERE " becomes a line break followed by
            ' "WHERE ".
            t = t.Replace(op, vbCrLf & op.TrimStart())
        Next
        ' Each AND condition goes on its own indented line.
        t = t.Replace(" AND ", vbCrLf & "   AND ")
        Return t
    End Function

End Class
