' Builds a modal, read-only breakdown of one payment method for the cash-close report.
' VerVentasPorFormaPago reads the report tab's filter controls and queries the non-voided sales
' and credit notes for that method. Unless a non-central branch is selected, it also reads the
' expenses and drop-box withdrawals in the same date range. Both tables are bound to grids in a
' window built in code, with footer totals summed from the returned rows. Double-clicking a sale
' passes its hidden VentaId to AbrirDetalleVenta, and Imprimir finds the first grid through the
' recursive PrimeraGrilla and prints it under the header strip's text.
Partial Public Class frmPrincipal
    Inherits Form

    ' ==========================================================
    '  INFORMES — controles de filtro de la pestaña
    ' ==========================================================


    ' ==========================================================
    '  CIERRE DE CAJA (por forma de pago) — vista de solo lectura:
    '  abre un detalle de las ventas del informe cuya forma de
    '  pago coincide con la indicada.
    ' ==========================================================
    Private Sub VerVentasPorFormaPago(formaPago As String)
        ' One accent colour is shared by the header strip, its spacer panel and both footer labels
        ' so they match.
        Dim colAcento As Color = Color.FromArgb(8, 37, 67)
        ' A null or empty method only changes the displayed title; the query still matches it as
        ' '' through If(formaPago, "") and the ISNULL on the column, so sales with no method are
        ' grouped here.
        Dim titulo As String = If(String.IsNullOrEmpty(formaPago), "(sin forma de pago)", formaPago)
        Dim rango As String = ""
        If chkInformeFecha.Checked Then
            ' rango only feeds the header label; it stays empty when the date filter is off, and
            ' the label then drops its separator as well.
            rango = "Del " & dtpInformeDesde.Value.ToString("dd/MM/yyyy") & " al " & dtpInformeHasta.Value.ToString("dd/MM/yyyy")
        End If
        Dim verCostos As Boolean = VerCostosEnVentas()
        ' Filtros: forma de pago + fecha + cliente + sucursal + producto/servicio
        Dim p As New List(Of SQLite.SQLiteParameter)
        ' f only ever holds " AND ..." clauses, because it is appended after the fixed WHERE that
        ' excludes 'Anulada' rows; any new filter must keep that leading AND.
        Dim f As String = " AND ISNULL(v.FormaPago,'')=@FP"
        p.Add(BaseDatos.Param("@FP", If(formaPago, "")))
        If chkInformeFecha.Checked Then
            f &= " AND v.Fecha BETWEEN @Desde AND @Hasta"
            p.Add(BaseDatos.Param("@Desde", dtpInformeDesde.Value.Date))
            ' The end of the range is pushed to the last second of the chosen day: an end day D
            ' becomes D 00:00 + 1 day − 1 s = D 23:59:59, so later sales that day still fall
            ' inside BETWEEN. The start is midnight of the start day.
            p.Add(BaseDatos.Param("@Hasta", dtpInformeHasta.Value.Date.AddDays(1).AddSeconds(-1)))
        End If
        ' SelectedValue is Nothing with no selection and DBNull.Value for an item whose value is
        ' null; both cases mean no client filter.
        If cboInformeCliente.SelectedValue IsNot Nothing AndAlso cboInformeCliente.SelectedValue IsNot DBNull.Value Then
            f &= " AND v.ClienteId=@ClienteId"
            p.Add(BaseDatos.Param("@ClienteId", Convert.ToInt32(cboInformeCliente.SelectedValue)))
        End If
        Dim otraSucursal As Boolean = False
        If cboInformeSucursal.SelectedValue IsNot Nothing AndAlso cboInformeSucursal.SelectedValue IsNot DBNull.Value Then
            f &= " AND v.SucursalId=@SucursalId"
            p.Add(BaseDatos.Param("@SucursalId", Convert.ToInt32(cboInformeSucursal.SelectedValue)))
            ' Only a branch different from the central one sets otraSucursal; choosing the central
            ' branch still filters the sales but keeps the expenses section.
            otraSucursal = (Convert.ToInt32(cboInformeSucursal.SelectedValue) <> SucursalCasaCentralId())
        End If
        Dim filtroProducto As String = If(txtInformeProducto Is Nothing, "", txtInformeProducto.Text.Trim())
        If filtroProducto <> "" Then
            ' EXISTS keeps one row per sale even when several detail lines match, and wrapping the
            ' text in % lets any substring of Descripcion match.
            f &= " AND EXISTS (SELECT 1 FROM DetalleVentas dp WHERE dp.VentaId=v.Id AND dp.Descripcion LIKE @Prod)"
            p.Add(BaseDatos.Param("@Prod", "%" & filtroProducto & "%"))
        End If
        If TipoServicioInforme() <> "" Then
            f &= " AND EXISTS (SELECT 1 FROM DetalleVentas ds INNER JOIN Servicios ss ON ss.Id=ds.ServicioId WHERE ds.VentaId=v.Id AND ss.Tipo=@TipoServ)"
            p.Add(BaseDatos.Param("@TipoServ", TipoServicioInforme()))
        End If
        Dim dtV As DataTable = Nothing
        Try
            ' Detail lines are grouped per VentaId in the subquery, so the join never repeats a
            ' sale. Items counts lines, not units. Costo sums Cantidad*CostoUnitario, and Margen
            ' is Total minus that cost (0 when there are no lines). Cliente falls back to
            ' ClienteManual, then to 'Consumidor final'.
            dtV = BaseDatos.ObtenerTabla(
                "SELECT v.Id AS VentaId, v.Fecha, " &
                "CASE WHEN v.Estado='Devolución' THEN 'Nota de crédito' ELSE 'Venta' END AS Tipo, " &
                "COALESCE(c.Apellido || ', ' || c.Nombre, v.ClienteManual, 'Consumidor final') AS Cliente, " &
                "ISNULL(u.Nombre,'') AS Vendedor, " &
                "ISNULL(d.Items,0) AS Items, v.Total, " &
                "ISNULL(d.Costo,0) AS Costo, " &
                "v.Total - ISNULL(d.Costo,0) AS Margen, " &
                "ISNULL(v.Estado,'') AS Estado " &
                "FROM Ventas v " &
                "LEFT JOIN Clientes c ON c.Id=v.ClienteId " &
                "LEFT JOIN Usuarios u ON u.Id=v.UsuarioId " &
                "LEFT JOIN (SELECT VentaId, COUNT(*) AS Items, SUM(Cantidad*CostoUnitario) AS Costo FROM DetalleVentas GROUP BY VentaId) d ON d.VentaId=v.Id " &
                "WHERE ISNULL(v.Estado,'')<>'Anulada'" & f & " ORDER BY v.Fecha", p.ToArray())
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el detalle:" & vbCrLf & ex.Message, "Detalle",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' If the sales query fails, the window is not opened at all.
            Exit Sub
        End Try
        ' Gastos y buzón de la misma forma de pago (y del mismo rango de fechas):
        ' se leen salvo que el informe esté filtrado por una sucursal distinta de
        ' la casa central. El neto se calcula sobre el total de ventas+NC.
        Dim dtG As DataTable = Nothing
        ' The expenses query filters by method and dates only; the client, branch, product and
        ' service filters do not apply to Gastos.
        If Not otraSucursal Then
            Try
                Dim pG As New List(Of SQLite.SQLiteParameter)
                Dim fG As String = " WHERE ISNULL(g.FormaPago,'')=@FP"
                pG.Add(BaseDatos.Param("@FP", If(formaPago, "")))
                If chkInformeFecha.Checked Then
                    fG &= " AND g.Fecha BETWEEN @Desde AND @Hasta"
                    pG.Add(BaseDatos.Param("@Desde", dtpInformeDesde.Value.Date))
                    pG.Add(BaseDatos.Param("@Hasta", dtpInformeHasta.Value.Date.AddDays(1).AddSeconds(-1)))
                End If
                dtG = BaseDatos.ObtenerTabla(
                    "SELECT g.Fecha, " &
                    "CASE WHEN ISNULL(g.Tipo,'Gasto')='Buzon' THEN 'Buzón' ELSE 'Gasto' END AS Tipo, " &
                    "ISNULL(g.Categoria,'') AS Concepto, " &
                    "ISNULL(g.Descripcion,'') AS Detalle, " &
                    "g.Monto, " &
                    "ISNULL(u.Nombre,'') AS Usuario " &
                    "FROM Gastos g " &
                    "LEFT JOIN Usuarios u ON u.Id=g.UsuarioId" & fG & " ORDER BY g.Fecha", pG.ToArray())
            Catch ex As Exception
                ' If expenses fail to load, the window still opens with sales only, after a
                ' message is shown.
                MessageBox.Show("No se pudieron cargar los gastos:" & vbCrLf & ex.Message, "Detalle",
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                dtG = Nothing
            End Try
        End If
        ' False when expenses were skipped, failed to load or returned no rows; it decides the
        ' second layout row, the 62/38 split and the taller window.
        Dim hayGastos As Boolean = (dtG IsNot Nothing AndAlso dtG.Rows.Count > 0)
        Dim frm As New Form() With {
            .Text = "Ventas — " & titulo,
            .ShowIcon = False,
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(980, If(hayGastos, 640, 560)),
            .MinimizeBox = False,
            .FormBorderStyle = FormBorderStyle.Sizable,
            .BackColor = Color.White
        }
        Controles.AdaptarPantalla(frm)
        Dim franja As New Panel() With {.Dock = DockStyle.Top, .Height = 46, .BackColor = colAcento, .Padding = New Padding(0, 7, 0, 7)}
        Dim btnImp As New Button() With {
            .Text = "Imprimir", .Dock = DockStyle.Right, .Width = 110,
            .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(21, 101, 192), .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold), .Cursor = Cursors.Hand
        }
        btnImp.FlatAppearance.BorderSize = 0
        Dim espB As New Panel() With {.Dock = DockStyle.Right, .Width = 8, .BackColor = colAcento}
        ' The Fill label is added before the right-docked button and spacer. Docking runs from the
        ' last added control, so the spacer takes the far right, the button sits next to it and
        ' the label fills what remains.
        franja.Controls.Add(New Label() With {
            .Text = "  Forma de pago: " & titulo & If(rango = "", "", "     ·     " & rango),
            .Dock = DockStyle.Fill, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI Semibold", 11.5F, FontStyle.Bold), .AutoEllipsis = True
        })
        franja.Controls.Add(btnImp)
        franja.Controls.Add(espB)
        Dim cont As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = If(hayGastos, 2, 1), .BackColor = Color.White, .Padding = New Padding(10)}
        If hayGastos Then
            cont.RowStyles.Add(New RowStyle(SizeType.Percent, 62.0F))
            cont.RowStyles.Add(New RowStyle(SizeType.Percent, 38.0F))
        Else
            cont.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        End If
        Dim pVentas As New Panel() With {.Dock = DockStyle.Fill, .Margin = New Padding(0, 0, 0, 8)}
        Dim g As New DataGridView() With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None
        }
        EstiloGrillaPetShop(g)
        Dim lTit As New Label() With {
            .Dock = DockStyle.Top, .Height = 24, .Text = "Ventas y notas de crédito  (doble clic para ver el detalle)",
            .Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 120, 190)
        }
        Dim pVPie As New Panel() With {.Dock = DockStyle.Bottom, .Height = 28, .BackColor = Color.FromArgb(245, 248, 250)}
        Dim lSubv As New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight, .Padding = New Padding(0, 0, 12, 0),
                                       .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold), .ForeColor = colAcento}
        pVPie.Controls.Add(lSubv)
        ' Giving each grid its own BindingContext before it is placed on a form makes the columns
        ' exist as soon as DataSource is set, so they can be hidden and formatted right here.
        g.BindingContext = New BindingContext()
        g.DataSource = dtV
        ' VentaId stays in the data even though it is hidden; the double-click handler reads it
        ' from the cell.
        If g.Columns.Contains("VentaId") Then g.Columns("VentaId").Visible = False
        If g.Columns.Contains("Estado") Then g.Columns("Estado").Visible = False
        If Not verCostos Then
            If g.Columns.Contains("Costo") Then g.Columns("Costo").Visible = False
            If g.Columns.Contains("Margen") Then g.Columns("Margen").Visible = False
        End If
        ' Mono binds again when the grid joins the window: the cost columns are hidden again then.
        AddHandler g.DataBindingComplete, Sub() OcultarCostosSiNoCorresponde(g)
        If g.Columns.Contains("Fecha") Then g.Columns("Fecha").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
        If g.Columns.Contains("Tipo") Then g.Columns("Tipo").FillWeight = 70
        If g.Columns.Contains("Items") Then
            g.Columns("Items").FillWeight = 40
            g.Columns("Items").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        For Each nom As String In New String() {"Total", "Costo", "Margen"}
            If g.Columns.Contains(nom) Then
                g.Columns(nom).DefaultCellStyle.Format = "N2"
                g.Columns(nom).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
        AddHandler g.CellFormatting, AddressOf ResaltarNotaCredito
        Dim nVen As Integer = 0, nNC As Integer = 0
        Dim sumVen As Decimal = 0D, sumNC As Decimal = 0D
        ' Rows are classified by the raw Estado 'Devolución', the same test the query's Tipo
        ' column uses. A null Total counts as 0.
        For Each row As DataRow In dtV.Rows
            Dim tot As Decimal = If(IsDBNull(row("Total")), 0D, Convert.ToDecimal(row("Total")))
            If Convert.ToString(row("Estado")) = "Devolución" Then
                nNC += 1 : sumNC += tot
            Else
                nVen += 1 : sumVen += tot
            End If
        Next
        ' Credit-note totals are added, not subtracted, so the net relies on the sign stored in
        ' Total. For example, sales summing 1,000.00 plus one note stored as -200.00 give TOTAL
        ' 800.00.
        Dim totalNeto As Decimal = sumVen + sumNC
        Dim txtV As String = nVen.ToString() & " ventas: $ " & sumVen.ToString("N2")
        If nNC > 0 Then txtV &= "     ·     " & nNC.ToString() & " N. crédito: $ " & sumNC.ToString("N2")
        txtV &= "     ·     TOTAL: $ " & totalNeto.ToString("N2") & "    "
        lSubv.Text = txtV
        ' The handler closes over g, so it always reads this sales grid. The ShowDialog branch
        ' only runs if AbrirDetalleVenta hands back a form, with the main form as its owner.
        AddHandler g.CellDoubleClick, Sub(sender As Object, e As DataGridViewCellEventArgs)
                                          Dim frmImp As Form = Nothing
                                          Dim chkImp As CheckBox = Nothing
                                          If Not AbrirDetalleVenta(g, e.RowIndex, frmImp, chkImp) Then Return
                                          If frmImp Is Nothing Then Return
                                          frmImp.StartPosition = FormStartPosition.CenterParent
                                          frmImp.ShowDialog(Me)
                                      End Sub
        ' The Fill grid is added first so it is docked last and only takes the space left between
        ' the title on top and the footer at the bottom.
        pVentas.Controls.Add(g)
        pVentas.Controls.Add(pVPie)
        pVentas.Controls.Add(lTit)
        ' Sales always occupy row 0; row 1 exists only when hayGastos is true.
        cont.Controls.Add(pVentas, 0, 0)
        If hayGastos Then
            Dim pGastos As New Panel() With {.Dock = DockStyle.Fill}
            Dim gG As New DataGridView() With {
                .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
                .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None
            }
            EstiloGrillaPetShop(gG)
            Dim lTitG As New Label() With {
                .Dock = DockStyle.Top, .Height = 24, .Text = "Gastos / buzón en " & titulo,
                .Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold), .ForeColor = Color.FromArgb(185, 45, 45)
            }
            ' Leyenda con el resumen de los retiros de la forma de pago: separa
            ' gastos de retiros de buzón.
            Dim pGPie As New Panel() With {.Dock = DockStyle.Bottom, .Height = 28, .BackColor = Color.FromArgb(245, 248, 250)}
            Dim lSubg As New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight, .Padding = New Padding(0, 0, 12, 0),
                                           .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold), .ForeColor = colAcento}
            pGPie.Controls.Add(lSubg)
            gG.BindingContext = New BindingContext()
            gG.DataSource = dtG
            If gG.Columns.Contains("Fecha") Then gG.Columns("Fecha").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
            If gG.Columns.Contains("Tipo") Then gG.Columns("Tipo").FillWeight = 45
            If gG.Columns.Contains("Monto") Then
                gG.Columns("Monto").DefaultCellStyle.Format = "N2"
                gG.Columns("Monto").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
            ' Totales (Gasto vs. Buzón) de los retiros leídos.
            Dim sumGasto As Decimal = 0D, sumBuzon As Decimal = 0D
            ' Footer sums split the rows by their mapped Tipo text; a null Monto counts as 0.
            For Each rowG As DataRow In dtG.Rows
                Dim mG As Decimal = If(IsDBNull(rowG("Monto")), 0D, Convert.ToDecimal(rowG("Monto")))
                If Convert.ToString(rowG("Tipo")) = "Buzón" Then
                    sumBuzon += mG
                Else
                    sumGasto += mG
                End If
            Next
            ' Only Gasto rows are deducted, while Buzón withdrawals are shown but not subtracted.
            ' For example, a total of 800.00 with 150.00 in expenses and 300.00 in drop-box
            ' withdrawals gives NETO 650.00.
            Dim neto As Decimal = totalNeto - sumGasto
            lSubg.Text = "Gastos: $ " & sumGasto.ToString("N2") & "     ·     Buzón: $ " & sumBuzon.ToString("N2") & "     ·     NETO (total − gastos): $ " & neto.ToString("N2") & "    "
            pGastos.Controls.Add(gG)
            pGastos.Controls.Add(pGPie)
            pGastos.Controls.Add(lTitG)
            cont.Controls.Add(pGastos, 0, 1)
        End If
        ' The print handler receives no references and works out the window, the header and the
        ' grid from the clicked button itself.
        AddHandler btnImp.Click, AddressOf ImprimirDetalleVentas
        frm.Controls.Add(cont)
        frm.Controls.Add(franja)
        Try
            ' Finally disposes the window and all the controls it holds once the dialog closes,
            ' even if showing it throws.
            frm.ShowDialog(Me)
        Finally
            frm.Dispose()
        End Try
    End Sub

    ' Doble clic en una venta del detalle: VerDetalleVenta abre su propia ventana, así que frm
    ' queda en Nothing. False si la fila no es de una venta.
    Private Function AbrirDetalleVenta(g As DataGridView, fila As Integer, ByRef frm As Form, ByRef chk As CheckBox) As Boolean
        ' A double-click on the column header arrives with row index -1 and is rejected here, as
        ' is a grid without the VentaId column.
        If fila < 0 OrElse Not g.Columns.Contains("VentaId") Then Return False
        Dim id As Integer
        ' Going through Convert.ToString turns a DBNull cell into an empty string, which makes
        ' TryParse fail instead of throwing.
        If Not Integer.TryParse(Convert.ToString(g.Rows(fila).Cells("VentaId").Value), id) Then Return False
        VerDetalleVenta(id)
        Return True
    End Function

    ' Imprimir de la ventana por forma de pago: la grilla de ventas, con el título de la ventana
    ' y el encabezado (forma de pago · rango).
    Private Sub ImprimirDetalleVentas(sender As Object, e As EventArgs)
        ' sender is the Imprimir button; FindForm returns the detail window, whose Text ("Ventas —
        ' " plus the method) becomes the print title.
        Dim f As Form = DirectCast(sender, Control).FindForm()
        ' The button's parent is the header strip, whose only Label holds the method and date
        ' range; Trim drops its leading padding spaces.
        Dim cabecera As String = DirectCast(sender, Control).Parent.Controls.OfType(Of Label)().First().Text.Trim()
        ImprimirDataGridView(PrimeraGrilla(f), f.Text, cabecera)
    End Sub

    Private Shared Function PrimeraGrilla(c As Control) As DataGridView
        For Each h As Control In c.Controls
            ' Searches depth-first in Controls order and returns Nothing if there is no grid. The
            ' layout container is added to the window before the header strip, and the sales panel
            ' before the expenses panel, so the sales grid is the one found.
            Dim g As DataGridView = If(TryCast(h, DataGridView), PrimeraGrilla(h))
            If g IsNot Nothing Then Return g
        Next
        Return Nothing
    End Function

End Class
