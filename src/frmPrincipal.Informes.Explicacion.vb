' Explains the report currently loaded in the grid and fills the summary figures above it.
' MostrarConsultaInforme works only after a search has set _tipoInformeCargado and _sqlInforme. It
' reads the same filter controls that the grid uses and writes a styled, read-only explanation
' into a modal dialog whose text can be copied. ActualizarKpisInforme applies those filters in one
' aggregate query over Ventas and writes the four summary labels. Both methods ask
' CostosEnResumenArriba whether cost and profit are shown, so the explanation and the labels agree
' on that.
Partial Public Class frmPrincipal
    Inherits Form

    ' --- sección: Informes ---

    ' Control dinámico (no está en el .Designer para no invadir frmPrincipal.Designer.vb)
    ' SQL de la última grilla de informes
    ' Tipo del informe cargado en la grilla

    ' Resumen arriba de la grilla de Informes: Ventas / Total / Costo / Ganancia

    Private Sub MostrarConsultaInforme()
        ' Cuando ya se cargó un informe, el botón "¿Qué muestra?" muestra una
        ' explicación fija: qué muestra el informe, con qué filtros, qué se
        ' cuenta y cómo se calculan los montos.
        Dim tipo As String = _tipoInformeCargado
        ' Both the report type and the last report SQL must be non-empty, which means a search has
        ' already run. Otherwise the method shows an information message and returns without
        ' building anything.
        If String.IsNullOrEmpty(tipo) OrElse String.IsNullOrEmpty(_sqlInforme) Then
            MessageBox.Show("Primero elegí un informe y presioná Buscar.", "¿Qué estoy viendo?", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The title starts as the raw type key and is replaced by column 1 of the matching
        ' Permisos.Informes row, matched case-insensitively on column 0. The loop never breaks, so
        ' the last matching row wins. The two fixed keys after the loop override whatever the
        ' table gave.
        Dim etiqueta As String = tipo
        For i = 0 To Permisos.Informes.GetLength(0) - 1
            If String.Equals(Permisos.Informes(i, 0), tipo, StringComparison.OrdinalIgnoreCase) Then
                etiqueta = Permisos.Informes(i, 1)
            End If
        Next
        If tipo = "KilosCompras" Then etiqueta = "Kilos comprados por proveedor"
        If tipo = "TipoServicio" Then etiqueta = "Totales por tipo de servicio"

        VerCostosEnVentas()

        ' Textos de filtro en forma de persona: si el combo no tiene nada
        ' de verdad (o está en el renglón en blanco) es "todas".
        Dim ComboTexto As Func(Of ComboBox, String) =
            Function(cbo)
                If cbo Is Nothing OrElse cbo.SelectedValue Is Nothing OrElse IsDBNull(cbo.SelectedValue) Then Return ""
                ' A DataRowView as SelectedValue is also treated as no real choice, so the combo's
                ' display text is used only for genuine values.
                If TypeOf cbo.SelectedValue Is DataRowView Then Return ""
                Return cbo.Text.Trim()
            End Function

        ' Builds the text box first and the window afterwards. The fonts created here, including
        ' the box's own font, are released in the Finally block at the end.
        Dim txt As New RichTextBox() With {.Dock = DockStyle.Fill, .ReadOnly = True, .BorderStyle = BorderStyle.None,
            .BackColor = Color.White, .Font = New Font("Segoe UI", 10.5F), .DetectUrls = False}
        Dim fEtiqueta As New Font("Segoe UI Semibold", 15.0F, FontStyle.Bold)
        Dim fSeccion As New Font("Segoe UI Semibold", 11.5F, FontStyle.Bold)
        Dim fTexto As New Font("Segoe UI", 10.5F)
        Dim cAzul As Color = Color.FromArgb(8, 37, 67)
        Dim cSeccion As Color = Color.FromArgb(0, 105, 160)
        Dim cTexto As Color = Color.FromArgb(30, 41, 59)
        Dim Escribir As Action(Of String, Font, Color) =
            Sub(s As String, f As Font, c As Color)
                ' Putting the caret at the end with an empty selection makes the font and color
                ' set next apply only to the text appended after them. Without this, earlier text
                ' could be restyled.
                txt.SelectionStart = txt.TextLength
                txt.SelectionLength = 0
                txt.SelectionFont = f
                txt.SelectionColor = c
                txt.AppendText(s)
            End Sub
        ' Section headings and bullet entries each end in CR+LF, so every call starts a new line.
        Dim Seccion As Action(Of String) = Sub(s As String) Escribir(s & vbCrLf, fSeccion, cSeccion)
        Dim Entrada As Action(Of String) = Sub(s As String) Escribir("• " & s & vbCrLf, fTexto, cTexto)

        Escribir(etiqueta & vbLf, fEtiqueta, cAzul)

        Seccion("¿Qué muestra?")
        ' Chooses the "what it shows" text by the exact type key. Any key not listed gets the
        ' generic sentence.
        Select Case tipo
            Case "Ventas"
                Entrada("Una fila por cada venta: fecha, cliente, forma de pago, cantidad de ítems, descuento, recargo y total.")
            Case "Items"
                Entrada("Una fila por cada producto vendido dentro de cada venta (el detalle del ticket).")
            Case "Dia"
                Entrada("Un renglón por día: lo vendido, las notas de crédito, los gastos y el buzón de ese día.")
            Case "Mes"
                Entrada("Un renglón por mes: lo vendido, las notas de crédito, los gastos y el buzón de ese mes.")
            Case "FormaPago"
                Entrada("Un renglón por forma de pago (efectivo, tarjeta, transferencia…): lo vendido y los gastos pagados con cada una.")
                Entrada("""Cuenta corriente"" = ventas que quedaron debiendo. ""Cuenta corriente pagada"" (al final, en verde) = lo que los clientes pagaron de su cuenta en el período. Ese renglón es solo informativo: NO se suma al total, porque esas ventas ya se contaron el día que se hicieron. Doble clic para ver quién pagó, cuánto y cómo.")
            Case "Rubro"
                Entrada("Lo vendido agrupado por rubro. Los servicios (consultas, vacunas, etc.) aparecen como ""Consultorio"" y lo cargado a mano en la venta como ""Varios (carga manual)"".")
            Case "Proveedor"
                Entrada("Lo vendido agrupado por el proveedor de cada producto. Los servicios no tienen proveedor y no entran.")
            Case "Producto"
                Entrada("Ranking de productos: cuánto se vendió de cada uno, ordenado del que más facturó al que menos.")
            Case "Cliente"
                Entrada("Lo que compró cada cliente: cantidad de compras, total y fecha de la última compra.")
            Case "Vendedor"
                Entrada("Lo vendido por cada usuario del sistema (quién hizo la venta).")
            Case "TipoServicio"
                Entrada("Los servicios vendidos agrupados por tipo (consulta, vacuna, peluquería…).")
            Case "KilosCompras"
                Entrada("Las COMPRAS (ingresos de mercadería) por proveedor: cuántos ingresos, unidades, kilos y el total pagado.")
            Case Else
                Entrada("El resultado del informe elegido.")
        End Select

        Seccion("Filtros que estás usando")
        If chkInformeFecha.Checked Then
            ' The "hasta las 23:59" wording matches ActualizarKpisInforme, which pushes Hasta to
            ' one second before the next midnight. A Hasta of the 15th becomes the 15th at
            ' 23:59:59.
            Entrada("Período: del " & dtpInformeDesde.Value.ToString("dd/MM/yyyy") & " al " & dtpInformeHasta.Value.ToString("dd/MM/yyyy") & " (los dos días incluidos, hasta las 23:59).")
        Else
            Entrada("Período: todas las fechas.")
        End If
        Dim infSuc As String = ComboTexto(cboInformeSucursal)
        Entrada("Sucursal: " & If(infSuc = "", "todas", infSuc) & ".")
        ' infOtros counts the secondary filter lines written. It exists only in the non-purchase
        ' branch and drives the "Sin otros filtros" line.
        Dim infOtros As Integer = 0
        If tipo = "KilosCompras" Then
            Dim infProv As String = ComboTexto(cboInformeProveedor)
            Entrada("Proveedor: " & If(infProv = "", "todos", infProv) & ".")
        Else
            Dim infCli As String = ComboTexto(cboInformeCliente)
            ' In a single-line If, both statements after the colon run only when the condition
            ' holds, so the counter rises only when a line is written.
            If infCli <> "" Then Entrada("Cliente: " & infCli & ".") : infOtros += 1
            Dim infPago As String = ComboTexto(cboInformePrecio)
            If infPago <> "" Then Entrada("Forma de pago: " & infPago & " (solo las ventas cobradas exactamente con esa forma; los pagos divididos van aparte).") : infOtros += 1
            Dim infProd As String = If(txtInformeProducto Is Nothing, "", txtInformeProducto.Text.Trim())
            If infProd <> "" Then
                ' Item-level report types filter individual items. For the rest (Ventas, Dia, Mes,
                ' FormaPago…) a sale counts whole if any of its items matches, the same EXISTS
                ' logic ActualizarKpisInforme uses.
                If (tipo = "Items" OrElse tipo = "Producto" OrElse tipo = "Rubro" OrElse tipo = "Proveedor" OrElse tipo = "TipoServicio" OrElse tipo = "Cliente") Then
                    Entrada("Producto: solo los ítems cuyo nombre contiene """ & infProd & """.")
                Else
                    Entrada("Producto: solo las ventas que tienen algún ítem que contiene """ & infProd & """ (se cuenta la venta completa).")
                End If
                infOtros += 1
            End If
            Dim infTipo As String = TipoServicioInforme()
            If infTipo <> "" Then
                If (tipo = "Items" OrElse tipo = "Producto" OrElse tipo = "Rubro" OrElse tipo = "Proveedor" OrElse tipo = "TipoServicio" OrElse tipo = "Cliente") Then
                    Entrada("Tipo de servicio: solo los servicios de tipo """ & infTipo & """.")
                Else
                    Entrada("Tipo de servicio: solo las ventas que incluyen un servicio de tipo """ & infTipo & """ (se cuenta la venta completa).")
                End If
                infOtros += 1
            End If
            Dim infRubro As String = ComboTexto(cboInformeRubro)
            If infRubro <> "" Then
                ' Only Items, Producto and Proveedor are described as filtering by rubro; the
                ' others get a warning instead. The warning still counts in infOtros, so "Sin
                ' otros filtros" is not shown.
                If (tipo = "Items" OrElse tipo = "Producto" OrElse tipo = "Proveedor") Then
                    Entrada("Rubro: " & infRubro & ".")
                Else
                    Entrada("Rubro: elegiste """ & infRubro & """, pero este informe NO filtra por rubro.")
                End If
                infOtros += 1
            End If
            Dim infProv As String = ComboTexto(cboInformeProveedor)
            If infProv <> "" Then
                ' Same pattern for the supplier: Items, Producto and Rubro are described as
                ' filtering by it, and the other types get the "NO filtra" warning.
                If (tipo = "Items" OrElse tipo = "Producto" OrElse tipo = "Rubro") Then
                    Entrada("Proveedor: " & infProv & ".")
                Else
                    Entrada("Proveedor: elegiste """ & infProv & """, pero este informe NO filtra por proveedor.")
                End If
                infOtros += 1
            End If
            If infOtros = 0 Then Entrada("Sin otros filtros (cliente, forma de pago, producto, rubro, proveedor o tipo de servicio).")
        End If

        Seccion("Qué se cuenta")
        If tipo = "KilosCompras" Then
            Entrada("Todos los ingresos de mercadería del período. Los kilos salen de: unidades × peso cargado en la ficha del producto (si un producto no tiene peso, suma 0 kg).")
        Else
            Entrada("Las ventas ANULADAS no se cuentan.")
            Entrada("Las notas de crédito (devoluciones) RESTAN del total.")
            Entrada("Las ventas con pago en domicilio todavía no cobrado SÍ se cuentan.")
            ' Expense and drop-box notes apply only to the three period or payment-method
            ' summaries, where those columns exist.
            If tipo = "Dia" OrElse tipo = "Mes" OrElse tipo = "FormaPago" Then
                Entrada("Los gastos y el buzón son siempre de Casa Central: si elegís otra sucursal, no aparecen.")
                Entrada("""Total − gastos"" = lo vendido menos los gastos (el buzón no se resta).")
            End If
            If tipo = "Dia" OrElse tipo = "Mes" Then Entrada("""Efectivo"" = lo vendido en efectivo menos los gastos pagados en efectivo.")
            ' The note about spreading the sale-level discount or surcharge is written only for
            ' the item-based report types.
            If tipo = "Rubro" OrElse tipo = "Proveedor" OrElse tipo = "Producto" OrElse tipo = "Items" OrElse tipo = "TipoServicio" OrElse tipo = "Cliente" Then
                Entrada("El descuento o recargo general de cada venta se reparte entre sus ítems, en proporción a lo que vale cada uno. Así el total da igual que en los informes por forma de pago, por día o por mes.")
            End If
        End If

        Seccion("Los montos de arriba")
        If tipo = "KilosCompras" Then
            Entrada("Ingresos de mercadería: cantidad de ingresos cargados.")
            Entrada("Total comprado: lo pagado (costo × unidades).")
            Entrada("Kilos comprados y unidades compradas: la suma de todos los proveedores de la grilla.")
        Else
            ' The meaning of the first summary figure depends on the report type. Quantity-based
            ' types sum units, while the rest count sales or tickets.
            Select Case tipo
                Case "Producto"
                    Entrada("Unidades vendidas: la suma de las cantidades vendidas.")
                Case "Rubro", "Proveedor", "TipoServicio"
                    Entrada("Ítems vendidos: la suma de las cantidades vendidas.")
                Case "Cliente"
                    Entrada("Ventas: cantidad de compras de los clientes.")
                Case "Items"
                    Entrada("Ventas: cantidad de tickets distintos que tienen esos ítems.")
                Case Else
                    Entrada("Ventas: cantidad de ventas (sin contar las notas de crédito).")
            End Select
            Entrada(If(tipo = "Cliente", "Total comprado", "Total vendido") & ": la suma de lo vendido, ya descontadas las notas de crédito.")
            ' The cost and profit lines appear only when CostosEnResumenArriba is true. In the
            ' same case ActualizarKpisInforme shows numbers instead of dashes.
            If CostosEnResumenArriba() Then
                Entrada("Costo: lo que costó la mercadería vendida (costo de cada ítem al momento de la venta × cantidad).")
                Entrada("Ganancia: total vendido − costo.")
            End If
            Entrada("Se calculan con TODO el período y los mismos filtros, aunque la grilla muestre solo las primeras filas.")
        End If

        Seccion("Resultado")
        ' Repeats whatever the grid's counter label currently says.
        Entrada(lblInformeContador.Text & ".")
        Entrada("Doble clic en una fila para ver el detalle de esas ventas.")

        ' Moves the caret back to the start so the dialog opens scrolled to the title.
        txt.SelectionStart = 0
        txt.SelectionLength = 0

        ' --- Ventana ---
        Dim frm As New Form() With {.Text = "¿Qué estoy viendo?", .ShowIcon = False, .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(760, 620), .MinimizeBox = False, .BackColor = Color.White}
        ' The Finally block releases the form and the three fonts even if building or showing the
        ' dialog throws.
        Try
            Dim pnlTexto As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(22, 16, 16, 8), .BackColor = Color.White}
            pnlTexto.Controls.Add(txt)
            Dim pnlBtns As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 50, .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(10, 8, 10, 8), .BackColor = Color.FromArgb(241, 245, 249)}
            Dim btnCerrar As New Button() With {.Text = "Cerrar", .Width = 100, .Height = 32, .FlatStyle = FlatStyle.Flat}
            Dim btnCopiar As New Button() With {.Text = "Copiar", .Width = 100, .Height = 32, .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(0, 120, 190), .ForeColor = Color.White}
            btnCopiar.FlatAppearance.BorderSize = 0
            AddHandler btnCerrar.Click, Sub() frm.Close()
            ' Copying trims the trailing spaces and the CR/LF left by the last entry.
            AddHandler btnCopiar.Click, Sub() Clipboard.SetText(txt.Text.TrimEnd(" "c, ChrW(13), ChrW(10)))
            pnlBtns.Controls.Add(btnCerrar)
            pnlBtns.Controls.Add(btnCopiar)
            ' The Fill panel is added before the bottom bar, so the bar keeps its 50 pixels and
            ' the text takes the rest.
            frm.Controls.Add(pnlTexto)
            frm.Controls.Add(pnlBtns)
            ' Setting CancelButton lets Esc close the dialog as well as the Cerrar button.
            frm.CancelButton = btnCerrar
            ' Modal with this form as owner; CenterParent places it over the main window.
            frm.ShowDialog(Me)
        Finally
            frm.Dispose()
            fEtiqueta.Dispose()
            fSeccion.Dispose()
            fTexto.Dispose()
            ' The text box's font was created in its initializer, so it is released here along
            ' with the others.
            txt.Font.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs one aggregate query, not the grid's paged query, so the figures cover the whole
    ''' filtered result. Any exception inside the Try leaves the four labels as they were.
    ''' </summary>
    Private Sub ActualizarKpisInforme()
        ' Resumen arriba de la grilla: Ventas, Total, Costo, Ganancia.
        ' Usan los mismos filtros que la grilla, pero sobre TODO el resultado
        ' del informe, no solo sobre las primeras filas visibles en pantalla.
        Try
            ' Each active filter appends a fixed SQL fragment and passes its value as a parameter;
            ' no filter value is spliced into the SQL text.
            Dim ps As New List(Of System.Data.SQLite.SQLiteParameter)
            Dim filtro As String = ""
            If chkInformeFecha.Checked Then
                filtro = " AND v.Fecha BETWEEN @Desde AND @Hasta"
                ps.Add(BaseDatos.Param("@Desde", dtpInformeDesde.Value.Date))
                ' The end date becomes the last second of its day, so BETWEEN includes that whole
                ' day. A Hasta of the 15th becomes the 15th at 23:59:59.
                ps.Add(BaseDatos.Param("@Hasta", dtpInformeHasta.Value.Date.AddDays(1).AddSeconds(-1)))
            End If
            If cboInformeCliente.SelectedValue IsNot Nothing AndAlso cboInformeCliente.SelectedValue IsNot DBNull.Value Then
                filtro &= " AND v.ClienteId=@ClienteId"
                ps.Add(BaseDatos.Param("@ClienteId", Convert.ToInt32(cboInformeCliente.SelectedValue)))
            End If
            If cboInformeSucursal.SelectedValue IsNot Nothing AndAlso cboInformeSucursal.SelectedValue IsNot DBNull.Value Then
                filtro &= " AND v.SucursalId=@SucursalId"
                ps.Add(BaseDatos.Param("@SucursalId", Convert.ToInt32(cboInformeSucursal.SelectedValue)))
            End If
            ' The payment method is compared for equality with v.FormaPago, so only sales stored
            ' with exactly that value match.
            If cboInformePrecio.SelectedValue IsNot Nothing AndAlso cboInformePrecio.SelectedValue IsNot DBNull.Value Then
                filtro &= " AND v.FormaPago=@FormaPago"
                ps.Add(BaseDatos.Param("@FormaPago", Convert.ToString(cboInformePrecio.SelectedValue)))
            End If
            If TipoServicioInforme() <> "" Then
                ' A sale is kept whole if any of its details is a service of the chosen type.
                ' TipoServicioInforme is called once for the test and again for the value.
                filtro &= " AND EXISTS (SELECT 1 FROM DetalleVentas ds INNER JOIN Servicios ss ON ss.Id=ds.ServicioId WHERE ds.VentaId=v.Id AND ss.Tipo=@TipoServ)"
                ps.Add(BaseDatos.Param("@TipoServ", TipoServicioInforme()))
            End If
            Dim producto As String = If(txtInformeProducto Is Nothing, "", txtInformeProducto.Text.Trim())
            If producto <> "" Then
                filtro &= " AND EXISTS (SELECT 1 FROM DetalleVentas dp WHERE dp.VentaId=v.Id AND dp.Descripcion LIKE @Prod)"
                ' The text is wrapped in wildcards for a substring match: "pollo" becomes
                ' "%pollo%".
                ps.Add(BaseDatos.Param("@Prod", "%" & producto & "%"))
            End If
            ' Ventas, Total y Costo del período. Ventas cuenta todo lo que no es
            ' nota de crédito; el costo sale de los detalles de cada venta
            ' (cantidad × costo unitario). Las ventas anuladas quedan afuera.
            Dim kpi As DataTable = BaseDatos.ObtenerTabla("SELECT ISNULL(SUM(CASE WHEN v.Estado='Devolución' THEN 0 ELSE 1 END),0) AS Ventas, ISNULL(SUM(v.Total),0) AS Total, ISNULL(SUM(d.Costo),0) AS Costo " &
                                             "FROM Ventas v " &
                                             "LEFT JOIN (SELECT VentaId, SUM(Cantidad*CostoUnitario) AS Costo FROM DetalleVentas GROUP BY VentaId) d ON d.VentaId=v.Id " &
                                             "WHERE v.Estado<>'Anulada'" & filtro, ps.ToArray())
            Dim cuentaVentas As Integer = 0
            Dim total As Decimal = 0, costo As Decimal = 0
            ' The query yields one row. The subquery totals cost per VentaId before the LEFT JOIN,
            ' so each sale joins once and v.Total is not summed once per item. Sales without
            ' details get a NULL cost, which SUM skips.
            If kpi.Rows.Count > 0 Then
                cuentaVentas = Convert.ToInt32(kpi.Rows(0)("Ventas"))
                total = Convert.ToDecimal(kpi.Rows(0)("Total"))
                costo = Convert.ToDecimal(kpi.Rows(0)("Costo"))
            End If
            ' N0 and N2 format with the current culture's separators. Profit is total minus cost:
            ' 1500.00 and 900.00 give "$ 600.00".
            lblKpiVentas.Text = cuentaVentas.ToString("N0")
            lblKpiTotal.Text = "$ " & total.ToString("N2")
            lblKpiCosto.Text = "$ " & costo.ToString("N2")
            lblKpiGanancia.Text = "$ " & (total - costo).ToString("N2")
            ' The figures are always computed, but when costs are not shown the cost and profit
            ' labels are overwritten with a dash.
            If Not CostosEnResumenArriba() Then
                lblKpiCosto.Text = "—"
                lblKpiGanancia.Text = "—"
            End If
        Catch
        End Try
    End Sub

End Class
