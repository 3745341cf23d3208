' Builds and shows one of several sales reports in the "Informes" grid, picked by cboInformeTipo,
' with SQL queries run through BaseDatos and SQLite parameters. A single pass first turns the
' date, client, branch, payment, product-text and service-type filters into a shared SQL fragment
' and one parameter list. A Select Case then wraps that fragment into the SQL for the chosen
' report, sometimes adding its own category or supplier filters. The result table is bound to the
' grid and its columns formatted and sized. Last, KPIs, summary labels and a row counter are
' refreshed from the same SQL and table.
Imports System.Data.SQLite

Partial Public Class frmPrincipal
    Inherits Form

    ''' <summary>
    ''' Runs the whole cycle of query, bind, format and labels each time it is called. It returns
    ''' early, leaving the grid untouched, when the user may see no report, the "Informes" grid is
    ''' not registered, or the chosen report is not permitted.
    ''' </summary>
    Private Sub CargarInformeVentas()
        If Not Permisos.PuedeAlgunInforme Then Exit Sub
        If Not grillas.ContainsKey("Informes") Then Exit Sub
        Dim tipoReq As String = Convert.ToString(cboInformeTipo.SelectedValue)
        ' An empty or missing combo value falls back to the per-sale report, so the permission
        ' check below always tests a concrete report name.
        If String.IsNullOrEmpty(tipoReq) Then tipoReq = "Ventas"
        If Not Permisos.PuedeInforme(tipoReq) Then Exit Sub
        ' The loaded report type is recorded before the query runs, so it is set even if the query
        ' later fails.
        _tipoInformeCargado = tipoReq
        ' Only the per-line detail report (Case Else) splices this column into its SELECT.
        Dim precioCol As String = "p.PrecioEfectivo AS [P. mostrador], "
        ' This single list collects every parameter for the chosen query. The FormaPago, Dia and
        ' Mes reports reuse @Desde, @Hasta and @FormaPago inside their Gastos subqueries instead
        ' of adding them again.
        Dim param As New List(Of SQLiteParameter)

        ' This holds sale-level conditions on alias v that every branch appends after
        ' "v.Estado<>'Anulada'". Each piece therefore starts with " AND ".
        Dim f As String = ""
        If chkInformeFecha.Checked Then
            Dim dDesde = dtpInformeDesde.Value.Date
            ' This widens the end date to the last second of that day, so BETWEEN covers the whole
            ' day. For example, Desde 01/03 and Hasta 10/03 become 01/03 00:00:00 to 10/03
            ' 23:59:59.
            Dim dHasta = dtpInformeHasta.Value.Date.AddDays(1).AddSeconds(-1)
            f = " AND v.Fecha BETWEEN @Desde AND @Hasta"
            param.Add(BaseDatos.Param("@Desde", dDesde))
            param.Add(BaseDatos.Param("@Hasta", dHasta))
        End If
        ' A Nothing or DBNull selection applies no client filter, so every client is included.
        If cboInformeCliente.SelectedValue IsNot Nothing AndAlso cboInformeCliente.SelectedValue IsNot DBNull.Value Then
            f &= " AND v.ClienteId=@ClienteId"
            param.Add(BaseDatos.Param("@ClienteId", Convert.ToInt32(cboInformeCliente.SelectedValue)))
        End If

        Dim otraSucursal As Boolean = False
        If cboInformeSucursal.SelectedValue IsNot Nothing AndAlso cboInformeSucursal.SelectedValue IsNot DBNull.Value Then
            f &= " AND v.SucursalId=@SucursalId"
            param.Add(BaseDatos.Param("@SucursalId", Convert.ToInt32(cboInformeSucursal.SelectedValue)))
            ' When a branch other than the central one is selected, this flag is true. The
            ' FormaPago, Dia and Mes reports then empty their Gastos subqueries with "1=0", so
            ' expenses show only with no branch selected or with the central one.
            otraSucursal = (Convert.ToInt32(cboInformeSucursal.SelectedValue) <> SucursalCasaCentralId())
        End If
        ' This combo filters by the sale's FormaPago column.
        If cboInformePrecio.SelectedValue IsNot Nothing AndAlso cboInformePrecio.SelectedValue IsNot DBNull.Value Then
            f &= " AND v.FormaPago=@FormaPago"
            param.Add(BaseDatos.Param("@FormaPago", Convert.ToString(cboInformePrecio.SelectedValue)))
        End If

        Dim prodTxt As String = If(txtInformeProducto Is Nothing, "", txtInformeProducto.Text.Trim())
        Dim fProd As String = ""
        ' The product text filters at two levels. The EXISTS condition in f keeps whole sales that
        ' have at least one matching line. fProd keeps only the matching lines in the per-line and
        ' grouped reports. Both share the same @Prod value, wrapped in % for a contains match.
        If prodTxt <> "" Then
            fProd = " AND d.Descripcion LIKE @Prod"
            f &= " AND EXISTS (SELECT 1 FROM DetalleVentas dp WHERE dp.VentaId=v.Id AND dp.Descripcion LIKE @Prod)"
            param.Add(BaseDatos.Param("@Prod", "%" & prodTxt & "%"))
        End If

        Dim tipoServ As String = TipoServicioInforme()
        ' The service type works the same way. f keeps sales that contain a line of that type, and
        ' fProd keeps only lines whose service has that type.
        If tipoServ <> "" Then
            f &= " AND EXISTS (SELECT 1 FROM DetalleVentas ds INNER JOIN Servicios ss ON ss.Id=ds.ServicioId WHERE ds.VentaId=v.Id AND ss.Tipo=@TipoServ)"
            fProd &= " AND d.ServicioId IN (SELECT ss2.Id FROM Servicios ss2 WHERE ss2.Tipo=@TipoServ)"
            param.Add(BaseDatos.Param("@TipoServ", tipoServ))
        End If

        ' Aporte de cada línea al total de la venta (prorrateado sobre los subtotales).
        Const aporteLinea As String = "(CASE WHEN ISNULL(st.S,0)=0 THEN d.Subtotal ELSE d.Subtotal*1.0*v.Total/st.S END)"
        ' This supplies st.S, the sum of line subtotals per sale, which aporteLinea divides by.
        ' Every branch that uses aporteLinea must include this join. For a sale with Total 90 and
        ' lines of 60 and 40, the lines contribute 60*90/100=54 and 40*90/100=36, which add back
        ' to 90. When st.S is missing or 0, the raw line subtotal is used.
        Const joinSubtotalesSql As String = "LEFT JOIN (SELECT VentaId, SUM(Subtotal) AS S FROM DetalleVentas GROUP BY VentaId) st ON st.VentaId=v.Id "

        Dim sql As String
        ' Any value not listed here falls to Case Else, the per-line detail listing.
        Select Case tipoReq
            Case "Ventas"
                ' One row per sale, newest first, capped at 2000. Items and cost come from a
                ' per-sale aggregate of DetalleVentas, and Margen is the sale total minus that
                ' cost. Returns are labelled as credit notes together with their payment method.
                ' Only f applies here, so product filters select whole sales and never split their
                ' totals.
                sql = "SELECT TOP 2000 v.Id AS VentaId, v.Fecha, " &
                      "COALESCE(cl.Apellido + ', ' + cl.Nombre, v.ClienteManual, 'Consumidor final') AS Cliente, " &
                      "CASE WHEN v.Estado='Devolución' THEN 'Nota de crédito — ' || IFNULL(v.FormaPago,'') ELSE v.FormaPago END AS FormaPago, " &
                      "ISNULL(d.Items,0) AS Items, v.Subtotal, v.Descuento, v.Impuesto AS [Recargo], v.Total, " &
                      "ISNULL(d.Costo,0) AS Costo, " &
                      "v.Total - ISNULL(d.Costo,0) AS Margen, v.Estado " &
                      "FROM Ventas v " &
                      "LEFT JOIN Clientes cl ON cl.Id=v.ClienteId " &
                      "LEFT JOIN (SELECT VentaId, COUNT(*) AS Items, SUM(Cantidad*CostoUnitario) AS Costo FROM DetalleVentas GROUP BY VentaId) d ON d.VentaId=v.Id " &
                      "WHERE v.Estado<>'Anulada'" & f & " ORDER BY v.Fecha DESC, v.Id DESC"
            Case "Producto"
                ' The Producto, Proveedor and detail branches each add these optional category and
                ' supplier filters.
                Dim fRubro As String = "" : Dim fProv As String = ""
                If cboInformeRubro.SelectedValue IsNot Nothing AndAlso cboInformeRubro.SelectedValue IsNot DBNull.Value Then
                    fRubro = " AND p.CategoriaId=@CategoriaId"
                    param.Add(BaseDatos.Param("@CategoriaId", Convert.ToInt32(cboInformeRubro.SelectedValue)))
                End If
                If cboInformeProveedor.SelectedValue IsNot Nothing AndAlso cboInformeProveedor.SelectedValue IsNot DBNull.Value Then
                    fProv = " AND p.ProveedorId=@ProveedorId"
                    param.Add(BaseDatos.Param("@ProveedorId", Convert.ToInt32(cboInformeProveedor.SelectedValue)))
                End If
                ' Only lines tied to a product count. Lines are grouped by product code,
                ' description, category and supplier, the top 1000 are kept by prorated sales, and
                ' Margen is the prorated total minus quantity times unit cost.
                sql = "SELECT TOP 1000 d.Descripcion AS Producto, c.Nombre AS Rubro, pr.Nombre AS Proveedor, " &
                      "SUM(d.Cantidad) AS [Cant. vendida], " &
                      "CAST(AVG(d.PrecioUnitario) AS DECIMAL(18,2)) AS [Precio prom.], " &
                      "ROUND(SUM(" & aporteLinea & "),2) AS [Total vendido], " &
                      "SUM(d.Cantidad*d.CostoUnitario) AS Costo, ROUND(SUM(" & aporteLinea & ")-SUM(d.Cantidad*d.CostoUnitario),2) AS Margen " &
                      "FROM DetalleVentas d " &
                      "INNER JOIN Ventas v ON v.Id=d.VentaId " & joinSubtotalesSql &
                      "LEFT JOIN Productos p ON p.Id=d.ProductoId " &
                      "LEFT JOIN Categorias c ON c.Id=p.CategoriaId LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId " &
                      "WHERE d.ProductoId IS NOT NULL AND v.Estado<>'Anulada'" & f & fRubro & fProv & fProd &
                      " GROUP BY p.Codigo, d.Descripcion, c.Nombre, pr.Nombre" &
                      " ORDER BY SUM(" & aporteLinea & ") DESC"
            Case "Rubro"
                Dim fProv As String = ""
                If cboInformeProveedor.SelectedValue IsNot Nothing AndAlso cboInformeProveedor.SelectedValue IsNot DBNull.Value Then
                    fProv = " AND p.ProveedorId=@ProveedorId"
                    param.Add(BaseDatos.Param("@ProveedorId", Convert.ToInt32(cboInformeProveedor.SelectedValue)))
                End If
                ' Each line is classified by this expression. Service lines become "Consultorio",
                ' lines with no product "Varios (carga manual)", and the rest their category name
                ' or "Sin rubro". GROUP BY repeats the same expression so each label forms one
                ' row.
                Dim expr As String = "CASE WHEN d.ServicioId IS NOT NULL THEN 'Consultorio' " &
                    "WHEN d.ProductoId IS NULL THEN 'Varios (carga manual)' " &
                    "ELSE ISNULL(c.Nombre,'Sin rubro') END"
                ' COUNT(DISTINCT d.VentaId) counts a sale once per category, even when it has
                ' several lines in that category. This branch has no TOP, so it returns every
                ' category.
                sql = "SELECT " & expr & " AS Rubro, COUNT(DISTINCT d.VentaId) AS Ventas, SUM(d.Cantidad) AS [Cant. items], " &
                      "ROUND(SUM(" & aporteLinea & "),2) AS [Total vendido], " &
                      "SUM(d.Cantidad*d.CostoUnitario) AS Costo, " &
                      "ROUND(SUM(" & aporteLinea & ")-SUM(d.Cantidad*d.CostoUnitario),2) AS Margen " &
                      "FROM DetalleVentas d " &
                      "INNER JOIN Ventas v ON v.Id=d.VentaId " & joinSubtotalesSql &
                      "LEFT JOIN Productos p ON p.Id=d.ProductoId LEFT JOIN Categorias c ON c.Id=p.CategoriaId " &
                      "WHERE v.Estado<>'Anulada'" & f & fProv & fProd &
                      " GROUP BY " & expr &
                      " ORDER BY SUM(" & aporteLinea & ") DESC"
            Case "Proveedor"
                Dim fRubro As String = ""
                If cboInformeRubro.SelectedValue IsNot Nothing AndAlso cboInformeRubro.SelectedValue IsNot DBNull.Value Then
                    fRubro = " AND p.CategoriaId=@CategoriaId"
                    param.Add(BaseDatos.Param("@CategoriaId", Convert.ToInt32(cboInformeRubro.SelectedValue)))
                End If
                ' Only product lines count, grouped by supplier name. A product without a supplier
                ' falls into "Sin proveedor".
                sql = "SELECT ISNULL(pr.Nombre,'Sin proveedor') AS Proveedor, COUNT(DISTINCT d.VentaId) AS Ventas, SUM(d.Cantidad) AS [Cant. items], " &
                      "ROUND(SUM(" & aporteLinea & "),2) AS [Total vendido], " &
                      "SUM(d.Cantidad*d.CostoUnitario) AS Costo, " &
                      "ROUND(SUM(" & aporteLinea & ")-SUM(d.Cantidad*d.CostoUnitario),2) AS Margen " &
                      "FROM DetalleVentas d " &
                      "INNER JOIN Ventas v ON v.Id=d.VentaId " & joinSubtotalesSql &
                      "LEFT JOIN Productos p ON p.Id=d.ProductoId LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId " &
                      "WHERE d.ProductoId IS NOT NULL AND v.Estado<>'Anulada'" & f & fRubro & fProd &
                      " GROUP BY ISNULL(pr.Nombre,'Sin proveedor')" &
                      " ORDER BY SUM(" & aporteLinea & ") DESC"
            Case "TipoServicio"
                ' Null and empty service types both land in "Sin tipo".
                Dim exprT As String = "ISNULL(NULLIF(s.Tipo,''),'Sin tipo')"
                sql = "SELECT " & exprT & " AS [Tipo de servicio], COUNT(DISTINCT d.VentaId) AS Ventas, SUM(d.Cantidad) AS [Cant. items], " &
                      "ROUND(SUM(" & aporteLinea & "),2) AS [Total vendido], " &
                      "SUM(d.Cantidad*d.CostoUnitario) AS Costo, " &
                      "ROUND(SUM(" & aporteLinea & ")-SUM(d.Cantidad*d.CostoUnitario),2) AS Margen " &
                      "FROM DetalleVentas d " &
                      "INNER JOIN Ventas v ON v.Id=d.VentaId " & joinSubtotalesSql &
                      "LEFT JOIN Servicios s ON s.Id=d.ServicioId " &
                      "WHERE d.ServicioId IS NOT NULL AND v.Estado<>'Anulada'" & f & fProd &
                      " GROUP BY " & exprT &
                      " ORDER BY SUM(" & aporteLinea & ") DESC"
            Case "Cliente"
                ' This query starts from Ventas with a LEFT JOIN to its lines. A sale with no
                ' detail rows therefore has a null d.VentaId, and this variant counts its full
                ' v.Total instead of dropping it.
                Dim aporte As String = "(CASE WHEN d.VentaId IS NULL THEN v.Total WHEN ISNULL(st.S,0)=0 THEN d.Subtotal ELSE d.Subtotal*1.0*v.Total/st.S END)"
                ' One row per client, grouped by surname, first name and manual client name. The
                ' Ventas column leaves out returns. The average ticket is the total bought divided
                ' by that count, or 0 when it is zero. For example, a total of 150 over 2 sales
                ' gives 75.
                sql = "SELECT TOP 1000 COALESCE(cl.Apellido + ', ' + cl.Nombre, v.ClienteManual, 'Consumidor final') AS Cliente, " &
                      "COUNT(DISTINCT CASE WHEN v.Estado<>'Devolución' THEN v.Id END) AS Ventas, SUM(d.Cantidad) AS [Items totales], " &
                      "ROUND(SUM(" & aporte & "),2) AS [Total comprado], " &
                      "SUM(ISNULL(d.Cantidad*d.CostoUnitario,0)) AS Costo, " &
                      "ROUND(SUM(" & aporte & ")-SUM(ISNULL(d.Cantidad*d.CostoUnitario,0)),2) AS Margen, " &
                      "ROUND(CASE WHEN COUNT(DISTINCT CASE WHEN v.Estado<>'Devolución' THEN v.Id END)>0 THEN SUM(" & aporte & ")*1.0/COUNT(DISTINCT CASE WHEN v.Estado<>'Devolución' THEN v.Id END) ELSE 0 END,2) AS [Ticket promedio], " &
                      "MAX(v.Fecha) AS [Ultima compra] " &
                      "FROM Ventas v " &
                      "LEFT JOIN Clientes cl ON cl.Id=v.ClienteId " &
                      "LEFT JOIN DetalleVentas d ON d.VentaId=v.Id " & joinSubtotalesSql &
                      "WHERE v.Estado<>'Anulada'" & f & fProd &
                      " GROUP BY cl.Apellido, cl.Nombre, v.ClienteManual" &
                      " ORDER BY SUM(" & aporte & ") DESC"
            Case "FormaPago"
                ' The Gastos table is filtered through its own fragment fG, because f refers to
                ' sale columns under alias v. Only the date and payment filters carry over, so
                ' client, product and service filters never narrow expenses.
                Dim fG As String = ""
                If chkInformeFecha.Checked Then fG = " WHERE Fecha BETWEEN @Desde AND @Hasta"
                If cboInformePrecio.SelectedValue IsNot Nothing AndAlso cboInformePrecio.SelectedValue IsNot DBNull.Value Then
                    ' Each condition goes after WHERE when it is the first and after AND
                    ' otherwise.
                    fG &= If(fG = "", " WHERE ", " AND ") & "FormaPago=@FormaPago"
                End If
                If otraSucursal Then fG &= If(fG = "", " WHERE ", " AND ") & "1=0"
                ' The per subquery lists every payment method found in sales or in expenses, so a
                ' method with only expenses still gets a row. Buzón amounts are kept apart from
                ' Gastos and are not subtracted. For example, sales of 1000, expenses of 200 and
                ' buzón of 300 give a Neto of 800.
                sql = "SELECT per.P AS [Forma de pago], " &
                      "ISNULL(vt.Ventas,0) AS Ventas, ISNULL(vt.NC,0) AS [N. crédito], " &
                      "ISNULL(vt.Total,0) AS [Total], " &
                      "ISNULL(vt.Costo,0) AS Costo, ISNULL(vt.Total,0)-ISNULL(vt.Costo,0) AS Margen, " &
                      "ISNULL(g.Gastos,0) AS Gastos, ISNULL(g.Buzon,0) AS [Buzón], " &
                      "ISNULL(vt.Total,0)-ISNULL(g.Gastos,0) AS Neto, " &
                      "CAST(CASE WHEN ISNULL(vt.Ventas,0)>0 THEN ISNULL(vt.Total,0)*1.0/vt.Ventas ELSE 0 END AS DECIMAL(18,2)) AS [Ticket promedio] " &
                      "FROM (SELECT DISTINCT ISNULL(v.FormaPago,'') AS P FROM Ventas v WHERE v.Estado<>'Anulada'" & f & " " &
                      "UNION SELECT DISTINCT ISNULL(FormaPago,'') AS P FROM Gastos" & fG & ") per " &
                      "LEFT JOIN (SELECT ISNULL(v.FormaPago,'') AS P, " &
                      "SUM(CASE WHEN v.Estado='Devolución' THEN 0 ELSE 1 END) AS Ventas, " &
                      "SUM(v.Total) AS Total, " &
                      "SUM(CASE WHEN v.Estado='Devolución' THEN v.Total ELSE 0 END) AS NC, " &
                      "SUM(ISNULL(d.Costo,0)) AS Costo " &
                      "FROM Ventas v LEFT JOIN (SELECT VentaId, SUM(Cantidad*CostoUnitario) AS Costo FROM DetalleVentas GROUP BY VentaId) d ON d.VentaId=v.Id " &
                      "WHERE v.Estado<>'Anulada'" & f & " GROUP BY ISNULL(v.FormaPago,'')) vt ON vt.P=per.P " &
                      "LEFT JOIN (SELECT ISNULL(FormaPago,'') AS P, " &
                      "SUM(CASE WHEN ISNULL(Tipo,'Gasto')='Buzon' THEN 0 ELSE Monto END) AS Gastos, " &
                      "SUM(CASE WHEN ISNULL(Tipo,'Gasto')='Buzon' THEN Monto ELSE 0 END) AS Buzon " &
                      "FROM Gastos" & fG & " GROUP BY ISNULL(FormaPago,'')) g ON g.P=per.P " &
                      "ORDER BY ISNULL(vt.Total,0) DESC, ISNULL(g.Gastos,0) DESC"
            Case "Vendedor"
                ' Sales are grouped by the user's name, with "(sin usuario)" for unmatched users.
                ' The Ventas count and the average ticket leave out returns, while Total includes
                ' them.
                sql = "SELECT ISNULL(u.Nombre,'(sin usuario)') AS Vendedor, " &
                      "SUM(CASE WHEN v.Estado='Devolución' THEN 0 ELSE 1 END) AS Ventas, " &
                      "SUM(v.Total) AS [Total], " &
                      "CAST(CASE WHEN SUM(CASE WHEN v.Estado='Devolución' THEN 0 ELSE 1 END)>0 THEN SUM(v.Total)*1.0/SUM(CASE WHEN v.Estado='Devolución' THEN 0 ELSE 1 END) ELSE 0 END AS DECIMAL(18,2)) AS [Ticket promedio], " &
                      "SUM(ISNULL(d.Costo,0)) AS Costo, " &
                      "SUM(v.Total)-SUM(ISNULL(d.Costo,0)) AS Margen " &
                      "FROM Ventas v LEFT JOIN Usuarios u ON u.Id=v.UsuarioId " &
                      "LEFT JOIN (SELECT VentaId, SUM(Cantidad*CostoUnitario) AS Costo FROM DetalleVentas GROUP BY VentaId) d ON d.VentaId=v.Id " &
                      "WHERE v.Estado<>'Anulada'" & f & " GROUP BY ISNULL(u.Nombre,'(sin usuario)') ORDER BY SUM(v.Total) DESC"
            Case "Dia"
                ' Same pattern as the payment report, but grouped by calendar day. Only the date
                ' filter carries over to Gastos.
                Dim fG As String = If(chkInformeFecha.Checked, " WHERE Fecha BETWEEN @Desde AND @Hasta", "")
                If otraSucursal Then fG &= If(fG = "", " WHERE ", " AND ") & "1=0"
                ' Efectivo is cash sales minus cash expenses that are not buzón. An expense with
                ' no FormaPago counts as cash.
                sql = "SELECT per.P AS [Día], " &
                      "ISNULL(vt.Ventas,0) AS Ventas, ISNULL(vt.NC,0) AS [N. crédito], " &
                      "ISNULL(vt.Total,0) AS [Total], " &
                      "ISNULL(vt.Costo,0) AS Costo, ISNULL(vt.Total,0)-ISNULL(vt.Costo,0) AS Margen, " &
                      "ISNULL(g.Gastos,0) AS Gastos, ISNULL(g.Buzon,0) AS [Buzón], " &
                      "ISNULL(vt.Total,0)-ISNULL(g.Gastos,0) AS Neto, " &
                      "ISNULL(vt.TotalEf,0)-ISNULL(g.GastosEf,0) AS Efectivo, " &
                      "CAST(CASE WHEN ISNULL(vt.Ventas,0)>0 THEN ISNULL(vt.Total,0)*1.0/vt.Ventas ELSE 0 END AS DECIMAL(18,2)) AS [Ticket promedio] " &
                      "FROM (SELECT DISTINCT CAST(v.Fecha AS DATE) AS P FROM Ventas v WHERE v.Estado<>'Anulada'" & f & " " &
                      "UNION SELECT DISTINCT CAST(Fecha AS DATE) AS P FROM Gastos" & fG & ") per " &
                      "LEFT JOIN (SELECT CAST(v.Fecha AS DATE) AS P, SUM(CASE WHEN v.Estado='Devolución' THEN 0 ELSE 1 END) AS Ventas, SUM(v.Total) AS Total, " &
                        "SUM(CASE WHEN v.Estado='Devolución' THEN v.Total ELSE 0 END) AS NC, SUM(ISNULL(d.Costo,0)) AS Costo, SUM(CASE WHEN v.FormaPago='Efectivo' THEN v.Total ELSE 0 END) AS TotalEf " &
                      "FROM Ventas v LEFT JOIN (SELECT VentaId, SUM(Cantidad*CostoUnitario) AS Costo FROM DetalleVentas GROUP BY VentaId) d ON d.VentaId=v.Id " &
                      "WHERE v.Estado<>'Anulada'" & f & " GROUP BY CAST(v.Fecha AS DATE)) vt ON vt.P=per.P " &
                      "LEFT JOIN (SELECT CAST(Fecha AS DATE) AS P, SUM(CASE WHEN ISNULL(Tipo,'Gasto')='Buzon' THEN 0 ELSE Monto END) AS Gastos, " &
                        "SUM(CASE WHEN ISNULL(Tipo,'Gasto')='Buzon' THEN Monto ELSE 0 END) AS Buzon, " &
                        "SUM(CASE WHEN ISNULL(Tipo,'Gasto')<>'Buzon' AND ISNULL(FormaPago,'Efectivo')='Efectivo' THEN Monto ELSE 0 END) AS GastosEf FROM Gastos" & fG & " GROUP BY CAST(Fecha AS DATE)) g ON g.P=per.P " &
                      "ORDER BY per.P DESC"
            Case "Mes"
                ' Same as the daily report, keyed by month.
                Dim fG As String = If(chkInformeFecha.Checked, " WHERE Fecha BETWEEN @Desde AND @Hasta", "")
                If otraSucursal Then fG &= If(fG = "", " WHERE ", " AND ") & "1=0"
                ' CONVERT with style 120 and char(7) keeps the year-month prefix of the date, such
                ' as 2024-03. Those keys sort by text in the same order as the dates.
                sql = "SELECT per.P AS [Mes], " &
                      "ISNULL(vt.Ventas,0) AS Ventas, ISNULL(vt.NC,0) AS [N. crédito], " &
                      "ISNULL(vt.Total,0) AS [Total], " &
                      "ISNULL(vt.Costo,0) AS Costo, ISNULL(vt.Total,0)-ISNULL(vt.Costo,0) AS Margen, " &
                      "ISNULL(g.Gastos,0) AS Gastos, ISNULL(g.Buzon,0) AS [Buzón], " &
                      "ISNULL(vt.Total,0)-ISNULL(g.Gastos,0) AS Neto, " &
                      "ISNULL(vt.TotalEf,0)-ISNULL(g.GastosEf,0) AS Efectivo, " &
                      "CAST(CASE WHEN ISNULL(vt.Ventas,0)>0 THEN ISNULL(vt.Total,0)*1.0/vt.Ventas ELSE 0 END AS DECIMAL(18,2)) AS [Ticket promedio] " &
                      "FROM (SELECT DISTINCT CONVERT(char(7), v.Fecha, 120) AS P FROM Ventas v WHERE v.Estado<>'Anulada'" & f & " " &
                      "UNION SELECT DISTINCT CONVERT(char(7), Fecha, 120) AS P FROM Gastos" & fG & ") per " &
                      "LEFT JOIN (SELECT CONVERT(char(7), v.Fecha, 120) AS P, SUM(CASE WHEN v.Estado='Devolución' THEN 0 ELSE 1 END) AS Ventas, SUM(v.Total) AS Total, " &
                        "SUM(CASE WHEN v.Estado='Devolución' THEN v.Total ELSE 0 END) AS NC, SUM(ISNULL(d.Costo,0)) AS Costo, SUM(CASE WHEN v.FormaPago='Efectivo' THEN v.Total ELSE 0 END) AS TotalEf " &
                      "FROM Ventas v LEFT JOIN (SELECT VentaId, SUM(Cantidad*CostoUnitario) AS Costo FROM DetalleVentas GROUP BY VentaId) d ON d.VentaId=v.Id " &
                      "WHERE v.Estado<>'Anulada'" & f & " GROUP BY CONVERT(char(7), v.Fecha, 120)) vt ON vt.P=per.P " &
                      "LEFT JOIN (SELECT CONVERT(char(7), Fecha, 120) AS P, SUM(CASE WHEN ISNULL(Tipo,'Gasto')='Buzon' THEN 0 ELSE Monto END) AS Gastos, " &
                        "SUM(CASE WHEN ISNULL(Tipo,'Gasto')='Buzon' THEN Monto ELSE 0 END) AS Buzon, " &
                        "SUM(CASE WHEN ISNULL(Tipo,'Gasto')<>'Buzon' AND ISNULL(FormaPago,'Efectivo')='Efectivo' THEN Monto ELSE 0 END) AS GastosEf FROM Gastos" & fG & " GROUP BY CONVERT(char(7), Fecha, 120)) g ON g.P=per.P " &
                      "ORDER BY per.P DESC"
            Case Else
                ' This branch covers the "Ventas"-style line listing and any report name not
                ' matched above.
                Dim fR1 As String = "" : Dim fP1 As String = ""
                If cboInformeRubro.SelectedValue IsNot Nothing AndAlso cboInformeRubro.SelectedValue IsNot DBNull.Value Then
                    fR1 = " AND p.CategoriaId=@CategoriaId"
                    param.Add(BaseDatos.Param("@CategoriaId", Convert.ToInt32(cboInformeRubro.SelectedValue)))
                End If
                If cboInformeProveedor.SelectedValue IsNot Nothing AndAlso cboInformeProveedor.SelectedValue IsNot DBNull.Value Then
                    fP1 = " AND p.ProveedorId=@ProveedorId"
                    param.Add(BaseDatos.Param("@ProveedorId", Convert.ToInt32(cboInformeProveedor.SelectedValue)))
                End If
                ' One row per sale line, capped at 3000, ordered by date, sale and description.
                ' Each line shows its prorated share of the sale total, its gain as that share
                ' minus quantity times cost, the product's counter price from precioCol, and the
                ' whole sale's total.
                sql = "SELECT TOP 3000 v.Id AS VentaId, v.Fecha, " &
                      "COALESCE(cl.Apellido + ', ' + cl.Nombre, v.ClienteManual, 'Consumidor final') AS Cliente, " &
                      "d.Descripcion AS Producto, CASE WHEN d.ServicioId IS NOT NULL THEN 'Consultorio' WHEN d.ProductoId IS NULL THEN 'Varios (carga manual)' ELSE ISNULL(c.Nombre,'Sin rubro') END AS Rubro, pr.Nombre AS Proveedor, " &
                      "d.Cantidad, d.CostoUnitario AS [Costo bien], d.PrecioUnitario AS [Precio vendido], (d.PrecioUnitario - d.CostoUnitario) AS [Diferencia], d.Subtotal, " &
                      "ROUND(" & aporteLinea & ",2) AS [Total línea], " &
                      "ROUND(" & aporteLinea & " - (d.Cantidad * d.CostoUnitario),2) AS [Ganancia línea], " &
                      precioCol &
                      "CASE WHEN v.Estado='Devolución' THEN 'Nota de crédito — ' || IFNULL(v.FormaPago,'') ELSE v.FormaPago END AS FormaPago, v.Total AS [Total venta], v.Estado " &
                      "FROM DetalleVentas d " &
                      "INNER JOIN Ventas v ON v.Id=d.VentaId " & joinSubtotalesSql &
                      "LEFT JOIN Clientes cl ON cl.Id=v.ClienteId " &
                      "LEFT JOIN Productos p ON p.Id=d.ProductoId LEFT JOIN Categorias c ON c.Id=p.CategoriaId " &
                      "LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId " &
                      "WHERE v.Estado<>'Anulada'" & f & fR1 & fP1 & fProd &
                      " ORDER BY v.Fecha DESC, v.Id DESC, d.Descripcion"
        End Select

        Dim g = grillas("Informes")
        ' The query result is saved through GuardarConsultaInforme using the same SQL and
        ' parameters, and the grid is bound to the table's default view.
        Dim t = BaseDatos.ObtenerTabla(sql, param.ToArray)
        GuardarConsultaInforme(sql, param, "")
        g.DataSource = t.DefaultView

        ' VentaId stays in the data but is hidden from the user.
        If g.Columns.Contains("VentaId") Then g.Columns("VentaId").Visible = False

        ' Formato numérico y alineación derecha en montos y cantidades.
        For Each cm As String In {"Costo bien", "Diferencia", "Ganancia línea", "Total línea",
                                  "Precio vendido", "Subtotal", "Precio mostrador", "Precio referencia", "P. mostrador",
                                  "P. tarjeta", "P. mayorista", "Total venta", "Total vendido", "Costo",
                                  "Margen", "Precio prom.", "Total comprado", "Ticket promedio",
                                  "Descuento", "Recargo", "Total", "Gastos", "Buzón", "Neto", "Efectivo",
                                  "N. crédito"}
            ' Each report sets only the names it produces, so this one list serves every report.
            If g.Columns.Contains(cm) Then
                g.Columns(cm).DefaultCellStyle.Format = "N2"
                g.Columns(cm).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
        ' Cantidades enteras, alineadas a la derecha.
        For Each ca As String In {"Cantidad", "Cant. vendida", "Cant. items", "Items totales", "Items", "Ventas"}
            If g.Columns.Contains(ca) Then
                g.Columns(ca).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
        If g.Columns.Contains("Margen %") Then
            g.Columns("Margen %").DefaultCellStyle.Format = "N1"
            g.Columns("Margen %").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        ' Fechas con formato argentino.
        For Each fc As String In {"Fecha", "Ultima compra"}
            ' These columns show both date and time.
            If g.Columns.Contains(fc) Then g.Columns(fc).DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
        Next
        ' La columna del período diario muestra sólo la fecha.
        If g.Columns.Contains("Día") Then
            g.Columns("Día").DefaultCellStyle.Format = "dd/MM/yyyy"
        End If

        ' Anchos proporcionales según el tipo de dato de cada columna: las
        ' numéricas van angostas y las de producto y cliente más anchas.
        For Each c As DataGridViewColumn In g.Columns
            ' Hidden columns are skipped, so they keep their previous weight.
            If Not c.Visible Then Continue For
            If c.Name = "Producto" OrElse c.Name = "Cliente" Then
                ' Text-heavy columns get 175 and numeric columns 75, against a default of 100, so
                ' wide text columns take more of the fill width.
                c.FillWeight = 175
            ElseIf c.ValueType IsNot Nothing AndAlso
                   (c.ValueType Is GetType(Decimal) OrElse c.ValueType Is GetType(Integer) OrElse
                    c.ValueType Is GetType(Double)) Then
                c.FillWeight = 75
            Else
                c.FillWeight = 100
            End If
        Next
        ' Cost columns are hidden first. The loop below then hides "Ticket promedio" on top of
        ' whatever this left hidden, because it ANDs with the current visibility.
        OcultarCostosSiNoCorresponde(g)

        ' Se oculta la columna "Ticket promedio" en la grilla.
        For Each c As DataGridViewColumn In g.Columns
            ' The column is hidden only in the grid. The table t still holds it for the summary
            ' methods that receive t below.
            c.Visible = c.Visible AndAlso c.Name <> "Ticket promedio"
            ' Informe de caja: la columna "Neto" se llama "Total − gastos".
            c.HeaderText = If(c.Name = "Neto", "Total − gastos", c.HeaderText)
        Next

        ' KPIs del informe y su texto descriptivo.
        If Not ActualizarKpisDesdeConsulta(sql, param, tipoReq) Then
            ' When ActualizarKpisDesdeConsulta returns False, the KPIs are recomputed from current
            ' state and from the loaded table instead.
            ActualizarKpisInforme()
            ActualizarKpisSegunInforme(t, tipoReq)
        End If
        ActualizarTextoBuscando(tipoReq)
        ActualizarResumenInformes(t, tipoReq)

        ' Por forma de pago: lo cobrado en cuenta corriente se informa aparte,
        ' como referencia; no se suma a los totales.
        lblInformeTotales.Text = QuitarCostosDeTexto(lblInformeTotales.Text)
        ' Only the payment-method report adds the paid current-account figure. A negative return
        ' from AgregarFilaCtaCtePagada leaves the label as it is.
        If tipoReq = "FormaPago" Then
            Dim pagados As Decimal = AgregarFilaCtaCtePagada(t)
            If pagados >= 0 Then
                lblInformeTotales.Text &= "     |     Cta. cte. pagada (no suma): $" & pagados.ToString("N2")
            End If
        End If

        ' Contador de registros + aviso si la consulta se cortó por los TOP, para
        ' no colgar la app con informes enormes.
        Dim n As Integer = g.Rows.Count
        ' This counts grid rows, which after binding follow the bound view.
        lblInformeContador.Text = n.ToString() & If(n = 1, " registro", " registros")
        ' The cap is read back from the SQL text itself. Only the Ventas, Producto, Cliente and
        ' detail queries start with SELECT TOP n, so the other reports never show the notice.
        Dim mTop = System.Text.RegularExpressions.Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' Reaching exactly n rows counts as cut off. For example, the per-sale report returning
        ' 2000 rows appends "se muestran los primeros 2000".
        If mTop.Success AndAlso t.Rows.Count >= Convert.ToInt32(mTop.Groups(1).Value) Then
            lblInformeContador.Text &= " (se muestran los primeros " & mTop.Groups(1).Value & "; los totales de arriba son de todo el período)"
        End If
        ' This forces a repaint so the new formats and header texts appear at once.
        g.Invalidate()
    End Sub


End Class
