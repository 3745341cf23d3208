' Runs the point-of-sale product search and the quick-access cards, and adds hand-entered items
' and returned-goods lines to the current sale. ProcesarBusqueda is the entry point for search
' text: it may drop an auto-chosen group, picks a group when the text points to exactly one, and
' then filters the list. SeleccionarGrupoProg changes the group and redraws the cards through
' MostrarItemsGrupo, which builds each card with CrearTarjetaRapida. AgregarManual and
' AgregarCambio each show a modal dialog, then append a line both to _carrito and to the grid dgv
' and recompute the total. Both share the _manualSeq counter for line keys.
Imports System.ComponentModel
Imports System.Drawing.Printing

Partial Public Class frmVentaPos
    Inherits System.Windows.Forms.Form

    ' True si el grupo fue cambiado automáticamente porque buscó un producto (modo "perdido").
    ' Cuando está activo, las pestañas clickeadas lo desactivan y se vuelve al modo "por elección".

    ' ===================== SANIDAD: coherencia grupo + búsqueda =====================
    ' Ajusta el combo de grupo SIN disparar la recarga (programático), y refresca los
    ' accesos según el grupo actual.
    Private Sub SeleccionarGrupoProg(grupo As String)
        ' With no combo there is nothing to sync, so _grupoActivo is also left unchanged.
        If cboGrupo Is Nothing Then Return
        _grupoActivo = grupo
        ' The flag is set only around the SelectedItem assignment, so a handler that reads it can
        ' tell that this change came from code.
        _cargandoGrupos = True
        Try
            ' Errors from the assignment are swallowed. The flag is still cleared and the cards
            ' are still redrawn from _grupoActivo, even if the combo did not change.
            cboGrupo.SelectedItem = grupo
        Catch
        End Try
        _cargandoGrupos = False
        MostrarItemsGrupo()
    End Sub

    ' Devuelve el grupo al que pertenece el texto de búsqueda, o Nothing si el
    ' proveedor es ambiguo (más de uno) o el texto es muy corto. Match exacto
    ' (case-insensitive) primero; luego "contiene" único.
    Private Function ProveedorSegunTexto(filtro As String) As String
        ' Reads the combo's items, so only groups already loaded can be matched.
        If cboGrupo Is Nothing OrElse cboGrupo.Items.Count = 0 Then Return Nothing
        Dim f As String = (If(filtro, "")).Trim()
        ' Under three characters there is no guess. For example, "al" returns Nothing even if only
        ' one group contains it.
        If f.Length < 3 Then Return Nothing
        Dim exacto As String = Nothing
        Dim unico As String = Nothing
        Dim cantidad As Integer = 0
        For Each it In cboGrupo.Items
            Dim g As String = Convert.ToString(it)
            ' These entries are never picked from search text.
            If g = "Todos" OrElse g = "Juguetes" OrElse g = "Servicios" Then Continue For
            If String.Equals(g, f, StringComparison.OrdinalIgnoreCase) Then
                ' An exact match is not counted in cantidad and wins over any partial matches.
                ' With groups "Alfa" and "Alfalfa", the text "alfa" returns "Alfa".
                exacto = g
            ElseIf g.IndexOf(f, StringComparison.OrdinalIgnoreCase) >= 0 Then
                unico = g
                cantidad += 1
            End If
        Next
        ' With "Alfa" and "Alfalfa" and the text "alf", there is no exact match and cantidad is 2,
        ' so the result is Nothing. The text "alfal" matches only "Alfalfa" and returns it.
        Return If(exacto IsNot Nothing, exacto, If(cantidad = 1, unico, Nothing))
    End Function

    ' Punto único para recalcular grupo + lista desde el texto de búsqueda.
    Private Sub ProcesarBusqueda(texto As String)
        Dim q As String = (If(texto, "")).Trim()

        ' Modo "perdido": si el grupo fue cambiado automáticamente por búsqueda y
        ' el texto ya no corresponde, volvemos a "Todos" sin recargar la lista
        ' (el FiltrarLista siguiente ya filtra por la búsqueda actual).
        If _grupoPorBusqueda AndAlso _grupoActivo <> "Todos" Then
            Dim coincide As Boolean = (q.Length > 0) AndAlso
                (q.IndexOf(_grupoActivo, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                 _grupoActivo.IndexOf(q, StringComparison.OrdinalIgnoreCase) >= 0)
            If Not coincide Then
                _grupoPorBusqueda = False
                SeleccionarGrupoProg("Todos")
            End If
        End If

        Dim prov As String = ProveedorSegunTexto(q)
        ' Changes the group only if it differs, which avoids redrawing the cards on every
        ' keystroke that keeps the same match.
        If prov IsNot Nothing AndAlso Not String.Equals(_grupoActivo, prov, StringComparison.OrdinalIgnoreCase) Then
            ' Marks the group as auto-chosen, so a later search that no longer fits will undo it.
            _grupoPorBusqueda = True
            SeleccionarGrupoProg(prov)
        End If
        ' Filtering always runs last, with the trimmed text, after any group change.
        FiltrarLista(q)
    End Sub
    ''' <summary>
    ''' Rebuilds the quick-access panel from scratch for _grupoActivo.
    ''' </summary>
    Private Sub MostrarItemsGrupo()
        VaciarControles(pnlAccesos)
        Dim lista As IEnumerable(Of ProdPos)
        ' "Juguetes" lists every product flagged EsJuguete, with no favourite or service filter.
        If _grupoActivo = "Juguetes" Then
            ' Sección aparte: los productos marcados como juguete.
            lista = _productos.Where(Function(p) p.EsJuguete)
        Else
            ' El resto de los grupos muestra solo los favoritos, sin los servicios.
            lista = _productos.Where(
                                        Function(p) p.EsServicio = False AndAlso p.Favorito)
            ' The lambda reads _grupoActivo when the loop enumerates it, which happens right away,
            ' so it sees the current group.
            If _grupoActivo <> "Todos" Then lista = lista.Where(Function(p) p.Grupo = _grupoActivo)
        End If
        For Each p In lista
            pnlAccesos.Controls.Add(CrearTarjetaRapida(p))
        Next
        ' Checks controls, not products, so the hint label appears only when no card was added.
        If pnlAccesos.Controls.Count = 0 Then
            Dim vacioMsg As String
            If _grupoActivo = "Juguetes" Then
                vacioMsg = "No hay productos con rubro juguete en esta sucursal." & vbCrLf &
                           "Cargá el rubro y el código de juguete en la ficha del producto."
            Else
                vacioMsg = "Marcá productos como ""Favorito"" en su ficha para verlos acá." & vbCrLf &
                           "Usá el buscador de arriba para el resto."
            End If
            Dim vacio = New Label() With {.Text = vacioMsg, .AutoSize = True,
                                          .ForeColor = cSec, .Margin = New Padding(4, 8, 0, 0)}
            pnlAccesos.Controls.Add(vacio)
        End If
    End Sub
    ''' <summary>
    ''' Builds one clickable card. Services get a green scheme and other products a blue one.
    ''' </summary>
    Private Function CrearTarjetaRapida(prod As ProdPos) As Control
        Dim esServ As Boolean = prod.EsServicio
        Dim colorFondo As Color = If(esServ, Color.FromArgb(236, 247, 238), Color.FromArgb(240, 248, 253))
        Dim colorTexto As Color = If(esServ, cVerde, Color.FromArgb(15, 60, 100))

        Dim card = New Panel() With {.Size = New Size(168, 74), .BackColor = colorFondo,
            .Margin = New Padding(5), .Cursor = Cursors.Hand, .BorderStyle = BorderStyle.FixedSingle}
        Dim lblDesc = New Label() With {.Text = prod.Descripcion, .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI Semibold", 8.5!, FontStyle.Bold), .ForeColor = colorTexto,
            .TextAlign = ContentAlignment.MiddleCenter, .Padding = New Padding(4, 3, 4, 0), .Cursor = Cursors.Hand}
        Dim lblPrecio = New Label() With {.Dock = DockStyle.Bottom, .Height = 22,
            .Font = New Font("Segoe UI", 9.5!, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter, .Cursor = Cursors.Hand}
        ' A zero or negative price shows "sin precio". Otherwise the price is formatted with no
        ' decimals, so 1234.4 shows as "$ 1,234", with group separators that follow the current
        ' culture.
        lblPrecio.Text = If(prod.Precio <= 0, "sin precio", "$ " & prod.Precio.ToString("N0"))
        lblPrecio.ForeColor = If(prod.Precio <= 0, cSec, If(esServ, cVerde, cAzul))
        card.Controls.Add(lblDesc) : card.Controls.Add(lblPrecio)

        ' The lambda captures prod, so each card adds its own product.
        Dim clickEv As EventHandler = Sub() AgregarProducto(prod)
        ' The labels fill the card and take clicks themselves, so the same handler is attached to
        ' the card and to both labels.
        AddHandler card.Click, clickEv : AddHandler lblDesc.Click, clickEv : AddHandler lblPrecio.Click, clickEv
        Return card
    End Function
    Private Sub AgregarSeleccion()
        ' Does nothing if the list has no selection or the item is not a ProdPos.
        Dim sel = TryCast(lstProductos.SelectedItem, ProdPos)
        If sel IsNot Nothing Then AgregarProducto(sel)
    End Sub
    ' Ítem libre (no es un producto del catálogo): cargado a mano con monto
    ' y descripción. placeholderId se usa como RefId del ítem.
    ' _manualSeq garantiza claves únicas entre ítems manuales del mismo ticket.
    Private Sub AgregarManual(titulo As String, placeholderId As Integer, descDefault As String)
        ' desc and monto are declared outside the dialog so that the values survive its disposal.
        Dim desc As String = descDefault
        Dim monto As Decimal = 0D
        Using f As New System.Windows.Forms.Form() With {
            .Text = titulo, .ShowIcon = False, .FormBorderStyle = FormBorderStyle.FixedDialog,
            .StartPosition = FormStartPosition.CenterParent, .MaximizeBox = False, .MinimizeBox = False,
            .ClientSize = New Size(360, 168), .BackColor = Color.White, .Font = New Font("Segoe UI", 9.5!)}
            f.Controls.Add(New Label() With {.Text = "Descripción:", .Location = New Point(16, 18), .AutoSize = True, .ForeColor = cSec})
            Dim txtDesc = New TextBox() With {.Location = New Point(16, 40), .Width = 328, .Text = descDefault, .MaxLength = 250}
            f.Controls.Add(txtDesc)
            f.Controls.Add(New Label() With {.Text = "Monto:", .Location = New Point(16, 76), .AutoSize = True, .ForeColor = cSec})
            Dim nudMonto = New System.Windows.Forms.NumericUpDown() With {
                .Location = New Point(16, 98), .Width = 160, .DecimalPlaces = 2, .Minimum = 0D, .Maximum = 100000000D,
                .Font = New Font("Segoe UI", 11.0!, FontStyle.Bold)}
            f.Controls.Add(nudMonto)
            Dim btnAceptar = New Button() With {.Text = "Agregar", .DialogResult = DialogResult.OK,
                .Location = New Point(184, 128), .Width = 78, .Height = 30, .BackColor = cVerde, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
            btnAceptar.FlatAppearance.BorderSize = 0
            Dim btnCancelar = New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel,
                .Location = New Point(266, 128), .Width = 78, .Height = 30, .FlatStyle = FlatStyle.Flat}
            f.Controls.Add(btnAceptar) : f.Controls.Add(btnCancelar)
            f.AcceptButton = btnAceptar : f.CancelButton = btnCancelar
            AddHandler f.Shown, Sub()
                                    ' Selects the shown amount so that typing replaces the initial
                                    ' 0 instead of adding to it.
                                    nudMonto.Select(0, nudMonto.Text.Length)
                                    nudMonto.Focus()
                                End Sub
            ' On cancel, returning here still disposes the dialog through Using, and nothing is
            ' added.
            If f.ShowDialog(Me) <> DialogResult.OK Then Return
            desc = txtDesc.Text.Trim()
            ' A description left blank falls back to the default text.
            If desc = "" Then desc = descDefault
            monto = nudMonto.Value
        End Using
        ' The control allows 0, so a zero amount is caught only after the dialog closes, and the
        ' sequence is not advanced.
        If monto <= 0 Then MessageBox.Show("Ingresá un monto mayor a cero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        _manualSeq += 1
        Dim n As New ItemPos With {
            .RefId = placeholderId, .EsServicio = False, .EsManual = True,
            .ClaveOverride = "M" & _manualSeq, .Descripcion = desc, .Precio = monto, .Costo = 0D, .Cantidad = 1}
        _carrito.Add(n)
        Dim i As Integer = dgv.Rows.Add()
        With dgv.Rows(i)
            ' The row's Producto Tag holds the item's Clave, which links the grid row back to its
            ' cart entry.
            .Cells("Producto").Value = desc : .Cells("Producto").Tag = n.Clave : .Cells("Cantidad").Value = 1
            .Cells("Stock").Value = "" : .Cells("Precio").Value = "$" & monto.ToString("N2")
            .Cells("Subtotal").Value = "$" & monto.ToString("N2") : .Cells("Quitar").Value = "✕"
        End With
        ' Selects the new last row and scrolls to it.
        If dgv.Rows.Count > 0 Then dgv.ClearSelection() : dgv.Rows(dgv.Rows.Count - 1).Selected = True : dgv.FirstDisplayedScrollingRowIndex = dgv.Rows.Count - 1
        ActualizarTotal()
    End Sub

    ' ===================== CAMBIO DE MERCADERÍA =====================
    ' Registra un PRODUCTO que el cliente DEVUELVE (vuelve al stock) como ítem
    ' de crédito: su valor se descuenta de esta misma venta. La línea sale
    ' marcada "DEVUELVE: …" en la grilla.
    Private Sub AgregarCambio()
        ' El producto que se devuelve sale de la lista COMPLETA de productos del
        ' POS (no solo la visible del grupo activo). Se excluyen los servicios, que no vuelven
        ' al stock como producto, y los ítems a granel.
        Dim prods As List(Of ProdPos) = _productos.Where(Function(p) Not p.EsServicio AndAlso Not p.EsGranel).OrderBy(Function(p) p.Descripcion).ToList()
        ' Services and bulk items are left out before the check, so a store with only those shows
        ' this message.
        If prods.Count = 0 Then MessageBox.Show("No hay productos cargados en esta sucursal.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return

        Dim colorDevolucion As Color = Color.FromArgb(185, 45, 45)   ' rojo "devolución"

        ' === Picker: producto que entra de vuelta al stock ===
        Dim seleccionado As ProdPos = Nothing
        ' These values are written only by confirmar. If the dialog closes any other way,
        ' seleccionado stays Nothing.
        Dim cant As Integer = 1
        Dim precioADescontar As Decimal = 0D
        Using f As New Form() With {
            .Text = "Cambio de mercadería", .ShowIcon = False,
            .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.Sizable,
            .ClientSize = New Size(540, 560), .BackColor = Color.White, .Font = New Font("Segoe UI", 9.5!)}
            Dim pnlSup = New Panel() With {.Dock = DockStyle.Top, .Height = 58, .BackColor = colorDevolucion}
            pnlSup.Controls.Add(New Label() With {
                .Text = "  ↩ Producto que DEVUELVE el cliente" & vbCrLf &
                        "  Vuelve al stock y su valor se descuenta de esta venta.",
                .Dock = DockStyle.Fill, .ForeColor = Color.White,
                .Font = New Font("Segoe UI Semibold", 10.5!, FontStyle.Bold),
                .TextAlign = ContentAlignment.MiddleLeft})
            Dim txtCambio = New TextBox() With {.Dock = DockStyle.Top, .Font = New Font("Segoe UI", 11.0!), .BorderStyle = BorderStyle.FixedSingle}
            Dim lstCambio = New ListBox() With {.Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 10.5!), .IntegralHeight = False}

            Dim filtrar As Action(Of String) = Sub(filtro)
                                                   lstCambio.BeginUpdate()
                                                   lstCambio.Items.Clear()
                                                   Dim f0 As String = (If(filtro, "")).Trim()
                                                   Dim cont As Integer = 0
                                                   For Each p In prods
                                                       ' At most 300 matches are listed per filter, so
                                                       ' broad text shows only the first 300 by
                                                       ' description.
                                                       If cont >= 300 Then Exit For
                                                       If f0 = "" OrElse p.Descripcion.IndexOf(f0, StringComparison.OrdinalIgnoreCase) >= 0 Then lstCambio.Items.Add(p) : cont += 1
                                                   Next
                                                   lstCambio.EndUpdate()
                                                   ' Selecting the first match lets Enter or Agregar
                                                   ' work without a click. After the handler below is
                                                   ' attached, this also resets the price proposal.
                                                   If lstCambio.Items.Count > 0 Then lstCambio.SelectedIndex = 0
                                               End Sub
            ' Runs before the SelectedIndexChanged handler exists, so the first selection does not
            ' set a price. The Shown handler covers that case.
            filtrar("")
            AddHandler txtCambio.TextChanged, Sub() filtrar(txtCambio.Text)

            Dim pnlAbajo = New Panel() With {.Dock = DockStyle.Bottom, .Height = 100, .Padding = New Padding(10, 8, 10, 8), .BackColor = Color.FromArgb(254, 242, 242)}
            pnlAbajo.Controls.Add(New Label() With {.Text = "Cantidad:", .Location = New Point(10, 12), .AutoSize = True, .ForeColor = cSec})
            Dim nudCant = New System.Windows.Forms.NumericUpDown() With {
                .Location = New Point(10, 34), .Width = 80, .Minimum = 1D, .Maximum = 999D, .Value = 1D, .Font = New Font("Segoe UI", 11.0!, FontStyle.Bold)}
            pnlAbajo.Controls.Add(nudCant)
            pnlAbajo.Controls.Add(New Label() With {.Text = "Valor a descontar (c/u):", .Location = New Point(104, 12), .AutoSize = True, .ForeColor = cSec})
            Dim nudPrecio = New System.Windows.Forms.NumericUpDown() With {
                .Location = New Point(104, 34), .Width = 170, .DecimalPlaces = 2, .Minimum = 0D, .Maximum = 100000000D, .ThousandsSeparator = True, .Font = New Font("Segoe UI", 11.0!, FontStyle.Bold)}
            pnlAbajo.Controls.Add(nudPrecio)
            pnlAbajo.Controls.Add(New Label() With {
                .Text = "Por defecto, el precio actual. Cambialo si lo pagó a otro precio.",
                .Location = New Point(10, 72), .AutoSize = True, .ForeColor = cSec,
                .Font = New Font("Segoe UI", 8.25!, FontStyle.Italic)})

            Dim btnAgregar = New Button() With {.Text = "Agregar", .Location = New Point(296, 30), .Width = 110, .Height = 34, .BackColor = colorDevolucion, .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10.5!, FontStyle.Bold)}
            btnAgregar.FlatAppearance.BorderSize = 0
            Dim btnCancelar = New Button() With {.Text = "Cancelar", .Location = New Point(414, 30), .Width = 100, .Height = 34, .FlatStyle = FlatStyle.Flat}
            pnlAbajo.Controls.Add(btnAgregar) : pnlAbajo.Controls.Add(btnCancelar)

            ' Al elegir un producto se propone su precio actual como valor a descontar.
            AddHandler lstCambio.SelectedIndexChanged, Sub()
                                                           Dim sel = TryCast(lstCambio.SelectedItem, ProdPos)
                                                           If sel Is Nothing Then Exit Sub
                                                           ' The price is clamped into the control's range, so
                                                           ' a negative product price becomes 0 and a huge one
                                                           ' becomes 100000000.
                                                           nudPrecio.Value = Math.Max(nudPrecio.Minimum, Math.Min(nudPrecio.Maximum, sel.Precio))
                                                       End Sub

            Dim confirmar As Action = Sub()
                                          Dim sel = TryCast(lstCambio.SelectedItem, ProdPos)
                                          If sel Is Nothing Then Exit Sub
                                          seleccionado = sel
                                          ' nudCant limits this to 1 through 999.
                                          cant = CInt(nudCant.Value)
                                          precioADescontar = nudPrecio.Value
                                          ' Setting DialogResult on a modal form closes it, so
                                          ' both Agregar and a double-click end the dialog.
                                          f.DialogResult = DialogResult.OK
                                      End Sub

            AddHandler btnAgregar.Click, Sub() confirmar()
            AddHandler lstCambio.DoubleClick, Sub() confirmar()
            AddHandler btnCancelar.Click, Sub() f.DialogResult = DialogResult.Cancel

            f.Controls.Add(lstCambio) ' agregado al inicio -> queda con "Dock=Fill"
            ' Docking works from the last control added, so the red header ends up on top, the
            ' search box under it, this panel at the bottom, and the list in the space left over.
            f.Controls.Add(pnlAbajo)
            f.Controls.Add(txtCambio)
            f.Controls.Add(pnlSup)
            ' Esc and Cancelar close without a selection. Closing the window also leaves
            ' seleccionado Nothing.
            f.CancelButton = btnCancelar
            AddHandler f.Shown, Sub()
                                    ' Foco inicial: el buscador de producto.
                                    txtCambio.SelectAll()
                                    txtCambio.Focus()
                                    Dim sel = TryCast(lstCambio.SelectedItem, ProdPos)
                                    ' Proposes the price for the item that filtrar("") selected
                                    ' before the change handler was attached.
                                    If sel IsNot Nothing Then nudPrecio.Value = Math.Max(nudPrecio.Minimum, Math.Min(nudPrecio.Maximum, sel.Precio))
                                End Sub
            f.ShowDialog(Me)
        End Using

        If seleccionado Is Nothing Then Return

        _manualSeq += 1
        ' Descripción: "DEVUELVE: <producto>", truncada a 250 caracteres.
        Dim desc As String = "DEVUELVE: " & seleccionado.Descripcion
        ' Cut to 250 characters, the same limit as a manual description.
        If desc.Length > 250 Then desc = desc.Substring(0, 250)
        Dim n As New ItemPos With {
            .RefId = seleccionado.Id, .EsServicio = False, .EsDevolucion = True,
            .ClaveOverride = "D" & _manualSeq, .Descripcion = desc,
            .Precio = precioADescontar, .Costo = seleccionado.Costo, .Cantidad = -cant}
        _carrito.Add(n)
        Dim i As Integer = dgv.Rows.Add()
        With dgv.Rows(i)
            .Cells("Producto").Value = desc : .Cells("Producto").Tag = n.Clave : .Cells("Cantidad").Value = cant
            .Cells("Stock").Value = "vuelve" : .Cells("Precio").Value = "-$" & precioADescontar.ToString("N2")
            ' The subtotal is the price per unit times the count. For example, 2 units at 1500
            ' show "-$3,000.00".
            .Cells("Subtotal").Value = "-$" & (precioADescontar * cant).ToString("N2") : .Cells("Quitar").Value = "✕"
            ' Resalta la fila de la devolución en la grilla para que se distinga
            ' de un ítem vendido (monto a descontar del total).
            .DefaultCellStyle.ForeColor = Color.FromArgb(185, 28, 28)
            .DefaultCellStyle.BackColor = Color.FromArgb(254, 242, 242)
        End With
        If dgv.Rows.Count > 0 Then dgv.ClearSelection() : dgv.Rows(dgv.Rows.Count - 1).Selected = True : dgv.FirstDisplayedScrollingRowIndex = dgv.Rows.Count - 1
        ' The last-item label is optional, and the line is skipped when it is absent.
        If lblUltimoItem IsNot Nothing Then lblUltimoItem.Text = "↩ Devuelve: " & seleccionado.Descripcion & "   ·   vuelve al stock y se descuenta $" & (precioADescontar * cant).ToString("N2")
        ActualizarTotal()
    End Sub

End Class
