' Builds two pieces of the main form's interface: a modal dialog that captures or edits a
' customer's account payment into a DatosPagoCc, and the "Caja / Gastos" tab that lists expense
' and buzón rows for a date range with a cash summary. The dialog only writes back into the
' DatosPagoCc when the user confirms, and reports the chosen action through its return string.
' AgregarTabCajaGastos creates the filter controls and stores them in the form fields dtpGastos,
' dtpGastosHasta, cboGastosSucursal, dgvGastos and lblGastosResumen. It then wires their change
' events to CargarGastosDia, which reads those fields, runs the queries, binds the grid and
' rewrites the summary, so the fields must be assigned before it runs.
Imports System.Data.SQLite

Partial Public Class frmPrincipal
    Inherits Form

    ' Pago de cuenta corriente de un cliente. Muestra un diálogo con monto
    ' (precargado, editable), forma, fecha y observaciones del pago.
    ' Devuelve "guardar", "anular" o "" si se cancela.
    Private Function DialogoPagoCc(titulo As String, cliente As String, saldoActual As Decimal, d As DatosPagoCc, esCorreccion As Boolean, montoOriginal As Decimal) As String
        Dim cNavy As Color = Color.FromArgb(8, 37, 67)
        Dim cVerde As Color = Color.FromArgb(0, 150, 100)
        Dim cRojo As Color = Color.FromArgb(185, 28, 28)
        Dim cMuted As Color = Color.FromArgb(100, 116, 139)
        ' When correcting, the balance already includes this payment, so its amount is added back
        ' to show the balance without it. For example, a balance of 300 with an original payment
        ' of 200 gives a base of 500.
        Dim saldoBase As Decimal = If(esCorreccion, saldoActual + montoOriginal, saldoActual)
        Using fc As New Form()
            fc.Text = titulo
            fc.FormBorderStyle = FormBorderStyle.FixedDialog
            fc.StartPosition = FormStartPosition.CenterParent
            fc.MaximizeBox = False : fc.MinimizeBox = False : fc.ShowIcon = False
            fc.ClientSize = New Size(470, 470)
            fc.BackColor = Color.White
            fc.Font = New Font("Segoe UI", 9.5F)

            ' banda superior con el cliente y el saldo
            Dim pnlC As New Panel With {.Location = New Point(0, 0), .Size = New Size(470, 64), .BackColor = cNavy}
            Dim txtEstado As String
            ' A tolerance of 0.005 treats anything under half a cent as zero. A base of 0.004
            ' shows "No tiene deuda".
            If saldoBase > 0.005D Then
                txtEstado = "Debe: $ " & saldoBase.ToString("N2")
            ElseIf saldoBase < -0.005D Then
                txtEstado = "Saldo a favor: $ " & Math.Abs(saldoBase).ToString("N2")
            Else
                txtEstado = "No tiene deuda"
            End If
            pnlC.Controls.Add(New Label With {.Text = "  " & cliente & vbCrLf & "  " & txtEstado _
                & If(esCorreccion, "  (sin contar este pago)", ""), .Dock = DockStyle.Fill, .ForeColor = Color.White,
                .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI Semibold", 11.0F, FontStyle.Bold)})
            fc.Controls.Add(pnlC)

            ' monto del pago (precargado, se puede editar)
            fc.Controls.Add(New Label With {.Text = "Monto del pago", .Location = New Point(18, 78), .AutoSize = True, .ForeColor = cMuted, .Font = New Font("Segoe UI Semibold", 9.5F)})
            Dim nMonto As New NumericUpDown With {.Location = New Point(18, 100), .Width = 250, .DecimalPlaces = 2,
                .Maximum = 100000000D, .Minimum = 0D, .ThousandsSeparator = True, .Font = New Font("Segoe UI", 15.0F, FontStyle.Bold)}
            ' The preloaded amount is clamped into the control's 0..100,000,000 range because
            ' assigning Value outside Minimum/Maximum throws. A negative Monto becomes 0.
            nMonto.Value = Math.Min(Math.Max(d.Monto, 0D), nMonto.Maximum)
            fc.Controls.Add(nMonto)
            Dim btnSaldar As New Button With {.Text = "Saldar todo", .Location = New Point(282, 100), .Width = 170, .Height = 34,
                .BackColor = Color.White, .ForeColor = cNavy, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
            btnSaldar.FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225)
            btnSaldar.Enabled = saldoBase > 0.005D
            ' Fills in the whole base balance, capped at Maximum. The resulting ValueChanged also
            ' refreshes the remaining-balance label.
            AddHandler btnSaldar.Click, Sub() nMonto.Value = Math.Min(saldoBase, nMonto.Maximum)
            fc.Controls.Add(btnSaldar)
            ' cuánto va a quedar debiendo el cliente al guardar
            Dim lblRestante As New Label With {.Location = New Point(18, 142), .AutoSize = True,
                .Font = New Font("Segoe UI Semibold", 10.0F)}
            fc.Controls.Add(lblRestante)
            Dim actualizaRestante As Action(Of Decimal) =
                Sub(pago)
                    ' The remaining balance is the base minus the payment, rounded to cents. With
                    ' a base of 500, a payment of 350 leaves 150 owed (red), while a payment of
                    ' 600 gives -100, shown as 100 in favour (green).
                    Dim s = Math.Round(saldoBase - pago, 2)
                    If s > 0.005D Then
                        lblRestante.Text = "Va a quedar debiendo: $ " & s.ToString("N2")
                        lblRestante.ForeColor = cRojo
                    ElseIf s < -0.005D Then
                        lblRestante.Text = "Va a quedar a favor: $ " & Math.Abs(s).ToString("N2")
                        lblRestante.ForeColor = cVerde
                    Else
                        lblRestante.Text = "Va a quedar debiendo: $ 0,00"
                        lblRestante.ForeColor = cVerde
                    End If
                End Sub
            AddHandler nMonto.ValueChanged, Sub() actualizaRestante(nMonto.Value)
            ' KeyUp reads Value as the user types, so the remaining line follows keyboard edits as
            ' well as spin-button changes.
            AddHandler nMonto.KeyUp, Sub() actualizaRestante(nMonto.Value)
            ' Called once up front so the label already shows a value when the dialog first
            ' appears.
            actualizaRestante(nMonto.Value)

            ' forma de pago
            fc.Controls.Add(New Label With {.Text = "Forma de pago", .Location = New Point(18, 172), .AutoSize = True, .ForeColor = cMuted, .Font = New Font("Segoe UI Semibold", 9.5F)})
            Dim cboF As New ComboBox With {.Location = New Point(18, 194), .Width = 434, .DropDownStyle = ComboBoxStyle.DropDown, .Font = New Font("Segoe UI", 10.5F)}
            ' Any database error while reading payment methods is ignored, leaving the list empty
            ' so the fallback below applies.
            Try
                For Each r As DataRow In BaseDatos.ObtenerTabla("SELECT Nombre FROM FormasPago WHERE Activo=1 ORDER BY Nombre").Rows
                    cboF.Items.Add(Convert.ToString(r("Nombre")))
                Next
            Catch
            End Try
            ' A fixed list is used when the table yields nothing, which guarantees at least one
            ' item for the SelectedIndex = 0 below.
            If cboF.Items.Count = 0 Then cboF.Items.AddRange(New Object() {"Efectivo", "Transferencia", "Tarjeta", "Débito"})
            ' DropDown style accepts free text, so a stored payment method that is no longer in
            ' the list is still shown. With no stored method, the first item is preselected.
            If d.Forma <> "" Then cboF.Text = d.Forma Else cboF.SelectedIndex = 0
            fc.Controls.Add(cboF)

            ' fecha (editable) con hora
            fc.Controls.Add(New Label With {.Text = "Fecha del pago", .Location = New Point(18, 232), .AutoSize = True, .ForeColor = cMuted, .Font = New Font("Segoe UI Semibold", 9.5F)})
            Dim dtpF As New DateTimePicker With {.Location = New Point(18, 254), .Width = 200,
                .Format = DateTimePickerFormat.Custom, .CustomFormat = "dd/MM/yyyy HH:mm", .Font = New Font("Segoe UI", 10.5F)}
            ' d.Fecha must lie within the picker's MinDate..MaxDate range, otherwise the
            ' assignment throws.
            dtpF.Value = d.Fecha
            fc.Controls.Add(dtpF)
            fc.Controls.Add(New Label With {.Text = If(esCorreccion, "", "Se guarda con esta fecha y tu usuario."), .Location = New Point(230, 259), .AutoSize = True, .ForeColor = cMuted, .Font = New Font("Segoe UI", 8.5F)})

            ' observaciones
            fc.Controls.Add(New Label With {.Text = "Observaciones", .Location = New Point(18, 292), .AutoSize = True, .ForeColor = cMuted, .Font = New Font("Segoe UI Semibold", 9.5F)})
            Dim txtO As New TextBox With {.Location = New Point(18, 314), .Width = 434, .Height = 70,
                .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Font = New Font("Segoe UI", 10.0F), .Text = d.Obs}
            fc.Controls.Add(txtO)

            ' Its DialogResult of OK closes the dialog and leads to the "guardar" path.
            Dim btnG As New Button With {.Text = If(esCorreccion, "Guardar cambios", "Registrar pago"), .Location = New Point(204, 404), .Width = 150, .Height = 40,
                .BackColor = cVerde, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold),
                .Cursor = Cursors.Hand, .DialogResult = DialogResult.OK, .UseVisualStyleBackColor = False}
            btnG.FlatAppearance.BorderSize = 0
            Dim btnC As New Button With {.Text = "Cancelar", .Location = New Point(362, 404), .Width = 90, .Height = 40,
                .BackColor = Color.White, .ForeColor = cMuted, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand,
                .DialogResult = DialogResult.Cancel}
            btnC.FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225)
            fc.Controls.Add(btnG) : fc.Controls.Add(btnC)
            If esCorreccion Then
                ' "Anular pago" exists only when correcting. Its Abort result is mapped to
                ' "anular" after ShowDialog returns.
                Dim btnA As New Button With {.Text = "Anular pago", .Location = New Point(18, 404), .Width = 130, .Height = 40,
                    .BackColor = Color.White, .ForeColor = cRojo, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand,
                    .DialogResult = DialogResult.Abort}
                btnA.FlatAppearance.BorderColor = Color.FromArgb(240, 199, 199)
                fc.Controls.Add(btnA)
            End If
            ' Enter confirms and Esc cancels.
            fc.AcceptButton = btnG : fc.CancelButton = btnC
            ' On Shown, the amount box is focused and its text fully selected, so typing replaces
            ' the preloaded amount.
            AddHandler fc.Shown, Sub()
                                     nMonto.Focus()
                                     nMonto.Select(0, nMonto.Text.Length)
                                 End Sub

            Dim resultado = fc.ShowDialog(Me)
            ' Anular and cancel both return before d is touched. Only the OK path copies the
            ' edited values back, trimming the method and notes.
            If resultado = DialogResult.Abort Then Return "anular"
            If resultado <> DialogResult.OK Then Return ""
            d.Monto = nMonto.Value
            d.Forma = cboF.Text.Trim()
            d.Fecha = dtpF.Value
            d.Obs = txtO.Text.Trim()
            Return "guardar"
        End Using
    End Function

    ' ===================== CAJA / GASTOS =====================

    ' Sección "Caja / Gastos": egresos sueltos (limpieza, servicios, retiros)
    ' y efectivo guardado en el buzón, filtrados por fecha y sucursal.
    Private Sub AgregarTabCajaGastos()
        ' Without this permission the tab is never created and its control fields stay Nothing.
        ' CargarGastosDia guards against that case.
        If Not Permisos.Puede("sec:Caja / Gastos") Then Exit Sub

        Dim tab As New TabPage("Caja / Gastos") With {.BackColor = Color.White}
        Dim fil As New Panel With {.Dock = DockStyle.Top, .Height = 84, .BackColor = Color.FromArgb(245, 248, 250)}
        fil.Controls.Add(New Label With {.Text = "Desde:", .Location = New Point(12, 14), .AutoSize = True, .ForeColor = Color.FromArgb(100, 116, 139)})
        dtpGastos = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(60, 10), .Width = 112, .Font = New Font("Segoe UI", 9.5F)}
        fil.Controls.Add(dtpGastos)
        fil.Controls.Add(New Label With {.Text = "Hasta:", .Location = New Point(184, 14), .AutoSize = True, .ForeColor = Color.FromArgb(100, 116, 139)})
        dtpGastosHasta = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Location = New Point(230, 10), .Width = 112, .Font = New Font("Segoe UI", 9.5F)}
        fil.Controls.Add(dtpGastosHasta)
        fil.Controls.Add(New Label With {.Text = "Sucursal:", .Location = New Point(356, 14), .AutoSize = True, .ForeColor = Color.FromArgb(100, 116, 139)})
        cboGastosSucursal = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(420, 10), .Width = 190, .Font = New Font("Segoe UI", 9.5F)}
        fil.Controls.Add(cboGastosSucursal)
        Dim bH As New Button With {.Text = "Hoy", .Location = New Point(622, 9), .Width = 60, .Height = 28, .BackColor = Color.White,
            .ForeColor = Color.FromArgb(0, 120, 190), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.0F), .Cursor = Cursors.Hand}
        bH.FlatAppearance.BorderColor = Color.FromArgb(0, 120, 190) : fil.Controls.Add(bH)
        Dim bM As New Button With {.Text = "Este mes", .Location = New Point(688, 9), .Width = 80, .Height = 28, .BackColor = Color.White,
            .ForeColor = Color.FromArgb(0, 120, 190), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.0F), .Cursor = Cursors.Hand}
        bM.FlatAppearance.BorderColor = Color.FromArgb(0, 120, 190) : fil.Controls.Add(bM)
        ' The flag stays raised while default dates and branches load. The change handlers are
        ' attached only afterwards, so these initial assignments do not trigger reloads.
        _gastosCargando = True
        dtpGastos.Value = Date.Today : dtpGastosHasta.Value = Date.Today
        Try
            ' Loads active branches ordered by Id. If this fails the combo stays empty, and
            ' CargarGastosDia then treats the selection as 0, meaning all branches.
            CargarComboInforme(cboGastosSucursal, BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Sucursales WHERE Activa=1 ORDER BY Id"), True)
            If cboGastosSucursal.Items.Count > 0 Then cboGastosSucursal.SelectedIndex = 0
        Catch
        End Try
        _gastosCargando = False
        ' Every filter change re-runs the full query and summary.
        AddHandler dtpGastos.ValueChanged, Sub() CargarGastosDia()
        AddHandler dtpGastosHasta.ValueChanged, Sub() CargarGastosDia()
        AddHandler cboGastosSucursal.SelectedIndexChanged, Sub() CargarGastosDia()
        AddHandler bH.Click, Sub()
                                 dtpGastos.Value = Date.Today
                                 dtpGastosHasta.Value = Date.Today
                             End Sub
        AddHandler bM.Click, Sub()
                                 ' "Este mes" spans from the 1st of the current month through
                                 ' today.
                                 dtpGastos.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
                                 dtpGastosHasta.Value = Date.Today
                             End Sub

        Dim bNuevo As New Button With {.Text = "＋ Registrar gasto", .Location = New Point(12, 46), .Width = 150, .Height = 30,
            .BackColor = Color.FromArgb(185, 45, 45), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold), .Cursor = Cursors.Hand}
        bNuevo.FlatAppearance.BorderSize = 0
        ' The same registration routine handles expenses (False) and buzón deposits (True).
        AddHandler bNuevo.Click, Sub() RegistrarMovimientoCaja(False)
        fil.Controls.Add(bNuevo)
        ' Buzón: efectivo que la dueña suma a la caja para que NO cuente como gasto
        Dim bBuzon As New Button With {.Text = "📥 Buzón (guardar efectivo)", .Location = New Point(168, 46), .Width = 200, .Height = 30,
            .BackColor = Color.FromArgb(21, 101, 192), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold), .Cursor = Cursors.Hand}
        bBuzon.FlatAppearance.BorderSize = 0
        AddHandler bBuzon.Click, Sub() RegistrarMovimientoCaja(True)
        fil.Controls.Add(bBuzon)
        Dim bElim As New Button With {.Text = "Eliminar", .Location = New Point(374, 46), .Width = 90, .Height = 30, .BackColor = Color.White,
            .ForeColor = Color.FromArgb(100, 116, 139), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.0F), .Cursor = Cursors.Hand}
        bElim.FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225)
        AddHandler bElim.Click, Sub() EliminarGastoSel()
        fil.Controls.Add(bElim)
        Dim bExcel As New Button With {.Text = "Excel", .Location = New Point(470, 46), .Width = 80, .Height = 30,
            .BackColor = Color.FromArgb(88, 145, 70), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.0F), .Cursor = Cursors.Hand}
        bExcel.FlatAppearance.BorderSize = 0
        AddHandler bExcel.Click, Sub() ExportarDataGridView(dgvGastos, "Caja - Gastos")
        fil.Controls.Add(bExcel)

        Dim resumen As New Panel With {.Dock = DockStyle.Top, .Height = 34, .BackColor = Color.FromArgb(238, 244, 250)}
        lblGastosResumen = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight, .Padding = New Padding(0, 0, 16, 0),
            .Font = New Font("Segoe UI Semibold", 11.0F, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 120, 190), .Text = ""}
        resumen.Controls.Add(lblGastosResumen)

        dgvGastos = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .ReadOnly = True, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None}
        EstiloGrillaPetShop(dgvGastos)
        ' Docked controls lay out from the last added, so fil takes the top edge, resumen sits
        ' beneath it, and the grid fills the rest. Changing this order rearranges the layout.
        tab.Controls.Add(dgvGastos) : tab.Controls.Add(resumen) : tab.Controls.Add(fil)
        tabs.TabPages.Add(tab)
        ' Performs the first load so the tab opens with today's data.
        CargarGastosDia()
    End Sub

    ' Carga los gastos del rango elegido y el resumen de efectivo. Los gastos y
    ' el buzón son solo de Casa Central; las ventas en efectivo se filtran por sucursal.
    Private Sub CargarGastosDia()
        ' Exits when the tab has not been built, for example when the permission check skipped it.
        If dgvGastos Is Nothing OrElse dtpGastos Is Nothing Then Exit Sub
        Dim desde As Date = dtpGastos.Value.Date
        Dim hastaDia As Date
        If dtpGastosHasta IsNot Nothing Then
            hastaDia = dtpGastosHasta.Value.Date
        Else
            hastaDia = desde
        End If
        ' The end date is extended to its last second so the whole day is included. For example, a
        ' "hasta" of 10/05 becomes 10/05 23:59:59.
        Dim hasta As Date = hastaDia.AddDays(1).AddSeconds(-1)
        ' If "hasta" is earlier than "desde", the range collapses to the single "desde" day.
        If hasta < desde Then hasta = desde.AddDays(1).AddSeconds(-1)

        Dim sucId As Integer = 0
        ' A missing, DBNull or non-numeric selected value leaves sucId at 0, meaning no branch
        ' filter.
        If cboGastosSucursal IsNot Nothing AndAlso cboGastosSucursal.SelectedValue IsNot Nothing AndAlso cboGastosSucursal.SelectedValue IsNot DBNull.Value Then
            Try
                sucId = Convert.ToInt32(cboGastosSucursal.SelectedValue)
            Catch
                sucId = 0
            End Try
        End If
        ' Expenses and buzón are recorded under Casa Central. For any other branch, the appended
        ' "1=0" makes every expense query return nothing, while sales are still filtered by
        ' SucursalId.
        Dim esSucursal As Boolean = sucId > 0 AndAlso Not (sucId = SucursalCasaCentralId())
        Dim filtroGastos As String = If(esSucursal, " AND 1=0", "")
        Dim filtroVentas As String = If(sucId > 0, " AND SucursalId=" & sucId.ToString(), "")

        Try
            ' Rows with a null SucursalId are joined to Casa Central through @CC, and a null Tipo
            ' is shown as "Gasto".
            Dim dt As DataTable = BaseDatos.ObtenerTabla("SELECT g.Fecha, ISNULL(s.Nombre,'Casa Central') AS Sucursal, CASE WHEN ISNULL(g.Tipo,'Gasto')='Buzon' THEN 'Buzón' ELSE 'Gasto' END AS Tipo, ISNULL(g.Categoria,'') AS Concepto, ISNULL(g.Descripcion,'') AS Detalle, g.Monto, ISNULL(g.FormaPago,'') AS [Forma de pago], ISNULL(u.Nombre,'') AS Usuario, g.Id FROM Gastos g LEFT JOIN Usuarios u ON u.Id=g.UsuarioId LEFT JOIN Sucursales s ON s.Id=ISNULL(g.SucursalId,@CC) WHERE g.Fecha BETWEEN @D AND @H" & filtroGastos & " ORDER BY g.Fecha DESC",
                BaseDatos.Param("@D", desde), BaseDatos.Param("@H", hasta), BaseDatos.Param("@CC", SucursalCasaCentralId()))
            dgvGastos.DataSource = dt
            ' Id stays in the bound data but is hidden from view.
            If dgvGastos.Columns.Contains("Id") Then dgvGastos.Columns("Id").Visible = False
            If dgvGastos.Columns.Contains("Tipo") Then dgvGastos.Columns("Tipo").FillWeight = 45.0F
            If dgvGastos.Columns.Contains("Sucursal") Then dgvGastos.Columns("Sucursal").FillWeight = 70.0F
            If dgvGastos.Columns.Contains("Fecha") Then dgvGastos.Columns("Fecha").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
            If dgvGastos.Columns.Contains("Monto") Then
                dgvGastos.Columns("Monto").DefaultCellStyle.Format = "N2"
                dgvGastos.Columns("Monto").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If

            ' Only cash expenses count toward the cash total, with a null FormaPago treated as
            ' Efectivo. Buzón rows are excluded here and summed separately below.
            Dim gastos As Decimal = Convert.ToDecimal(If(BaseDatos.ObtenerValor("SELECT ISNULL(SUM(Monto),0) FROM Gastos WHERE ISNULL(Tipo,'Gasto')<>'Buzon' AND ISNULL(FormaPago,'Efectivo')='Efectivo' AND Fecha BETWEEN @D AND @H" & filtroGastos,
                BaseDatos.Param("@D", desde), BaseDatos.Param("@H", hasta)), 0D))
            Dim buzon As Decimal = Convert.ToDecimal(If(BaseDatos.ObtenerValor("SELECT ISNULL(SUM(Monto),0) FROM Gastos WHERE ISNULL(Tipo,'Gasto')='Buzon' AND ISNULL(FormaPago,'Efectivo')='Efectivo' AND Fecha BETWEEN @D AND @H" & filtroGastos,
                BaseDatos.Param("@D", desde), BaseDatos.Param("@H", hasta)), 0D))
            ' Counts cash sales in the range, skipping those marked "Anulada".
            Dim recaudado As Decimal = Convert.ToDecimal(If(BaseDatos.ObtenerValor("SELECT ISNULL(SUM(Total),0) FROM Ventas WHERE FormaPago='Efectivo' AND ISNULL(Estado,'')<>'Anulada' AND Fecha BETWEEN @D AND @H" & filtroVentas,
                BaseDatos.Param("@D", desde), BaseDatos.Param("@H", hasta)), 0D))
            ' Buzón money is not subtracted from cash. With 10,000 collected and 2,500 in
            ' expenses, the cash total is 7,500, and the buzón is reported on its own.
            Dim efectivo As Decimal = recaudado - gastos

            ' In a branch view, expenses are 0 because of the "1=0" filter, so only the collected
            ' amount is meaningful and shown.
            If esSucursal Then
                lblGastosResumen.Text = "Recaudado efectivo: $ " & recaudado.ToString("N2") & "     ·     Gastos y buzón: solo en Casa Central"
            Else
                lblGastosResumen.Text = "Recaudado efectivo: $ " & recaudado.ToString("N2") & "     ·     Gastos: $ " & gastos.ToString("N2") &
                    "     ·     Efectivo (ventas − gastos): $ " & efectivo.ToString("N2") & "     ·     Buzón (guardado): $ " & buzon.ToString("N2")
            End If
            ' The summary turns red when expenses exceed cash sales.
            lblGastosResumen.ForeColor = If(efectivo < 0D, Color.FromArgb(185, 28, 28), Color.FromArgb(0, 120, 190))
        Catch ex As Exception
            ' Any query failure is reported, and the grid keeps its previous contents.
            MessageBox.Show("No se pudieron cargar los gastos: " & ex.Message, "Caja / Gastos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
