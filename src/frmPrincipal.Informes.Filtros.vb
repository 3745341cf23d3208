' Adds report-filter helpers to the main form: a modal product picker, a routine that puts its
' pick into the report's product filter, a reset of every report filter, and a purchases-by-weight
' report. The picker loads active products with their provider names once, then rebuilds its list
' in memory whenever the text box or provider combo changes, and returns the chosen description.
' Choosing a product and resetting the filters both end by calling CargarInformeVentas. The weight
' report builds a parameterized query from the date, provider and branch filters, binds it to the
' "Informes" grid, sums its rows into the labels, and records its type in _tipoInformeCargado.
Imports System.Data.SQLite

Partial Public Class frmPrincipal
    Inherits Form


    ''' <summary>
    ''' Abre un buscador visual de productos con filtro por proveedor.
    ''' Devuelve la DESCRIPCIÓN del producto elegido, o cadena vacía si se canceló.
    ''' </summary>
    Private Function ElegirProductoDialogo() As String
        ' descs and proveedorDe are parallel lists: proveedorDe(i) is the provider of descs(i). They
        ' are only appended together, so their indexes stay aligned and the filter relies on that.
        Dim descs As New List(Of String)
        Dim proveedorDe As New List(Of String)
        ' Holds each distinct provider name once, compared case-sensitively, so "Acme" and "ACME"
        ' would appear as two entries; it only feeds the provider combo.
        Dim proveedores As New List(Of String)
        ' If the query fails, the error is shown to the user and the dialog is not opened.
        Try
            ' Products with no provider are labelled "(sin proveedor)" so that they can also be
            ' picked through the provider filter.
            Dim t = BaseDatos.ObtenerTabla(
                "SELECT p.Descripcion, ISNULL(pr.Nombre,'(sin proveedor)') AS Proveedor " &
                "FROM Productos p LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId " &
                "WHERE p.Activo=1 ORDER BY p.Descripcion")
            For Each r As DataRow In t.Rows
                Dim d As String = Convert.ToString(r("Descripcion")).Trim()
                ' Rows with a blank description are skipped before their provider is recorded, so
                ' a provider with only blank products never reaches the combo.
                If d <> "" Then
                    Dim prov As String = Convert.ToString(r("Proveedor")).Trim()
                    descs.Add(d)
                    proveedorDe.Add(prov)
                    If Not proveedores.Contains(prov) Then proveedores.Add(prov)
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar los productos:" & vbCrLf & ex.Message, "Buscar producto", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End Try

        ' Also reached when every row had a blank description, not only when the query returns
        ' nothing.
        If descs.Count = 0 Then
            MessageBox.Show("No hay productos para elegir.", "Buscar producto", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return ""
        End If

        ' Only the combo list is sorted; descs keeps the query's order by description.
        proveedores.Sort()
        ' Stays empty unless aplicarYSalir assigns it, so closing with Cancel or the window's
        ' close box returns "".
        Dim resultado As String = ""

        Using dlg As New Form() With {
            .Text = "Buscar producto",
            .ShowIcon = False,
            .StartPosition = FormStartPosition.CenterParent,
            .FormBorderStyle = FormBorderStyle.Sizable,
            .ClientSize = New Size(520, 500),
            .BackColor = Color.White,
            .Font = New Font("Segoe UI", 9.5F)
        }

            Dim pnlTop As New Panel() With {.Dock = DockStyle.Top, .Height = 40, .BackColor = Color.FromArgb(0, 120, 190)}
            pnlTop.Controls.Add(New Label() With {
                .Text = "Buscar producto",
                .Dock = DockStyle.Fill,
                .ForeColor = Color.White,
                .Font = New Font("Segoe UI Semibold", 12, FontStyle.Bold),
                .TextAlign = ContentAlignment.MiddleLeft,
                .Padding = New Padding(14, 0, 0, 0)
            })

            ' Filtro por proveedor
            Dim cboProv As New ComboBox() With {
                .Dock = DockStyle.Top,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .Font = New Font("Segoe UI", 10.5F)
            }
            ' Index 0 is the "all providers" entry, and filtrar treats SelectedIndex 0 as no
            ' provider filter.
            cboProv.Items.Add("(Todos los proveedores)")
            For Each p As String In proveedores
                cboProv.Items.Add(p)
            Next
            cboProv.SelectedIndex = 0

            ' Buscador por texto
            Dim txtB As New TextBox() With {
                .Dock = DockStyle.Top,
                .Font = New Font("Segoe UI", 11.0F),
                .BorderStyle = BorderStyle.FixedSingle
            }
            Dim lst As New ListBox() With {
                .Dock = DockStyle.Fill,
                .Font = New Font("Segoe UI", 10.5F),
                .IntegralHeight = False
            }

            ' Rebuilds the list from scratch on each call. For example, with provider "X" and text
            ' "har", an item is kept only if proveedorDe(i) is "X" and the description contains
            ' "har" anywhere, ignoring case, so "Harina 000" matches. The text is not trimmed, so
            ' a trailing space must also match.
            Dim filtrar As Action =
                Sub()
                    lst.BeginUpdate()
                    lst.Items.Clear()
                    Dim f As String = txtB.Text
                    Dim pSel As String = If(cboProv.SelectedIndex > 0, CStr(cboProv.SelectedItem), "")
                    For i As Integer = 0 To descs.Count - 1
                        ' filtro por proveedor
                        If pSel <> "" AndAlso proveedorDe(i) <> pSel Then Continue For
                        ' filtro por texto
                        If f <> "" AndAlso descs(i).IndexOf(f, StringComparison.OrdinalIgnoreCase) < 0 Then
                            Continue For
                        End If
                        lst.Items.Add(descs(i))
                    Next
                    lst.EndUpdate()
                    ' Preselecting the first match lets Enter or Elegir take it without a click.
                    ' With no matches, SelectedIndex stays -1.
                    If lst.Items.Count > 0 Then lst.SelectedIndex = 0
                End Sub
            ' Runs once before the handlers are attached, so the dialog opens showing every
            ' product.
            filtrar()
            AddHandler txtB.TextChanged, Sub() filtrar()
            AddHandler cboProv.SelectedIndexChanged, Sub() filtrar()

            Dim pnlBot As New Panel() With {.Dock = DockStyle.Bottom, .Height = 52, .Padding = New Padding(8)}
            Dim btnOk As New Button() With {
                .Text = "Elegir",
                .Dock = DockStyle.Right, .Width = 120,
                .BackColor = Color.FromArgb(0, 120, 190),
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Segoe UI", 11, FontStyle.Bold)
            }
            btnOk.FlatAppearance.BorderSize = 0
            Dim btnCancel As New Button() With {
                .Text = "Cancelar",
                .Dock = DockStyle.Right, .Width = 100,
                .FlatStyle = FlatStyle.Flat,
                .Margin = New Padding(0, 0, 8, 0)
            }

            ' Al elegir: setear resultado y cerrar
            Dim aplicarYSalir As Action =
                Sub()
                    Dim i As Integer = lst.SelectedIndex
                    ' With an empty list the index is -1, so nothing is assigned and the dialog
                    ' still closes, returning "".
                    If i >= 0 AndAlso i < lst.Items.Count Then
                        ' Returns the description text, not an id, so two products with the same
                        ' description cannot be told apart by the caller.
                        resultado = CStr(lst.Items(i))
                    End If
                    dlg.Close()
                End Sub
            AddHandler btnOk.Click, Sub() aplicarYSalir()
            AddHandler lst.DoubleClick, Sub() aplicarYSalir()
            AddHandler btnCancel.Click, Sub() dlg.Close()

            ' Right-docked controls added later sit further right, so Cancelar ends up at the
            ' right edge, then the spacer, then Elegir.
            pnlBot.Controls.Add(btnOk)
            pnlBot.Controls.Add(New Panel() With {.Dock = DockStyle.Right, .Width = 8})
            pnlBot.Controls.Add(btnCancel)

            ' Docking is laid out from the last-added control inward: pnlTop is outermost at the
            ' top, then cboProv, txtB and pnlBot at the bottom, and lst, added first, fills what
            ' remains. Reordering these lines changes the layout.
            dlg.Controls.Add(lst)
            dlg.Controls.Add(pnlBot)
            dlg.Controls.Add(txtB)
            dlg.Controls.Add(cboProv)
            dlg.Controls.Add(pnlTop)
            ' Enter triggers Elegir even while the focus is in the search box.
            dlg.AcceptButton = btnOk

            ' Foco al buscador cuando se muestra
            AddHandler dlg.Shown, Sub() txtB.Focus()

            ' Blocks until a handler calls dlg.Close. Using then disposes the dialog and its
            ' controls, and resultado keeps the value set by the closure.
            dlg.ShowDialog(Me)
        End Using
        Return resultado
    End Function


    ''' <summary>
    ''' Abre el buscador y, al elegir un producto, lo carga en el filtro de Producto
    ''' del panel de informes y desencadena la recarga.
    ''' </summary>
    Private Sub ElegirProductoParaInforme()
        Dim nombre As String = ElegirProductoDialogo()
        ' An empty result means the dialog was cancelled or nothing was picked, so the filter is
        ' left as it was and the report is not reloaded.
        If nombre <> "" Then
            txtInformeProducto.Text = nombre
            CargarInformeVentas()
        End If
    End Sub


    ''' <summary>
    ''' Restaura los filtros superiores del panel de Informes a sus valores por defecto:
    ''' sin producto, filtro de fecha del último mes, demás combos en índice 0.
    ''' </summary>
    Private Sub LimpiarFiltrosInforme()
        ' Each control is checked for Nothing and each combo for items, since setting
        ' SelectedIndex to 0 on an empty combo throws. The empty Catch swallows any other error,
        ' so the reload below still runs.
        Try
            If cboInformeTipo IsNot Nothing AndAlso cboInformeTipo.Items.Count > 0 Then
                cboInformeTipo.SelectedIndex = 0
            End If
            If txtInformeProducto IsNot Nothing Then txtInformeProducto.Text = ""
            If chkInformeFecha IsNot Nothing Then chkInformeFecha.Checked = True
            ' AddMonths clamps to the month's last day; for example, 31 March becomes 28 or 29
            ' February.
            If dtpInformeDesde IsNot Nothing Then dtpInformeDesde.Value = Date.Today.AddMonths(-1)
            If dtpInformeHasta IsNot Nothing Then dtpInformeHasta.Value = Date.Today
            If cboInformeSucursal IsNot Nothing AndAlso cboInformeSucursal.Items.Count > 0 Then _
                cboInformeSucursal.SelectedIndex = 0
            If cboInformeCliente IsNot Nothing AndAlso cboInformeCliente.Items.Count > 0 Then _
                cboInformeCliente.SelectedIndex = 0
            If cboInformeRubro IsNot Nothing AndAlso cboInformeRubro.Items.Count > 0 Then _
                cboInformeRubro.SelectedIndex = 0
            If cboInformeProveedor IsNot Nothing AndAlso cboInformeProveedor.Items.Count > 0 Then _
                cboInformeProveedor.SelectedIndex = 0
            If cboInformePrecio IsNot Nothing AndAlso cboInformePrecio.Items.Count > 0 Then _
                cboInformePrecio.SelectedIndex = 0
            If cboInformeTipoServ IsNot Nothing AndAlso cboInformeTipoServ.Items.Count > 0 Then _
                cboInformeTipoServ.SelectedIndex = 0
        Catch
        End Try
        ' Always reloads the sales report, whichever report type was showing before.
        CargarInformeVentas()
    End Sub


    ''' <summary>
    ''' Informe de compras en KILOS por proveedor.
    ''' Requiere la tabla IngresoDetalle (Cantidad, Importe) e Ingresos (Fecha,
    ''' ProveedorId, SucursalId). El kilaje se calcula multiplicando Cantidad × Producto.Peso.
    ''' </summary>
    Private Sub CargarInformeComprasKilos()
        ' Returns without any message when the permission is missing or the "Informes" grid is not
        ' registered.
        If Not Permisos.PuedeInforme("KilosCompras") Then Return
        If Not grillas.ContainsKey("Informes") Then Return
        ' Set before the query runs, so it still reads "KilosCompras" if the query fails below.
        _tipoInformeCargado = "KilosCompras"

        Dim parametros As New List(Of SQLiteParameter)
        Dim whereExtra As String = ""

        If chkInformeFecha.Checked Then
            Dim d As Date = dtpInformeDesde.Value.Date
            ' Stretches the end date to its last second; for example, a Hasta of 10 May becomes 10
            ' May 23:59:59, so BETWEEN includes that whole day.
            Dim h As Date = dtpInformeHasta.Value.Date.AddDays(1).AddSeconds(-1)
            whereExtra = " AND i.Fecha BETWEEN @Desde AND @Hasta"
            parametros.Add(BaseDatos.Param("@Desde", d))
            parametros.Add(BaseDatos.Param("@Hasta", h))
        End If

        ' A Nothing or DBNull SelectedValue, such as an "all" entry, adds no condition. Otherwise
        ' the value is converted to an Int32 id.
        If cboInformeProveedor.SelectedValue IsNot Nothing AndAlso
           cboInformeProveedor.SelectedValue IsNot DBNull.Value Then
            whereExtra &= " AND i.ProveedorId=@ProvId"
            parametros.Add(BaseDatos.Param("@ProvId", Convert.ToInt32(cboInformeProveedor.SelectedValue)))
        End If
        If cboInformeSucursal.SelectedValue IsNot Nothing AndAlso
           cboInformeSucursal.SelectedValue IsNot DBNull.Value Then
            whereExtra &= " AND i.SucursalId=@SucId"
            parametros.Add(BaseDatos.Param("@SucId", Convert.ToInt32(cboInformeSucursal.SelectedValue)))
        End If

        ' KILAJE = Cantidad × Peso del producto. Los productos sin peso cargado cuentan 0.
        Dim sql =
            "SELECT " &
            "ISNULL(pr.Nombre,'Sin proveedor') AS Proveedor, " &
            "COUNT(DISTINCT i.Id) AS Ingresos, " &
            "SUM(d.Cantidad) AS [Unidades], " &
            "CAST(SUM(d.Cantidad * ISNULL(p.Peso,0)) AS DECIMAL(18,2)) AS [Kilos], " &
            "SUM(d.Importe) AS [Total $] " &
            "FROM IngresoDetalle d " &
            "INNER JOIN Ingresos i ON i.Id=d.IngresoId " &
            "LEFT JOIN Productos p ON p.Id=d.ProductoId " &
            "LEFT JOIN Proveedores pr ON pr.Id=i.ProveedorId " &
            "WHERE 1=1" & whereExtra & " " &
            "GROUP BY ISNULL(pr.Nombre,'Sin proveedor') " &
            "ORDER BY SUM(d.Cantidad * ISNULL(p.Peso,0)) DESC"

        Try
            Dim grilla = grillas("Informes")
            ' "WHERE 1=1" lets each filter piece start with AND. Rows are grouped by provider
            ' name, so two providers sharing a name merge into one row, and the rows are sorted by
            ' kilos, highest first.
            Dim resultado = BaseDatos.ObtenerTabla(sql, parametros.ToArray())
            ' Stores the exact SQL and parameters used, with a note that the totals shown are row
            ' sums.
            GuardarConsultaInforme(sql, parametros, "(los totales de arriba son la suma de las filas de la grilla)")
            ' The grid builds its columns from the result, which is why each column is checked
            ' with Contains before it is styled.
            grilla.DataSource = resultado.DefaultView
            For Each col As String In New String() {"Kilos", "Total $"}
                If grilla.Columns.Contains(col) Then
                    grilla.Columns(col).DefaultCellStyle.Format = "N2"
                End If
            Next
            For Each col As String In New String() {"Ingresos", "Unidades", "Kilos", "Total $"}
                If grilla.Columns.Contains(col) Then
                    grilla.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
            Next
            If grilla.Columns.Contains("Kilos") Then
                grilla.Columns("Kilos").DefaultCellStyle.ForeColor = Color.FromArgb(146, 64, 14)
            End If
            ' Totals are summed here from the returned rows instead of by another query, with
            ' DBNull counted as 0. Kilos are already cast to two decimals per row, so their total
            ' is a sum of rounded values.
            Dim totalKilos As Decimal = 0D, totalMonto As Decimal = 0D
            For Each f As DataRow In resultado.Rows
                totalKilos += If(IsDBNull(f("Kilos")), 0D, Convert.ToDecimal(f("Kilos")))
                totalMonto += If(IsDBNull(f("Total $")), 0D, Convert.ToDecimal(f("Total $")))
            Next
            lblInformeTotales.Text = "  Compras — Kilos: " & totalKilos.ToString("N2") &
                                     " kg     ·     Total: $ " & totalMonto.ToString("N2")
            lblInformeTotales.ForeColor = Color.FromArgb(146, 64, 14)
            ' One row per provider group, so this counts providers, not purchase entries.
            lblInformeContador.Text = resultado.Rows.Count & " proveedor(es)"

            ' Passes the same table already bound to the grid, so the KPIs match the rows shown.
            ActualizarKpisSegunInforme(resultado, "KilosCompras")
            ActualizarTextoBuscando("KilosCompras")
        Catch ex As Exception
            MessageBox.Show("No se pudo generar el informe de kilos comprados:" & vbCrLf & ex.Message, "Informes", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
