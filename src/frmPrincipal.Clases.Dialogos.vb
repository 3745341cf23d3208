' Helper classes for several dialogs of the main form keep the dialogs' controls, delegates and
' shared state: a client-group editor, a payment-amount editor, an income-detail viewer, a product
' search and a list selector. The group editor loads groups and active clients from the database
' into EstadoGruposClientes and keeps ticks per client id in a dictionary. It writes GrupoId
' changes back only when the user saves, and asks before leaving a group with unsaved ticks.
' Delegate fields such as refrescarClientes, cambiarGrupo and guardarCambios are invoked instead
' of calling methods directly, so the dialog decides what each step runs. The recargando and
' recargandoGrupos flags mute event handlers while the checklist or the group grid is being
' rebuilt. The product search fills a grid through the main form and returns the chosen id in
' SeleccionProducto together with the dialog's DialogResult.
Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

#Region "Editor de grupos de clientes"

    ''' <summary>
    ''' Editor de <b>grupos de clientes</b>: tabla de grupos a la izquierda y designación de
    ''' clientes del grupo seleccionado (checklist con filtro y contador).
    ''' </summary>
    Partial Friend NotInheritable Class EditorGruposClientes
        ''' <summary>
        ''' Bound to the group query in CargarGrupos. Its hidden Id column identifies rows, and its
        ''' visible Grupo column is used both for the name and as the cell to move the current cell
        ''' to.
        ''' </summary>
        Public dgvGrupos As DataGridView
        Public lblContador As Label
        Public clbClientes As CheckedListBox
        Public txtFiltro As TextBox
        Public chkSoloTildados As CheckBox
        Public btnGuardarClientes As Button
        Public refrescarContador As Action
        ''' <summary>
        ''' Returns the id of the grid's current group. All callers treat a value of 0 or less as
        ''' "no group selected".
        ''' </summary>
        Public grupoSeleccionadoId As Func(Of Integer)
        Public lblClientesTitulo As Label
        Public refrescarClientes As Action
        Public cambiarGrupo As Action
        Public guardarCambios As Func(Of Boolean)
        Public confirmarSalida As Func(Of Boolean)
        Public recargarClientes As Action
        Public recargarGrupos As Action(Of Integer)
        Public modificar As Action
        ''' <summary>
        ''' Gives access to the shared estado and to the dialog form. Every method here reads and
        ''' writes state through it.
        ''' </summary>
        Public ventana As VentanaGruposClientes

        ''' <summary>Muestra cuántos clientes están tildados en el grupo seleccionado.</summary>
        Friend Sub MostrarContador()
            ' With no group there is nothing to count, so the label becomes a prompt to pick a
            ' group.
            If ventana.estado.grupoSelId <= 0 Then
                lblContador.Text = "Elegí un grupo de la izquierda"
                Exit Sub
            End If
            ' Only True entries are counted, because unticking a client stores False in seleccion
            ' instead of removing its key.
            Dim total As Integer = 0
            For Each kv As KeyValuePair(Of Integer, Boolean) In ventana.estado.seleccion
                If kv.Value Then
                    total += 1
                End If
            Next
            ' For example, three True entries with pending changes give "3 cliente(s) tildados  ·
            ' sin guardar".
            lblContador.Text = total.ToString() & " cliente(s) tildados" & If(ventana.estado.hayCambios, "  ·  sin guardar", "")
        End Sub

        ''' <summary>Pinta el checklist de clientes según el filtro de texto y "solo tildados".</summary>
        Friend Sub MostrarClientes()
            ' Raised so that the SetItemChecked calls below do not reach ClbClientes_ItemCheck,
            ' which would mark the group as changed.
            ventana.estado.recargando = True
            clbClientes.BeginUpdate()
            clbClientes.Items.Clear()
            ' The filter is lowercased with the invariant culture and matched as an ordinal
            ' substring. For example, "gar" matches "García, Luis" because "garcía, luis" contains
            ' it.
            Dim filtro As String = txtFiltro.Text.Trim().ToLowerInvariant()
            For Each c As ItemClienteGrupo In ventana.estado.todosClientes
                ' A client that has no key in seleccion counts as unticked.
                Dim tildado As Boolean = ventana.estado.seleccion.ContainsKey(c.Id) AndAlso ventana.estado.seleccion(c.Id)
                ' An item is shown only if it passes both filters. A ticked client hidden by the
                ' text filter stays True in seleccion, so it still counts and is still saved.
                If Not chkSoloTildados.Checked OrElse tildado Then
                    If filtro = "" OrElse c.Texto.ToLowerInvariant().IndexOf(filtro, StringComparison.Ordinal) >= 0 Then
                        ' Items.Add returns the new item's index in the filtered list, and that
                        ' index is the one SetItemChecked needs.
                        Dim indice As Integer = clbClientes.Items.Add(c)
                        If tildado Then
                            clbClientes.SetItemChecked(indice, True)
                        End If
                    End If
                End If
            Next
            clbClientes.EndUpdate()
            ' Without a group, the checklist and the save button are disabled, so ticks cannot be
            ' recorded against group 0.
            clbClientes.Enabled = ventana.estado.grupoSelId > 0
            btnGuardarClientes.Enabled = ventana.estado.grupoSelId > 0
            ' The flag is lowered before refreshing the counter, so later user clicks are recorded
            ' again.
            ventana.estado.recargando = False
            refrescarContador.Invoke()
        End Sub

        ''' <summary>Toma el grupo seleccionado en la tabla y tilda sus clientes actuales.</summary>
        Friend Sub SeleccionarGrupo()
            ' Rebuilding the selection from the database view throws away any unsaved ticks, so
            ' callers confirm leaving before they reach this step.
            ventana.estado.grupoSelId = grupoSeleccionadoId.Invoke()
            ' The name is read from the Grupo cell of the current row. When there is no group it
            ' is an empty string, which the title line below also handles.
            ventana.estado.grupoNombre = If(ventana.estado.grupoSelId > 0 AndAlso dgvGrupos.CurrentRow IsNot Nothing, Convert.ToString(dgvGrupos.CurrentRow.Cells("Grupo").Value), "")
            ventana.estado.seleccion.Clear()
            For Each c As ItemClienteGrupo In ventana.estado.todosClientes
                ' Clients without a group carry GrupoId 0 because of the ISNULL in
                ' RecargarClientes, so they never match a selected id greater than 0.
                If ventana.estado.grupoSelId > 0 AndAlso c.GrupoId = ventana.estado.grupoSelId Then
                    ventana.estado.seleccion(c.Id) = True
                End If
            Next
            ' The freshly loaded ticks match the database, so there is nothing pending to save.
            ventana.estado.hayCambios = False
            lblClientesTitulo.Text = If(ventana.estado.grupoSelId > 0, "Clientes del grupo """ & ventana.estado.grupoNombre & """", "Clientes del grupo")
            refrescarClientes.Invoke()
        End Sub

        ''' <summary>Carga la tabla de grupos con el conteo de clientes y un "Activo Sí/No" legible; las
        ''' columnas internas (Id) se ocultan. Si <paramref name="seleccionarId"/> existe, la re-selecciona
        ''' (para mantener el grupo recién guardado elegido).</summary>
        Friend Sub CargarGrupos(seleccionarId As Integer)
            ' Rebinding DataSource and moving CurrentCell both raise SelectionChanged. This flag
            ' makes DgvGrupos_SelectionChanged ignore those events instead of running the
            ' confirm-and-reload flow.
            ventana.estado.recargandoGrupos = True
            Try
                ' The query computes the client count per group with a subquery, turns Activo into
                ' Sí or No text, and replaces a null description with an empty string.
                Dim dt = BaseDatos.ObtenerTabla(
                    "SELECT g.Id, g.Nombre AS Grupo, " &
                    "(SELECT COUNT(*) FROM Clientes c WHERE c.GrupoId=g.Id) AS Clientes, " &
                    "CASE WHEN g.Activo=1 THEN 'Sí' ELSE 'No' END AS Activo, " &
                    "ISNULL(g.Descripcion,'') AS [Descripción] " &
                    "FROM GruposClientes g ORDER BY g.Nombre")
                dgvGrupos.DataSource = dt
                ' Each column tweak is guarded by Contains, so a column missing from the result is
                ' skipped instead of throwing.
                If dgvGrupos.Columns.Contains("Id") Then dgvGrupos.Columns("Id").Visible = False
                If dgvGrupos.Columns.Contains("Clientes") Then
                    dgvGrupos.Columns("Clientes").FillWeight = 50
                    dgvGrupos.Columns("Clientes").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
                If dgvGrupos.Columns.Contains("Activo") Then dgvGrupos.Columns("Activo").FillWeight = 45
                If dgvGrupos.Columns.Contains("Grupo") Then dgvGrupos.Columns("Grupo").FillWeight = 120

                ' Intentar restaurar la selección guardada
                For Each fila As DataGridViewRow In dgvGrupos.Rows
                    ' For example, seleccionarId = 7 moves the current cell to the row whose Id is
                    ' 7. The Grupo cell is targeted because DataGridView does not allow the
                    ' current cell to be in the hidden Id column.
                    If seleccionarId > 0 AndAlso Convert.ToInt32(fila.Cells("Id").Value) = seleccionarId Then
                        dgvGrupos.CurrentCell = fila.Cells("Grupo")
                        Exit For
                    End If
                Next

                ' With no rows and no requested id, the grid is left with no current cell, so
                ' nothing stays selected.
                If seleccionarId <= 0 AndAlso dgvGrupos.Rows.Count = 0 Then
                    dgvGrupos.CurrentCell = Nothing
                End If
            Catch ex As Exception
                MessageBox.Show("No se pudieron cargar los grupos: " & ex.Message, "Grupos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            ' The flag must be cleared before cambiarGrupo runs, so later user clicks in the grid
            ' are handled again.
            ventana.estado.recargandoGrupos = False
            cambiarGrupo.Invoke()
        End Sub

        ''' <summary>Si hay cambios sin guardar en el grupo seleccionado, pregunta si se guardan.</summary>
        Friend Function ConfirmarCambios() As Boolean
            ' A return value of True means the caller may go ahead. Having no changes or no group
            ' needs no question.
            If Not ventana.estado.hayCambios OrElse ventana.estado.grupoSelId <= 0 Then
                Return True
            ElseIf MessageBox.Show("¿Guardar los cambios de clientes del grupo """ & ventana.estado.grupoNombre & """?", "Grupos", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                ' The save result is passed on, so a failed save stops the switch or the close.
                Return guardarCambios.Invoke()
            Else
                ' Choosing No clears only the flag. The ticks in seleccion stay until the next
                ' SeleccionarGrupo rebuilds them.
                ventana.estado.hayCambios = False
                Return True
            End If
        End Function

        Friend Sub ClbClientes_ItemCheck(sender As Object, e As ItemCheckEventArgs)
            ' Checks made by MostrarClientes while it fills the list are not user edits.
            If ventana.estado.recargando Then Exit Sub
            Dim item As ItemClienteGrupo = TryCast(clbClientes.Items(e.Index), ItemClienteGrupo)
            If item Is Nothing Then Exit Sub
            ' ItemCheck is raised before the box changes state, so the new state comes from
            ' e.NewValue rather than from the control.
            ventana.estado.seleccion(item.Id) = (e.NewValue = CheckState.Checked)
            ventana.estado.hayCambios = True
            ' The count covers the whole seleccion, including ticked clients hidden by the filter.
            ' The label always ends with "sin guardar" because hayCambios was just set.
            Dim total As Integer = 0
            For Each kv As KeyValuePair(Of Integer, Boolean) In ventana.estado.seleccion
                If kv.Value Then
                    total += 1
                End If
            Next
            lblContador.Text = total.ToString() & " cliente(s) tildados  ·  sin guardar"
        End Sub

        Friend Sub TxtFiltro_TextChanged(sender As Object, e As EventArgs)
            refrescarClientes.Invoke()
        End Sub

        Friend Sub ChkSoloTildados_CheckedChanged(sender As Object, e As EventArgs)
            refrescarClientes.Invoke()
        End Sub

        Friend Sub DgvGrupos_SelectionChanged(sender As Object, e As EventArgs)
            ' The handler fires after the grid has already moved, so a False confirmation moves
            ' the grid back to the previous group and keeps its pending ticks.
            If Not ventana.estado.recargandoGrupos AndAlso grupoSeleccionadoId.Invoke() <> ventana.estado.grupoSelId Then
                If Not confirmarSalida.Invoke() Then
                    ' The revert is deferred with BeginInvoke until the grid has finished its own
                    ' selection change. The flag is raised during the revert so that moving back
                    ' does not re-enter this handler.
                    dgvGrupos.BeginInvoke(New Action(Sub()
                                                         ventana.estado.recargandoGrupos = True
                                                         For Each fila As DataGridViewRow In dgvGrupos.Rows
                                                             If Convert.ToInt32(fila.Cells("Id").Value) = ventana.estado.grupoSelId Then
                                                                 dgvGrupos.CurrentCell = fila.Cells("Grupo")
                                                                 Exit For
                                                             End If
                                                         Next
                                                         ventana.estado.recargandoGrupos = False
                                                     End Sub))
                    Exit Sub
                End If
                ' Clients are reloaded from the database before the group switch, so the new
                ' group's ticks reflect what is saved.
                recargarClientes.Invoke()
                cambiarGrupo.Invoke()
            End If
        End Sub

        Friend Sub BtnGuardarClientes_Click(sender As Object, e As EventArgs)
            If ventana.estado.grupoSelId > 0 Then
                ' The id is captured before saving, so the same group is selected again after
                ' recargarGrupos rebinds the grid.
                Dim idActual As Integer = ventana.estado.grupoSelId
                If guardarCambios.Invoke() Then
                    recargarClientes.Invoke()
                    recargarGrupos.Invoke(idActual)
                    ' Appended after the reloads, whose counter refresh has already rewritten the
                    ' label text.
                    lblContador.Text = lblContador.Text & "  ·  guardado"
                End If
            End If
        End Sub

        Friend Sub BtnNuevoGrupo_Click(sender As Object, e As EventArgs)
            ' Leaving is confirmed first, so unsaved ticks are saved or discarded before the
            ' editor opens.
            If confirmarSalida.Invoke() Then
                Dim idNuevo As Integer = ventana.estado.formPrincipal.EditarGrupoClientes(ventana.dialogo, 0)
                ' A result of 0 or less is treated as no new group, and nothing is reloaded.
                If idNuevo > 0 Then
                    recargarClientes.Invoke()
                    recargarGrupos.Invoke(idNuevo)
                End If
            End If
        End Sub

        ''' <summary>Modificar: requiere grupo seleccionado.</summary>
        Friend Sub ModificarGrupo()
            ' The id is read from the grid, not from estado. Double-click and the button both come
            ' here through the modificar delegate.
            Dim idActual As Integer = grupoSeleccionadoId.Invoke()
            If idActual <= 0 Then
                MessageBox.Show("Elegí un grupo de la lista.", "Grupos", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' Because of AndAlso, the group editor opens only if confirmarSalida returns True.
            If confirmarSalida.Invoke() AndAlso ventana.estado.formPrincipal.EditarGrupoClientes(ventana.dialogo, idActual) > 0 Then
                recargarClientes.Invoke()
                recargarGrupos.Invoke(idActual)
            End If
        End Sub

        Friend Sub BtnModificarGrupo_Click(sender As Object, e As EventArgs)
            modificar.Invoke()
        End Sub

        Friend Sub DgvGrupos_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
            ' A RowIndex of -1 is the column header row, so double-clicking a header does not open
            ' the editor.
            If e.RowIndex >= 0 Then
                modificar.Invoke()
            End If
        End Sub

        ''' <summary>Elimina el grupo seleccionado. Requiere grupo seleccionado y <b>sin clientes
        ''' asignados</b> (si tiene, avisa que hay que pasarlos a otro grupo o destildarlos).
        ''' Pide confirmación.</summary>
        Friend Sub BtnEliminarGrupo_Click(sender As Object, e As EventArgs)
            Dim idActual As Integer = grupoSeleccionadoId.Invoke()
            If idActual <= 0 Then
                MessageBox.Show("Elegí un grupo de la lista.", "Grupos", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            Dim nombre As String = Convert.ToString(dgvGrupos.CurrentRow.Cells("Grupo").Value)

            ' Contar clientes asignados a este grupo
            Dim cantClientes As Integer = 0
            Try
                ' The count is queried fresh from the database rather than read from the grid's
                ' Clientes column, so it reflects saved data at this moment.
                cantClientes = Convert.ToInt32(BaseDatos.ObtenerValor(
                    "SELECT COUNT(*) FROM Clientes WHERE GrupoId=@Id",
                    BaseDatos.Param("@Id", idActual)))
            Catch ex As Exception
                MessageBox.Show("No se pudo verificar el grupo: " & ex.Message, "Grupos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End Try

            ' For example, a group with 2 clients shows the warning with "tiene 2 cliente(s)" and
            ' is not deleted.
            If cantClientes > 0 Then
                MessageBox.Show("No se puede eliminar el grupo """ & nombre & """ porque tiene " & cantClientes.ToString() & " cliente(s)." & vbCrLf & vbCrLf &
                                "Destildá sus clientes (o pasalos a otro grupo), guardá, y después eliminalo." & vbCrLf &
                                "Si solo querés dejar de usarlo, podés Modificarlo y destildar ""Activo"".",
                                "Grupos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            If MessageBox.Show("¿Eliminar el grupo """ & nombre & """?",
                               "Grupos", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                Try
                    BaseDatos.EjecutarSQL("DELETE FROM GruposClientes WHERE Id=@Id", BaseDatos.Param("@Id", idActual))
                Catch ex As Exception
                    MessageBox.Show("No se pudo eliminar: " & ex.Message, "Grupos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
                ' Pending ticks belonged to the deleted group, so the flag is cleared before the
                ' reload to avoid a save prompt.
                ventana.estado.hayCambios = False
                recargarClientes.Invoke()
                ' An id of 0 asks CargarGrupos not to select any row again.
                recargarGrupos.Invoke(0)
            End If
        End Sub

        Friend Sub Dialogo_FormClosing(sender As Object, e As FormClosingEventArgs)
            If Not confirmarSalida.Invoke() Then
                ' Cancelling the close keeps the dialog open when the user's save fails.
                e.Cancel = True
            End If
        End Sub
    End Class

    ''' <summary>Estado compartido del editor de grupos de clientes.</summary>
    Partial Friend NotInheritable Class EstadoGruposClientes
        ''' <summary>ID del grupo seleccionado en el editor (0 = ninguno).</summary>
        Public grupoSelId As Integer
        ''' <summary>Dueño de la selección de clientes del grupo: tildado/destildado por id.</summary>
        Public seleccion As Dictionary(Of Integer, Boolean)
        ''' <summary>Hay cambios sin guardar en la designación de clientes (grupo seleccionado).</summary>
        Public hayCambios As Boolean
        ''' <summary>Cargando la designación — ignorar eventos de los checkboxes.</summary>
        Public recargando As Boolean
        ''' <summary>Nombre del grupo seleccionado (para títulos y reconfirmaciones).</summary>
        Public grupoNombre As String
        ''' <summary>Cargando la lista de grupos (no disparar flujos).</summary>
        Public recargandoGrupos As Boolean
        ''' <summary>
        ''' Used to call EditarGrupoClientes on the main form when creating or modifying a group.
        ''' </summary>
        Public formPrincipal As frmPrincipal
        ''' <summary>Clientes activos con su grupo actual (los carga RecargarClientes).</summary>
        Public todosClientes As New List(Of ItemClienteGrupo)

        Public Sub New(otro As EstadoGruposClientes)
            If otro IsNot Nothing Then
                grupoSelId = otro.grupoSelId
                seleccion = otro.seleccion
                hayCambios = otro.hayCambios
                recargando = otro.recargando
                todosClientes = otro.todosClientes
                grupoNombre = otro.grupoNombre
                recargandoGrupos = otro.recargandoGrupos
            End If
        End Sub

        ''' <summary>Carga los clientes activos con su grupo actual.</summary>
        Friend Sub RecargarClientes()
            ' The list is emptied first, so if the query fails the editor works with no clients
            ' instead of stale ones.
            todosClientes.Clear()
            Try
                ' The LEFT JOIN keeps active clients that have no group, and ISNULL turns their
                ' GrupoId into 0 and their group name into an empty string.
                Dim dt = BaseDatos.ObtenerTabla(
                    "SELECT c.Id, c.Apellido, c.Nombre, ISNULL(c.GrupoId,0) AS GrupoId, " &
                    "ISNULL(g.Nombre,'') AS GrupoNombre " &
                    "FROM Clientes c LEFT JOIN GruposClientes g ON g.Id=c.GrupoId " &
                    "WHERE c.Activo=1 ORDER BY c.Apellido, c.Nombre")
                For Each d As DataRow In dt.Rows
                    ' The display text is "Apellido, Nombre" with commas and spaces trimmed at the
                    ' ends. For example, Apellido "García" with an empty Nombre gives "García".
                    todosClientes.Add(New ItemClienteGrupo With {
                        .Id = Convert.ToInt32(d("Id")),
                        .Texto = (Convert.ToString(d("Apellido")).Trim() & ", " & Convert.ToString(d("Nombre")).Trim()).Trim(","c, " "c),
                        .GrupoId = Convert.ToInt32(d("GrupoId")),
                        .GrupoNombre = Convert.ToString(d("GrupoNombre")).Trim()
                    })
                Next
            Catch ex As Exception
                MessageBox.Show("No se pudieron cargar los clientes: " & ex.Message, "Grupos", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>Guarda la designación de clientes del grupo seleccionado (GrupoId de cada cliente).</summary>
        Friend Function GuardarClientes() As Boolean
            ' With no group selected there is nothing to write, and True lets the caller continue.
            If grupoSelId <= 0 Then
                Return True
            End If
            Try
                ' Only differences are written. A ticked client in another group is moved to this
                ' one. An unticked client currently in this group gets GrupoId NULL. Clients in
                ' other groups that are not ticked are left alone.
                For Each c As ItemClienteGrupo In todosClientes
                    Dim tildado As Boolean = seleccion.ContainsKey(c.Id) AndAlso seleccion(c.Id)
                    If tildado AndAlso c.GrupoId <> grupoSelId Then
                        BaseDatos.EjecutarSQL("UPDATE Clientes SET GrupoId=@G WHERE Id=@Id", BaseDatos.Param("@G", grupoSelId), BaseDatos.Param("@Id", c.Id))
                    ElseIf Not tildado AndAlso c.GrupoId = grupoSelId Then
                        BaseDatos.EjecutarSQL("UPDATE Clientes SET GrupoId=NULL WHERE Id=@Id", BaseDatos.Param("@Id", c.Id))
                    End If
                Next
            Catch ex As Exception
                MessageBox.Show("No se pudieron guardar los clientes del grupo: " & ex.Message, "Grupos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
            hayCambios = False
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Holds the dialog form and the shared editor state used by EditorGruposClientes.
    ''' </summary>
    Friend NotInheritable Class VentanaGruposClientes
        Public dialogo As Form
        Public estado As EstadoGruposClientes

        Public Sub New(otro As VentanaGruposClientes)
            If otro IsNot Nothing Then
                dialogo = otro.dialogo
            End If
        End Sub

        Friend Sub BtnCerrar_Click(sender As Object, e As EventArgs)
            dialogo.Close()
        End Sub
    End Class

#End Region

#Region "Monto de pago"

    ''' <summary>
    ''' Keeps the amount control, the balance label and the amount owed for the payment dialog.
    ''' </summary>
    Friend NotInheritable Class EdicionMontoPago
        Public nudMonto As NumericUpDown
        Public lblSaldo As Label
        Public actualizarSaldo As Action(Of Decimal)
        Public datos As DatosPago

        Public Sub New(otro As EdicionMontoPago)
            If otro IsNot Nothing Then
                nudMonto = otro.nudMonto
                lblSaldo = otro.lblSaldo
                actualizarSaldo = otro.actualizarSaldo
            End If
        End Sub

        Friend Sub BtnMontoTotal_Click(sender As Object, e As EventArgs)
            ' The amount is clamped to Maximum because setting NumericUpDown.Value above it
            ' throws. For example, owing 1500 with Maximum 1000 sets 1000.
            nudMonto.Value = Math.Min(datos.montoAdeudado, nudMonto.Maximum)
        End Sub

        ''' <summary>Muestra lo que queda debiendo o a favor según el monto ingresado.</summary>
        Friend Sub MostrarSaldo(montoAct As Decimal)
            ' Differences within half a cent either way count as paid up. For example, owing 100
            ' and paying 99.999 leaves 0.001, which shows "Queda al día ✓".
            Dim saldo As Decimal = datos.montoAdeudado - montoAct
            If saldo > 0.005D Then
                lblSaldo.Text = "Le queda debiendo: $ " & saldo.ToString("N2")
                lblSaldo.ForeColor = datos.colorDeuda
                Exit Sub
            End If
            If saldo < -0.005D Then
                lblSaldo.Text = "Le queda saldo a favor: $ " & Math.Abs(saldo).ToString("N2")
                lblSaldo.ForeColor = datos.colorOk
                Exit Sub
            End If
            lblSaldo.Text = "Queda al día ✓"
            lblSaldo.ForeColor = datos.colorOk
        End Sub

        Friend Sub NudMonto_ValueChanged(sender As Object, e As EventArgs)
            ' Runs when the control commits a new Value.
            actualizarSaldo.Invoke(nudMonto.Value)
        End Sub

        Friend Sub NudMonto_KeyUp(sender As Object, e As KeyEventArgs)
            ' NumericUpDown.Value updates only once the text is validated, so the amount as typed
            ' so far is read with MontoTecleado to keep the balance live while typing.
            actualizarSaldo.Invoke(MontoTecleado(nudMonto))
        End Sub

        Friend Sub NudMonto_Enter(sender As Object, e As EventArgs)
            nudMonto.Focus()
            ' The whole text is selected, so typing replaces the amount instead of being added to
            ' it.
            nudMonto.Select(0, nudMonto.Text.Length)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the amount owed and the two colors MostrarSaldo uses for debt and for paid or in
    ''' credit.
    ''' </summary>
    Friend NotInheritable Class DatosPago
        Public montoAdeudado As Decimal
        Public colorDeuda As Color
        Public colorOk As Color

        Public Sub New(otro As DatosPago)
            If otro IsNot Nothing Then
                montoAdeudado = otro.montoAdeudado
                colorDeuda = otro.colorDeuda
                colorOk = otro.colorOk
            End If
        End Sub
    End Class

    Friend NotInheritable Class EstiloEtiquetas
        Public colorTexto As Color

        ''' <summary>
        ''' AutoSize is off with a fixed 52 by 26 size, so labels line up in columns. Longer text is
        ''' clipped.
        ''' </summary>
        Friend Function CrearEtiqueta(texto As String) As Label
            Return New Label() With {
                .Text = texto,
                .AutoSize = False,
                .Size = New Size(52, 26),
                .TextAlign = ContentAlignment.MiddleLeft,
                .ForeColor = colorTexto,
                .Margin = New Padding(6, 4, 0, 0)
            }
        End Function
    End Class

#End Region

#Region "Detalle de ingreso"

    ''' <summary>
    ''' Passes the income grid to the main form's print and export methods. For example, ingresoId
    ''' 15 gives the title "Ingreso #15".
    ''' </summary>
    Friend NotInheritable Class DetalleIngreso
        Public dgvIngreso As DataGridView
        Public ingresoId As Integer
        Public formPrincipal As frmPrincipal

        Public Sub New(otro As DetalleIngreso)
            If otro IsNot Nothing Then
                dgvIngreso = otro.dgvIngreso
                ingresoId = otro.ingresoId
            End If
        End Sub

        Friend Sub BtnImprimir_Click(sender As Object, e As EventArgs)
            formPrincipal.ImprimirDataGridView(dgvIngreso, "Ingreso #" & ingresoId, "")
        End Sub

        Friend Sub BtnExportar_Click(sender As Object, e As EventArgs)
            formPrincipal.ExportarDataGridView(dgvIngreso, "Ingreso " & ingresoId)
        End Sub
    End Class

#End Region

#Region "Búsqueda de productos"

    Friend NotInheritable Class BusquedaProductos
        ''' <summary>
        ''' One shared font is reused for every out-of-stock cell instead of creating a new Font for
        ''' each row.
        ''' </summary>
        Private Shared ReadOnly fuenteSinStock As New Font("Segoe UI Semibold", 9)
        Public cmbCampos As ComboBox
        Public dgvResultados As DataGridView
        Public txtBuscar As TextBox
        Public campoBuscado As Func(Of String)
        Public lblInfo As Label
        Public buscar As Action
        Public elegir As Action
        Public ventana As VentanaBuscarProducto

        Public Sub New(otro As BusquedaProductos)
            If otro IsNot Nothing Then
                cmbCampos = otro.cmbCampos
                dgvResultados = otro.dgvResultados
                txtBuscar = otro.txtBuscar
                campoBuscado = otro.campoBuscado
                lblInfo = otro.lblInfo
                buscar = otro.buscar
                elegir = otro.elegir
            End If
        End Sub

        Friend Function ObtenerCampoBuscado() As String
            Select Case cmbCampos.Text
                Case "Todos los campos"
                    Return "Todos"
                Case "Código"
                    Return "Codigo"
                Case Else
                    Return cmbCampos.Text
            End Select
        End Function

        Friend Sub BuscarProductos()
            ' Each search replaces the DataSource, so the column settings and colors below are
            ' applied again every time.
            dgvResultados.DataSource = ventana.resultado.formPrincipal.BuscarProductosParaProducto(txtBuscar.Text.Trim(), campoBuscado.Invoke())

            If dgvResultados.Columns.Contains("Id") Then dgvResultados.Columns("Id").Visible = False
            If dgvResultados.Columns.Contains("Producto") Then dgvResultados.Columns("Producto").FillWeight = 240
            If dgvResultados.Columns.Contains("Raza") Then dgvResultados.Columns("Raza").FillWeight = 90
            If dgvResultados.Columns.Contains("Codigo") Then dgvResultados.Columns("Codigo").FillWeight = 75
            If dgvResultados.Columns.Contains("Rubro") Then dgvResultados.Columns("Rubro").FillWeight = 100
            If dgvResultados.Columns.Contains("Proveedor") Then dgvResultados.Columns("Proveedor").FillWeight = 110
            If dgvResultados.Columns.Contains("Stock") Then
                dgvResultados.Columns("Stock").FillWeight = 55
                dgvResultados.Columns("Stock").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            End If

            ' Resaltado de stock en la tabla de búsqueda
            For Each fila As DataGridViewRow In dgvResultados.Rows
                ' Without a Stock column there is nothing to color, so the loop ends on its first
                ' row.
                If Not dgvResultados.Columns.Contains("Stock") Then Exit For
                Dim stock As Integer
                ' Stock values that are empty or not numeric leave the cell unstyled.
                If Integer.TryParse(Convert.ToString(fila.Cells("Stock").Value), stock) Then
                    ' Zero stock is shown in red with a bold font, 1 to 3 in yellow, and more than
                    ' 3 in green. A negative stock falls into the yellow band because it is 3 or
                    ' less.
                    If stock = 0 Then
                        fila.Cells("Stock").Style.BackColor = Color.FromArgb(255, 228, 228)
                        fila.Cells("Stock").Style.ForeColor = Color.FromArgb(185, 28, 28)
                        fila.Cells("Stock").Style.Font = fuenteSinStock
                    ElseIf stock <= 3 Then
                        fila.Cells("Stock").Style.BackColor = Color.FromArgb(255, 247, 205)
                        fila.Cells("Stock").Style.ForeColor = Color.FromArgb(120, 88, 0)
                    Else
                        fila.Cells("Stock").Style.BackColor = Color.FromArgb(220, 252, 231)
                        fila.Cells("Stock").Style.ForeColor = Color.FromArgb(22, 101, 52)
                    End If
                End If
            Next

            ' Mostrar resultado
            Dim totalProductos As Integer = dgvResultados.Rows.Count
            ' For example, 1 row gives "1 producto", while 0 or 5 rows give "0 productos" and "5
            ' productos".
            lblInfo.Text = totalProductos & If(totalProductos = 1, " producto", " productos")
        End Sub

        Friend Sub ElegirProducto()
            ' Without a current row or an Id column nothing happens, and the dialog stays open.
            If dgvResultados.CurrentRow IsNot Nothing AndAlso dgvResultados.Columns.Contains("Id") Then
                ventana.resultado.productoId = Convert.ToInt32(dgvResultados.CurrentRow.Cells("Id").Value)
                ' The caller learns the outcome from the dialog's OK result and reads
                ' resultado.productoId.
                ventana.dialogo.DialogResult = Windows.Forms.DialogResult.OK
                ventana.dialogo.Close()
            End If
        End Sub

        Friend Sub TxtBuscar_TextChanged(sender As Object, e As EventArgs)
            buscar.Invoke()
        End Sub

        Friend Sub BtnLimpiar_Click(sender As Object, e As EventArgs)
            txtBuscar.Clear()
            buscar.Invoke()
        End Sub

        Friend Sub DgvResultados_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
            If e.RowIndex >= 0 Then
                elegir.Invoke()
            End If
        End Sub

        Friend Sub DgvResultados_KeyDown(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.Enter Then
                ' Marking the key as handled stops the grid from moving to the next row on Enter,
                ' so the row under the cursor is the one chosen.
                e.Handled = True
                elegir.Invoke()
            End If
        End Sub

        Friend Sub BtnElegir_Click(sender As Object, e As EventArgs)
            elegir.Invoke()
        End Sub
    End Class

    ''' <summary>
    ''' Carries the chosen product id back to the caller, together with the main form used to run
    ''' the search.
    ''' </summary>
    Friend NotInheritable Class SeleccionProducto
        Public productoId As Integer
        Public formPrincipal As frmPrincipal

        Public Sub New(otro As SeleccionProducto)
            If otro IsNot Nothing Then
                productoId = otro.productoId
            End If
        End Sub
    End Class

    Friend NotInheritable Class VentanaBuscarProducto
        Public dialogo As Form
        Public resultado As SeleccionProducto

        Public Sub New(otro As VentanaBuscarProducto)
            If otro IsNot Nothing Then
                dialogo = otro.dialogo
            End If
        End Sub

        Friend Sub BtnCancelar_Click(sender As Object, e As EventArgs)
            ' A Cancel result tells the caller that no product was chosen.
            dialogo.DialogResult = Windows.Forms.DialogResult.Cancel
            dialogo.Close()
        End Sub
    End Class

#End Region

#Region "Selector de lista"

    Partial Friend NotInheritable Class SelectorLista
        ''' <summary>
        ''' Keeps the controls and delegates of a list picker: a search box, a filter combo, a
        ''' result list, and the actions to refresh the list and to accept a choice.
        ''' </summary>
        Public txtBuscar As TextBox
        Public cmbFiltro As ComboBox
        Public lstResultados As ListBox
        Public actualizar As Action
        Public aceptar As Action
        Public contexto As ContextoSelectorLista

        Public Sub New(otro As SelectorLista)
            If otro IsNot Nothing Then
                txtBuscar = otro.txtBuscar
                cmbFiltro = otro.cmbFiltro
                lstResultados = otro.lstResultados
                actualizar = otro.actualizar
                aceptar = otro.aceptar
            End If
        End Sub
    End Class

#End Region

    ''' <summary>Contexto de SelectorLista (solo se guarda, no se lee).</summary>
    Friend NotInheritable Class ContextoSelectorLista
    End Class

End Class
