' Adds customer-group management to the main form: a small modal editor that creates or updates
' one GruposClientes row, and a larger modal window that lists groups and lets the user tick the
' customers that belong to the selected group. AdministrarGruposClientes builds the controls and
' stores them in an EstadoGrupos instance. GuiGruposClientes then binds them to an
' EditorGruposClientes through delegates and event handlers, and loads the customer list. The
' caller must invoke SeleccionarGrupo to load the groups before showing the window. Group saves
' are written to Auditoria through RegistrarAccion, and the Clientes tab is reloaded by CargarTodo
' once the management window closes.
Imports System.Data.SQLite


Partial Public Class frmPrincipal
    Inherits Form

#Region "Grupos de clientes"

    ' Abre el alta/edición de un grupo (owner = la ventana que lo llama). Devuelve el Id
    ' guardado o 0 si canceló.
    Private Function EditarGrupoClientes(owner As Windows.Forms.IWin32Window, id As Integer) As Integer
        ' Defaults for a new group are an empty name and description and Activo ticked; they are
        ' overwritten only when an existing row is read.
        Dim nombre As String = ""
        Dim descripcion As String = ""
        Dim activo As Boolean = True
        ' Only a positive Id reads the current row; zero or below means a new group.
        If id > 0 Then
            Try
                Dim dt As DataTable = BaseDatos.ObtenerTabla("SELECT Nombre, ISNULL(Descripcion,'') AS Descripcion, Activo FROM GruposClientes WHERE Id=@Id", New SQLiteParameter() {BaseDatos.Param("@Id", id)})
                ' A missing row returns 0 without a message, the same value a cancel returns, so
                ' the caller cannot tell the two apart.
                If dt.Rows.Count = 0 Then Return 0
                nombre = Convert.ToString(dt.Rows(0)("Nombre"))
                descripcion = Convert.ToString(dt.Rows(0)("Descripcion"))
                activo = Convert.ToBoolean(dt.Rows(0)("Activo"))
            Catch ex As Exception
                ' A read error is shown and also returns 0, so no dialog opens for a group that
                ' could not be loaded.
                MessageBox.Show("No se pudo leer el grupo: " & ex.Message, "Grupos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return 0
            End Try
        End If

        ' The form is built in code and disposed by Using after ShowDialog returns; the click
        ' lambda below captures tnombre, tdesc, cactivo and idGuardado from this scope.
        Using frm As New Windows.Forms.Form()
            frm.Text = If(id > 0, "Modificar grupo", "Nuevo grupo")
            frm.ShowIcon = False
            frm.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
            frm.StartPosition = FormStartPosition.CenterParent
            frm.MaximizeBox = False
            frm.MinimizeBox = False
            frm.ClientSize = New Size(420, 262)
            frm.BackColor = Color.White
            frm.Font = New Font("Segoe UI", 9.5F)

            Dim header As New Panel() With {.Location = New Point(0, 0), .Size = New Size(420, 46), .BackColor = Color.FromArgb(8, 37, 67)}
            ' The header copies frm.Text, set above, so it reads "Modificar grupo" or "Nuevo
            ' grupo" to match the title bar.
            header.Controls.Add(New Label() With {.Text = "  " & frm.Text, .Dock = DockStyle.Fill, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI Semibold", 11.5F, FontStyle.Bold)})
            frm.Controls.Add(header)

            frm.Controls.Add(New Label() With {.Text = "Nombre del grupo", .Location = New Point(16, 58), .AutoSize = True, .ForeColor = Color.FromArgb(100, 116, 139)})
            ' Length is capped here only by MaxLength (60 for the name, 200 for the description);
            ' the save handler checks just that the trimmed name is not empty.
            Dim tnombre As New TextBox() With {.Location = New Point(16, 80), .Width = 388, .MaxLength = 60, .Text = nombre, .Font = New Font("Segoe UI", 10.5F)}
            frm.Controls.Add(tnombre)

            frm.Controls.Add(New Label() With {.Text = "Descripción (opcional)", .Location = New Point(16, 116), .AutoSize = True, .ForeColor = Color.FromArgb(100, 116, 139)})
            Dim tdesc As New TextBox() With {.Location = New Point(16, 138), .Width = 388, .MaxLength = 200, .Text = descripcion}
            frm.Controls.Add(tdesc)

            Dim cactivo As New CheckBox() With {.Text = "Activo", .Location = New Point(16, 174), .AutoSize = True, .Checked = activo}
            frm.Controls.Add(cactivo)

            Dim bGuardar As New Button() With {.Text = "Guardar", .Location = New Point(216, 212), .Width = 100, .Height = 34, .BackColor = Color.FromArgb(34, 150, 90), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold), .Cursor = Cursors.Hand}
            bGuardar.FlatAppearance.BorderSize = 0
            ' Cancel carries DialogResult.Cancel, so clicking it or pressing Esc (CancelButton)
            ' closes the dialog without running the save handler, and the function returns 0.
            Dim bCancelar As New Button() With {.Text = "Cancelar", .Location = New Point(324, 212), .Width = 80, .Height = 34, .BackColor = Color.White, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .DialogResult = DialogResult.Cancel}
            bCancelar.FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225)
            frm.Controls.Add(bGuardar)
            frm.Controls.Add(bCancelar)
            ' With AcceptButton set, Enter raises bGuardar.Click, so validation and saving run
            ' exactly as for a mouse click. Guardar has no DialogResult of its own; the handler
            ' sets OK only after a successful save.
            frm.AcceptButton = bGuardar
            frm.CancelButton = bCancelar

            ' Written by the click handler and read after ShowDialog only when the result is OK.
            Dim idGuardado As Integer = 0
            AddHandler bGuardar.Click, Sub()
                                           ' Example: "  Perros " is saved as "Perros"; a name of
                                           ' only spaces trims to an empty string and is rejected.
                                           Dim n As String = tnombre.Text.Trim
                                           If n.Length = 0 Then
                                               MessageBox.Show("El nombre del grupo es obligatorio.", "Grupos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                               tnombre.Focus()
                                               ' Exit Sub leaves DialogResult at None, so the
                                               ' dialog stays open for correction.
                                               Exit Sub
                                           End If
                                           Try
                                               ' The branch follows the Id passed in, not the form:
                                               ' a positive Id always updates that row, otherwise a
                                               ' new row is inserted with BajaLogica 0.
                                               If id > 0 Then
                                                   BaseDatos.Ejecutar("UPDATE GruposClientes SET Nombre=@Nombre, Descripcion=@Descripcion, Activo=@Activo WHERE Id=@Id",
                                                       BaseDatos.Param("@Nombre", n), BaseDatos.Param("@Descripcion", tdesc.Text.Trim), BaseDatos.Param("@Activo", cactivo.Checked), BaseDatos.Param("@Id", id))
                                                   idGuardado = id
                                                   ' The audit call is inside the same Try, so if it
                                                   ' throws after the UPDATE succeeded the user sees
                                                   ' the save error and the dialog stays open.
                                                   RegistrarAccion("GruposClientes", id, "Modificó el grupo") 'bitácora
                                               Else
                                                   ' EjecutarInsertId gives the new row's Id, which is
                                                   ' both the function's result and the RegistroId
                                                   ' written to the audit row.
                                                   idGuardado = BaseDatos.EjecutarInsertId("INSERT INTO GruposClientes(Nombre, Descripcion, Activo, BajaLogica) VALUES(@Nombre, @Descripcion, @Activo, 0)",
                                                       BaseDatos.Param("@Nombre", n), BaseDatos.Param("@Descripcion", tdesc.Text.Trim), BaseDatos.Param("@Activo", cactivo.Checked))
                                                   RegistrarAccion("GruposClientes", idGuardado, "Creó el grupo") 'bitácora
                                               End If
                                           Catch ex As Exception
                                               MessageBox.Show("No se pudo guardar el grupo: " & ex.Message, "Grupos", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                               Exit Sub
                                           End Try
                                           ' Setting DialogResult to OK is what makes ShowDialog
                                           ' return OK below; Close then ends the modal loop.
                                           frm.DialogResult = DialogResult.OK
                                           frm.Close()
                                       End Sub

            ' Closing with the title-bar X also yields Cancel and falls through to Return 0.
            If frm.ShowDialog(owner) = DialogResult.OK Then Return idGuardado
        End Using
        Return 0
    End Function

    ' Ventana de gestión de grupos de clientes (ABM + traspaso de clientes entre grupos).
    Private Sub AdministrarGruposClientes(Optional clienteIdInicial As Integer = 0)
        ' Shared by the header background and the summary label; colorGris is shared by the search
        ' label, the note and the Cerrar button.
        Dim colorTitulo As Color = Color.FromArgb(8, 37, 67)
        Dim colorGris As Color = Color.FromArgb(100, 116, 139)

        ' Estado compartido de la ventana
        Dim estado As New EstadoGrupos

        Using frm As New Windows.Forms.Form()
            frm.Text = "Grupos de clientes"
            frm.ShowIcon = False
            frm.StartPosition = FormStartPosition.CenterParent
            frm.FormBorderStyle = FormBorderStyle.Sizable
            frm.MinimizeBox = False
            frm.Size = New Size(1020, 660)
            frm.MinimumSize = New Size(820, 480)
            frm.BackColor = Color.White
            frm.Font = New Font("Segoe UI", 9.5F)
            Controles.AdaptarPantalla(frm)

            ' Encabezado
            Dim header As New Panel() With {.Dock = DockStyle.Top, .Height = 46, .BackColor = colorTitulo}
            header.Controls.Add(New Label() With {.Text = "  Grupos de clientes", .Dock = DockStyle.Fill, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Segoe UI Semibold", 12, FontStyle.Bold)})

            ' Dos columnas: izquierda grupos, derecha clientes
            Dim cuerpo As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Padding = New Padding(10)}
            ' The 42/58 split gives the customer list the wider column; both columns scale
            ' together when the sizable window is resized.
            cuerpo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42))
            cuerpo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58))
            cuerpo.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            ' ----- Columna izquierda: lista de grupos + botones ABM -----
            Dim panelIzq As New Panel() With {.Dock = DockStyle.Fill, .Margin = New Padding(0, 0, 10, 0)}

            Dim lTituloIzq As New Label() With {.Dock = DockStyle.Top, .Height = 26, .Text = "Grupos", .Font = New Font("Segoe UI Semibold", 10.5F, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 120, 190)}

            ' Read-only with single full-row selection, so CurrentRow names exactly one group for
            ' grupoSeleccionadoId.
            estado.GrillaGrupos = New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .BackgroundColor = Color.White, .BorderStyle = BorderStyle.FixedSingle}
            EstiloGrillaPetShop(estado.GrillaGrupos)

            Dim panelABM As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 44, .Padding = New Padding(0, 6, 0, 0), .WrapContents = False}
            Dim btnNuevo As New Button() With {.Text = "＋ Nuevo", .Width = 100, .Height = 32, .BackColor = Color.FromArgb(0, 150, 100), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold), .Cursor = Cursors.Hand}
            btnNuevo.FlatAppearance.BorderSize = 0
            Dim btnModificar As New Button() With {.Text = "Modificar", .Width = 100, .Height = 32, .BackColor = Color.White, .ForeColor = Color.FromArgb(20, 85, 115), .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
            btnModificar.FlatAppearance.BorderColor = Color.FromArgb(20, 85, 115)
            Dim btnEliminar As New Button() With {.Text = "Eliminar", .Width = 100, .Height = 32, .BackColor = Color.White, .ForeColor = Color.FromArgb(170, 60, 60), .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
            btnEliminar.FlatAppearance.BorderColor = Color.FromArgb(170, 60, 60)
            panelABM.Controls.Add(btnNuevo)
            panelABM.Controls.Add(btnModificar)
            panelABM.Controls.Add(btnEliminar)
            ' GuiGruposClientes attaches the Click handlers through these fields, so each button
            ' must be stored before it is built.
            estado.BtnNuevo = btnNuevo
            estado.BtnModificar = btnModificar
            estado.BtnEliminar = btnEliminar

            ' Docking is applied in reverse add order: the title (added last) takes the top, the
            ' button bar the bottom, and the grid, added first, fills what remains. Adding the
            ' Fill control later would let it cover the others.
            panelIzq.Controls.Add(estado.GrillaGrupos)
            panelIzq.Controls.Add(panelABM)
            panelIzq.Controls.Add(lTituloIzq)

            ' ----- Columna derecha: elegir cliente por grupo -----
            Dim panelDer As New Panel() With {.Dock = DockStyle.Fill, .Margin = New Padding(0)}

            estado.LblTituloClientes = New Label() With {.Dock = DockStyle.Top, .Height = 26, .Text = "Clientes del grupo", .Font = New Font("Segoe UI Semibold", 10.5F, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 120, 190), .AutoEllipsis = True}

            Dim fila As New Panel() With {.Dock = DockStyle.Top, .Height = 36}
            fila.Controls.Add(New Label() With {.Text = "Buscar:", .Location = New Point(0, 8), .AutoSize = True, .ForeColor = colorGris})
            estado.TxtBuscar = New TextBox() With {.Location = New Point(54, 5), .Width = 230}
            fila.Controls.Add(estado.TxtBuscar)
            estado.ChkSoloGrupo = New CheckBox() With {.Text = "Ver solo los del grupo", .Location = New Point(298, 7), .AutoSize = True}
            fila.Controls.Add(estado.ChkSoloGrupo)

            ' CheckOnClick toggles a tick on a single click; every toggle raises ItemCheck, which
            ' the editor handles.
            estado.ListaClientes = New CheckedListBox() With {.Dock = DockStyle.Fill, .CheckOnClick = True, .IntegralHeight = False, .BorderStyle = BorderStyle.FixedSingle, .Font = New Font("Segoe UI", 10)}

            Dim pieGrupo As New Panel() With {.Dock = DockStyle.Bottom, .Height = 44, .Padding = New Padding(0, 6, 0, 0)}
            estado.LblResumen = New Label() With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = colorTitulo, .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)}
            estado.BtnGuardarClientes = New Button() With {.Text = "Guardar clientes", .Dock = DockStyle.Right, .Width = 150, .BackColor = Color.FromArgb(34, 150, 90), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold), .Cursor = Cursors.Hand}
            estado.BtnGuardarClientes.FlatAppearance.BorderSize = 0
            pieGrupo.Controls.Add(estado.LblResumen)
            pieGrupo.Controls.Add(estado.BtnGuardarClientes)

            Dim nota As New Label() With {.Dock = DockStyle.Bottom, .Height = 20, .ForeColor = colorGris, .Font = New Font("Segoe UI", 8.5F), .Text = "Un cliente está en un solo grupo: si tildás uno de otro grupo, pasa a este."}

            ' Same docking rule as the left column: the list is added first so it fills between
            ' the title and search row above and the note and footer below.
            panelDer.Controls.Add(estado.ListaClientes)
            panelDer.Controls.Add(nota)
            panelDer.Controls.Add(pieGrupo)
            panelDer.Controls.Add(fila)
            panelDer.Controls.Add(estado.LblTituloClientes)

            cuerpo.Controls.Add(panelIzq, 0, 0)
            cuerpo.Controls.Add(panelDer, 1, 0)

            ' Pie: cerrar
            Dim piePrincipal As New Panel() With {.Dock = DockStyle.Bottom, .Height = 48, .Padding = New Padding(10, 8, 10, 8), .BackColor = Color.FromArgb(245, 248, 250)}
            Dim bCerrar As New Button() With {.Text = "Cerrar", .Dock = DockStyle.Right, .Width = 100, .BackColor = Color.White, .ForeColor = colorGris, .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
            bCerrar.FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225)
            piePrincipal.Controls.Add(bCerrar)
            estado.BtnCerrar = bCerrar

            ' cuerpo is added before the footer and header so it fills the space between them.
            frm.Controls.Add(cuerpo)
            frm.Controls.Add(piePrincipal)
            frm.Controls.Add(header)

            ' Must follow adding the controls to frm: the constructor calls FindForm on the grid
            ' to reach this dialog, and it loads the customer list that the loop below reads.
            Dim gui As New GuiGruposClientes(estado, Me)

            ' Por cliente para preseleccionar su grupo al abrir desde ABMClientes
            Dim grupoActual As Integer = 0
            ' Finds the initial customer's group; if no customer matches, grupoActual stays 0 and
            ' no group is preselected.
            For Each it As ItemClienteGrupo In estado.Clientes
                If it.Id = clienteIdInicial Then grupoActual = it.GrupoId
            Next
            ' Groups reach the grid only through this call, which is the editor's CargarGrupos.
            gui.SeleccionarGrupo.Invoke(grupoActual)

            ' The return value is ignored; closing goes through the Cerrar button and the
            ' FormClosing handler wired by GuiGruposClientes.
            frm.ShowDialog(Me)
        End Using
        ' Refrescar la pestaña de Clientes al cerrar (pueden haber cambiado de grupo)
        CargarTodo()
    End Sub

    ' Abre la gestión de grupos desde un clic derecho en ABMClientes; si hay un cliente
    ' seleccionado, queda preseleccionado su grupo actual.
    Private Sub AbrirGruposDesdeClientes(nombreTab As String)
        Dim cid As Integer = 0
        ' Any exception from IdSeleccionado is treated as no customer selected.
        Try
            cid = IdSeleccionado(nombreTab)
        Catch
            cid = 0
        End Try
        ' Zero or negative Ids are passed as 0, so the window opens with no group preselected.
        AdministrarGruposClientes(If(cid > 0, cid, 0))
    End Sub

    ' Bitácora: una fila de Auditoria por acción del usuario de la sesión.
    Private Sub RegistrarAccion(tabla As String, registroId As Integer, texto As String)
        ' The same text goes into both Accion and Detalle, and UsuarioId is read from Sesion at
        ' call time. There is no Try here, so a failed insert reaches the caller; in
        ' EditarGrupoClientes it lands in the save handler's Catch.
        BaseDatos.EjecutarSQL("INSERT INTO Auditoria (UsuarioId, Tabla, RegistroId, Accion, Detalle) VALUES (@UsuarioId, @Tabla, @Id, @Accion, @Detalle)",
            BaseDatos.Param("@UsuarioId", Sesion.UsuarioId), BaseDatos.Param("@Tabla", tabla), BaseDatos.Param("@Id", registroId),
            BaseDatos.Param("@Accion", texto), BaseDatos.Param("@Detalle", texto))
    End Sub

    ' Controles de la ventana de grupos y el estado del editor que los usa.
    Private NotInheritable Class EstadoGrupos
        ''' <summary>
        ''' Each control field is assigned by AdministrarGruposClientes before GuiGruposClientes is
        ''' built; a field left unset would fail when the constructor attaches its handler.
        ''' </summary>
        Public GrillaGrupos As DataGridView
        Public LblTituloClientes As Label
        Public TxtBuscar As TextBox
        Public ChkSoloGrupo As CheckBox
        Public ListaClientes As CheckedListBox
        Public LblResumen As Label
        Public BtnGuardarClientes As Button
        Public BtnNuevo As Button
        Public BtnModificar As Button
        Public BtnEliminar As Button
        Public BtnCerrar As Button
        ''' <summary>
        ''' Starts with Nothing and an empty selection dictionary; GuiGruposClientes later sets
        ''' formPrincipal and fills the customer list.
        ''' </summary>
        Public Datos As New EstadoGruposClientes(Nothing) With {.seleccion = New Dictionary(Of Integer, Boolean)}

        ' Clientes activos con su grupo (los carga GuiGruposClientes al construirse).
        Public ReadOnly Property Clientes As List(Of ItemClienteGrupo)
            Get
                ' Reads through to Datos, so it reflects the latest RecargarClientes call rather
                ' than a copy made earlier.
                Return Datos.todosClientes
            End Get
        End Property
    End Class

    ' Une el editor de grupos (EditorGruposClientes) a los controles de la ventana.
    Private NotInheritable Class GuiGruposClientes
        ' Carga los grupos y deja elegido el del Id dado (0 = ninguno).
        Public SeleccionarGrupo As Action(Of Integer)

        ''' <summary>
        ''' Wiring happens in three steps: copy the control references into the editor, point its
        ''' delegates at its own methods or at Datos, then attach the control events.
        ''' </summary>
        Public Sub New(estado As EstadoGrupos, owner As frmPrincipal)
            Dim ed As New EditorGruposClientes() With {
                .dgvGrupos = estado.GrillaGrupos, .clbClientes = estado.ListaClientes, .txtFiltro = estado.TxtBuscar,
                .chkSoloTildados = estado.ChkSoloGrupo, .lblContador = estado.LblResumen,
                .lblClientesTitulo = estado.LblTituloClientes, .btnGuardarClientes = estado.BtnGuardarClientes}
            Dim datos As EstadoGruposClientes = estado.Datos
            datos.formPrincipal = owner
            ' FindForm returns the form that contains the grid, so this only works once the grid
            ' is inside frm; the window object and the editor share the same EstadoGruposClientes.
            ed.ventana = New VentanaGruposClientes(Nothing) With {.dialogo = estado.GrillaGrupos.FindForm(), .estado = datos}
            ' These delegates let editor methods reach each other and the data layer indirectly;
            ' recargarClientes and guardarCambios go to Datos, the rest back to ed itself.
            ed.refrescarContador = AddressOf ed.MostrarContador
            ed.refrescarClientes = AddressOf ed.MostrarClientes
            ed.cambiarGrupo = AddressOf ed.SeleccionarGrupo
            ed.recargarClientes = AddressOf datos.RecargarClientes
            ed.recargarGrupos = AddressOf ed.CargarGrupos
            ed.guardarCambios = AddressOf datos.GuardarClientes
            ed.confirmarSalida = AddressOf ed.ConfirmarCambios
            ed.modificar = AddressOf ed.ModificarGrupo
            ' Returns 0 when the grid has no current row, otherwise the row's Id cell converted to
            ' Integer; it reads the grid each time it is called, never a stored value.
            ed.grupoSeleccionadoId = Function() If(estado.GrillaGrupos.CurrentRow Is Nothing, 0, Convert.ToInt32(estado.GrillaGrupos.CurrentRow.Cells("Id").Value))

            ' Each control event goes to an editor method, except Cerrar, which goes to the window
            ' object.
            AddHandler estado.ListaClientes.ItemCheck, AddressOf ed.ClbClientes_ItemCheck
            AddHandler estado.TxtBuscar.TextChanged, AddressOf ed.TxtFiltro_TextChanged
            AddHandler estado.ChkSoloGrupo.CheckedChanged, AddressOf ed.ChkSoloTildados_CheckedChanged
            AddHandler estado.GrillaGrupos.SelectionChanged, AddressOf ed.DgvGrupos_SelectionChanged
            AddHandler estado.GrillaGrupos.CellDoubleClick, AddressOf ed.DgvGrupos_CellDoubleClick
            AddHandler estado.BtnGuardarClientes.Click, AddressOf ed.BtnGuardarClientes_Click
            AddHandler estado.BtnNuevo.Click, AddressOf ed.BtnNuevoGrupo_Click
            AddHandler estado.BtnModificar.Click, AddressOf ed.BtnModificarGrupo_Click
            AddHandler estado.BtnEliminar.Click, AddressOf ed.BtnEliminarGrupo_Click
            AddHandler estado.BtnCerrar.Click, AddressOf ed.ventana.BtnCerrar_Click
            ' FormClosing is handled as well, so closes that bypass Cerrar, such as the title-bar
            ' X, still reach the editor.
            AddHandler ed.ventana.dialogo.FormClosing, AddressOf ed.Dialogo_FormClosing

            ' Customers load here, so estado.Clientes is filled as soon as the constructor
            ' returns; groups wait until SeleccionarGrupo is invoked.
            datos.RecargarClientes()
            ' Assigned last, so a caller invoking it reaches a fully wired editor.
            SeleccionarGrupo = AddressOf ed.CargarGrupos
        End Sub
    End Class

#End Region

End Class
