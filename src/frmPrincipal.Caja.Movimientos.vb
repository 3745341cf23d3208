' Handles the cash-box side of the main form: a modal dialog records either cash put away in the
' drop box or an expense as one row in Gastos, a second routine deletes the expense selected in
' dgvGastos, and a Vencimientos tab lists active products that have an expiry date. Both writes to
' Gastos call CargarTodo afterwards so the form's lists show the change. The expiry tab is built
' once by AgregarTabVencimientos, which stores its grid in dgvVenc. CargarVencimientos fills and
' colours that grid and does nothing while dgvVenc is Nothing.
Imports System.Data.SQLite
Imports System.Runtime.InteropServices
Imports System.Data.Common

Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    ' ============================================================
    '  MOVIMIENTOS DE CAJA (BUZÓN / GASTOS)
    ' ============================================================


    Private Sub RegistrarMovimientoCaja(esBuzon As Boolean)
        ' esBuzon picks the palette: drop-box mode uses azulBuzon for both header and button,
        ' while expense mode uses azulDark for the header and rojoMov for the button.
        Dim azulDark = Color.FromArgb(8, 37, 67)
        Dim rojoMov = Color.FromArgb(185, 45, 45)
        Dim azulBuzon = Color.FromArgb(21, 101, 192)
        Dim gris = Color.FromArgb(100, 116, 139)

        ' The dialog's controls are read after ShowDialog returns but still inside this Using
        ' block, so their values are available before the form is disposed.
        Using f As New Form()
            f.Text = If(esBuzon, "Guardar efectivo en buzón", "Registrar gasto")
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            f.StartPosition = FormStartPosition.CenterParent
            f.MaximizeBox = False : f.MinimizeBox = False
            f.ClientSize = New Size(456, 408)
            f.BackColor = Color.White
            f.Font = New Font("Segoe UI", 9.5F)

            Dim top = New Panel() With {.Location = New Point(0, 0), .Size = New Size(456, 54),
            .BackColor = If(esBuzon, azulBuzon, azulDark)}
            top.Controls.Add(New Label() With {.Text = If(esBuzon, "  📥 Buzón — guardar efectivo de la caja", "  Gasto de caja"),
            .Dock = DockStyle.Fill, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI Semibold", 12.0F, System.Drawing.FontStyle.Bold)})
            f.Controls.Add(top)

            f.Controls.Add(New Label() With {.Text = "Concepto / rubro", .Location = New Point(18, 66), .AutoSize = True,
            .ForeColor = gris, .Font = New Font("Segoe UI Semibold", 9.5F)})
            Dim cbCat = New ComboBox() With {.Location = New Point(18, 88), .Width = 420,
            .DropDownStyle = ComboBoxStyle.DropDown, .Font = New Font("Segoe UI", 10.5F)}
            ' In drop-box mode the category is fixed and disabled; the insert below writes the
            ' literal "Buzón" in that mode regardless of this combo.
            If esBuzon Then
                cbCat.Items.Add("Buzón") : cbCat.SelectedIndex = 0 : cbCat.Enabled = False
            Else
                ' DropDown style lets the user type a category that is not in this list;
                ' cbCat.Text, not the selected item, is what gets stored.
                cbCat.Items.AddRange(New Object() {"Limpieza", "Librería", "Mercadería", "Servicios", "Sueldos", "Adelanto de sueldo", "Impuestos", "Mantenimiento", "Varios"})
                cbCat.SelectedIndex = 0
            End If
            f.Controls.Add(cbCat)

            f.Controls.Add(New Label() With {.Text = "Monto", .Location = New Point(18, 128), .AutoSize = True,
            .ForeColor = gris, .Font = New Font("Segoe UI Semibold", 9.5F)})
            Dim nudMonto = New NumericUpDown() With {.Location = New Point(18, 150), .Width = 250, .DecimalPlaces = 2,
            .Maximum = 100000000, .Minimum = 0, .ThousandsSeparator = True, .Font = New Font("Segoe UI", 15.0F, System.Drawing.FontStyle.Bold)}
            f.Controls.Add(nudMonto)

            f.Controls.Add(New Label() With {.Text = "Forma de pago", .Location = New Point(18, 196), .AutoSize = True,
            .ForeColor = gris, .Font = New Font("Segoe UI Semibold", 9.5F)})
            Dim cbFp = New ComboBox() With {.Location = New Point(18, 218), .Width = 420,
            .DropDownStyle = ComboBoxStyle.DropDown, .Font = New Font("Segoe UI", 10.5F)}
            ' The empty Catch means any failure reading FormasPago just leaves the list empty,
            ' which the next step fills with four default payment methods.
            Try
                Dim dtF = BaseDatos.ObtenerTabla("SELECT Nombre FROM FormasPago WHERE Activo=1 ORDER BY Nombre")
                For Each r As DataRow In dtF.Rows
                    cbFp.Items.Add(Convert.ToString(r("Nombre")))
                Next
            Catch
            End Try
            If cbFp.Items.Count = 0 Then cbFp.Items.AddRange(New Object() {"Efectivo", "Transferencia", "Tarjeta", "Débito"})
            Dim idxE = cbFp.Items.IndexOf("Efectivo")
            ' Selects "Efectivo" when it exists, otherwise the first item; -1 would apply only to
            ' an empty list, which the fallback above prevents.
            cbFp.SelectedIndex = If(idxE >= 0, idxE, If(cbFp.Items.Count > 0, 0, -1))
            ' Drop-box entries keep the preselected payment method, normally "Efectivo", because
            ' the user cannot change it.
            If esBuzon Then cbFp.Enabled = False
            f.Controls.Add(cbFp)

            f.Controls.Add(New Label() With {.Text = "Detalle", .Location = New Point(18, 258), .AutoSize = True,
            .ForeColor = gris, .Font = New Font("Segoe UI Semibold", 9.5F)})
            Dim txtDet = New TextBox() With {.Location = New Point(18, 280), .Width = 420, .Height = 56, .Multiline = True,
            .ScrollBars = ScrollBars.Vertical, .Font = New Font("Segoe UI", 10.0F)}
            f.Controls.Add(txtDet)

            Dim btnOk = New Button() With {.Text = If(esBuzon, "Guardar en buzón", "Registrar gasto"), .Location = New Point(176, 352),
            .Width = 170, .Height = 40, .BackColor = If(esBuzon, azulBuzon, rojoMov), .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 10.0F, System.Drawing.FontStyle.Bold),
            .Cursor = Cursors.Hand, .DialogResult = DialogResult.OK}
            btnOk.FlatAppearance.BorderSize = 0
            Dim btnCan = New Button() With {.Text = "Cancelar", .Location = New Point(354, 352), .Width = 84, .Height = 40,
            .BackColor = Color.White, .ForeColor = gris, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand,
            .DialogResult = DialogResult.Cancel}
            btnCan.FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225)
            f.Controls.Add(btnOk) : f.Controls.Add(btnCan)
            f.AcceptButton = btnOk : f.CancelButton = btnCan

            ' Cancel, Escape or closing the window leaves without writing anything.
            If f.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Minimum is 0, so zero is the only amount rejected here; the check runs after the
            ' dialog closes, so the user has to open it again to retry.
            If nudMonto.Value <= 0 Then
                MessageBox.Show("Ingresá un monto mayor a 0.", "Caja", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            Try
                ' Without a "to" picker the range collapses to the single day in dtpGastos.
                Dim fhasta As Date = If(dtpGastosHasta Is Nothing, dtpGastos.Value.Date, dtpGastosHasta.Value.Date)
                ' If today falls inside the filtered range the movement is stamped now; otherwise
                ' it is stamped at noon on the range's last day. Example: range day 1 to day 5,
                ' today day 10 gives day 5 at 12:00, so the new row lands in the period being
                ' viewed.
                Dim fReg = If(Date.Today >= dtpGastos.Value.Date AndAlso Date.Today <= fhasta, Date.Now, fhasta.AddHours(12))
                ' Tipo separates drop-box rows ("Buzon") from expenses ("Gasto"); SucursalId is
                ' NULL when SucursalCasaCentralId returns zero or less.
                BaseDatos.EjecutarSQL("INSERT INTO Gastos (Fecha, Categoria, Descripcion, Monto, FormaPago, Tipo, UsuarioId, SucursalId) VALUES (@f,@cat,@d,@m,@fp,@t,@u,@suc)",
            BaseDatos.Param("@f", fReg), BaseDatos.Param("@cat", If(esBuzon, "Buzón", cbCat.Text.Trim())),
            BaseDatos.Param("@d", txtDet.Text.Trim()), BaseDatos.Param("@m", nudMonto.Value),
            BaseDatos.Param("@fp", cbFp.Text.Trim()), BaseDatos.Param("@t", If(esBuzon, "Buzon", "Gasto")),
            BaseDatos.Param("@u", Sesion.UsuarioId), BaseDatos.Param("@suc", If(SucursalCasaCentralId() > 0, CType(SucursalCasaCentralId(), Object), DBNull.Value)))
                ' Reloads the form's data so the new movement appears.
                Me.CargarTodo()
            Catch ex As Exception
                MessageBox.Show("No se pudo registrar: " & ex.Message, "Caja", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub EliminarGastoSel()
        ' Needs the grid, a current row and an "Id" column; any missing one shows a hint instead
        ' of deleting.
        If dgvGastos Is Nothing OrElse dgvGastos.CurrentRow Is Nothing OrElse Not dgvGastos.Columns.Contains("Id") Then
            MessageBox.Show("Elegí un gasto de la lista.", "Caja / Gastos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim id = dgvGastos.CurrentRow.Cells("Id").Value
        ' A row with an empty Id is skipped silently.
        If id Is Nothing OrElse IsDBNull(id) Then Return
        If MessageBox.Show("¿Eliminar el gasto seleccionado?", "Caja / Gastos", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            ' Convert.ToInt32 throws on a non-numeric Id, which lands in the Catch below like a
            ' database error.
            BaseDatos.EjecutarSQL("DELETE FROM Gastos WHERE Id=@id", BaseDatos.Param("@id", Convert.ToInt32(id)))
            Me.CargarTodo()
        Catch ex As Exception
            MessageBox.Show("No se pudo eliminar: " & ex.Message, "Caja / Gastos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AgregarTabVencimientos()
        ' Without this permission no tab is created and dgvVenc stays Nothing, so
        ' CargarVencimientos returns immediately.
        If Not Permisos.Puede("sec:Vencimientos") Then Return
        Dim tp As New System.Windows.Forms.TabPage("Vencimientos") With {.BackColor = System.Drawing.Color.White}
        Dim top As New System.Windows.Forms.Panel() With {.Dock = System.Windows.Forms.DockStyle.Top, .Height = 46, .BackColor = System.Drawing.Color.FromArgb(245, 248, 250)}
        Dim b As New System.Windows.Forms.Button() With {.Text = "Actualizar", .Location = New System.Drawing.Point(12, 8), .Size = New System.Drawing.Size(100, 30)}
        AplicarIconoBoton(b, "actualizar", System.Drawing.Color.FromArgb(20, 85, 115))
        AddHandler b.Click, Sub() CargarVencimientos()
        top.Controls.Add(b)
        top.Controls.Add(New System.Windows.Forms.Label() With {.Text = "Vencidos en rojo · por vencer (≤30 días) en naranja", .Location = New System.Drawing.Point(124, 14), .AutoSize = True, .ForeColor = System.Drawing.Color.FromArgb(100, 116, 139)})
        dgvVenc = New System.Windows.Forms.DataGridView() With {.Dock = System.Windows.Forms.DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True,
            .RowHeadersVisible = False, .AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill, .SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = System.Drawing.Color.White, .BorderStyle = System.Windows.Forms.BorderStyle.None}
        EstiloGrillaPetShop(dgvVenc)
        ' Mono rebuilds the rows when the tab is first shown, which drops the colours and
        ' alignments set in CargarVencimientos, so the list is loaded again each time it shows.
        AddHandler dgvVenc.VisibleChanged, Sub() If dgvVenc.Visible Then CargarVencimientos()
        ' The Fill grid is added before the Top panel so docking gives the panel its strip first
        ' and the grid fills the space below it.
        tp.Controls.Add(dgvVenc) : tp.Controls.Add(top)
        tabs.TabPages.Add(tp)
        ' First load when the tab is built; the VisibleChanged handler reloads on later showings.
        CargarVencimientos()
    End Sub

    Private Sub CargarVencimientos()
        If dgvVenc Is Nothing Then Return
        Try
            ' Only active products flagged as expiring and with a date are read, sorted by expiry
            ' so expired items come first.
            Dim dt = BaseDatos.ObtenerTabla("SELECT p.Codigo, p.Descripcion, ISNULL(c.Nombre,'') AS Rubro, p.StockActual, p.FechaVencimiento " &
                                         "FROM Productos p LEFT JOIN Categorias c ON c.Id=p.CategoriaId " &
                                         "WHERE p.Activo=1 AND p.TieneVencimiento=1 AND p.FechaVencimiento IS NOT NULL " &
                                         "ORDER BY p.FechaVencimiento")
            ' A separate display table carries the Spanish headers plus the computed Días and
            ' Estado columns.
            Dim dts As New System.Data.DataTable()
            dts.Columns.Add("Código", GetType(String)) : dts.Columns.Add("Producto", GetType(String)) : dts.Columns.Add("Rubro", GetType(String))
            dts.Columns.Add("Stock", GetType(Integer)) : dts.Columns.Add("Vence", GetType(String)) : dts.Columns.Add("Días", GetType(Integer)) : dts.Columns.Add("Estado", GetType(String))
            Dim hoy = System.DateTime.Today
            For Each r As System.Data.DataRow In dt.Rows
                Dim fv As Date
                ' Rows whose date text does not parse are left out of the list without any
                ' message.
                If Date.TryParse(Convert.ToString(r("FechaVencimiento")), fv) Then
                    ' Días counts whole days from today to the expiry date. Example: expiry three
                    ' days ahead gives 3, "Por vencer"; yesterday gives -1, "VENCIDO"; exactly 30
                    ' days is still "Por vencer", and 31 gives "OK".
                    Dim dias = CInt((fv.Date - hoy).TotalDays)
                    Dim estado = If(dias < 0, "VENCIDO", If(dias <= 30, "Por vencer", "OK"))
                    ' A NULL stock is shown as 0.
                    dts.Rows.Add(Convert.ToString(r("Codigo")), Convert.ToString(r("Descripcion")), Convert.ToString(r("Rubro")),
                               If(IsDBNull(r("StockActual")), 0, Convert.ToInt32(r("StockActual"))), fv.ToString("dd/MM/yyyy"), dias, estado)
                End If
            Next
            dgvVenc.DataSource = dts
            ' Row colours can be set only after binding, because the grid rows exist once
            ' DataSource is assigned; "OK" rows keep the grid's default style.
            For Each fila As System.Windows.Forms.DataGridViewRow In dgvVenc.Rows
                Dim est = Convert.ToString(fila.Cells("Estado").Value)
                If est = "VENCIDO" Then
                    fila.DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(254, 226, 226) : fila.DefaultCellStyle.ForeColor = System.Drawing.Color.FromArgb(153, 27, 27)
                ElseIf est = "Por vencer" Then
                    fila.DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(255, 243, 205) : fila.DefaultCellStyle.ForeColor = System.Drawing.Color.FromArgb(146, 64, 14)
                End If
            Next
            ' Each column is checked before styling so a missing column does not throw.
            If dgvVenc.Columns.Contains("Días") Then
                dgvVenc.Columns("Días").DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
            End If
            If dgvVenc.Columns.Contains("Stock") Then
                dgvVenc.Columns("Stock").DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
            End If
            If dgvVenc.Columns.Contains("Vence") Then
                dgvVenc.Columns("Vence").DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
            End If
        Catch ex As System.Exception
            ' Any failure in the query or in binding shows the message and leaves the grid as it
            ' was.
            MessageBox.Show("No se pudieron cargar los vencimientos: " & ex.Message, "Vencimientos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
