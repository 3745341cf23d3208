' Builds the product grid query and runs a quick product search dialog for the main form.
' SqlGrillaProductos puts together a fixed SELECT plus one price column per active branch and one
' per active agreement. ColumnasSucursalesSql and JoinsSucursalesSql must agree on the "pss" & Id
' aliases, so both read active branches in Id order. BuscarProductoEnGrilla shows a modal dialog
' whose filter box and field selector query BuscarProductosParaProducto on every change; on
' confirm it reloads the target grid and selects the chosen product. IrAClienteDeMascota jumps
' from a row's client text to a filtered Clientes tab.
Imports System.Data.SQLite
Imports System.Text
Imports System.Globalization

Partial Public Class frmPrincipal
    Inherits Form

    ' Controles originales para localizar sin tener que recorrer todo el formulario.

#Region "Columnas dinámicas de sucursales"

    ' Arma el SQL de la grilla de productos.
    ' Los joins se generan dinámicamente para que si se agrega una sucursal nueva,
    ' aparezca automáticamente como columna en la grilla sin cambiar este código.
    Private Function SqlGrillaProductos() As String
        ' Cost after the supplier formula: when AplicarFormula is 1 or NULL, Costo is raised by
        ' the supplier's ResultadoFormulaPorcentaje (missing counts as 0). For example, Costo 100
        ' with 10 gives 110; with AplicarFormula 0 it stays 100. The same expression is embedded
        ' in every branch and agreement column, so they all start from this cost.
        Dim costoBienExpr As String = "(CASE WHEN ISNULL(p.AplicarFormula,1)=1 THEN p.Costo * (1 + (ISNULL(pr.ResultadoFormulaPorcentaje, 0) / 100.0)) ELSE p.Costo END)"
        ' Branch columns refer to aliases pss<Id>, which only exist because JoinsSucursalesSql is
        ' spliced into the FROM part below.
        Dim colsSuc As String = ColumnasSucursalesSql(costoBienExpr)
        Dim colsAcuerdos As String = ColumnasAcuerdosSql(costoBienExpr)
        ' Stock comes from the sum over ProductoStockSucursal, falling back to p.StockActual when
        ' the product has no branch rows. The alert checks the critical level first, so total 3
        ' with critical 5 and minimum 10 gives 'Rojo', total 8 gives 'Amarillo', and 12 gives
        ' 'Verde'.
        Return "SELECT p.Id, p.Codigo, p.Descripcion AS [Descripcion producto], " &
               "CASE WHEN p.Activo = 1 THEN 'Sí' ELSE 'No' END AS [Activo], " &
               "CASE WHEN p.Peso > 0 THEN p.Peso ELSE NULL END AS Peso, " &
               "c.Nombre AS Rubro, pr.Nombre AS Proveedor, " &
               "p.Costo AS [Costo sin IVA], " &
               "CAST(" & costoBienExpr & " AS DECIMAL(18,2)) AS [Costo con Acuerdo]" &
               colsSuc & colsAcuerdos & ", " &
               "ISNULL(st.StockTotal, p.StockActual) AS StockActual, p.StockMinimo, p.StockCritico, " &
               "CASE WHEN ISNULL(st.StockTotal, p.StockActual) <= p.StockCritico THEN 'Rojo' " &
               "WHEN ISNULL(st.StockTotal, p.StockActual) <= p.StockMinimo THEN 'Amarillo' " &
               "ELSE 'Verde' END AS AlertaVisual " &
               "FROM Productos p " &
               "LEFT JOIN Categorias c ON c.Id=p.CategoriaId " &
               "LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId " &
               JoinsSucursalesSql() & " " &
               "LEFT JOIN (SELECT ProductoId, SUM(StockActual) AS StockTotal FROM ProductoStockSucursal GROUP BY ProductoId) st ON st.ProductoId=p.Id " &
               "ORDER BY p.Activo DESC, p.Descripcion"
    End Function

    ' Genera las columnas de precio por sucursal para el SELECT.
    Private Function ColumnasSucursalesSql(costoBienExpr As String) As String
        ' Any failure while reading branches is caught and the text built so far is returned, so
        ' the grid query still builds with fewer or no branch columns.
        Dim sb As New StringBuilder
        Try
            Dim tSuc As DataTable = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Sucursales WHERE Activa=1 ORDER BY Id")
            For Each row As DataRow In tSuc.Rows
                Dim sucId As Integer = Convert.ToInt32(row("Id"))
                ' Square brackets are stripped because the name is placed inside [ ] as a column
                ' alias; a bracket in the name would end the identifier early.
                Dim sucNombre As String = Convert.ToString(row("Nombre")).Replace("[", "").Replace("]", "").Trim()
                ' A branch with a blank name gets no column, but its join is still produced by
                ' JoinsSucursalesSql and simply goes unused.
                If sucNombre = "" Then Continue For
                Dim alias_ As String = "pss" & sucId
                ' With Porcentaje 0 or missing, the column shows the branch PrecioVenta, or
                ' p.PrecioEfectivo when that price is 0 or NULL, or 0. Otherwise it marks up the
                ' formula cost: 110 with Porcentaje 20 gives 132.00.
                sb.Append(", CAST(CASE WHEN ISNULL(" & alias_ & ".Porcentaje, 0) = 0 THEN ISNULL(NULLIF(" & alias_ & ".PrecioVenta, 0), ISNULL(p.PrecioEfectivo, 0)) ELSE " & costoBienExpr & " * (1 + ISNULL(" & alias_ & ".Porcentaje, 0) / 100.0) END AS DECIMAL(18,2)) AS [" & sucNombre & "]")
            Next
        Catch
        End Try
        Return sb.ToString()
    End Function

    ' Genera los LEFT JOINs correspondientes para cada sucursal activa.
    Private Function JoinsSucursalesSql() As String
        ' Must read the same rows in the same Id order as ColumnasSucursalesSql so every pss<Id>
        ' alias used in the SELECT has a matching join.
        Dim sb As New StringBuilder
        Try
            Dim tSuc As DataTable = BaseDatos.ObtenerTabla("SELECT Id FROM Sucursales WHERE Activa=1 ORDER BY Id")
            For Each row As DataRow In tSuc.Rows
                Dim sucId As Integer = Convert.ToInt32(row("Id"))
                Dim alias_ As String = "pss" & sucId
                ' Left joins keep products that have no row for a branch; their branch columns
                ' then take the fallback price in ColumnasSucursalesSql.
                sb.Append(" LEFT JOIN ProductoStockSucursal " & alias_ &
                          " ON " & alias_ & ".ProductoId = p.Id" &
                          " AND " & alias_ & ".SucursalId = " & sucId)
            Next
        Catch
        End Try
        Return sb.ToString()
    End Function

    ' Nombres de sucursales activas, útil para menús y acciones que necesitan armar columnas dinámicas.
    Private Function NombresSucursalesActivas() As List(Of String)
        ' Same filter, order and bracket stripping as the column builder, so the list lines up
        ' with the branch column headers of the grid.
        Dim nombres As New List(Of String)
        Try
            Dim tSuc As DataTable = BaseDatos.ObtenerTabla("SELECT Nombre FROM Sucursales WHERE Activa=1 ORDER BY Id")
            For Each row As DataRow In tSuc.Rows
                Dim n As String = Convert.ToString(row("Nombre")).Replace("[", "").Replace("]", "").Trim()
                If n <> "" Then nombres.Add(n)
            Next
        Catch
        End Try
        Return nombres
    End Function

    ' La cantidad de columnas de acuerdos es dinámica para soportar acuerdos nuevos sin tocar el SQL.
    Private Function ColumnasAcuerdosSql(costoAcuerdoExpr As String) As String
        ' Agreements are ordered by name here and in NombresAcuerdosActivos, so names and columns
        ' come out in the same order.
        Dim sb As New StringBuilder
        Try
            Dim t As DataTable = BaseDatos.ObtenerTabla("SELECT Nombre, Porcentaje FROM Acuerdos WHERE Activo=1 ORDER BY Nombre")
            For Each row As DataRow In t.Rows
                Dim nombre As String = Convert.ToString(row("Nombre")).Replace("[", "").Replace("]", "").Trim()
                If nombre = "" Then Continue For
                ' A NULL percentage counts as 0, so that agreement column equals the formula cost
                ' itself.
                Dim pct As Decimal = If(IsDBNull(row("Porcentaje")), 0D, Convert.ToDecimal(row("Porcentaje")))
                ' Invariant culture keeps a dot as the decimal separator inside the SQL text; 5.5
                ' stays "5.5" instead of "5,5", which would break the expression under a
                ' comma-decimal culture.
                Dim pctStr As String = pct.ToString(CultureInfo.InvariantCulture)
                ' With the formula cost 110 and an agreement of 5, the column is 110 * 1.05 =
                ' 115.50.
                sb.Append(", CAST(" & costoAcuerdoExpr & " * (1 + (" & pctStr & " / 100.0)) AS DECIMAL(18,2)) AS [" & nombre & "]")
            Next
        Catch
        End Try
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns active agreement names with brackets stripped and blanks dropped, matching the
    ''' headers produced by ColumnasAcuerdosSql; read errors yield an empty or partial list.
    ''' </summary>
    Private Function NombresAcuerdosActivos() As List(Of String)
        Dim nombres As New List(Of String)
        Try
            Dim t As DataTable = BaseDatos.ObtenerTabla("SELECT Nombre FROM Acuerdos WHERE Activo=1 ORDER BY Nombre")
            For Each row As DataRow In t.Rows
                Dim n As String = Convert.ToString(row("Nombre")).Replace("[", "").Replace("]", "").Trim()
                If n <> "" Then nombres.Add(n)
            Next
        Catch
        End Try
        Return nombres
    End Function

#End Region

#Region "Buscador de productos desde Clientes"
    ' Va al tab Clientes y lo deja filtrado por la razón social del cliente
    ' que tenía la fila actual. Es útil cuando se ve una mascota en Pacientes y se quiere ir al dueño.
    Private Sub IrAClienteDeMascota(nombreTab As String)
        Dim razonSocial As String = ""
        ' Only reads the client when the grid exists, has a current row and has a Cliente column;
        ' otherwise the tab still changes but no filter is set.
        If grillas.ContainsKey(nombreTab) AndAlso grillas(nombreTab).CurrentRow IsNot Nothing AndAlso grillas(nombreTab).Columns.Contains("Cliente") Then
            Dim txtCliente As String = Convert.ToString(grillas(nombreTab).CurrentRow.Cells("Cliente").Value)
            Dim pos As Integer = txtCliente.IndexOf(","c)
            ' The text before the first comma is used, so "Pérez, Juan" gives "Pérez"; with no
            ' comma, or a comma at position 0, the whole trimmed text is used.
            razonSocial = If(pos > 0, txtCliente.Substring(0, pos), txtCliente).Trim()
        End If
        SeleccionarTab("Clientes")
        ' The search text is set after switching tabs and only when a name was found and the
        ' Clientes tab has a registered search box.
        If razonSocial <> "" AndAlso txtBuscarGrilla.ContainsKey("Clientes") Then txtBuscarGrilla("Clientes").Text = razonSocial
    End Sub


    ' Abre un buscador de productos y, al elegir uno, recarga la grilla y lo deja seleccionado.
    Private Sub BuscarProductoEnGrilla(nombreGrilla As String)
        ' Captured by the seleccionar lambda; stays 0 when the dialog is cancelled, which keeps
        ' the grid from reloading afterwards.
        Dim idSeleccionado As Integer = 0
        Using dialog As New Form()
            dialog.Text = "Buscar producto"
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.ClientSize = New Size(960, 540)
            dialog.MinimumSize = New Size(720, 420)
            dialog.BackColor = Color.White
            dialog.Font = New Font("Segoe UI", 9.5F)
            ' A failure to read the executable's icon is ignored and the dialog keeps the default
            ' icon.
            Try : dialog.Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath) : Catch : End Try
            Dim layoutRaiz As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 4,
                .Padding = New Padding(0)
            }
            ' Four rows: header 54 px, search bar 52 px, the grid taking all remaining height, and
            ' the button bar 56 px.
            layoutRaiz.RowStyles.Add(New RowStyle(SizeType.Absolute, 54))
            layoutRaiz.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
            layoutRaiz.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            layoutRaiz.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))

            Dim headerPanel As New Panel With {
                .Dock = DockStyle.Fill,
                .BackColor = Color.FromArgb(21, 101, 192),
                .Padding = New Padding(18, 0, 18, 0)
            }
            Dim headerLabel As New Label With {
                .Text = "Buscar producto",
                .Dock = DockStyle.Fill,
                .ForeColor = Color.White,
                .Font = New Font("Segoe UI Semibold", 13),
                .TextAlign = ContentAlignment.MiddleLeft
            }
            headerPanel.Controls.Add(headerLabel)

            Dim layStats As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 3,
                .RowCount = 1,
                .BackColor = Color.FromArgb(240, 246, 255),
                .Padding = New Padding(14, 9, 14, 9)
            }
            ' Search bar: field selector 138 px, filter box stretching, result count 120 px on the
            ' right.
            layStats.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 138))
            layStats.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            layStats.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
            layStats.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            Dim cmbBuscarPor As New ComboBox With {
                .Dock = DockStyle.Fill,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .Font = New Font("Segoe UI", 9.5F),
                .Margin = New Padding(0, 0, 8, 0)
            }
            cmbBuscarPor.Items.AddRange(New Object() {"Todos los campos", "Producto", "Raza", "Código", "Proveedor", "Rubro"})
            cmbBuscarPor.SelectedIndex = 0

            Dim txtFiltro As New TextBox With {
                .Dock = DockStyle.Fill,
                .Font = New Font("Segoe UI", 10.5F),
                .BorderStyle = BorderStyle.FixedSingle,
                .Margin = New Padding(0, 0, 10, 0)
            }
            Dim lblStats As New Label With {
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleRight,
                .Font = New Font("Segoe UI", 8.5F),
                .ForeColor = Color.FromArgb(100, 116, 139)
            }
            layStats.Controls.Add(cmbBuscarPor, 0, 0)
            layStats.Controls.Add(txtFiltro, 1, 0)
            layStats.Controls.Add(lblStats, 2, 0)
            Dim grid As New DataGridView With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .MultiSelect = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                .BackgroundColor = Color.White,
                .BorderStyle = BorderStyle.None,
                .RowHeadersVisible = False,
                .CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal,
                .GridColor = Color.FromArgb(226, 232, 240),
                .EnableHeadersVisualStyles = False,
                .ColumnHeadersHeight = 34
            }
            grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(21, 101, 192)
            grid.DefaultCellStyle.SelectionForeColor = Color.White
            grid.DefaultCellStyle.Font = New Font("Segoe UI", 9.5F)
            grid.DefaultCellStyle.Padding = New Padding(4, 0, 4, 0)
            grid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 248, 255)
            grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(21, 101, 192)
            grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            grid.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9)
            grid.ColumnHeadersDefaultCellStyle.Padding = New Padding(4, 0, 4, 0)
            grid.RowTemplate.Height = 28

            Dim actionsPanel As New TableLayoutPanel With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 3,
                .RowCount = 1,
                .BackColor = Color.FromArgb(248, 250, 252),
                .Padding = New Padding(14, 10, 14, 10)
            }
            actionsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            actionsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 112))
            actionsPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140))
            actionsPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim btnCancel As New Button With {
                .Text = "Cancelar",
                .Dock = DockStyle.Fill,
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Segoe UI", 9.5F),
                .Margin = New Padding(0, 0, 8, 0)
            }
            btnCancel.FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225)
            Dim btnSelect As New Button With {
                .Text = "Seleccionar",
                .Dock = DockStyle.Fill,
                .BackColor = Color.FromArgb(21, 101, 192),
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Segoe UI Semibold", 9.5F),
                .Margin = New Padding(0)
            }
            btnSelect.FlatAppearance.BorderSize = 0
            AplicarIconoBoton(btnSelect, "actualizar", Color.White)

            ' An empty label fills the stretching first column so both buttons sit at the right
            ' edge.
            actionsPanel.Controls.Add(New Label(), 0, 0)
            actionsPanel.Controls.Add(btnCancel, 1, 0)
            actionsPanel.Controls.Add(btnSelect, 2, 0)

            layoutRaiz.Controls.Add(headerPanel, 0, 0)
            layoutRaiz.Controls.Add(layStats, 0, 1)
            layoutRaiz.Controls.Add(grid, 0, 2)
            layoutRaiz.Controls.Add(actionsPanel, 0, 3)
            dialog.Controls.Add(layoutRaiz)

            Dim textoFiltro As Func(Of String) =
                Function() txtFiltro.Text

            Dim actualizarStats As Action =
                Sub()
                    Dim total As Integer = 0
                    If grid.DataSource IsNot Nothing Then
                        ' The count is taken only when the grid is bound to a DataTable, which is
                        ' what BuscarProductosParaProducto returns; anything else shows 0.
                        Dim dt As DataTable = TryCast(grid.DataSource, DataTable)
                        If dt IsNot Nothing Then total = dt.Rows.Count
                    End If
                    ' Singular only for exactly one: 1 gives "1 producto encontrado", 0 or 7 get
                    ' the plural endings.
                    lblStats.Text = total & " producto" & If(total = 1, "", "s") & " encontrado" & If(total = 1, "", "s")
                End Sub

            Dim seleccionar As Action =
                Sub()
                    If grid.CurrentRow Is Nothing Then Return
                    ' Relies on the search query returning an Id column; the id is stored before
                    ' closing so it survives the dialog.
                    Dim id As Integer = Convert.ToInt32(grid.CurrentRow.Cells("Id").Value)
                    idSeleccionado = id
                    dialog.DialogResult = DialogResult.OK
                    dialog.Close()
                End Sub

            ' Every keystroke runs a new query with the current text and field, then refreshes the
            ' count.
            AddHandler txtFiltro.TextChanged,
                Sub()
                    grid.DataSource = BuscarProductosParaProducto(textoFiltro(), cmbBuscarPor.Text)
                    actualizarStats()
                End Sub
            ' Changing the field re-runs the search with the text already typed, so the results
            ' match the new field without retyping.
            AddHandler cmbBuscarPor.SelectedIndexChanged,
                Sub()
                    grid.DataSource = BuscarProductosParaProducto(textoFiltro(), cmbBuscarPor.Text)
                    actualizarStats()
                End Sub
            AddHandler grid.CellDoubleClick, Sub() seleccionar()
            AddHandler grid.KeyDown,
                Sub(s, ev)
                    If ev.KeyCode = Keys.Enter Then
                        ' SuppressKeyPress keeps the grid from also moving to the next row when
                        ' Enter confirms the selection.
                        ev.SuppressKeyPress = True : seleccionar()
                    ElseIf ev.KeyCode = Keys.Escape Then
                        dialog.Close()
                    End If
                End Sub
            AddHandler btnSelect.Click, Sub() seleccionar()
            AddHandler btnCancel.Click, Sub() dialog.Close()

            ' Enter and Escape outside the grid map to Seleccionar and Cancelar through these form
            ' buttons.
            dialog.AcceptButton = btnSelect
            dialog.CancelButton = btnCancel

            ' The grid starts unbound, so the label first shows "0 productos encontrados" until
            ' the user types or changes the field.
            actualizarStats()
            txtFiltro.Focus()

            ' The grid is reloaded before selecting so the chosen product is looked up among
            ' freshly loaded rows.
            If dialog.ShowDialog(Me) = DialogResult.OK AndAlso idSeleccionado > 0 Then
                CargarGrilla(nombreGrilla, "Productos")
                SeleccionarProductoEnGrilla(nombreGrilla, idSeleccionado)
            End If
        End Using
    End Sub


    ' Busca productos activos para el selector rápido. Puede trabajar por un campo puntual,
    ' por varios campos combinados o por todos los campos útiles del buscador.
    Private Function BuscarProductosParaProducto(filtro As String, buscarPor As String) As DataTable
        ' Breed is the text after the first " - " in the description: "Alimento perro - Caniche"
        ' gives "Caniche"; +3 skips the separator itself, and a description without it gives an
        ' empty string.
        Dim razaExpr = "CASE WHEN CHARINDEX(' - ', p.Descripcion)>0 THEN LTRIM(RTRIM(SUBSTRING(p.Descripcion, CHARINDEX(' - ', p.Descripcion)+3, LEN(p.Descripcion)))) ELSE '' END"
        ' Only active products, capped at 200 rows; stock uses the same branch sum with fallback
        ' as the main grid.
        Dim sql As String = "SELECT TOP 200 p.Id, p.Codigo, p.Descripcion AS Producto, " & razaExpr & " AS Raza, c.Nombre AS Rubro, pr.Nombre AS Proveedor, ISNULL(st.StockTotal, p.StockActual) AS Stock " &
                            "FROM Productos p LEFT JOIN Categorias c ON c.Id=p.CategoriaId LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId LEFT JOIN (SELECT ProductoId, SUM(StockActual) AS StockTotal FROM ProductoStockSucursal GROUP BY ProductoId) st ON st.ProductoId=p.Id " &
                            "WHERE p.Activo=1"
        Dim parametros As New List(Of SQLiteParameter)
        Dim condiciones As New List(Of String)
        ' The filter is split on spaces and empty pieces are dropped; an empty or null filter adds
        ' no conditions and returns the first 200 active products by description.
        Dim tokens As String() = (If(filtro, "")).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)

        For i As Integer = 0 To tokens.Length - 1
            ' Each token gets its own numbered parameter (@Busq0, @Busq1, ...) so its value is
            ' bound separately.
            Dim pName As String = "@Busq" & i.ToString(CultureInfo.InvariantCulture)
            Select Case If(buscarPor, "").Trim().ToLowerInvariant()
                Case "producto"
                    condiciones.Add("(p.Descripcion LIKE " & pName & ")")
                Case "raza"
                    ' Breed searches also match the full description, so a token found anywhere in
                    ' it still counts.
                    condiciones.Add("(" & razaExpr & " LIKE " & pName & " OR p.Descripcion LIKE " & pName & ")")
                Case "codigo", "código"
                    condiciones.Add("(p.Codigo LIKE " & pName & ")")
                Case "proveedor"
                    condiciones.Add("(pr.Nombre LIKE " & pName & ")")
                Case "rubro"
                    condiciones.Add("(c.Nombre LIKE " & pName & ")")
                Case Else
                    condiciones.Add("(p.Descripcion LIKE " & pName & " OR p.Codigo LIKE " & pName & " OR pr.Nombre LIKE " & pName & " OR c.Nombre LIKE " & pName & " OR " & razaExpr & " LIKE " & pName & ")")
            End Select
            ' Each token is wrapped in % so it matches anywhere inside the field.
            parametros.Add(BaseDatos.Param(pName, "%" & tokens(i) & "%"))
        Next

        If condiciones.Count > 0 Then sql &= " AND " & String.Join(" AND ", condiciones.ToArray())
        sql &= " ORDER BY p.Descripcion"
        Return BaseDatos.ObtenerTabla(sql, parametros.ToArray())
    End Function

#End Region

End Class
