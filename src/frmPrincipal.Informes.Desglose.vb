' Builds the drill-down views behind the grouped sales and purchases report: from the group kind
' and the key of a clicked row it assembles a parameterized query, loads it, totals the rows and
' hands title, table and summary text to one shared modal dialog builder. Purchases by supplier
' read incoming-stock lines. Product, category, supplier and service-type groups list sale lines,
' while customer and seller groups list whole sales from the sale header. The current-account
' payment summary row and payment listing share one filter builder, which either adds date,
' customer and payment-method conditions or reports that the report's filters cannot apply to
' payments, and both stop in that case. Every query reads the report's filter controls at call
' time.
Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    ' Desglose de un renglón de informe agrupado.
    Private Sub VerDetalleAgrupadoInforme(tipo As String, clave As String)
        ' A null key becomes an empty string so the @K parameter always has a value to bind.
        clave = If(clave, "")
        ' Shared by every branch and also handed to WhereVentasInforme; placeholders are named, so
        ' the order in which parameters are added does not matter.
        Dim prms As New List(Of System.Data.SQLite.SQLiteParameter)()
        Dim sql As String = ""
        Dim titulo As String = ""
        ' Expresiones compartidas por las consultas de detalle y de ventas.
        Dim selCliente As String =
            "COALESCE(cl.Apellido + ', ' + cl.Nombre, v.ClienteManual, 'Consumidor final')"
        ' Any line tied to a service is labelled 'Consultorio' whatever its product category, and
        ' other lines fall back to 'Sin rubro'; the Rubro case filters on this same expression so
        ' the detail matches the grouping label.
        Dim selRubroLinea As String =
            "CASE WHEN d.ServicioId IS NOT NULL THEN 'Consultorio' ELSE ISNULL(c.Nombre,'Sin rubro') END"

        ' Compras usa su propio filtrado (ingresos) y su bloque de totales.
        If tipo = "KilosCompras" Then
            ' Extra purchase conditions, appended after the supplier test, so each piece must
            ' start with AND.
            Dim wCompra As String = ""
            If chkInformeFecha.Checked Then
                wCompra &= " AND i.Fecha BETWEEN @Desde AND @Hasta"
                prms.Add(BaseDatos.Param("@Desde", dtpInformeDesde.Value.Date))
                ' The end bound is the last second of the chosen day: a to-date of the 10th
                ' becomes 00:00 of the 11th minus one second, 23:59:59 of the 10th, so BETWEEN
                ' covers that whole day.
                prms.Add(BaseDatos.Param("@Hasta", dtpInformeHasta.Value.Date.AddDays(1).AddSeconds(-1)))
            End If
            ' Both Nothing and DBNull in the combo mean all branches, so no condition or parameter
            ' is added.
            If cboInformeSucursal.SelectedValue IsNot Nothing AndAlso
               cboInformeSucursal.SelectedValue IsNot DBNull.Value Then
                wCompra &= " AND i.SucursalId=@SucId"
                prms.Add(BaseDatos.Param("@SucId", Convert.ToInt32(cboInformeSucursal.SelectedValue)))
            End If
            prms.Add(BaseDatos.Param("@K", clave))
            ' Kilos are units times product weight, with a missing weight counted as zero: 3 units
            ' weighing 2.5 each give 7.50. A missing supplier compares as 'Sin proveedor', so that
            ' group row can be drilled into by its own label.
            sql =
                "SELECT i.Id AS [Ingreso N°], i.Fecha, ISNULL(d.Descripcion, p.Descripcion) AS Producto, " &
                "d.Cantidad AS Unidades, CAST(d.Cantidad * ISNULL(p.Peso,0) AS DECIMAL(18,2)) AS Kilos, " &
                "d.Importe AS [Total $] " &
                "FROM IngresoDetalle d INNER JOIN Ingresos i ON i.Id=d.IngresoId " &
                "LEFT JOIN Productos p ON p.Id=d.ProductoId " &
                "LEFT JOIN Proveedores pr ON pr.Id=i.ProveedorId " &
                "WHERE ISNULL(pr.Nombre,'Sin proveedor')=@K" & wCompra &
                " ORDER BY i.Fecha, i.Id"
            titulo = "Compras — " & clave
        Else
            ' Alineado con el informe: también en el detalle se ignoran las
            ' anuladas.
            Dim whereV As String = WhereVentasInforme(prms)
            ' Every sale case below compares its grouping expression with this @K.
            prms.Add(BaseDatos.Param("@K", clave))

            ' Filtros de producto y de tipo de servicio.
            Dim sqlTerm As String = ""
            ' A missing product text box counts as no product filter.
            Dim txtTerm As String = If(txtInformeProducto Is Nothing, "",
                txtInformeProducto.Text.Trim())
            If txtTerm <> "" Then
                sqlTerm &= " AND d.Descripcion LIKE @Prod"
            End If
            If TipoServicioInforme() <> "" Then
                ' Keeps only lines whose service has the selected service type.
                sqlTerm &= " AND d.ServicioId IN (SELECT ss2.Id FROM Servicios ss2 WHERE ss2.Tipo=@TipoServ)"
            End If

            ' Filtros por atributos del producto: el rubro se aplica en Producto
            ' y Proveedor; el proveedor en Producto y Rubro.
            Dim sqlCatProd As String = ""
            Dim sqlProvExtra As String = ""
            ' The category filter applies only to Producto and Proveedor groups: in Rubro the key
            ' already fixes the category, and the whole-sale query does not join the product
            ' table.
            If (tipo = "Producto" OrElse tipo = "Proveedor") AndAlso
               cboInformeRubro.SelectedValue IsNot Nothing AndAlso cboInformeRubro.SelectedValue IsNot DBNull.Value Then
                sqlCatProd = " AND p.CategoriaId=@CategoriaId"
                prms.Add(BaseDatos.Param("@CategoriaId", Convert.ToInt32(cboInformeRubro.SelectedValue)))
            End If
            ' Likewise the supplier filter applies only to Producto and Rubro, since in Proveedor
            ' the key already fixes the supplier.
            If (tipo = "Producto" OrElse tipo = "Rubro") AndAlso
               cboInformeProveedor.SelectedValue IsNot Nothing AndAlso cboInformeProveedor.SelectedValue IsNot DBNull.Value Then
                sqlProvExtra = " AND p.ProveedorId=@ProveedorId"
                prms.Add(BaseDatos.Param("@ProveedorId", Convert.ToInt32(cboInformeProveedor.SelectedValue)))
            End If

            ' Detalle: una fila por renglón de producto/servicio.
            Dim sqlBase As String =
                "SELECT v.Id AS VentaId, v.Fecha, " & selCliente & " AS Cliente, " &
                "d.Descripcion AS Producto, " & selRubroLinea & " AS Rubro, " &
                "ISNULL(pr.Nombre,'') AS Proveedor, " &
                "d.Cantidad AS Cant, d.PrecioUnitario AS [P. unit.], d.Subtotal, " &
                "d.Cantidad*d.CostoUnitario AS Costo, " &
                "d.Subtotal - d.Cantidad*d.CostoUnitario AS Margen, " &
                "ISNULL(v.Estado,'') AS Estado " &
                "FROM DetalleVentas d INNER JOIN Ventas v ON v.Id=d.VentaId " &
                "LEFT JOIN Clientes cl ON cl.Id=v.ClienteId " &
                "LEFT JOIN Productos p ON p.Id=d.ProductoId " &
                "LEFT JOIN Categorias c ON c.Id=p.CategoriaId " &
                "LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId " &
                "WHERE v.Estado<>'Anulada'" & whereV & sqlTerm

            ' En cliente y vendedor el detalle muestra ventas completas, tomadas
            ' de la cabecera de la venta.
            Dim sqlVentas As String =
                "SELECT v.Id AS VentaId, v.Fecha, " &
                "CASE WHEN v.Estado='Devolución' THEN 'Nota de crédito' ELSE 'Venta' END AS Tipo, " &
                selCliente & " AS Cliente, " &
                "ISNULL(v.FormaPago,'') AS [Forma de pago], " &
                "ISNULL(u.Nombre,'') AS Vendedor, " &
                "ISNULL(dd.Items,0) AS Items, v.Total, " &
                "ISNULL(dd.Costo,0) AS Costo, v.Total - ISNULL(dd.Costo,0) AS Margen, " &
                "ISNULL(v.Estado,'') AS Estado " &
                "FROM Ventas v LEFT JOIN Clientes cl ON cl.Id=v.ClienteId " &
                "LEFT JOIN Usuarios u ON u.Id=v.UsuarioId " &
                "LEFT JOIN (SELECT VentaId, COUNT(*) AS Items, SUM(Cantidad*CostoUnitario) AS Costo " &
                "FROM DetalleVentas GROUP BY VentaId) dd ON dd.VentaId=v.Id " &
                "WHERE v.Estado<>'Anulada'" & whereV

            Select Case tipo
                Case "Producto"
                    ' Matches by line description rather than product id, so any product line
                    ' whose description equals the key is listed.
                    sql = sqlBase &
                          " AND d.ProductoId IS NOT NULL" &
                          " AND d.Descripcion=@K" & sqlCatProd & sqlProvExtra &
                          " ORDER BY v.Fecha"
                    titulo = "Producto — " & clave
                Case "Rubro"
                    ' El rubro del informe viene de los renglones (producto o servicio).
                    sql = sqlBase &
                          " AND (d.ProductoId IS NOT NULL OR d.ServicioId IS NOT NULL) AND " & selRubroLinea & "=@K" &
                          sqlProvExtra &
                          " ORDER BY v.Fecha"
                    titulo = "Rubro — " & clave
                Case "Proveedor"
                    sql = sqlBase &
                          " AND d.ProductoId IS NOT NULL AND " &
                          "ISNULL(pr.Nombre,'Sin proveedor')=@K" & sqlCatProd &
                          " ORDER BY v.Fecha"
                    titulo = "Proveedor — " & clave
                Case "TipoServicio"
                    ' The service type comes from a correlated subquery; an empty or missing type
                    ' compares as 'Sin tipo', the label of that group.
                    sql = sqlBase &
                          " AND d.ServicioId IS NOT NULL AND " &
                          "ISNULL(NULLIF((SELECT st.Tipo FROM Servicios st WHERE st.Id=d.ServicioId),''),'Sin tipo')=@K" &
                          " ORDER BY v.Fecha"
                    titulo = "Tipo de servicio — " & clave
                Case "Cliente"
                    ' The customer expression is repeated in WHERE because the Cliente alias
                    ' cannot be used there; a sale with no linked customer and no manual name
                    ' matches 'Consumidor final'.
                    sql = sqlVentas & " AND " & selCliente & "=@K" & " ORDER BY v.Fecha"
                    titulo = "Cliente — " & clave
                Case "Vendedor"
                    ' Here a sale with no seller compares as '(sin usuario)', while its Vendedor
                    ' column shows an empty string.
                    sql = sqlVentas & " AND ISNULL(u.Nombre,'(sin usuario)')=@K" & " ORDER BY v.Fecha"
                    titulo = "Vendedor — " & clave
                Case Else
                    ' An unknown group kind ends the method without running a query or showing
                    ' anything.
                    Return
            End Select
        End If

        Dim dt As DataTable
        Try
            dt = BaseDatos.ObtenerTabla(sql, prms.ToArray())
        Catch ex As Exception
            ' On a load failure the user sees the error and no dialog opens.
            MessageBox.Show("No se pudo cargar el detalle:" & vbCrLf & ex.Message, "Detalle",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Read once here; it decides whether the margin appears in the summary text.
        Dim verCostos As Boolean = VerCostosEnVentas()

        If tipo = "KilosCompras" Then
            ' Detalle de Compras: unidades, kilos y total (el margen no aplica).
            Dim unid As Decimal = 0
            Dim kilos As Decimal = 0
            Dim comp As Decimal = 0
            ' DBNull values count as zero in every running total.
            For Each r As DataRow In dt.Rows
                unid += If(IsDBNull(r("Unidades")), 0D, Convert.ToDecimal(r("Unidades")))
                kilos += If(IsDBNull(r("Kilos")), 0D, Convert.ToDecimal(r("Kilos")))
                comp += If(IsDBNull(r("Total $")), 0D, Convert.ToDecimal(r("Total $")))
            Next
            ' For example 4 rows, 12 units, 30.5 kg and 1500 give '4 renglones · Unidades: 12 ·
            ' Kilos: 30.50 kg · TOTAL: $ 1,500.00', with separators following the current culture.
            Dim resC As String = dt.Rows.Count.ToString() &
                " renglones     ·     Unidades: " & unid.ToString("N0") &
                "     ·     Kilos: " & kilos.ToString("N2") & " kg" &
                "     ·     TOTAL: $ " & comp.ToString("N2")
            MostrarDetalleInforme(titulo, dt, resC)
            ' Returns here because the totals below read Cant, Subtotal, Total or Estado, which
            ' the purchase table does not have.
            Return
        End If

        ' Only the line-level query has Subtotal, so this separates the product, category,
        ' supplier and service-type views from the customer and seller views.
        If dt.Columns.Contains("Subtotal") Then
            Dim totCant As Decimal = 0
            Dim totSub As Decimal = 0
            Dim totMarg As Decimal = 0
            ' Distinct sale ids: a sale with three matching lines counts once, so the 'ventas'
            ' figure can be lower than the row count.
            Dim ids As New HashSet(Of Integer)()
            For Each r As DataRow In dt.Rows
                totCant += If(IsDBNull(r("Cant")), 0D, Convert.ToDecimal(r("Cant")))
                totSub += If(IsDBNull(r("Subtotal")), 0D, Convert.ToDecimal(r("Subtotal")))
                totMarg += If(IsDBNull(r("Margen")), 0D, Convert.ToDecimal(r("Margen")))
                If Not IsDBNull(r("VentaId")) Then ids.Add(Convert.ToInt32(r("VentaId")))
            Next
            Dim res As String = ids.Count.ToString() & " ventas     ·     Cantidad: " & totCant.ToString("N2") &
                "     ·     TOTAL: $ " & totSub.ToString("N2") &
                If(verCostos, "     ·     Margen: $ " & totMarg.ToString("N2"), "")
            MostrarDetalleInforme(titulo, dt, res)
        Else
            Dim cantV As Integer = 0
            Dim cantNC As Integer = 0
            Dim totV As Decimal = 0
            Dim totNC As Decimal = 0
            Dim totMarg As Decimal = 0
            For Each r As DataRow In dt.Rows
                Dim t As Decimal = If(IsDBNull(r("Total")), 0D, Convert.ToDecimal(r("Total")))
                ' Rows in state 'Devolución' are credit notes counted apart; the TOTAL adds both
                ' sums exactly as stored, with no sign change applied here.
                If Convert.ToString(r("Estado")) = "Devolución" Then
                    cantNC += 1
                    totNC += t
                Else
                    cantV += 1
                    totV += t
                End If
                ' The margin sums over every row, credit notes included.
                totMarg += If(IsDBNull(r("Margen")), 0D, Convert.ToDecimal(r("Margen")))
            Next
            ' The credit-note part appears only when at least one credit note is present.
            Dim res As String = cantV.ToString() & " ventas: $ " & totV.ToString("N2") &
                If(cantNC > 0, "     ·     " & cantNC.ToString() & " N. crédito: $ " & totNC.ToString("N2"), "") &
                "     ·     TOTAL: $ " & (totV + totNC).ToString("N2") &
                If(verCostos, "     ·     Margen: $ " & totMarg.ToString("N2"), "")
            MostrarDetalleInforme(titulo, dt, res)
        End If
    End Sub

    ''' <summary>
    ''' Builds and shows a modal dialog with a dark header holding the title, date range and print
    ''' button, a read-only grid bound to the table and a bottom band with the summary; it is also
    ''' used by the payments listing.
    ''' </summary>
    Private Sub MostrarDetalleInforme(titulo As String, dt As DataTable, resumen As String)
        Dim colorAzulOsc As Color = Color.FromArgb(8, 37, 67)
        Dim rangoTxt As String = ""
        ' The range text appears only when the date filter is on, and the same text is passed on
        ' for printing.
        If chkInformeFecha.Checked Then
            rangoTxt = "Del " & dtpInformeDesde.Value.ToString("dd/MM/yyyy") & " al " & dtpInformeHasta.Value.ToString("dd/MM/yyyy")
        End If
        Dim verCostos As Boolean = VerCostosEnVentas()

        Dim dlg As New Form() With {
            .Text = titulo, .ShowIcon = False, .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(1040, 600), .MinimizeBox = False,
            .FormBorderStyle = FormBorderStyle.Sizable, .BackColor = Color.White}
        Controles.AdaptarPantalla(dlg)

        Dim head As New Panel() With {.Dock = DockStyle.Top, .Height = 46,
            .BackColor = colorAzulOsc, .Padding = New Padding(0, 7, 0, 7)}
        Dim btnImp As New Button() With {.Text = "Imprimir", .Dock = DockStyle.Right, .Width = 110,
            .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(21, 101, 192),
            .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold),
            .Cursor = Cursors.Hand}
        btnImp.FlatAppearance.BorderSize = 0
        ' Docking runs from the last-added control back, so the 8-pixel spacer takes the far
        ' right, the button sits to its left and the label fills what remains.
        head.Controls.Add(New Label() With {.Text = "  " & titulo & If(rangoTxt = "", "", "     ·     " & rangoTxt),
            .Dock = DockStyle.Fill, .ForeColor = Color.White,
            .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI Semibold", 11.5F, FontStyle.Bold),
            .AutoEllipsis = True})
        head.Controls.Add(btnImp)
        head.Controls.Add(New Panel() With {.Dock = DockStyle.Right, .Width = 8, .BackColor = colorAzulOsc})

        Dim cuerpo As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(10), .BackColor = Color.White}
        ' Both sale queries return VentaId while the purchase and payment tables do not, so only
        ' sale views open a sale on double-click.
        Dim esVentas As Boolean = dt.Columns.Contains("VentaId")
        Dim grillaD As New DataGridView() With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None}
        EstiloGrillaPetShop(grillaD)
        Dim lblDet As New Label() With {.Dock = DockStyle.Top, .Height = 24,
            .Text = "Movimientos" & If(esVentas, "  (doble clic para ver la venta)", ""),
            .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold),
            .ForeColor = Color.FromArgb(0, 120, 190)}
        ' Banda inferior: el resumen queda visible en todo momento, sin
        ' depender de la última fila de la grilla.
        Dim banda As New Panel() With {.Dock = DockStyle.Bottom, .Height = 28,
            .BackColor = Color.FromArgb(245, 248, 250)}
        Dim lblRes As New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight,
            .Padding = New Padding(0, 0, 12, 0), .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold),
            .ForeColor = colorAzulOsc, .Text = resumen & "    "}
        banda.Controls.Add(lblRes)

        ' This handler is attached before DataSource so it also runs on the first bind. The style
        ' and the hidden cost columns are applied here because the columns exist only after
        ' binding, and Mono binds again when the grid joins the dialog.
        AddHandler grillaD.DataBindingComplete, Sub()
            EstiloGrillaPetShop(grillaD)
            If Not verCostos Then
                If grillaD.Columns.Contains("Costo") Then grillaD.Columns("Costo").Visible = False
                If grillaD.Columns.Contains("Margen") Then grillaD.Columns("Margen").Visible = False
            End If
            Dim altoTxt As Integer
            Using g As Graphics = lblRes.CreateGraphics()
                ' The band takes the measured summary height plus 12, at least 28 and at most a
                ' quarter of the dialog's client height: with a 560-pixel client area the cap is
                ' 140, so text 18 high gives a band of 30.
                altoTxt = CInt(Math.Ceiling(g.MeasureString(resumen, lblRes.Font).Height)) + 12
            End Using
            banda.Height = Math.Max(28, Math.Min(altoTxt, Math.Max(28, dlg.ClientSize.Height \ 4)))
        End Sub
        ' A fresh BindingContext lets the grid bind and raise DataBindingComplete before it is
        ' placed on any form.
        grillaD.BindingContext = New BindingContext()
        grillaD.DataSource = dt
        AddHandler grillaD.CellFormatting, AddressOf ResaltarNotaCredito
        If esVentas Then
            AddHandler grillaD.CellDoubleClick, Sub(s, e)
                                                    ' A row index below zero is the header row, which
                                                    ' opens nothing.
                                                    If e.RowIndex < 0 Then Return
                                                    Dim nid As Integer
                                                    ' Prefixing an empty string turns DBNull or Nothing
                                                    ' into text, so TryParse simply fails instead of
                                                    ' throwing; only positive ids open the sale.
                                                    If Integer.TryParse("" & grillaD.Rows(e.RowIndex).Cells("VentaId").Value, nid) AndAlso nid > 0 Then
                                                        VerDetalleVenta(nid)
                                                    End If
                                                End Sub
        End If

        ' The title and range text are captured now and printed from the same grid the user sees.
        AddHandler btnImp.Click, Sub() ImprimirDataGridView(grillaD, titulo, rangoTxt)

        ' The grid is added first so the bottom band and top label dock before it and the grid
        ' fills the space left between them; the header is added to the dialog last for the same
        ' reason.
        cuerpo.Controls.Add(grillaD)
        cuerpo.Controls.Add(banda)
        cuerpo.Controls.Add(lblDet)
        dlg.Controls.Add(cuerpo)
        dlg.Controls.Add(head)
        dlg.ShowDialog(Me)
        ' A form shown with ShowDialog is not disposed when it closes, so it is released here
        ' after the modal loop returns.
        dlg.Dispose()
    End Sub

    ' Arma el filtro (fecha, cliente y forma de pago) y los parámetros de una
    ' consulta de pagos de cuenta corriente. Devuelve False si los filtros del
    ' informe no se pueden aplicar a los pagos.
    Private Function FiltroPagosCtaCteInforme(ByRef where As String, prms As List(Of System.Data.SQLite.SQLiteParameter)) As Boolean
        ' Cleared first so the caller never keeps conditions from an earlier call, even when this
        ' returns False.
        where = ""
        ' No branch condition is added for payments: any branch other than SucursalCasaCentralId()
        ' rejects the whole filter, while that branch or none goes on unfiltered by branch.
        If cboInformeSucursal.SelectedValue IsNot Nothing AndAlso
           cboInformeSucursal.SelectedValue IsNot DBNull.Value AndAlso
           Convert.ToInt32(cboInformeSucursal.SelectedValue) <> SucursalCasaCentralId() Then
            Return False
        End If
        ' El cobro no registra el producto pagado: si se busca un producto puntual,
        ' los pagos no se pueden desglosar.
        If txtInformeProducto IsNot Nothing AndAlso txtInformeProducto.Text.Trim() <> "" Then Return False
        ' A service-type filter makes payments not applicable for the same reason as the product
        ' filter.
        If TipoServicioInforme() <> "" Then Return False

        If chkInformeFecha.Checked Then
            where &= " AND p.Fecha BETWEEN @Desde AND @Hasta"
            prms.Add(BaseDatos.Param("@Desde", dtpInformeDesde.Value.Date))
            ' Same whole-day end bound as in the purchase filter.
            prms.Add(BaseDatos.Param("@Hasta", dtpInformeHasta.Value.Date.AddDays(1).AddSeconds(-1)))
        End If
        If cboInformeCliente.SelectedValue IsNot Nothing AndAlso cboInformeCliente.SelectedValue IsNot DBNull.Value Then
            where &= " AND p.ClienteId=@ClienteId"
            prms.Add(BaseDatos.Param("@ClienteId", Convert.ToInt32(cboInformeCliente.SelectedValue)))
        End If
        If cboInformePrecio.SelectedValue IsNot Nothing AndAlso cboInformePrecio.SelectedValue IsNot DBNull.Value Then
            where &= " AND p.FormaPago=@FormaPago"
            ' The value of cboInformePrecio is compared with the payment's FormaPago.
            prms.Add(BaseDatos.Param("@FormaPago", Convert.ToString(cboInformePrecio.SelectedValue)))
        End If
        Return True
    End Function

    ' Agrega al resumen del Informe de ventas la fila "Cuenta corriente pagada"
    ' (cobros). Respeta los filtros del informe. Devuelve el total en pesos o -1
    ' si no se pudo (o no aplica por filtros incompatibles).
    Private Function AgregarFilaCtaCtePagada(dt As DataTable) As Decimal
        Try
            ' The row can only go into a summary grouped by payment method, recognised by its
            ' 'Forma de pago' column.
            If dt Is Nothing OrElse Not dt.Columns.Contains("Forma de pago") Then Return -1
            Dim prms As New List(Of System.Data.SQLite.SQLiteParameter)()
            Dim where As String = ""
            ' When the filters do not apply, -1 is returned and the table is left unchanged.
            If Not FiltroPagosCtaCteInforme(where, prms) Then Return -1

            Dim t As DataTable = BaseDatos.ObtenerTabla(
                "SELECT COUNT(*) AS N, ISNULL(SUM(p.Monto),0) AS Monto " &
                "FROM PagosCuentaCorriente p WHERE 1=1" & where, prms.ToArray())
            If t.Rows.Count = 0 Then Return -1
            Dim cant As Integer = Convert.ToInt32(t.Rows(0)("N"))
            ' With no matching payments no row is added and -1 is returned, the same value as for
            ' filters that do not apply.
            If cant = 0 Then Return -1
            Dim monto As Decimal = Convert.ToDecimal(t.Rows(0)("Monto"))

            ' Columns other than the label, Ventas and Total stay DBNull; Ventas and Total are set
            ' only when the summary has them.
            Dim nr As DataRow = dt.NewRow()
            nr("Forma de pago") = EtiquetaCtaCtePagada
            If dt.Columns.Contains("Ventas") Then nr("Ventas") = cant
            If dt.Columns.Contains("Total") Then nr("Total") = monto
            dt.Rows.Add(nr)
            Return monto
        Catch
            ' Any failure is returned as -1, so the caller only sees that no payment row was
            ' added.
            Return -1
        End Try
    End Function

    ' Lista los cobros aplicados a cta. cte. en el período. No suman al total
    ' del informe de ventas; se muestran aparte.
    Private Sub VerPagosCtaCteInforme()
        Try
            Dim prms As New List(Of System.Data.SQLite.SQLiteParameter)()
            Dim where As String = ""
            ' Returns silently, without a dialog, when the report filters cannot apply to
            ' payments.
            If Not FiltroPagosCtaCteInforme(where, prms) Then Return

            ' A payment with no linked customer gets a Cliente of ', ' because both name parts
            ' fall back to empty.
            Dim dt As DataTable = BaseDatos.ObtenerTabla(
                "SELECT p.Fecha, IFNULL(c.Apellido,'') || ', ' || IFNULL(c.Nombre,'') AS Cliente, " &
                "ISNULL(p.FormaPago,'') AS [Forma de pago], p.Monto AS Total, " &
                "ISNULL(p.Observaciones,'') AS Observaciones, ISNULL(u.Nombre,'') AS Usuario " &
                "FROM PagosCuentaCorriente p " &
                "LEFT JOIN Clientes c ON c.Id=p.ClienteId " &
                "LEFT JOIN Usuarios u ON u.Id=p.UsuarioId " &
                "WHERE 1=1" & where & " ORDER BY p.Fecha", prms.ToArray())

            Dim suma As Decimal = 0
            For Each r As DataRow In dt.Rows
                If Not IsDBNull(r("Total")) Then suma += Convert.ToDecimal(r("Total"))
            Next
            ' The count reads '1 pago' for one row and 'pagos' otherwise, including zero.
            Dim res As String = dt.Rows.Count.ToString() & If(dt.Rows.Count = 1, " pago", " pagos") &
                "     |     Total cobrado de cuenta corriente: $" & suma.ToString("N2")
            ' The table has no VentaId, Costo or Margen columns, so the dialog offers no
            ' double-click and has no cost columns to hide.
            MostrarDetalleInforme("Cuenta corriente pagada (no suma al total)", dt, res)
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar el detalle de pagos: " & ex.Message, "Informes",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
