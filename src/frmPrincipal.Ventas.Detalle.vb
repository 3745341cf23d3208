' Builds the modal windows the main form uses to review sales. The period window shows the sales
' grid above and the cash movements (expenses and buzón) below. The per-sale window shows the
' items, their profit and an Imprimir button, and a message box shows a current-account payment.
' Each view queries the database through BaseDatos.ObtenerTabla, binds the resulting DataTable to
' a grid and then totals the rows in code for its footer label. Double-clicking a sale in the
' period window passes its hidden VentaId to VerDetalleVenta, which opens a second modal window on
' top. VerDetalleVenta keeps its grid and print texts in class fields, which the Imprimir button
' reads when it is clicked.
Partial Public Class frmPrincipal

    ' Detalle de venta abierto por VerDetalleVenta y los textos de su impresión.
    Private gridDetalleVenta As DataGridView
    ''' <summary>
    ''' VerDetalleVenta sets these just before its window opens, and the Imprimir handler reads them
    ''' at click time, so they describe the sale in the open window.
    ''' </summary>
    Private ventaImpresion As String
    Private detalleImpresion As String

    ''' ============================================================
    '''  CUENTA DE LOS PERIODOS (Ventas / Retiros)
    ''' ============================================================

    ''' <summary>
    ''' Lista las ventas del período y debajo los movimientos de caja
    ''' (gastos / buzón), separados.
    ''' </summary>
    Private Sub VerVentasDelPeriodo(desde As Date, hasta As Date, titulo As String)
        ' The same dark blue is used for the title bar background and for the text of both footer
        ' labels.
        Dim colorPrincipal As Color = Color.FromArgb(8, 37, 67)
        ' Declared outside both Try blocks because the sales block fills it and the cash-movements
        ' block subtracts cash expenses from it. If the sales query fails, it stays 0 and TOTAL
        ' EFECTIVO shows only the negative of the cash expenses.
        Dim totalEfectivo As Decimal = 0

        ' Ventana
        Dim ventana As New Form With {
        .Text = titulo,
        .ShowIcon = False,
        .StartPosition = FormStartPosition.CenterParent,
        .Size = New Size(920, 620),
        .MinimizeBox = False,
        .FormBorderStyle = FormBorderStyle.Sizable,
        .BackColor = Color.White
    }
        Controles.AdaptarPantalla(ventana)

        ' Barra de título
        Dim panelTitulo As New Panel With {
        .Dock = DockStyle.Top,
        .Height = 46,
        .BackColor = colorPrincipal
    }
        panelTitulo.Controls.Add(New Label With {
        .Text = "  " & titulo,
        .Dock = DockStyle.Fill,
        .ForeColor = Color.White,
        .TextAlign = ContentAlignment.MiddleLeft,
        .Font = New Font("Segoe UI Semibold", 11.5F, FontStyle.Bold)
    })

        ' Diseño: ventas arriba, retiros debajo
        Dim layout As New TableLayoutPanel With {
        .Dock = DockStyle.Fill,
        .ColumnCount = 1,
        .RowCount = 2,
        .BackColor = Color.White,
        .Padding = New Padding(10)
    }
        ' Sales get 58% and movements 42% of the height that remains inside the 10-pixel padding.
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 58))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 42))

        ' --------- Ventas ---------
        Dim panelVentas As New Panel With {.Dock = DockStyle.Fill, .Margin = New Padding(0, 0, 0, 8)}
        ' Read-only with single full-row selection, so a double click always targets exactly one
        ' sale.
        Dim dgvMovimientos As New DataGridView With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None
        }
        EstiloGrillaPetShop(dgvMovimientos)
        Dim lblVentas As New Label With {
            .Dock = DockStyle.Top,
            .Height = 24,
            .Text = "Ventas  (doble clic para ver el detalle)",
            .Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(0, 120, 190)
        }

        ' Pie de la sección, debajo de la grilla (se completa al cargar los datos)
        Dim panelPieVentas As New Panel With {
            .Dock = DockStyle.Bottom,
            .Height = 28,
            .BackColor = Color.FromArgb(245, 248, 250)
        }
        Dim lblMovimientos As New Label With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .Padding = New Padding(0, 0, 12, 0),
            .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold),
            .ForeColor = colorPrincipal
        }
        panelPieVentas.Controls.Add(lblMovimientos)

        ' BETWEEN includes both ends, so a sale stamped exactly at hasta is listed. A NULL Estado
        ' is treated as not cancelled. The client name falls back from the linked client to
        ' ClienteManual and then to 'Consumidor final'.
        Try
            ' Ventas del período que no están anuladas.
            Dim tVentas = BaseDatos.ObtenerTabla(
                "SELECT v.Id AS VentaId, v.Fecha, COALESCE(c.Apellido + ', ' + c.Nombre, v.ClienteManual, 'Consumidor final') AS Cliente, " &
                "ISNULL(v.FormaPago,'') AS [Forma de pago], v.Total, ISNULL(v.Estado,'') AS Estado " &
                "FROM Ventas v LEFT JOIN Clientes c ON c.Id=v.ClienteId " &
                "WHERE ISNULL(v.Estado,'')<>'Anulada' AND v.Fecha BETWEEN @D AND @H " &
                "ORDER BY v.Fecha",
                New SQLite.SQLiteParameter() {BaseDatos.Param("@D", desde), BaseDatos.Param("@H", hasta)})

            ' Los datos se asignan con un BindingContext nuevo, para no compartir la
            ' "moneda" (currency manager) con otras grillas: así nunca hay interferencia.
            dgvMovimientos.BindingContext = New BindingContext()
            dgvMovimientos.DataSource = tVentas

            ' The id is only hidden, not removed, because the double-click handler reads it from
            ' the row's cells.
            If dgvMovimientos.Columns.Contains("VentaId") Then
                dgvMovimientos.Columns("VentaId").Visible = False
            End If
            If dgvMovimientos.Columns.Contains("Fecha") Then
                dgvMovimientos.Columns("Fecha").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
            End If
            If dgvMovimientos.Columns.Contains("Total") Then
                dgvMovimientos.Columns("Total").DefaultCellStyle.Format = "N2"
                dgvMovimientos.Columns("Total").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If

            ' Total del período y lo cobrado en efectivo (según "Forma de pago").
            Dim totalVentas As Decimal = 0
            ' Example: a sale of 1000 paid "Efectivo" and one of 500 paid another way give
            ' totalVentas 1500 and totalEfectivo 1000. The payment match ignores case and
            ' surrounding spaces. A row with a NULL total adds nothing to either sum.
            For Each v As DataRow In tVentas.Rows
                If Not IsDBNull(v("Total")) Then
                    Dim vt As Decimal = Convert.ToDecimal(v("Total"))
                    totalVentas += vt
                    If tVentas.Columns.Contains("Forma de pago") AndAlso
                       String.Equals(Convert.ToString(v("Forma de pago")).Trim(), "Efectivo", StringComparison.OrdinalIgnoreCase) Then
                        totalEfectivo += vt
                    End If
                End If
            Next
            ' The count covers every returned row, including those whose Total is NULL and was
            ' skipped in the sums.
            lblMovimientos.Text = tVentas.Rows.Count.ToString() & " ventas     ·     Total: $ " & totalVentas.ToString("N2") & "    "
        Catch ex As Exception
            ' After an error the window still opens, with an empty grid and a blank footer.
            MessageBox.Show("No se pudieron cargar las ventas: " & ex.Message, titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Doble clic sobre una venta: muestra el detalle de la venta.
        AddHandler dgvMovimientos.CellDoubleClick,
            Sub(s, ev)
                ' RowIndex is -1 when the column header is double-clicked, so that case is
                ' ignored.
                If ev.RowIndex < 0 OrElse Not dgvMovimientos.Columns.Contains("VentaId") Then Return
                Dim cvId As Integer
                ' A NULL cell makes the ?. operator yield Nothing, TryParse then fails and no
                ' detail window opens.
                If Integer.TryParse(dgvMovimientos.Rows(ev.RowIndex).Cells("VentaId").Value?.ToString(), cvId) Then
                    VerDetalleVenta(cvId)
                End If
            End Sub

        ' WinForms lays out docked controls from the last added to the first. The top label and
        ' bottom footer therefore claim their edges first, and the Fill grid, added first, takes
        ' the space left between them.
        panelVentas.Controls.Add(dgvMovimientos)
        panelVentas.Controls.Add(panelPieVentas)
        panelVentas.Controls.Add(lblVentas)

        ' --------- Retiros de caja (gastos / buzón) ---------
        Dim panelRetiros As New Panel With {.Dock = DockStyle.Fill}
        Dim dgvRetiros As New DataGridView With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None
        }
        EstiloGrillaPetShop(dgvRetiros)
        Dim lblRetiros As New Label With {
            .Dock = DockStyle.Top,
            .Height = 24,
            .Text = "Movimientos de caja (gastos / buzón)",
            .Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(185, 45, 45)
        }
        Dim panelPieRetiros As New Panel With {
            .Dock = DockStyle.Bottom,
            .Height = 28,
            .BackColor = Color.FromArgb(245, 248, 250)
        }
        Dim lblRetirosTotal As New Label With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .Padding = New Padding(0, 0, 12, 0),
            .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold),
            .ForeColor = colorPrincipal
        }
        panelPieRetiros.Controls.Add(lblRetirosTotal)

        ' Independent of the sales Try, so one query failing does not stop the other section from
        ' loading.
        Try
            Dim tRet = BaseDatos.ObtenerTabla(
                "SELECT g.Fecha, CASE WHEN ISNULL(g.Tipo,'Gasto')='Buzon' THEN 'Buzón' ELSE 'Gasto' END AS Tipo, " &
                "ISNULL(g.Categoria,'') AS Concepto, ISNULL(g.Descripcion,'') AS Detalle, g.Monto, " &
                "ISNULL(g.FormaPago,'') AS [Forma de pago], ISNULL(u.Nombre,'') AS Usuario " &
                "FROM Gastos g LEFT JOIN Usuarios u ON u.Id=g.UsuarioId " &
                "WHERE g.Fecha BETWEEN @D AND @H ORDER BY g.Fecha",
                New SQLite.SQLiteParameter() {BaseDatos.Param("@D", desde), BaseDatos.Param("@H", hasta)})
            ' BindingContext nuevo para no compartir la "moneda" con la otra grilla.
            dgvRetiros.BindingContext = New BindingContext()
            dgvRetiros.DataSource = tRet
            If dgvRetiros.Columns.Contains("Fecha") Then dgvRetiros.Columns("Fecha").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
            ' The default FillWeight is 100, so 45 makes the short Tipo column narrower than the
            ' others.
            If dgvRetiros.Columns.Contains("Tipo") Then dgvRetiros.Columns("Tipo").FillWeight = 45
            If dgvRetiros.Columns.Contains("Monto") Then
                dgvRetiros.Columns("Monto").DefaultCellStyle.Format = "N2"
                dgvRetiros.Columns("Monto").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
            ' Se totalizan los gastos, el buzón y el efectivo que se sacó de caja para gastos.
            Dim totalGastos As Decimal = 0
            Dim totalBuzon As Decimal = 0
            Dim retiroEfectivo As Decimal = 0
            For Each rv As DataRow In tRet.Rows
                Dim m As Decimal = If(IsDBNull(rv("Monto")), 0D, Convert.ToDecimal(rv("Monto")))
                ' The SQL CASE turns a stored 'Buzon' into the accented 'Buzón' compared here. Any
                ' other type, including NULL, counts as a Gasto. Only gastos are checked for a
                ' cash payment form.
                If Convert.ToString(rv("Tipo")) = "Buzón" Then
                    totalBuzon += m
                Else
                    totalGastos += m
                    If tRet.Columns.Contains("Forma de pago") AndAlso
                       String.Equals(Convert.ToString(rv("Forma de pago")).Trim(), "Efectivo", StringComparison.OrdinalIgnoreCase) Then
                        retiroEfectivo += m
                    End If
                End If
            Next
            ' TOTAL EFECTIVO is cash sales minus cash expenses, and buzón amounts are not
            ' subtracted. Example: cash sales 1000, a cash expense of 200 and a buzón of 300 show
            ' Gastos 200, Buzón 300 and TOTAL EFECTIVO 800.
            lblRetirosTotal.Text = "Gastos: $ " & totalGastos.ToString("N2") & "     ·     Buzón: $ " & totalBuzon.ToString("N2") & "     ·     TOTAL EFECTIVO: $ " & (totalEfectivo - retiroEfectivo).ToString("N2") & "    "
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar los gastos: " & ex.Message, titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        panelRetiros.Controls.Add(dgvRetiros)
        panelRetiros.Controls.Add(panelPieRetiros)
        panelRetiros.Controls.Add(lblRetiros)

        layout.Controls.Add(panelVentas, 0, 0)
        layout.Controls.Add(panelRetiros, 0, 1)

        ventana.Controls.Add(layout)
        ventana.Controls.Add(panelTitulo)
        ' ShowDialog blocks until the window closes. A form shown modally is only hidden on close,
        ' so it is disposed explicitly afterwards.
        ventana.ShowDialog(Me)
        ventana.Dispose()
    End Sub

    ''' <summary>Muestra los ítems de una venta en una ventana de detalle.</summary>
    Private Sub VerDetalleVenta(ventaId As Integer)
        ' These defaults remain if the header query returns no row. The window then still opens,
        ' with blank header data and a total of 0.
        Dim cliente As String = ""
        Dim formaPago As String = ""
        Dim fecha As String = ""
        Dim usuario As String = ""
        Dim sucursal As String = ""
        Dim total As Decimal = 0
        Try
            ' Datos generales de la venta: cliente, forma de pago, usuario y sucursal.
            Dim tCV = BaseDatos.ObtenerTabla(
                "SELECT v.Fecha, COALESCE(cl.Apellido + ', ' + cl.Nombre, v.ClienteManual, 'Consumidor final') AS Cliente, " &
                "v.FormaPago, v.Total, ISNULL(u.Nombre,'') AS Usuario, ISNULL(s.Nombre,'') AS Sucursal " &
                "FROM Ventas v LEFT JOIN Clientes cl ON cl.Id=v.ClienteId LEFT JOIN Usuarios u ON u.Id=v.UsuarioId LEFT JOIN Sucursales s ON s.Id=v.SucursalId WHERE v.Id=" & ventaId)
            If tCV.Rows.Count > 0 Then
                Dim rVenta = tCV.Rows(0)
                cliente = Convert.ToString(rVenta("Cliente"))
                formaPago = Convert.ToString(rVenta("FormaPago"))
                fecha = If(IsDBNull(rVenta("Fecha")), "", Convert.ToDateTime(rVenta("Fecha")).ToString("dd/MM/yyyy HH:mm"))
                usuario = Convert.ToString(rVenta("Usuario"))
                sucursal = Convert.ToString(rVenta("Sucursal"))
                total = If(IsDBNull(rVenta("Total")), 0D, Convert.ToDecimal(rVenta("Total")))
            End If
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar la venta: " & ex.Message, "Detalle de venta", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Resizable by dragging the border but not maximizable.
        Dim formaVenta As New Form With {
            .Text = "Detalle de venta #" & ventaId,
            .ShowIcon = False,
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(880, 500),
            .MinimizeBox = False,
            .MaximizeBox = False,
            .FormBorderStyle = FormBorderStyle.Sizable,
            .BackColor = Color.White
        }
        Controles.AdaptarPantalla(formaVenta)

        ' Datos del cliente y la forma de pago de la venta
        Dim panelInfo As New Panel With {.Dock = DockStyle.Top, .Height = 58, .BackColor = Color.FromArgb(8, 37, 67)}
        panelInfo.Controls.Add(New Label With {
            .Text = "  Venta #" & ventaId & "   ·   " & fecha & vbCrLf &
                    "  " & cliente & "   ·   " & formaPago & If(sucursal <> "", "   ·   " & sucursal, "") & If(usuario <> "", "   ·   " & usuario, ""),
            .Dock = DockStyle.Fill,
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI Semibold", 10.5F, FontStyle.Bold)
        })

        ' Reassigned on each call, so the field always refers to the grid of the most recently
        ' opened sale.
        gridDetalleVenta = New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = True,
            .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None
        }
        EstiloGrillaPetShop(gridDetalleVenta)

        ' Cargar los ítems con la ganancia de cada uno (ingreso – costo).
        Dim gananciaTotal As Decimal = 0
        Try
            ' Ganancia is the line income minus the cost of the quantity sold. Example: Cantidad
            ' 2, CostoUnitario 100 and Subtotal 300 give 300 - 2*100 = 100. A NULL cost makes the
            ' whole expression NULL, and that item is then left out of gananciaTotal below.
            Dim tDet = BaseDatos.ObtenerTabla(
                "SELECT d.Descripcion AS Producto, d.Cantidad, " &
                "d.CostoUnitario AS [Costo bien], d.PrecioUnitario AS [Precio vendido], d.Subtotal, " &
                "(d.Subtotal - d.Cantidad*d.CostoUnitario) AS [Ganancia] " &
                "FROM DetalleVentas d WHERE d.VentaId=" & ventaId & " ORDER BY d.Id")
            ' Datos con un BindingContext nuevo, para no compartir la "moneda" con otras grillas.
            gridDetalleVenta.BindingContext = New BindingContext()
            gridDetalleVenta.DataSource = tDet
            ' Cantidad is only right-aligned and keeps its raw format, while the money columns
            ' below also get two decimals.
            For Each c In {"Cantidad", "Costo bien", "Precio vendido", "Subtotal", "Ganancia"}
                If gridDetalleVenta.Columns.Contains(c) Then _
                    gridDetalleVenta.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            Next
            For Each c In {"Costo bien", "Precio vendido", "Subtotal", "Ganancia"}
                If gridDetalleVenta.Columns.Contains(c) Then _
                    gridDetalleVenta.Columns(c).DefaultCellStyle.Format = "N2"
            Next
            ' A weight of 200 against the default of 100 gives the product description about twice
            ' the width of the other columns.
            If gridDetalleVenta.Columns.Contains("Producto") Then _
                gridDetalleVenta.Columns("Producto").FillWeight = 200
            OcultarCostosSiNoCorresponde(gridDetalleVenta)
            ' Mono binds again when the grid joins the window: the cost columns are hidden again then.
            AddHandler gridDetalleVenta.DataBindingComplete, Sub(s, ev) OcultarCostosSiNoCorresponde(DirectCast(s, DataGridView))
            For Each det As DataRow In tDet.Rows
                If Not IsDBNull(det("Ganancia")) Then gananciaTotal += Convert.ToDecimal(det("Ganancia"))
            Next
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el detalle: " & ex.Message, "Detalle de venta", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' If the items cannot be loaded, no window is shown at all. Failures in the header
            ' query above also stop before the window is created.
            formaVenta.Dispose()
            Return
        End Try

        ' Pie: total de la venta y ganancia
        Dim panelPie As New Panel With {.Dock = DockStyle.Bottom, .Height = 44, .BackColor = Color.FromArgb(245, 248, 250)}
        ' The total comes from the sale header (Ventas.Total), not from summing the item
        ' subtotals. The profit is appended only when VerCostosEnVentas returns True.
        panelPie.Controls.Add(New Label With {
            .Text = "Total venta: $ " & total.ToString("N2") & If(VerCostosEnVentas(), "     Ganancia: $ " & gananciaTotal.ToString("N2"), "") & "    ",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Segoe UI Semibold", 12.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(8, 37, 67)
        })

        ' Botón para imprimir el detalle de esta venta
        Dim btnImprimirDetalle As New Button With {
            .Text = "Imprimir", .Dock = DockStyle.Left, .Width = 120,
            .BackColor = Color.FromArgb(8, 37, 67), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI Semibold", 9.5F), .Cursor = Cursors.Hand
        }
        btnImprimirDetalle.FlatAppearance.BorderSize = 0
        ' Built after both queries have succeeded, so the printed title and subtitle match the
        ' header shown in the window.
        ventaImpresion = "Venta N° " & ventaId & " — " & cliente
        detalleImpresion = fecha & "   ·   " & formaPago & If(sucursal <> "", "   ·   " & sucursal, "") & "   ·   Total $ " & total.ToString("N2")
        ' The lambda reads the fields when it is clicked, not the values they held when the
        ' handler was attached.
        AddHandler btnImprimirDetalle.Click, Sub() ImprimirDetalleVenta(gridDetalleVenta, ventaImpresion, detalleImpresion)
        panelPie.Controls.Add(btnImprimirDetalle)

        ' Same docking order as the period window: the Fill grid goes in first, and the footer and
        ' header claim their edges before it.
        formaVenta.Controls.Add(gridDetalleVenta)
        formaVenta.Controls.Add(panelPie)
        formaVenta.Controls.Add(panelInfo)
        formaVenta.ShowDialog(Me)
        formaVenta.Dispose()
    End Sub

    ''' <summary>Muestra los datos de un pago de cuenta corriente.</summary>
    Private Sub VerDetallePago(pagoId As Integer)
        Try
            Dim tPago = BaseDatos.ObtenerTabla(
                "SELECT p.Fecha, p.Monto, ISNULL(p.FormaPago,'') AS FormaPago, ISNULL(p.Observaciones,'') AS Observaciones, " &
                "ISNULL(u.Nombre,'') AS Usuario, ISNULL(c.Apellido + ', ' + c.Nombre,'') AS Cliente " &
                "FROM PagosCuentaCorriente p LEFT JOIN Usuarios u ON u.Id=p.UsuarioId LEFT JOIN Clientes c ON c.Id=p.ClienteId WHERE p.Id=" & pagoId)
            ' An unknown id returns silently, without any message.
            If tPago.Rows.Count = 0 Then Return
            Dim rPago = tPago.Rows(0)
            ' A NULL date is shown empty and a NULL amount as 0.00, so the message box can always
            ' be built from a row that exists.
            Dim fecha As String = If(IsDBNull(rPago("Fecha")), "", Convert.ToDateTime(rPago("Fecha")).ToString("dd/MM/yyyy HH:mm"))
            Dim monto As Decimal = If(IsDBNull(rPago("Monto")), 0D, Convert.ToDecimal(rPago("Monto")))
            MessageBox.Show("Pago #" & pagoId & vbCrLf & vbCrLf &
                            "Cliente:  " & Convert.ToString(rPago("Cliente")) & vbCrLf &
                            "Fecha:  " & fecha & vbCrLf &
                            "Monto:  $ " & monto.ToString("N2") & vbCrLf &
                            "Forma de pago:  " & Convert.ToString(rPago("FormaPago")) & vbCrLf &
                            "Registró:  " & Convert.ToString(rPago("Usuario")) & vbCrLf &
                            "Observaciones:  " & Convert.ToString(rPago("Observaciones")),
                            "Detalle del pago", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' Any failure in the query or in converting its values ends up here, in a single error
            ' message box.
            MessageBox.Show("No se pudo ver el pago: " & ex.Message, "Detalle del pago", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
