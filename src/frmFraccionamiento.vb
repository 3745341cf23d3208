''' <summary>
''' Productos fraccionados: abrir bolsas de un producto a granel y repartirlas
''' en unidades de X kg. Cada fraccionado queda como un producto propio, con su
''' precio manual y su vencimiento heredado de la bolsa.
''' </summary>
Public Class frmFraccionamiento

    Private ReadOnly cAzul As Color = Color.FromArgb(21, 101, 192)
    Private ReadOnly cTextoTitulo As Color = Color.White
    Private ReadOnly cVerde As Color = Color.FromArgb(34, 150, 90)
    Private ReadOnly cSec As Color = Color.FromArgb(107, 114, 128)
    Private ReadOnly cBorde As Color = Color.FromArgb(226, 232, 240)

    Public Sub New()
        Text = "Fraccionar bolsas"
        ShowIcon = False
        ClientSize = New Size(840, 520)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.Sizable
        MinimizeBox = False : MaximizeBox = False
        BackColor = Color.FromArgb(249, 250, 251)
        Font = New Font("Segoe UI", 9.5F)
        Construir() : Cargar()
    End Sub

    ''' <summary>
    ''' Builds the main window from top-docked panels (title, toolbar, info strip) and a fill panel
    ''' holding the grid. The two toolbar buttons are the only entry points to FraccionarBolsa and
    ''' QuitarFraccionado.
    ''' </summary>
    Private Sub Construir()
        Dim p As New Panel With {.Dock = DockStyle.Top, .Height = 46, .BackColor = cAzul}
        p.Controls.Add(New Label With {.Text = "Fraccionar bolsas", .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 13, FontStyle.Bold), .ForeColor = cTextoTitulo, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(16, 0, 0, 0)})

        Dim bar As New Panel With {.Dock = DockStyle.Top, .Height = 52, .BackColor = Color.White, .Padding = New Padding(12, 8, 12, 8)}
        Dim sep As New Panel With {.Dock = DockStyle.Bottom, .Height = 1, .BackColor = cBorde}
        Dim bNuevo As New Button With {.Text = "Fraccionar una bolsa", .Location = New Point(4, 8), .Size = New Size(200, 34), .BackColor = cVerde, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold), .Cursor = Cursors.Hand}
        bNuevo.FlatAppearance.BorderSize = 0
        AddHandler bNuevo.Click, Sub() FraccionarBolsa()
        Dim bQuit As New Button With {.Text = "Dar de baja fraccionado", .Location = New Point(212, 8), .Size = New Size(190, 34), .BackColor = cSec, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold), .Cursor = Cursors.Hand}
        bQuit.FlatAppearance.BorderSize = 0
        AddHandler bQuit.Click, Sub() QuitarFraccionado()
        ' The buttons use fixed locations inside the toolbar. The one-pixel panel docked at the
        ' bottom draws the divider line under them.
        bar.Controls.Add(bNuevo) : bar.Controls.Add(bQuit) : bar.Controls.Add(sep)

        Dim info As New Panel With {.Dock = DockStyle.Top, .Height = 28, .BackColor = Color.FromArgb(240, 249, 255)}
        info.Controls.Add(New Label With {.Text = "Cada producto fraccionado tiene su propio stock en unidades y se vende como cualquier otro.", .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 8.5F), .ForeColor = Color.FromArgb(30, 64, 120), .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(14, 0, 0, 0)})

        Dim pg As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(249, 250, 251), .Padding = New Padding(12)}
        ' The grid is read-only and allows a single full-row selection, so CurrentRow always names
        ' at most one product, which QuitarFraccionado depends on.
        dgv = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None,
            .EnableHeadersVisualStyles = False}
        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(30, 41, 59)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold)
        ' FormatoColumnas finds columns by the aliases chosen in Cargar's SELECT, so renaming an
        ' alias there means changing it here too.
        AddHandler dgv.DataBindingComplete, AddressOf FormatoColumnas
        pg.Controls.Add(dgv)

        ' WinForms docks the last-added control first, so this order stacks the title on top, then
        ' the toolbar, then the info strip, and lets the grid fill the rest.
        Controls.Add(pg) : Controls.Add(info) : Controls.Add(bar) : Controls.Add(p)
    End Sub

    ''' <summary>
    ''' Lists every active product that has a FraccionDeId, joining Productos to itself to show the
    ''' source bag's description. The LEFT JOIN keeps a fraction whose source row is missing and
    ''' shows '—' for it, and the join does not check the source's Activo flag. The aliases "Id" and
    ''' "Producto" are read back by QuitarFraccionado.
    ''' </summary>
    Private Sub Cargar()
        Try
            Dim dt = BaseDatos.ObtenerTabla(
                "SELECT p.Id, p.Descripcion AS Producto, ISNULL(o.Descripcion,'—') AS [Sale de], " &
                "p.FraccionKg AS [Peso c/u (kg)], p.PrecioEfectivo AS Precio, p.StockActual AS [Stock (u.)] " &
                "FROM Productos p LEFT JOIN Productos o ON o.Id = p.FraccionDeId " &
                "WHERE p.Activo=1 AND p.FraccionDeId IS NOT NULL ORDER BY p.Descripcion")
            ' Assigning a new DataSource rebuilds the columns and raises DataBindingComplete,
            ' which reapplies FormatoColumnas.
            dgv.DataSource = dt
        Catch ex As Exception
            ' On a load error the grid keeps whatever it showed before.
            MessageBox.Show("No se pudieron cargar los fraccionados: " & ex.Message, "Fraccionar", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Binding again (Mono does so when the form's handle is created) regenerates the columns, so
    ' their settings are applied after every binding.
    Private Sub FormatoColumnas(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        ' The Id column is only hidden, not removed, so QuitarFraccionado can still read it from
        ' the row's cells.
        If dgv.Columns.Contains("Id") Then dgv.Columns("Id").Visible = False
        ' Each setting is guarded by Contains, so a missing or renamed column is skipped rather
        ' than throwing.
        For Each n As String In {"Peso c/u (kg)", "Precio", "Stock (u.)"}
            If dgv.Columns.Contains(n) Then dgv.Columns(n).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        If dgv.Columns.Contains("Precio") Then dgv.Columns("Precio").DefaultCellStyle.Format = "N2"
        ' "0.###" shows up to three decimals and drops trailing zeros. For example, 1.250 displays
        ' as 1.25 and 0.500 as 0.5, using the current culture's separator.
        If dgv.Columns.Contains("Peso c/u (kg)") Then dgv.Columns("Peso c/u (kg)").DefaultCellStyle.Format = "0.###"
    End Sub

    ''' <summary>
    ''' Deactivates the selected fraction by setting Activo=0 instead of deleting it, so Cargar no
    ''' longer lists it. Because EjecutarFraccionamiento only merges into active fractions,
    ''' fractioning the same bag at the same weight later creates a new product rather than reviving
    ''' this one.
    ''' </summary>
    Private Sub QuitarFraccionado()
        ' CurrentRow is Nothing when the grid is empty or nothing is selected.
        If dgv.CurrentRow Is Nothing Then
            MessageBox.Show("Elegí un producto fraccionado de la lista.", "Fraccionar", MessageBoxButtons.OK, MessageBoxIcon.Information) : Exit Sub
        End If
        Dim id As Integer = Convert.ToInt32(dgv.CurrentRow.Cells("Id").Value)
        Dim nombre As String = Convert.ToString(dgv.CurrentRow.Cells("Producto").Value)
        If MessageBox.Show("¿Dar de baja el fraccionado """ & nombre & """?" & vbCrLf &
                           "(No devuelve el stock a la bolsa.)", "Fraccionar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Try
            ' The Id is passed as a parameter. Stock moves neither back to the bag nor out of any
            ' branch row.
            BaseDatos.EjecutarSQL("UPDATE Productos SET Activo=0 WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Cargar()
        Catch ex As Exception
            MessageBox.Show("No se pudo dar de baja: " & ex.Message, "Fraccionar", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ── Abrir una bolsa y fraccionarla ────────────────────────────────────
    Private Sub FraccionarBolsa()
        ' The source bags are active products marked Fraccionable that are not fractions
        ' themselves (FraccionDeId IS NULL), so a fraction cannot be fractioned again here. Every
        ' column selected is later read from the DataRowView by the dialog lambdas or
        ' EjecutarFraccionamiento, so removing one breaks those reads.
        Dim fuentes = BaseDatos.ObtenerTabla(
            "SELECT Id, Descripcion, Costo, PrecioEfectivo, Peso, StockActual, CategoriaId, ProveedorId, " &
            "TieneVencimiento, FechaVencimiento FROM Productos " &
            "WHERE Activo=1 AND Fraccionable=1 AND FraccionDeId IS NULL ORDER BY Descripcion")
        ' With no source products, the method returns before the dialog is built.
        If fuentes.Rows.Count = 0 Then
            MessageBox.Show("No hay productos marcados como ""Se puede fraccionar"". Tildá el check en la ficha del producto.", "Fraccionar", MessageBoxButtons.OK, MessageBoxIcon.Information) : Exit Sub
        End If

        ' The dialog is built in code, and Using disposes it once ShowDialog returns. All its
        ' controls are locals captured by the lambdas below.
        Using fr As New Form
            fr.Text = "Fraccionar una bolsa" : fr.ClientSize = New Size(470, 420)
            fr.StartPosition = FormStartPosition.CenterParent : fr.FormBorderStyle = FormBorderStyle.FixedDialog
            fr.MaximizeBox = False : fr.MinimizeBox = False : fr.BackColor = Color.White
            fr.Font = New Font("Segoe UI", 9.5F)

            Dim h As New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = cAzul}
            h.Controls.Add(New Label With {.Text = "Fraccionar una bolsa", .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .ForeColor = cTextoTitulo, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(14, 0, 0, 0)})

            ' ── Cuerpo: labels a la izquierda, controles a la derecha ──
            Dim c As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(16, 10, 16, 0)}
            ' y is the running vertical position of the next row. addLbl captures the variable
            ' itself, so it must be called before y is advanced, placing the label on the same row
            ' as its control.
            Dim y As Integer = 8
            Dim FLABEL As Integer = 160     ' ancho reservado para cada label (da aire al "kg")
            Dim FCONTROL As Integer = 270   ' ancho de los controles
            Dim addLbl As Action(Of String) = Sub(t As String)
                                                  c.Controls.Add(New Label With {.Text = t, .AutoSize = True, .Location = New Point(0, y + 4), .ForeColor = cSec, .Font = New Font("Segoe UI", 9)})
                                              End Sub

            addLbl("Producto (bolsa)")
            ' DropDownList blocks free typing, so SelectedItem is either a row of fuentes or
            ' Nothing.
            Dim cbProd As New ComboBox With {.Location = New Point(FLABEL, y), .Width = FCONTROL, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 10)}
            ' Setting DataSource selects the first row, but the change handler is attached only
            ' later, so the first product's values are applied by the explicit calls after the
            ' handlers are wired.
            cbProd.DisplayMember = "Descripcion" : cbProd.ValueMember = "Id" : cbProd.DataSource = fuentes
            c.Controls.Add(cbProd) : y += 34

            Dim lVto As New Label With {.Location = New Point(FLABEL, y), .AutoSize = True, .ForeColor = cSec, .Font = New Font("Segoe UI", 8.5F, FontStyle.Italic)}
            c.Controls.Add(lVto) : y += 24

            addLbl("Peso de la bolsa (kg)")
            ' A value of 15 works as the "not yet taken from the product" marker. actualizarVto
            ' replaces it with the product's Peso only while it still reads 15, and choosing a
            ' product resets it to 15.
            Dim nPeso As New NumericUpDown With {.Location = New Point(FLABEL, y), .Width = 120, .DecimalPlaces = 3, .Minimum = 0.001D, .Maximum = 9999, .Value = 15, .Font = New Font("Segoe UI", 10)}
            c.Controls.Add(nPeso) : y += 36

            addLbl("Fraccionar en (kg c/u)")
            ' The minimum of 0.001 keeps the fraction positive, since it divides the bag weight in
            ' the summary, the price suggestion and EjecutarFraccionamiento.
            Dim nFrac As New NumericUpDown With {.Location = New Point(FLABEL, y), .Width = 120, .DecimalPlaces = 3, .Increment = 0.5D, .Minimum = 0.001D, .Maximum = 9999, .Value = 1, .Font = New Font("Segoe UI", 10)}
            Dim bMedioKg As New Button With {.Text = "½", .Location = New Point(FLABEL + 126, y), .Size = New Size(34, 26), .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
            Dim bUnKg As New Button With {.Text = "1", .Location = New Point(FLABEL + 162, y), .Size = New Size(34, 26), .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
            ' These shortcuts set Value, which raises ValueChanged, so the name and summary
            ' refresh as if the value had been typed.
            AddHandler bMedioKg.Click, Sub() nFrac.Value = 0.5D
            AddHandler bUnKg.Click, Sub() nFrac.Value = 1D
            c.Controls.Add(nFrac) : c.Controls.Add(bMedioKg) : c.Controls.Add(bUnKg) : y += 36

            addLbl("Cantidad de bolsas")
            ' Only whole bags can be chosen, from 1 to 100000. The OK handler also caps the count
            ' at the bag's stock.
            Dim nBol As New NumericUpDown With {.Location = New Point(FLABEL, y), .Width = 120, .DecimalPlaces = 0, .Minimum = 1, .Maximum = 100000, .Value = 1, .Font = New Font("Segoe UI", 10)}
            c.Controls.Add(nBol) : y += 36

            addLbl("Nombre para vender")
            ' actualizarVto overwrites this text whenever the product or fraction changes, so a
            ' typed name survives only if it was entered after the last such change.
            Dim txtNom As New TextBox With {.Location = New Point(FLABEL, y), .Width = FCONTROL, .Font = New Font("Segoe UI", 10)}
            c.Controls.Add(txtNom) : y += 36

            addLbl("Precio de venta ($)")
            ' The price starts at 0, which is the "no price yet" state that lets actualizarVto
            ' suggest one. The OK handler refuses to proceed while it stays at 0.
            Dim nPrecio As New NumericUpDown With {.Location = New Point(FLABEL, y), .Width = 120, .DecimalPlaces = 2, .Maximum = 99999999, .Font = New Font("Segoe UI", 10)}
            c.Controls.Add(nPrecio) : y += 40

            ' Resumen (ocupa varias líneas, Height generoso para que no se corte)
            Dim lResumen As New Label With {.Location = New Point(0, y), .AutoSize = False, .Width = FLABEL + FCONTROL, .Height = 58, .Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = cVerde}
            c.Controls.Add(lResumen)

            ' TryCast yields Nothing when nothing is selected, and every caller checks for that.
            Dim getItem As Func(Of DataRowView) = Function() TryCast(cbProd.SelectedItem, DataRowView)
            ' Nothing and DBNull both map to 0, so a missing Peso, price or stock turns off the
            ' steps that require a positive value.
            Dim dec As Func(Of Object, Decimal) = Function(o As Object) As Decimal
                                                      If o Is Nothing OrElse IsDBNull(o) Then Return 0D
                                                      Return Convert.ToDecimal(o)
                                                  End Function

            ' Besides the expiry label, this fills in the weight, the default name and the
            ' suggested price, in that order, for the selected product.
            Dim actualizarVto As Action = Sub()
                                              Dim it = getItem() : If it Is Nothing Then Exit Sub
                                              ' The date is shown only when TieneVencimiento is
                                              ' true. A value that does not parse as a date also
                                              ' shows "Sin vencimiento".
                                              If Not IsDBNull(it("FechaVencimiento")) AndAlso Convert.ToBoolean(it("TieneVencimiento")) Then
                                                  Dim f As DateTime : lVto.Text = If(DateTime.TryParse(Convert.ToString(it("FechaVencimiento")), f), "Vencimiento de la bolsa: " & f.ToString("dd/MM/yyyy"), "Sin vencimiento")
                                              Else
                                                  lVto.Text = "Sin vencimiento"
                                              End If
                                              ' For example, a product with Peso 25 while the box
                                              ' still reads 15 sets the weight to 25, capped at
                                              ' the box's Maximum of 9999. This assignment raises
                                              ' nPeso.ValueChanged, which refreshes the summary.
                                              If dec(it("Peso")) > 0 AndAlso nPeso.Value = 15 Then nPeso.Value = Math.Min(nPeso.Maximum, dec(it("Peso")))
                                              ' The default name is the description plus the
                                              ' fraction, e.g. a 0.5 fraction gives "<Descripcion>
                                              ' x 0.5 kg".
                                              txtNom.Text = Convert.ToString(it("Descripcion")) & " x " & nFrac.Value.ToString("0.###") & " kg"
                                              ' precio sugerido = precio bolsa * fracción / peso bolsa
                                              Dim precBolsa As Decimal = dec(it("PrecioEfectivo"))
                                              ' The price is suggested only while it is still 0,
                                              ' so a typed price is never replaced. Example: bag
                                              ' price 4500, bag 15 kg, 1 kg fraction gives 300.00.
                                              ' Because the weight is set above before this runs,
                                              ' the suggestion uses the selected product's Peso.
                                              If precBolsa > 0 AndAlso nPeso.Value > 0 AndAlso nPrecio.Value = 0 Then
                                                  ' The result is rounded to two decimals, e.g. 1000 *
                                                  ' 1 / 3 = 333.33, and capped at the price box's
                                                  ' Maximum.
                                                  nPrecio.Value = Math.Min(nPrecio.Maximum, Math.Round(precBolsa * nFrac.Value / nPeso.Value, 2))
                                              End If
                                          End Sub

            Dim recalcResumen As Action = Sub()
                                              Dim it = getItem()
                                              ' Whole units per bag are rounded down, and the
                                              ' remainder is not counted. For example, a 15 kg bag
                                              ' at 0.7 kg gives Floor(21.43) = 21 units.
                                              Dim porBolsa As Integer = If(nFrac.Value > 0, CInt(Math.Floor(nPeso.Value / nFrac.Value)), 0)
                                              ' With 3 bags, the example gives 21 * 3 = 63 units.
                                              Dim totalUnid As Integer = porBolsa * CInt(nBol.Value)
                                              ' A fractional StockActual is rounded down, as the
                                              ' OK handler does.
                                              Dim stockBol As Integer = If(it Is Nothing, 0, CInt(Math.Floor(dec(it("StockActual")))))
                                              ' The count of bags left is held at 0 or above, so
                                              ' choosing more bags than are in stock never shows a
                                              ' negative number.
                                              Dim quedan As Integer = Math.Max(0, stockBol - CInt(nBol.Value))
                                              Dim venc As String = ""
                                              Dim f As DateTime
                                              ' The same rule as the expiry label decides whether
                                              ' the inherited date line is appended.
                                              If it IsNot Nothing AndAlso Not IsDBNull(it("FechaVencimiento")) AndAlso Convert.ToBoolean(it("TieneVencimiento")) AndAlso DateTime.TryParse(Convert.ToString(it("FechaVencimiento")), f) Then venc = vbCrLf & "Vencimiento (heredado): " & f.ToString("dd/MM/yyyy")
                                              lResumen.Text = "Vas a crear " & totalUnid & " unidad(es) de " & nFrac.Value.ToString("0.###") & " kg." & vbCrLf &
                                                "Quedan " & quedan & " bolsa(s) (tenés " & stockBol & ")." & venc
                                          End Sub

            ' Switching product clears the name, the price and the weight before recomputing, so
            ' each suggestion is rebuilt from the new product. Setting the price to 0 is what lets
            ' a new price be suggested. Setting the weight to 15 lets the product's Peso take
            ' over.
            AddHandler cbProd.SelectedIndexChanged, Sub()
                                                        txtNom.Text = ""
                                                        nPrecio.Value = 0
                                                        nPeso.Value = 15
                                                        actualizarVto()
                                                        recalcResumen()
                                                    End Sub
            ' Changing the fraction rebuilds the default name, but the price is suggested again
            ' only if it is still 0.
            AddHandler nFrac.ValueChanged, Sub()
                                               actualizarVto()
                                               recalcResumen()
                                           End Sub
            ' The weight and the bag count only affect the summary text.
            AddHandler nPeso.ValueChanged, Sub() recalcResumen()
            AddHandler nBol.ValueChanged, Sub() recalcResumen()
            ' Fills in the initial product's values, since the change handler was not yet attached
            ' when the first row was selected.
            actualizarVto() : recalcResumen()

            Dim f2 As New Panel With {.Dock = DockStyle.Bottom, .Height = 54, .BackColor = Color.White, .Padding = New Padding(16, 8, 16, 10)}
            Dim bOK As New Button With {.Text = "Fraccionar", .Dock = DockStyle.Right, .Width = 150, .BackColor = cVerde, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .Cursor = Cursors.Hand}
            bOK.FlatAppearance.BorderSize = 0
            ' All three controls dock right, and the last one added is docked first, so Cancelar
            ' sits at the far right, then the gap, then Fraccionar.
            Dim bGap As New Panel With {.Dock = DockStyle.Right, .Width = 8}
            Dim bC As New Button With {.Text = "Cancelar", .Dock = DockStyle.Right, .Width = 100, .FlatStyle = FlatStyle.Flat, .ForeColor = cSec, .Cursor = Cursors.Hand}
            AddHandler bC.Click, Sub() fr.Close()
            ' The checks run in order: bag stock, then weight and fraction, then price. On success
            ' the dialog closes with OK. If EjecutarFraccionamiento throws, the error is shown and
            ' the dialog stays open with its values.
            AddHandler bOK.Click, Sub()
                                      Dim it = getItem()
                                      If it Is Nothing Then Exit Sub
                                      Dim bolsasElegidas As Integer = CInt(nBol.Value)
                                      ' A fractional stock is rounded down, e.g. 3.6 bags allows
                                      ' 3. The stock comes from the row read when the dialog
                                      ' opened.
                                      Dim stockBol As Integer = CInt(Math.Floor(dec(it("StockActual"))))
                                      If bolsasElegidas > stockBol Then MessageBox.Show("No tenés tantas bolsas. Stock actual: " & stockBol & ".", "Fraccionar", MessageBoxButtons.OK, MessageBoxIcon.Warning) : Exit Sub
                                      If nFrac.Value <= 0 OrElse nPeso.Value <= 0 Then MessageBox.Show("Revisá el peso y la fracción.", "Fraccionar", MessageBoxButtons.OK, MessageBoxIcon.Information) : Exit Sub
                                      If nPrecio.Value <= 0 Then MessageBox.Show("Poné el precio de venta.", "Fraccionar", MessageBoxButtons.OK, MessageBoxIcon.Information) : Exit Sub
                                      Try
                                          ' An empty name after Trim is replaced with the default
                                          ' name inside EjecutarFraccionamiento.
                                          EjecutarFraccionamiento(it, bolsasElegidas, nPeso.Value, nFrac.Value, txtNom.Text.Trim(), nPrecio.Value)
                                          fr.DialogResult = DialogResult.OK : fr.Close()
                                      Catch ex As Exception
                                          MessageBox.Show("No se pudo fraccionar: " & ex.Message, "Fraccionar", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                      End Try
                                  End Sub
            f2.Controls.Add(bOK) : f2.Controls.Add(bGap) : f2.Controls.Add(bC)

            fr.Controls.Add(c) : fr.Controls.Add(f2) : fr.Controls.Add(h)
            ' The grid is reloaded only after a successful fractioning. Cancel or closing the
            ' window leaves it unchanged.
            If fr.ShowDialog(Me) = DialogResult.OK Then Cargar()
        End Using
    End Sub

    ''' <summary>Transfiere stock: resta las bolsas abiertas y crea/suma el
    ''' producto fraccionado, heredando el vencimiento de la bolsa.</summary>
    Private Sub EjecutarFraccionamiento(origen As DataRowView, bolsas As Integer, pesoBolsa As Decimal, fracKg As Decimal, nombre As String, precio As Decimal)
        ' Every source value comes from the row snapshot taken when the dialog opened. A missing
        ' Costo counts as 0, and a missing category or supplier is passed on as DBNull.
        Dim origenId As Integer = Convert.ToInt32(origen("Id"))
        Dim costoOrigen As Decimal = If(IsDBNull(origen("Costo")), 0D, Convert.ToDecimal(origen("Costo")))
        ' CObj gives both branches of If the type Object, so DBNull and the column value can share
        ' one variable.
        Dim catId = If(IsDBNull(origen("CategoriaId")), CObj(DBNull.Value), origen("CategoriaId"))
        Dim provId = If(IsDBNull(origen("ProveedorId")), CObj(DBNull.Value), origen("ProveedorId"))
        Dim tieneVto As Boolean = Not IsDBNull(origen("TieneVencimiento")) AndAlso Convert.ToBoolean(origen("TieneVencimiento"))
        ' The bag's date is inherited only when its TieneVencimiento flag is true; otherwise NULL
        ' is stored.
        Dim venc = If(tieneVto AndAlso Not IsDBNull(origen("FechaVencimiento")), origen("FechaVencimiento"), CObj(DBNull.Value))

        Dim porBolsa As Integer = CInt(Math.Floor(pesoBolsa / fracKg))
        ' This check also covers a case the dialog lets through. A 0.4 kg bag split into 0.5 kg
        ' pieces floors to 0 units and throws here, and the OK handler shows that as an error.
        If porBolsa <= 0 Then Throw New Exception("La fracción es mayor que el peso de la bolsa.")
        Dim totalUnid As Integer = porBolsa * bolsas
        ' Cost is split in proportion to weight. For example, a cost of 3000 for a 15 kg bag cut
        ' into 0.5 kg pieces gives 3000 * 0.5 / 15 = 100.00 per unit.
        Dim costoUnidad As Decimal = Math.Round(costoOrigen * fracKg / pesoBolsa, 2)
        If nombre = "" Then nombre = Convert.ToString(origen("Descripcion")) & " x " & fracKg.ToString("0.###") & " kg"
        ' The branch used is the one with the lowest Id, read before the transaction starts. If it
        ' comes back as Nothing or DBNull, the per-branch block below is skipped.
        Dim sucId = BaseDatos.ObtenerValor("SELECT MIN(Id) FROM Sucursales")

        ' Every statement inside runs on the conn and tx passed to the lambda. An exception thrown
        ' here leaves EnTransaccion and reaches the OK handler.
        BaseDatos.EnTransaccion(Sub(conn, tx)
                                    ' ¿Ya existe un fraccionado de este origen y el mismo peso? sumamos
                                    Dim exId = BaseDatos.ObtenerValorTx(conn, tx,
                                        "SELECT TOP 1 Id FROM Productos WHERE Activo=1 AND FraccionDeId=@O AND FraccionKg=@F",
                                        BaseDatos.Param("@O", origenId), BaseDatos.Param("@F", fracKg))
                                    Dim fraccId As Integer
                                    ' Merging matches an active fraction with the same origin and
                                    ' the same FraccionKg. Only its stock, its three prices and
                                    ' its cost change. The typed name and the bag's expiry are not
                                    ' applied to an existing fraction.
                                    If exId IsNot Nothing AndAlso exId IsNot DBNull.Value Then
                                        fraccId = Convert.ToInt32(exId)
                                        BaseDatos.EjecutarSQLTx(conn, tx,
                                            "UPDATE Productos SET StockActual = StockActual + @T, PrecioEfectivo=@P, PrecioTarjeta=@P, PrecioMayorista=@P, Costo=@C WHERE Id=@Id",
                                            BaseDatos.Param("@T", totalUnid), BaseDatos.Param("@P", precio), BaseDatos.Param("@C", costoUnidad), BaseDatos.Param("@Id", fraccId))
                                    Else
                                        ' A new fraction uses unit 'kg' and Peso equal to the
                                        ' fraction. Its minimum stocks are 0 and its formula and
                                        ' auto-price flags are off. SCOPE_IDENTITY in the same
                                        ' batch returns its new Id.
                                        Dim nuevo = BaseDatos.ObtenerValorTx(conn, tx,
                                            "INSERT INTO Productos (Codigo,Descripcion,CategoriaId,ProveedorId,PrecioEfectivo,PrecioTarjeta,PrecioMayorista,Costo,StockActual,StockMinimo,StockCritico,Unidad,Peso,Activo,AplicarFormula,MargenVenta,AutoPrecioVenta,TieneVencimiento,FechaVencimiento,FraccionDeId,FraccionKg) " &
                                            "VALUES (@Codigo,@Descripcion,@Cat,@Prov,@P,@P,@P,@C,@T,0,0,'kg',@Peso,1,0,0,0,@TieneVto,@Vto,@O,@F); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                                            BaseDatos.Param("@Codigo", SugerirCodigo()), BaseDatos.Param("@Descripcion", nombre), BaseDatos.Param("@Cat", catId), BaseDatos.Param("@Prov", provId),
                                            BaseDatos.Param("@P", precio), BaseDatos.Param("@C", costoUnidad), BaseDatos.Param("@T", totalUnid), BaseDatos.Param("@Peso", fracKg),
                                            BaseDatos.Param("@TieneVto", tieneVto), BaseDatos.Param("@Vto", venc), BaseDatos.Param("@O", origenId), BaseDatos.Param("@F", fracKg))
                                        ' Without an Id, the exception aborts the remaining writes
                                        ' before any branch stock is touched.
                                        If nuevo Is Nothing OrElse nuevo Is DBNull.Value Then Throw New Exception("No se pudo crear el producto fraccionado.")
                                        fraccId = Convert.ToInt32(nuevo)
                                    End If

                                    ' The fraction's branch row is created at 0 when missing and
                                    ' then increased. This two-step pattern works the same for a
                                    ' brand-new product and an existing one.
                                    If sucId IsNot Nothing AndAlso sucId IsNot DBNull.Value Then
                                        BaseDatos.EjecutarSQLTx(conn, tx, "IF NOT EXISTS (SELECT 1 FROM ProductoStockSucursal WHERE ProductoId=@Id AND SucursalId=@S) INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico) VALUES (@Id,@S,0,0,0)",
                                            BaseDatos.Param("@Id", fraccId), BaseDatos.Param("@S", sucId))
                                        BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE ProductoStockSucursal SET StockActual = StockActual + @T WHERE ProductoId=@Id AND SucursalId=@S",
                                            BaseDatos.Param("@T", totalUnid), BaseDatos.Param("@Id", fraccId), BaseDatos.Param("@S", sucId))
                                        ' Seeds the origin's branch row from the Productos.StockActual
                                        ' that no other branch holds,
                                        ' before that column is reduced further down. If this ran
                                        ' after that update, the copied value would already be
                                        ' reduced and then the bags would be subtracted a second
                                        ' time.
                                        BaseDatos.EjecutarSQLTx(conn, tx, "IF NOT EXISTS (SELECT 1 FROM ProductoStockSucursal WHERE ProductoId=@Id AND SucursalId=@S) INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico) SELECT Id,@S,StockActual-ISNULL((SELECT SUM(StockActual) FROM ProductoStockSucursal WHERE ProductoId=@Id),0),StockMinimo,StockCritico FROM Productos WHERE Id=@Id",
                                            BaseDatos.Param("@Id", origenId), BaseDatos.Param("@S", sucId))
                                        ' The branch row is reduced without a floor, unlike the
                                        ' Productos update below, which stops at 0.
                                        BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE ProductoStockSucursal SET StockActual = StockActual - @B WHERE ProductoId=@Id AND SucursalId=@S",
                                            BaseDatos.Param("@B", bolsas), BaseDatos.Param("@Id", origenId), BaseDatos.Param("@S", sucId))
                                    End If
                                    ' The total stock is held at 0 or above, e.g. a stock of 2
                                    ' minus 3 bags becomes 0, not -1.
                                    BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE Productos SET StockActual = CASE WHEN StockActual - @B < 0 THEN 0 ELSE StockActual - @B END WHERE Id=@Id",
                                        BaseDatos.Param("@B", bolsas), BaseDatos.Param("@Id", origenId))
                                    ' The branch rows have already moved, so each movement's
                                    ' previous stock is worked back from the branch stock.
                                    BaseDatos.EjecutarSQLTx(conn, tx, "INSERT INTO MovimientosStock (ProductoId,SucursalId,Tipo,Cantidad,StockAnterior,StockNuevo,Motivo,UsuarioId) VALUES (@Id,@S,'Salida',@B,ISNULL((SELECT StockActual FROM ProductoStockSucursal WHERE ProductoId=@Id AND SucursalId=@S),0)+@B,ISNULL((SELECT StockActual FROM ProductoStockSucursal WHERE ProductoId=@Id AND SucursalId=@S),0),'Fraccionamiento (bolsa)',@U)",
                                        BaseDatos.Param("@Id", origenId), BaseDatos.Param("@S", sucId), BaseDatos.Param("@B", bolsas), BaseDatos.Param("@U", Sesion.UsuarioId))
                                    ' The entry reads the branch stock after the increase. For
                                    ' example, a new fraction that received 63 units records 0 as
                                    ' the previous stock and 63 as the new one.
                                    BaseDatos.EjecutarSQLTx(conn, tx, "INSERT INTO MovimientosStock (ProductoId,SucursalId,Tipo,Cantidad,StockAnterior,StockNuevo,Motivo,UsuarioId) VALUES (@Id,@S,'Entrada',@T,ISNULL((SELECT StockActual FROM ProductoStockSucursal WHERE ProductoId=@Id AND SucursalId=@S),0)-@T,ISNULL((SELECT StockActual FROM ProductoStockSucursal WHERE ProductoId=@Id AND SucursalId=@S),0),'Fraccionamiento (unidades)',@U)",
                                        BaseDatos.Param("@Id", fraccId), BaseDatos.Param("@S", sucId), BaseDatos.Param("@T", totalUnid), BaseDatos.Param("@U", Sesion.UsuarioId))
                                End Sub)
    End Sub

    ''' <summary>
    ''' Suggests a code one above the largest numeric Codigo among all products, active or not, and
    ''' skips codes that do not parse as integers. For example, codes "15", "A7" and " 200 " give
    ''' "201", an empty table gives "1", and any failure returns an empty string.
    ''' </summary>
    Private Function SugerirCodigo() As String
        Try
            Dim dt = BaseDatos.ObtenerTabla("SELECT Codigo FROM Productos")
            Dim mx As Integer = 0
            For Each r As DataRow In dt.Rows
                Dim n As Integer
                If Integer.TryParse(Convert.ToString(r("Codigo")).Trim(), n) AndAlso n > mx Then mx = n
            Next
            Return (mx + 1).ToString()
        Catch
            Return ""
        End Try
    End Function
End Class
