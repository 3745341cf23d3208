' Supports the customer side of the point-of-sale form: a modal "Suele comprar" dialog built from
' the selected customer's past purchases, the customer/pet display, the payment-method surcharge
' and the payment-method buttons. The form-level fields _clienteIdSel, _mascotaIdSel and
' _ultimoCliMascotas carry the selected customer and pet between these methods, and _fpSel and
' _mixto hold the payment mode. Single payment and mixed payment exclude each other: selecting one
' clears the other's state and look, then calls ActualizarTotal. Whenever a footer panel is shown,
' hidden or resized, AjustarAltoPie recomputes the footer height.
Imports System.Collections.Generic
Imports System.Data.SQLite
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class frmVentaPos
    Inherits Form

    ''' <summary>
    ''' Needs a selected customer id. It runs one aggregate query, finds the product with the
    ''' largest total quantity for the highlight strip, then builds and shows a dialog whose grid
    ''' and buttons add products to the current sale through AgregarProductoPorId.
    ''' </summary>
    Private Sub MostrarHistorialCompras()
        If Not _clienteIdSel.HasValue Then
            MessageBox.Show("Elegí primero un cliente registrado para ver lo que suele comprar.", "Suele comprar", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim tabla As DataTable
        Try
            ' Groups the customer's sale lines by product and drops lines with no ProductoId and
            ' sales whose Estado is 'Anulada' or 'Devolución'; a null Estado counts as empty, so
            ' it is kept. Veces counts distinct sales. UltPrecio is a subquery that takes the unit
            ' price from the newest matching sale, breaking date ties by the higher sale Id.
            tabla = BaseDatos.ObtenerTabla("SELECT d.ProductoId, MAX(d.Descripcion) AS Producto, COUNT(DISTINCT v.Id) AS Veces, SUM(d.Cantidad) AS Cantidad, CAST(SUM(d.Subtotal) AS DECIMAL(18,2)) AS Gastado, CAST((SELECT d2.PrecioUnitario FROM DetalleVentas d2 INNER JOIN Ventas v2 ON v2.Id=d2.VentaId WHERE v2.ClienteId=@c AND d2.ProductoId=d.ProductoId AND ISNULL(v2.Estado,'')<>'Anulada' AND ISNULL(v2.Estado,'')<>'Devolución' ORDER BY v2.Fecha DESC, v2.Id DESC LIMIT 1) AS DECIMAL(18,2)) AS UltPrecio, MAX(v.Fecha) AS UltimaCompra FROM DetalleVentas d INNER JOIN Ventas v ON v.Id=d.VentaId WHERE v.ClienteId=@c AND d.ProductoId IS NOT NULL AND ISNULL(v.Estado,'')<>'Anulada' AND ISNULL(v.Estado,'')<>'Devolución' GROUP BY d.ProductoId ORDER BY SUM(d.Cantidad) DESC", New SQLiteParameter() {BaseDatos.Param("@c", _clienteIdSel.Value)})
        Catch ex As Exception
            MessageBox.Show("No se pudo obtener el historial de compras:" & vbCrLf & ex.Message, "Suele comprar", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' A customer with no qualifying sales gets a message instead of an empty dialog.
        If tabla Is Nothing OrElse tabla.Rows.Count = 0 Then
            MessageBox.Show("Este cliente todavía no tiene compras registradas.", "Suele comprar", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The strict > keeps the first row among equal quantities. For quantities 5, 8, 8 the
        ' first 8 wins. If every quantity is zero or null, idTop stays 0 and nombreTop stays
        ' empty.
        Dim idTop As Integer = 0
        Dim nombreTop As String = ""
        Dim cantTop As Decimal = 0D
        Dim vecesTop As Integer = 0
        Dim ultimaTop As String = ""
        For Each fila As DataRow In tabla.Rows
            ' A null total quantity is read as 0, so that row can never become the top product.
            Dim cant As Decimal = If(Not IsDBNull(fila("Cantidad")), Convert.ToDecimal(fila("Cantidad")), 0D)
            If cant > cantTop Then
                cantTop = cant
                idTop = Convert.ToInt32(fila("ProductoId"))
                nombreTop = Convert.ToString(fila("Producto"))
                vecesTop = If(Not IsDBNull(fila("Veces")), Convert.ToInt32(fila("Veces")), 0)
                ' The date is shown as day/month/year, or as an empty string when null.
                ultimaTop = If(Not IsDBNull(fila("UltimaCompra")), Convert.ToDateTime(fila("UltimaCompra")).ToString("dd/MM/yyyy"), "")
            End If
        Next

        ' The typed customer name is used only in the dialog title.
        Dim nombreCli As String = If(txtCliente IsNot Nothing, txtCliente.Text.Trim(), "")

        ' Using disposes the dialog and its controls once ShowDialog returns.
        Using dlg As New Form()
            dlg.Text = "Suele comprar"
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.ClientSize = New Size(720, 560)
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.ShowIcon = False
            dlg.BackColor = Color.White
            dlg.Font = New Font("Segoe UI", 9.5F)

            Dim pnlTitulo As New Panel With {.Dock = DockStyle.Top, .Height = 52, .BackColor = cAzulOsc}
            pnlTitulo.Controls.Add(New Label With {
                .Text = "  🛒  Suele comprar" & If(nombreCli <> "", "   —   " & nombreCli, ""),
                .Dock = DockStyle.Fill,
                .ForeColor = Color.White,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Segoe UI Semibold", 13.0F, FontStyle.Bold)})

            Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 70, .BackColor = cAmarilloL, .Padding = New Padding(14, 8, 14, 8)}
            Dim lblTop As Label
            Dim btnAgregarTop As Button
            Dim pnlOrden As Panel
            Dim pnlBotones As Panel
            Dim btnAgregar As Button
            Dim btnCerrar As Button

            ' The "0.##" format drops trailing zeros, so 12.50 shows as "12.5" and 3 shows as "3".
            lblTop = New Label With {
                .Dock = DockStyle.Fill,
                .ForeColor = cAmarilloD,
                .TextAlign = ContentAlignment.MiddleLeft,
                .Font = New Font("Segoe UI Semibold", 11.0F, FontStyle.Bold),
                .Text = "⭐  El que más compra:  " & nombreTop & vbCrLf & "      " & cantTop.ToString("0.##") & " unidades   ·   " & vecesTop.ToString() & " compras   ·   última " & ultimaTop}
            ' The button is added after the label, so it docks to the right first and the label
            ' fills the width that remains.
            btnAgregarTop = New Button With {
                .Text = "＋ Agregar",
                .Dock = DockStyle.Right,
                .Width = 120,
                .BackColor = cVerde,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Segoe UI Semibold", 9.5F),
                .Cursor = Cursors.Hand}
            btnAgregarTop.FlatAppearance.BorderSize = 0
            pnlTop.Controls.Add(lblTop)
            pnlTop.Controls.Add(btnAgregarTop)

            pnlOrden = New Panel With {.Dock = DockStyle.Top, .Height = 42, .BackColor = Color.FromArgb(245, 248, 250)}
            pnlOrden.Controls.Add(New Label With {
                .Text = "Ordenar:",
                .Location = New Point(12, 11),
                .AutoSize = True,
                .ForeColor = cSec,
                .Font = New Font("Segoe UI Semibold", 9.0F)})
            Dim btnMas As New Button With {
                .Text = "Más comprados",
                .Location = New Point(76, 6),
                .Width = 140,
                .Height = 30,
                .FlatStyle = FlatStyle.Flat,
                .Cursor = Cursors.Hand,
                .Font = New Font("Segoe UI", 9.0F)}
            Dim btnUlt As New Button With {
                .Text = "Últimos comprados",
                .Location = New Point(222, 6),
                .Width = 160,
                .Height = 30,
                .FlatStyle = FlatStyle.Flat,
                .Cursor = Cursors.Hand,
                .Font = New Font("Segoe UI", 9.0F)}
            pnlOrden.Controls.Add(btnMas)
            pnlOrden.Controls.Add(btnUlt)

            Dim grid As New DataGridView With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .RowHeadersVisible = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .MultiSelect = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                .BackgroundColor = Color.White,
                .BorderStyle = BorderStyle.None,
                .EnableHeadersVisualStyles = False,
                .Font = New Font("Segoe UI", 9.5F)}
            grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(30, 41, 59)
            grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
            grid.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
            grid.RowTemplate.Height = 26
            ' The grid is bound to the DefaultView, so the sort buttons reorder it by changing
            ' the view's Sort without rebinding. The initial sort matches the button
            ' highlighted below.
            tabla.DefaultView.Sort = "Cantidad DESC"
            grid.DataSource = tabla.DefaultView
            ' Mono builds the columns again when the dialog is shown, so their set-up runs after
            ' every binding.
            Dim formatearGrilla As Action =
                Sub()
            ' The id column is only hidden, not removed, because agregarSeleccionado still reads
            ' its cell value.
            If grid.Columns.Contains("ProductoId") Then
                grid.Columns("ProductoId").Visible = False
            End If
            If grid.Columns.Contains("Producto") Then
                ' Fill weights are relative. Producto at 200 against 48+48+70+70+80 for the other
                ' columns gets about 200/516, roughly 39% of the width.
                grid.Columns("Producto").FillWeight = 200.0F
            End If

            ' Each column is looked up by name first, so a missing column is skipped instead of
            ' throwing.
            Dim configurarColumna As Action(Of String, String, Integer) =
                Sub(columna As String, titulo As String, peso As Integer)
                    If grid.Columns.Contains(columna) Then
                        grid.Columns(columna).HeaderText = titulo
                        grid.Columns(columna).FillWeight = peso
                    End If
                End Sub
            configurarColumna("Veces", "Veces", 48)
            configurarColumna("Cantidad", "Cant.", 48)
            configurarColumna("Gastado", "Gastado $", 70)
            configurarColumna("UltPrecio", "Últ. precio", 70)
            configurarColumna("UltimaCompra", "Última compra", 80)
            If grid.Columns.Contains("Gastado") Then
                grid.Columns("Gastado").DefaultCellStyle.Format = "N2"
            End If
            If grid.Columns.Contains("UltPrecio") Then
                grid.Columns("UltPrecio").DefaultCellStyle.Format = "N2"
            End If
            If grid.Columns.Contains("UltimaCompra") Then
                grid.Columns("UltimaCompra").DefaultCellStyle.Format = "dd/MM/yyyy"
            End If
                End Sub
            ' Formats once now, then again each time the grid raises DataBindingComplete.
            formatearGrilla()
            AddHandler grid.DataBindingComplete, Sub() formatearGrilla()

            Dim agregarProducto As Action(Of Integer) = AddressOf AgregarProductoPorId
            Dim agregarSeleccionado As Action =
                Sub()
                    ' Does nothing when there is no current row or when its ProductoId cell is
                    ' empty or DBNull.
                    If grid.CurrentRow Is Nothing Then Return
                    Dim valor As Object = grid.CurrentRow.Cells("ProductoId").Value
                    If valor Is Nothing OrElse IsDBNull(valor) Then Return
                    agregarProducto(Convert.ToInt32(valor))
                End Sub
            AddHandler grid.CellDoubleClick,
                Sub(s As Object, ev As DataGridViewCellEventArgs)
                    ' Header double-clicks have RowIndex -1 and are ignored.
                    If ev.RowIndex >= 0 Then agregarSeleccionado()
                End Sub
            ' The handler uses the idTop found in the loop above. When that is 0,
            ' AgregarProductoPorId finds no product with that id and shows its message.
            AddHandler btnAgregarTop.Click, Sub(s As Object, ev As EventArgs) AgregarProductoPorId(idTop)
            ' Highlights the active sort button and resets the other one, using the same colors as
            ' the payment buttons.
            Dim marcarOrden As Action(Of Button) =
                Sub(activo As Button)
                    For Each b As Button In New Button() {btnMas, btnUlt}
                        b.BackColor = If(b Is activo, cAmarilloL, Color.White)
                        b.ForeColor = If(b Is activo, cAmarilloD, cSec)
                        b.FlatAppearance.BorderColor = If(b Is activo, cAmarillo, cBorde)
                    Next
                End Sub
            AddHandler btnMas.Click,
                Sub(s As Object, ev As EventArgs)
                    ' Changing the view's Sort reorders the bound grid in place. Each button sets
                    ' its sort and then its highlight.
                    tabla.DefaultView.Sort = "Cantidad DESC"
                    marcarOrden(btnMas)
                End Sub
            AddHandler btnUlt.Click,
                Sub(s As Object, ev As EventArgs)
                    tabla.DefaultView.Sort = "UltimaCompra DESC"
                    marcarOrden(btnUlt)
                End Sub
            ' The initial highlight matches the initial "Cantidad DESC" sort.
            marcarOrden(btnMas)

            pnlBotones = New Panel With {.Dock = DockStyle.Bottom, .Height = 52, .BackColor = Color.FromArgb(245, 248, 250)}
            pnlBotones.Controls.Add(New Label With {
                .Text = "Doble clic en un producto para sumarlo a la venta.",
                .Location = New Point(12, 17),
                .AutoSize = True,
                .ForeColor = cSec})
            ' Positions are absolute within the 720-wide client area: Cerrar spans 402–512 and
            ' Agregar spans 520–710.
            btnAgregar = New Button With {
                .Text = "＋ Agregar a la venta",
                .Location = New Point(520, 9),
                .Width = 190,
                .Height = 34,
                .BackColor = cVerde,
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Segoe UI Semibold", 9.5F),
                .Cursor = Cursors.Hand}
            btnAgregar.FlatAppearance.BorderSize = 0
            btnCerrar = New Button With {
                .Text = "Cerrar",
                .Location = New Point(402, 9),
                .Width = 110,
                .Height = 34,
                .BackColor = Color.White,
                .ForeColor = cSec,
                .FlatStyle = FlatStyle.Flat,
                .Cursor = Cursors.Hand}
            btnCerrar.FlatAppearance.BorderColor = cBorde
            ' This button goes through the same path as a double-click on the selected row.
            AddHandler btnAgregar.Click, Sub(s As Object, ev As EventArgs) agregarSeleccionado()
            ' Closing the dialog returns control from ShowDialog, and the Using block then
            ' disposes it.
            AddHandler btnCerrar.Click, Sub(s As Object, ev As EventArgs) dlg.Close()
            pnlBotones.Controls.Add(btnAgregar)
            pnlBotones.Controls.Add(btnCerrar)

            ' Docking runs from the last-added control back to the first. The title docks at the
            ' top first, then the highlight strip, then the sort bar, then the bottom button bar,
            ' and the grid, added first, fills what is left.
            dlg.Controls.Add(grid)
            dlg.Controls.Add(pnlBotones)
            dlg.Controls.Add(pnlOrden)
            dlg.Controls.Add(pnlTop)
            dlg.Controls.Add(pnlTitulo)
            ' Passing Me as owner makes the dialog modal to this form and lets CenterParent center
            ' it on the form.
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ' Suma a la venta un producto de "Suele comprar", si se vende en esta sucursal.
    Private Sub AgregarProductoPorId(id As Integer)
        ' Only non-service entries in _productos can match, so a service with the same Id is
        ' rejected. The first match is used.
        Dim p As ProdPos = _productos.FirstOrDefault(Function(x) Not x.EsServicio AndAlso x.Id = id)
        If p Is Nothing Then
            MessageBox.Show("Ese producto no se vende en esta sucursal.", "Suele comprar", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        AgregarProducto(p)
    End Sub

    ''' <summary>
    ''' A customer counts as present when an id is selected or a non-empty name is typed. That flag
    ''' sets the button text, the visibility of the remove button and whether the pet combo is
    ''' enabled.
    ''' </summary>
    Private Sub ActualizarDisplayCliMasc()
        If btnCliMasc Is Nothing Then Return
        Dim nombre As String = If(txtCliente Is Nothing, "", txtCliente.Text.Trim())
        Dim hayCliente As Boolean = _clienteIdSel.HasValue OrElse nombre <> ""
        If hayCliente Then
            ' With an id selected but an empty name, the button shows only the icon.
            btnCliMasc.Text = "👤  " & nombre
        Else
            btnCliMasc.Text = "👤  Consumidor Final — tocá para elegir"
        End If
        If btnQuitarCli IsNot Nothing Then
            btnQuitarCli.Visible = hayCliente
        End If
        If cboMascota IsNot Nothing Then
            cboMascota.Enabled = hayCliente
        End If
    End Sub

    ''' <summary>
    ''' Setting _ultimoCliMascotas to -1 means the next RefrescarMascotasSiCambio sees a change even
    ''' with no customer (id 0 ≠ -1) and reloads the combo with only the placeholder.
    ''' </summary>
    Private Sub LimpiarClienteMascota()
        _clienteIdSel = Nothing
        _mascotaIdSel = Nothing
        _ultimoCliMascotas = -1
        If txtCliente IsNot Nothing Then
            txtCliente.Text = ""
        End If
        If cboMascota IsNot Nothing Then
            ' The DataSource is removed before Items.Clear, because WinForms does not allow
            ' changes to Items while a data source is set.
            cboMascota.DataSource = Nothing
            cboMascota.Items.Clear()
        End If
        ActualizarDisplayCliMasc()
    End Sub

    Private Sub RefrescarMascotasSiCambio()
        ' No customer maps to 0. Pets are reloaded only when this value differs from the last one
        ' loaded, which avoids a query on every refresh.
        Dim id As Integer = If(_clienteIdSel.HasValue, _clienteIdSel.Value, 0)
        If id <> _ultimoCliMascotas Then
            _ultimoCliMascotas = id
            CargarMascotasCliente(_clienteIdSel)
        End If
    End Sub

    ''' <summary>
    ''' Always starts with a placeholder row of Id 0 and then appends the customer's active pets by
    ''' name. If the query fails, the exception is swallowed and only the placeholder remains.
    ''' </summary>
    Private Sub CargarMascotasCliente(clienteId As Integer?)
        If cboMascota Is Nothing Then Return
        Dim tabla As New DataTable()
        tabla.Columns.Add("Id", GetType(Integer))
        tabla.Columns.Add("Texto", GetType(String))
        tabla.Rows.Add(0, "— Sin mascota —")
        If clienteId.HasValue Then
            Try
                Dim dt As DataTable = BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Mascotas WHERE ClienteId=@c AND Activa=1 ORDER BY Nombre", New SQLiteParameter() {BaseDatos.Param("@c", clienteId.Value)})
                For Each fila As DataRow In dt.Rows
                    tabla.Rows.Add(Convert.ToInt32(fila("Id")), Convert.ToString(fila("Texto")))
                Next
            Catch ex As Exception
            End Try
        End If
        ' DisplayMember and ValueMember are set before DataSource so the binding uses them
        ' immediately.
        cboMascota.DisplayMember = "Texto"
        cboMascota.ValueMember = "Id"
        cboMascota.DataSource = tabla
        If cboMascota.Items.Count > 0 Then
            cboMascota.SelectedIndex = 0
        End If
        ' Reset after binding, so the selected pet is cleared whatever the selection events did.
        _mascotaIdSel = Nothing
    End Sub

    ''' <summary>
    ''' SelectedValue can be null or non-numeric while the binding is being set up; those cases
    ''' clear the pet. A value of 0, the placeholder, becomes Nothing, and 7 becomes 7.
    ''' </summary>
    Private Sub MascotaCambiada(sender As Object, e As EventArgs)
        If cboMascota Is Nothing OrElse cboMascota.SelectedValue Is Nothing OrElse Not IsNumeric(cboMascota.SelectedValue) Then
            _mascotaIdSel = Nothing
            Return
        End If
        Dim id As Integer = Convert.ToInt32(cboMascota.SelectedValue)
        Me._mascotaIdSel = If(id <= 0, CType(Nothing, Integer?), New Integer?(id))
        ActualizarDisplayCliMasc()
    End Sub

    ''' <summary>
    ''' In mixed mode each of the two amounts is surcharged by its own method's percentage. The
    ''' remainder, floored at 0, is surcharged by the "Efectivo" percentage, each part is rounded to
    ''' 2 decimals separately, and MontoFijo is not applied. Example: base 1000, A = 300 at 10%
    ''' gives 30, B = 200 at 0% gives 0, remainder 500 in cash at 0% gives 0, total 30.
    ''' </summary>
    Private Function RecargoFormaPago(baseImp As Decimal) As Decimal
        If _mixto Then
            ' An empty or missing selection becomes "", which matches a method only if one has an
            ' empty name. Otherwise that part's surcharge is 0.
            Dim fpA As FormaPagoPos = FormaPorNombre(Convert.ToString(If(cboMixtoA Is Nothing, "", cboMixtoA.SelectedItem)))
            Dim fpB As FormaPagoPos = FormaPorNombre(Convert.ToString(If(cboMixtoB Is Nothing, "", cboMixtoB.SelectedItem)))
            Dim fpEfectivo As FormaPagoPos = FormaPorNombre("Efectivo")
            Dim montoA As Decimal = If(numMixtoA Is Nothing, 0D, numMixtoA.Value)
            Dim montoB As Decimal = If(numMixtoB Is Nothing, 0D, numMixtoB.Value)
            Dim resto As Decimal = baseImp - montoA - montoB
            If resto < 0 Then
                resto = 0D
            End If
            Dim recA As Decimal = If(fpA Is Nothing, 0D, Math.Round(montoA * fpA.Porcentaje / 100, 2))
            Dim recB As Decimal = If(fpB Is Nothing, 0D, Math.Round(montoB * fpB.Porcentaje / 100, 2))
            Dim recResto As Decimal = If(fpEfectivo Is Nothing, 0D, Math.Round(resto * fpEfectivo.Porcentaje / 100, 2))
            Return recA + recB + recResto
        ElseIf _fpSel Is Nothing Then
            Return 0D
        Else
            ' Single mode applies the percentage plus the fixed amount and rounds once. At 5% plus
            ' a fixed 20 on a base of 1000 the result is 70.
            Return Math.Round(baseImp * _fpSel.Porcentaje / 100 + _fpSel.MontoFijo, 2)
        End If
    End Function

    Private Function FormaPorNombre(nombre As String) As FormaPagoPos
        ' Exact, case-sensitive name match; the first match wins, and Nothing is returned if none
        ' matches.
        Return _formasPago.FirstOrDefault(Function(f) f.Nombre = nombre)
    End Function

    ''' <summary>
    ''' Rebuilds the two-column button grid from _formasPago. Rows = ceiling(count/2) with a minimum
    ''' of 1, so 5 methods give 3 rows and 0 give 1.
    ''' </summary>
    Private Sub ConstruirBotonesFormaPago()
        If pnlPagoTipos Is Nothing Then Return
        pnlPagoTipos.SuspendLayout()
        pnlPagoTipos.Controls.Clear()
        _fpBotones.Clear()
        pnlPagoTipos.RowStyles.Clear()
        Dim cantidad As Integer = _formasPago.Count
        Dim filas As Integer = Math.Max((cantidad + 1) \ 2, 1)
        pnlPagoTipos.RowCount = filas
        For i As Integer = 0 To filas - 1
            pnlPagoTipos.RowStyles.Add(New RowStyle(SizeType.Absolute, 32.0F))
        Next
        For i As Integer = 0 To cantidad - 1
            Dim fp As FormaPagoPos = _formasPago(i)
            Dim texto As String = fp.Nombre
            ' The percentage uses "0.#", so 2.5 shows as "+2.5%" and 10 as "+10%". The fixed
            ' amount is not shown on the button.
            If fp.Porcentaje > 0 Then
                texto = texto & "  +" & fp.Porcentaje.ToString("0.#") & "%"
            End If
            Dim btn As New Button With {
                .Text = texto,
                .Dock = DockStyle.Fill,
                .Margin = New Padding(2),
                .BackColor = Color.White,
                .ForeColor = cSec,
                .FlatStyle = FlatStyle.Flat,
                .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold),
                .Cursor = Cursors.Hand,
                .AutoEllipsis = True,
                .Tag = fp}
            btn.FlatAppearance.BorderColor = cBorde
            ' The Tag holds the FormaPagoPos instance, which SeleccionarFormaPago compares by
            ' reference to find the button to highlight.
            AddHandler btn.Click, Sub(s As Object, e As EventArgs) SeleccionarFormaPago(CType(CType(s, Button).Tag, FormaPagoPos))
            ' Button i goes to column i Mod 2 and row i \ 2, so i = 4 lands in column 0, row 2.
            pnlPagoTipos.Controls.Add(btn, i Mod 2, i \ 2)
            _fpBotones.Add(btn)
        Next
        ' Both mixed combos list every method name. B defaults to the second entry when there is
        ' one, so the two start on different methods.
        If cboMixtoA IsNot Nothing Then
            cboMixtoA.Items.Clear()
            cboMixtoB.Items.Clear()
            For Each fp As FormaPagoPos In _formasPago
                cboMixtoA.Items.Add(fp.Nombre)
                cboMixtoB.Items.Add(fp.Nombre)
            Next
            If cboMixtoA.Items.Count > 0 Then
                cboMixtoA.SelectedIndex = 0
            End If
            If cboMixtoB.Items.Count > 1 Then
                cboMixtoB.SelectedIndex = 1
            ElseIf cboMixtoB.Items.Count > 0 Then
                cboMixtoB.SelectedIndex = 0
            End If
        End If
        ' 32 pixels per row plus 2, so 3 rows give 98.
        pnlPagoTipos.Height = filas * 32 + 2
        pnlPagoTipos.ResumeLayout()
        ' The old buttons are gone, so the selection is cleared and the totals recomputed against
        ' the new set.
        DeseleccionarFormaPago()
        AjustarAltoPie()
    End Sub

    ''' <summary>
    ''' Switches to single-payment mode. It turns off the mixed button's look, collapses the mixed
    ''' panel, highlights only the button whose Tag is fp, and recalculates the total last so that
    ''' it sees the new _fpSel.
    ''' </summary>
    Private Sub SeleccionarFormaPago(fp As FormaPagoPos)
        _fpSel = fp
        _mixto = False
        If btnMixto IsNot Nothing Then
            btnMixto.BackColor = Color.White
            btnMixto.ForeColor = cSec
            btnMixto.FlatAppearance.BorderColor = cBorde
        End If
        If pnlMixto IsNot Nothing Then
            pnlMixto.Visible = False
            pnlMixto.Height = 0
        End If
        ' Called after the mixed panel is hidden so the footer shrinks by its height.
        AjustarAltoPie()
        For Each btn As Button In _fpBotones
            Dim sel As Boolean = btn.Tag Is fp
            btn.BackColor = If(sel, cAmarilloL, Color.White)
            btn.ForeColor = If(sel, cAmarilloD, cSec)
            btn.FlatAppearance.BorderColor = If(sel, cAmarillo, cBorde)
        Next
        ActualizarTotal()
    End Sub

    ''' <summary>
    ''' Leaves no method selected in either mode, so RecargoFormaPago returns 0 until something is
    ''' chosen.
    ''' </summary>
    Private Sub DeseleccionarFormaPago()
        _fpSel = Nothing
        _mixto = False
        If btnMixto IsNot Nothing Then
            btnMixto.BackColor = Color.White
            btnMixto.ForeColor = cSec
            btnMixto.FlatAppearance.BorderColor = cBorde
        End If
        If pnlMixto IsNot Nothing Then
            pnlMixto.Visible = False
            pnlMixto.Height = 0
        End If
        For Each btn As Button In _fpBotones
            btn.BackColor = Color.White
            btn.ForeColor = cSec
            btn.FlatAppearance.BorderColor = cBorde
        Next
        AjustarAltoPie()
        ActualizarTotal()
    End Sub

    Private Sub ToggleDescuento()
        pnlDesc.Visible = Not pnlDesc.Visible
        ' The height is set to 0 when hidden, which agrees with AjustarAltoPie skipping invisible
        ' controls.
        pnlDesc.Height = If(pnlDesc.Visible, 42, 0)
        AjustarAltoPie()
    End Sub

    ''' <summary>
    ''' Enters mixed mode: it clears _fpSel and every single-method highlight, highlights the mixed
    ''' button, opens the 104-pixel panel, resizes the footer and then recomputes the remainder.
    ''' </summary>
    Private Sub ActivarMixto()
        _mixto = True
        _fpSel = Nothing
        For Each btn As Button In _fpBotones
            btn.BackColor = Color.White
            btn.ForeColor = cSec
            btn.FlatAppearance.BorderColor = cBorde
        Next
        btnMixto.BackColor = cAmarilloL
        btnMixto.ForeColor = cAmarilloD
        btnMixto.FlatAppearance.BorderColor = cAmarillo
        pnlMixto.Visible = True
        pnlMixto.Height = 104
        AjustarAltoPie()
        ActualizarMixto()
    End Sub

    ''' <summary>
    ''' Total = cart subtotal minus discount, floored at 0. The remainder after the two amounts is
    ''' shown as the cash part. Example: total 1000 with A = 600 and B = 500 gives -100, shown in
    ''' red as an excess of 100.00.
    ''' </summary>
    Private Sub ActualizarMixto()
        Dim subtotal As Decimal = _carrito.Sum(Function(x) x.Subtotal)
        Dim total As Decimal = subtotal - DescuentoValor(subtotal)
        If total < 0 Then
            total = 0D
        End If
        Dim montoA As Decimal = If(numMixtoA Is Nothing, 0D, numMixtoA.Value)
        Dim montoB As Decimal = If(numMixtoB Is Nothing, 0D, numMixtoB.Value)
        Dim resto As Decimal = total - montoA - montoB
        If lblMixtoResto IsNot Nothing Then
            If resto < 0 Then
                lblMixtoResto.ForeColor = Color.FromArgb(185, 28, 28)
                lblMixtoResto.Text = "Los montos superan el total en $ " & Math.Abs(resto).ToString("N2")
            Else
                lblMixtoResto.ForeColor = Color.FromArgb(22, 101, 52)
                lblMixtoResto.Text = "Resto en Efectivo: $ " & resto.ToString("N2")
            End If
        End If
        ActualizarTotal()
    End Sub

    ''' <summary>
    ''' Starts from 10 and adds the height and vertical margins of each visible child. Two visible
    ''' children of 40 and 98 with margins of 3 on each side give 10 + 46 + 104 = 160.
    ''' </summary>
    Private Sub AjustarAltoPie()
        If pie Is Nothing Then Return
        Dim alto As Integer = 10
        For Each ctl As Control In pie.Controls
            If ctl.Visible Then
                alto += ctl.Height + ctl.Margin.Top + ctl.Margin.Bottom
            End If
        Next
        pie.Height = alto
    End Sub

End Class
