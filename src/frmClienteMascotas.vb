' Edits one customer record at the top of the window and lists that customer's active pets
' underneath. The constructor builds the controls, loads the customer when an id is given, and
' then enables or disables the pet buttons depending on whether an id exists. Saving either
' updates or inserts the Clientes row; after an insert, the new id is stored in _clienteId, which
' unlocks the pet commands and the pet grid. New and edited pets go through a modal frmMascotaEdit
' dialog, and deleting a pet only sets Activa to 0. Both paths reload the grid, and each reload
' reselects the pet passed in as mascotaSel when it is still listed.
Imports System.Data.SQLite

''' <summary>
''' Ventana unificada de cliente con sus mascotas (sin pestañas).
''' Arriba los datos del cliente y abajo el historial de mascotas:
''' se pueden agregar, editar y eliminar mascotas sin cambiar de ventana.
''' </summary>
Public Class frmClienteMascotas

    ''' <summary>
    ''' Nothing means a customer not yet saved; every pet operation checks this and returns early
    ''' while it is empty.
    ''' </summary>
    Private _clienteId As Integer?
    ''' <summary>
    ''' Never cleared, so every grid reload, including those after editing or deleting, tries to
    ''' reselect this pet again.
    ''' </summary>
    Private _mascotaSel As Integer?

    Private ReadOnly cAzulOsc As Color = Color.FromArgb(8, 37, 67)

    ''' <summary>
    ''' Passing Nothing for clienteId opens a blank form for a new customer; mascotaSel only matters
    ''' when a customer id is also given, because pets load only for an existing customer.
    ''' </summary>
    Public Sub New(clienteId As Integer?, Optional mascotaSel As Integer? = Nothing)
        _clienteId = clienteId
        _mascotaSel = mascotaSel

        Text = If(clienteId.HasValue, "Cliente y mascotas", "Nuevo cliente")
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(860, 640)
        MinimumSize = New Size(720, 540)
        BackColor = Color.White
        Font = New Font("Segoe UI", 9.5!)
        ' Any exception from reading the executable's icon is ignored, leaving the default icon in
        ' place.
        Try
            Icon = Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try

        Controles.AdaptarPantalla(Me)
        ' Construir must run before CargarCliente and ActualizarEstadoMascotas, because those two
        ' write to the text boxes, buttons and hint label that Construir creates.
        Construir()
        If _clienteId.HasValue Then CargarCliente()
        ActualizarEstadoMascotas()
    End Sub

    ''' <summary>Layout principal: datos del cliente arriba, mascotas abajo.</summary>
    Private Sub Construir()
        Dim pTitulo As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = cAzulOsc}
        pTitulo.Controls.Add(New Label With {
        .Text = "Cliente y mascotas", .Dock = DockStyle.Fill, .ForeColor = Color.White,
        .Font = New Font("Segoe UI Semibold", 13, FontStyle.Bold),
        .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(16, 0, 0, 0)})

        ' --- datos del cliente ---
        Dim gb As New GroupBox With {.Text = "Datos del cliente", .Dock = DockStyle.Top, .Height = 250,
        .Padding = New Padding(12), .Font = New Font("Segoe UI", 9, FontStyle.Bold), .BackColor = Color.White}
        ' Four columns give two label/field pairs per row: 90-pixel label columns, with the two
        ' value columns splitting the remaining width 50/50. Five fixed 34-pixel rows hold nine
        ' fields plus the Activo checkbox.
        Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 5, .BackColor = Color.White}
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        For i As Integer = 0 To 4
            grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        Next

        txtApellido = New TextBox : txtNombre = New TextBox : txtDNI = New TextBox
        txtTel = New TextBox : txtWA = New TextBox : txtEmail = New TextBox
        txtDom = New TextBox : txtLoc = New TextBox
        txtObs = New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Height = 30}
        chkActivo = New CheckBox With {.Text = "Activo", .Checked = True, .AutoSize = True}

        Call Campo(grid, 0, 0, "Apellido", txtApellido)
        Call Campo(grid, 0, 1, "Nombre", txtNombre)
        Call Campo(grid, 1, 0, "DNI / CUIT", txtDNI)
        Call Campo(grid, 1, 1, "Teléfono", txtTel)
        Call Campo(grid, 2, 0, "WhatsApp", txtWA)
        Call Campo(grid, 2, 1, "Email", txtEmail)
        Call Campo(grid, 3, 0, "Domicilio", txtDom)
        Call Campo(grid, 3, 1, "Localidad", txtLoc)
        Call Campo(grid, 4, 0, "Observac.", txtObs)
        ' The checkbox takes the last value cell of row 4, beside Observac., which fills the left
        ' pair of that row.
        grid.Controls.Add(chkActivo, 3, 4)
        gb.Controls.Add(grid)

        Dim pGuardar As New Panel With {.Dock = DockStyle.Top, .Height = 44, .BackColor = Color.FromArgb(245, 248, 250), .Padding = New Padding(12, 7, 12, 7)}
        Dim btnGuardar As New Button With {.Text = "Guardar datos del cliente", .Dock = DockStyle.Left, .Width = 230,
        .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 9.5!)}
        btnGuardar.FlatAppearance.BorderSize = 0
        AddHandler btnGuardar.Click, AddressOf GuardarCliente
        pGuardar.Controls.Add(btnGuardar)

        ' --- mascotas ---
        Dim gm As New GroupBox With {.Text = "Mascotas del cliente", .Dock = DockStyle.Fill,
        .Padding = New Padding(12), .Font = New Font("Segoe UI", 9, FontStyle.Bold), .BackColor = Color.White}
        Dim pMF As New Panel With {.Dock = DockStyle.Top, .Height = 40, .BackColor = Color.White}
        btnNuevaM = New Button With {.Text = "Nueva mascota", .Location = New Point(0, 5), .Size = New Size(140, 30),
        .BackColor = Color.FromArgb(0, 120, 80), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnEditM = New Button With {.Text = "Editar", .Location = New Point(148, 5), .Size = New Size(90, 30), .FlatStyle = FlatStyle.Flat}
        btnElimM = New Button With {.Text = "Eliminar", .Location = New Point(244, 5), .Size = New Size(90, 30),
        .BackColor = Color.FromArgb(150, 50, 50), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        ' Nothing tells the editor to create a new pet; Edit passes the current row's id, which is
        ' itself Nothing when no row is current.
        AddHandler btnNuevaM.Click, Sub() EditarMascota(Nothing)
        AddHandler btnEditM.Click, Sub() EditarMascota(MascotaSeleccionada())
        AddHandler btnElimM.Click, AddressOf EliminarMascota
        lblMascHint = New Label With {.Text = "", .Location = New Point(344, 11), .AutoSize = True, .ForeColor = Color.FromArgb(150, 90, 30)}
        pMF.Controls.Add(btnNuevaM) : pMF.Controls.Add(btnEditM) : pMF.Controls.Add(btnElimM) : pMF.Controls.Add(lblMascHint)

        dgvMasc = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
        .ReadOnly = True, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None, .MultiSelect = False}
        dgvMasc.EnableHeadersVisualStyles = False
        dgvMasc.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(12, 43, 94)
        dgvMasc.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        ' A RowIndex of -1 is the header row, so double-clicking a column header does not open the
        ' editor.
        AddHandler dgvMasc.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then EditarMascota(MascotaSeleccionada())
        gm.Controls.Add(dgvMasc) : gm.Controls.Add(pMF)

        ' --- pie ---
        Dim pCerrar As New Panel With {.Dock = DockStyle.Bottom, .Height = 52, .BackColor = Color.FromArgb(245, 248, 250), .Padding = New Padding(14, 10, 14, 10)}
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Dock = DockStyle.Right, .Width = 120, .FlatStyle = FlatStyle.Flat}
        AddHandler btnCerrar.Click, Sub()
                                        DialogResult = DialogResult.OK
                                        Close()
                                    End Sub
        pCerrar.Controls.Add(btnCerrar)

        ' WinForms docks the last-added control first, so the Fill group is added first to take
        ' only the space that is left. The Top panels then stack title, customer data and save bar
        ' from the top down, and the footer sits at the bottom.
        Controls.Add(gm)
        Controls.Add(pGuardar)
        Controls.Add(gb)
        Controls.Add(pCerrar)
        Controls.Add(pTitulo)    ' se añade al final para quedar con Dock=Top
    End Sub

    Private Sub Campo(grid As TableLayoutPanel, fila As Integer, par As Integer, etiqueta As String, ctrl As Control)
        ' par picks the left (0) or right pair. For example, par 1 puts the label in column 2 and
        ' the control in column 3, and any non-zero value behaves like 1.
        Dim colLbl As Integer = If(par = 0, 0, 2), colVal As Integer = If(par = 0, 1, 3)
        grid.Controls.Add(New Label With {.Text = etiqueta, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(20, 45, 75), .Font = New Font("Segoe UI", 9)}, colLbl, fila)
        ' The 5-pixel top and bottom margins inside a 34-pixel row leave the control 24 pixels of
        ' height.
        ctrl.Dock = DockStyle.Fill : ctrl.Margin = New Padding(0, 5, 8, 5) : ctrl.Font = New Font("Segoe UI", 9)
        grid.Controls.Add(ctrl, colVal, fila)
    End Sub

    Private Sub CargarCliente()
        Dim dt As DataTable = BaseDatos.ObtenerTabla("SELECT * FROM Clientes WHERE Id=@Id", BaseDatos.Param("@Id", _clienteId.Value))
        ' If no row matches, the fields stay blank and the pet grid is not filled, but _clienteId
        ' keeps the id it was given.
        If dt.Rows.Count = 0 Then Exit Sub
        Dim r As DataRow = dt.Rows(0)
        ' Convert.ToString turns DBNull into an empty string, so null columns show as blank
        ' fields.
        txtApellido.Text = Convert.ToString(r("Apellido")) : txtNombre.Text = Convert.ToString(r("Nombre"))
        txtDNI.Text = Convert.ToString(r("DNI")) : txtTel.Text = Convert.ToString(r("Telefono"))
        txtWA.Text = Convert.ToString(r("WhatsApp")) : txtEmail.Text = Convert.ToString(r("Email"))
        txtDom.Text = Convert.ToString(r("Domicilio")) : txtLoc.Text = Convert.ToString(r("Localidad"))
        txtObs.Text = Convert.ToString(r("Observaciones"))
        ' A null Activo counts as active; otherwise any non-zero value checks the box. For
        ' example, 2 gives checked and 0 gives unchecked.
        chkActivo.Checked = (r("Activo") Is DBNull.Value OrElse Convert.ToInt32(r("Activo")) <> 0)
        CargarMascotas()
    End Sub

    Private Sub GuardarCliente(sender As Object, e As EventArgs)
        ' Only Apellido and Nombre are required, and whitespace alone counts as empty; every value
        ' is trimmed before it is written.
        If txtApellido.Text.Trim = "" OrElse txtNombre.Text.Trim = "" Then
            MessageBox.Show("Apellido y Nombre son obligatorios.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation) : Exit Sub
        End If
        Try
            If _clienteId.HasValue Then
                BaseDatos.EjecutarSQL("UPDATE Clientes SET Apellido=@Ap,Nombre=@No,DNI=@DNI,Telefono=@Tel,WhatsApp=@WA,Email=@Em,Domicilio=@Do,Localidad=@Lo,Observaciones=@Ob,Activo=@Ac WHERE Id=@Id",
                 BaseDatos.Param("@Ap", txtApellido.Text.Trim), BaseDatos.Param("@No", txtNombre.Text.Trim), BaseDatos.Param("@DNI", txtDNI.Text.Trim), BaseDatos.Param("@Tel", txtTel.Text.Trim), BaseDatos.Param("@WA", txtWA.Text.Trim), BaseDatos.Param("@Em", txtEmail.Text.Trim), BaseDatos.Param("@Do", txtDom.Text.Trim), BaseDatos.Param("@Lo", txtLoc.Text.Trim), BaseDatos.Param("@Ob", txtObs.Text.Trim), BaseDatos.Param("@Ac", chkActivo.Checked), BaseDatos.Param("@Id", _clienteId.Value))
            Else
                Dim nid As Object = BaseDatos.ObtenerValor("INSERT INTO Clientes (Apellido,Nombre,DNI,Telefono,WhatsApp,Email,Domicilio,Localidad,Observaciones,Activo) VALUES (@Ap,@No,@DNI,@Tel,@WA,@Em,@Do,@Lo,@Ob,@Ac); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                 BaseDatos.Param("@Ap", txtApellido.Text.Trim), BaseDatos.Param("@No", txtNombre.Text.Trim), BaseDatos.Param("@DNI", txtDNI.Text.Trim), BaseDatos.Param("@Tel", txtTel.Text.Trim), BaseDatos.Param("@WA", txtWA.Text.Trim), BaseDatos.Param("@Em", txtEmail.Text.Trim), BaseDatos.Param("@Do", txtDom.Text.Trim), BaseDatos.Param("@Lo", txtLoc.Text.Trim), BaseDatos.Param("@Ob", txtObs.Text.Trim), BaseDatos.Param("@Ac", chkActivo.Checked))
                ' The returned id becomes the customer id, so a second save from the same form
                ' takes the UPDATE branch instead of inserting again.
                _clienteId = Convert.ToInt32(nid) : Text = "Cliente y mascotas"
            End If
            MessageBox.Show("Datos del cliente guardados.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The order matters: enabling the pet buttons needs the id set just above, and the
            ' grid then loads for that id, which is empty for a new customer.
            ActualizarEstadoMascotas() : CargarMascotas()
        Catch ex As Exception
            ' If the save fails, the entered data stays on the form and _clienteId is unchanged
            ' unless the insert already returned, so the user can retry.
            MessageBox.Show("No se pudo guardar el cliente: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ActualizarEstadoMascotas()
        ' The pet buttons are enabled only once a customer id exists; until then the hint explains
        ' why they are disabled.
        Dim ok As Boolean = _clienteId.HasValue
        btnNuevaM.Enabled = ok : btnEditM.Enabled = ok : btnElimM.Enabled = ok
        lblMascHint.Text = If(ok, "", "Guardá primero los datos del cliente para agregar mascotas.")
    End Sub

    Private Sub CargarMascotas()
        If Not _clienteId.HasValue Then Exit Sub
        Try
            ' Lists only active pets (Activa=1), sorted by name. The species name comes from a
            ' subquery and becomes an empty string when it is missing, and the aliases become the
            ' grid headers, such as "Peso kg".
            Dim dt As DataTable = BaseDatos.ObtenerTabla(
            "SELECT m.Id, m.Nombre, ISNULL((SELECT Nombre FROM Especies WHERE Id=m.EspecieId),'') AS Especie, ISNULL(m.Sexo,'') AS Sexo, ISNULL(m.Color,'') AS Color, m.PesoKg AS [Peso kg] " &
            "FROM Mascotas m WHERE m.ClienteId=@c AND m.Activa=1 ORDER BY m.Nombre", BaseDatos.Param("@c", _clienteId.Value))
            ' Binding a new table regenerates the columns, so hiding Id and setting the column
            ' width must be reapplied on every reload.
            dgvMasc.DataSource = dt
            ' Id stays in the data but hidden, because MascotaSeleccionada and the reselect loop
            ' below both read it.
            If dgvMasc.Columns.Contains("Id") Then dgvMasc.Columns("Id").Visible = False
            ' A FillWeight of 160 against the default of 100 gives the Nombre column a larger
            ' share of the fill width.
            If dgvMasc.Columns.Contains("Nombre") Then dgvMasc.Columns("Nombre").FillWeight = 160
            ' si se pidió resaltar una mascota de arranque, la selecciona (y la trae a la vista)
            If _mascotaSel.HasValue AndAlso dgvMasc.Columns.Contains("Id") Then
                ' Linear scan over the rows; the first row whose Id matches is selected and the
                ' loop stops.
                For Each r As DataGridViewRow In dgvMasc.Rows
                    Dim vid As Object = r.Cells("Id").Value
                    If vid IsNot Nothing AndAlso Not IsDBNull(vid) AndAlso Convert.ToInt32(vid) = _mascotaSel.Value Then
                        ' Clearing the selection first leaves only the requested row highlighted.
                        ' Setting CurrentCell makes it the CurrentRow, which Edit and Delete read.
                        dgvMasc.ClearSelection()
                        r.Selected = True
                        If dgvMasc.Columns.Contains("Nombre") Then dgvMasc.CurrentCell = r.Cells("Nombre")
                        ' Any exception from scrolling is ignored, so the selection still stands.
                        Try
                            dgvMasc.FirstDisplayedScrollingRowIndex = r.Index
                        Catch
                        End Try
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar las mascotas: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the hidden Id of the current row, or Nothing when there is no current row, no Id
    ''' column, or a null id.
    ''' </summary>
    Private Function MascotaSeleccionada() As Integer?
        If dgvMasc.CurrentRow Is Nothing OrElse Not dgvMasc.Columns.Contains("Id") Then Return Nothing
        Dim v As Object = dgvMasc.CurrentRow.Cells("Id").Value
        If v Is Nothing OrElse v Is DBNull.Value Then Return Nothing
        Return Convert.ToInt32(v)
    End Function

    Private Sub EditarMascota(mascotaId As Integer?)
        If Not _clienteId.HasValue Then Exit Sub
        ' The Using block disposes the dialog; the grid reloads only when the dialog returns OK,
        ' so cancelling leaves it unchanged.
        Using frm As New frmMascotaEdit(mascotaId, _clienteId.Value)
            If frm.ShowDialog(Me) = DialogResult.OK Then CargarMascotas()
        End Using
    End Sub

    Private Sub EliminarMascota(sender As Object, e As EventArgs)
        Dim mid As Integer? = MascotaSeleccionada()
        ' Checking for a missing selection guards the Delete button, which is enabled even when
        ' the grid is empty.
        If Not mid.HasValue Then MessageBox.Show("Seleccioná una mascota.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Exit Sub
        If MessageBox.Show("¿Dar de baja la mascota seleccionada?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Try
                ' This is a soft delete: the record stays in Mascotas but drops out of the grid,
                ' because CargarMascotas lists only rows with Activa=1.
                BaseDatos.EjecutarSQL("UPDATE Mascotas SET Activa=0 WHERE Id=@Id", BaseDatos.Param("@Id", mid.Value))
                CargarMascotas()
            Catch ex As Exception
                MessageBox.Show("No se pudo eliminar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

End Class
