' Builds a modal dialog that edits one role's permissions as three tabs of checkboxes and saves
' them through Permisos.GuardarRol. The constructor calls Construir, which reads the role's denied
' keys and permitted report keys from Permisos, lists the active users that have the role, and
' creates one checkbox per permission key. Screen, button and tool checkboxes go into _checks and
' start checked unless their key is denied. Report checkboxes go into _checksInf and start checked
' only when their key is permitted. Guardar reverses this: unchecked _checks keys become the
' denied list, and checked _checksInf keys become the permitted list.
Option Strict On
Option Explicit On

Imports System.Windows.Forms

''' <summary>
''' Editor de permisos POR ROL. Guarda lo que el rol tiene DENEGADO en pantallas,
''' botones y herramientas, y los informes que tiene PERMITIDOS.
''' </summary>
Public Class frmPermisosRol

    ''' <summary>
    ''' Never Nothing: a null role passed to the constructor becomes an empty string, so the later
    ''' Trim and string concatenation cannot fail.
    ''' </summary>
    Private ReadOnly _rol As String
    ''' <summary>
    ''' Keys look like "sec:Title", "btn:Entity:Action" or "tool:Name". Tabs 1 and 3 both fill this
    ''' one dictionary, so Guardar saves their keys together as denials.
    ''' </summary>
    Private ReadOnly _checks As New Dictionary(Of String, CheckBox)()      ' clave -> ¿puede usarlo?
    ''' <summary>
    ''' Filled only from Permisos.Informes rows, each with an "inf:" prefix; these checkboxes are
    ''' opt-in, so a checked box means permitted.
    ''' </summary>
    Private ReadOnly _checksInf As New Dictionary(Of String, CheckBox)()   ' clave informe -> ¿lo puede ver?
    Private ReadOnly cAzulOsc As Color = Color.FromArgb(8, 37, 67)

    Public Sub New(ByVal rol As String)
        _rol = If(rol, "")
        Me.Text = "Permisos del rol"
        Me.ShowIcon = False
        Controles.AdaptarPantalla(Me)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        ClientSize = New Size(680, 680)
        BackColor = Color.White
        Font = New Font("Segoe UI", 9)
        ' Any failure extracting the executable's icon is swallowed, and the form keeps its
        ' default icon.
        Try : Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath) : Catch : End Try
        ' All controls are built and the database is queried during construction, so both reads
        ' happen before the form is shown.
        Construir()
    End Sub

    ' ---------- helpers de layout ----------
    Private Function NuevaPestana(ByVal tabs As TabControl, ByVal titulo As String) As FlowLayoutPanel
        Dim pag As New TabPage(titulo) With {.BackColor = Color.White}
        ' Top-down flow without wrapping stacks each row vertically, and AutoScroll adds a
        ' scrollbar when a tab's rows grow taller than the page.
        Dim flp As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False, .AutoScroll = True,
            .Padding = New Padding(14, 8, 14, 8), .BackColor = Color.White
        }
        pag.Controls.Add(flp) : tabs.TabPages.Add(pag)
        Return flp
    End Function

    Private Sub AgregarTitulo(ByVal cont As FlowLayoutPanel, ByVal texto As String)
        cont.Controls.Add(New Label() With {
            .Text = texto, .Width = 610, .Height = 24,
            .Font = New Font("Segoe UI Semibold", 9.5F), .ForeColor = cAzulOsc,
            .Margin = New Padding(0, 8, 0, 0)})
    End Sub

    Private Sub AgregarAyuda(ByVal cont As FlowLayoutPanel, ByVal texto As String)
        cont.Controls.Add(New Label() With {
            .Text = texto, .Width = 610, .Height = 36,
            .ForeColor = Color.FromArgb(100, 116, 139), .Margin = New Padding(0, 0, 0, 4)})
    End Sub

    Private Sub Construir()
        ' Cabezal
        Dim head As New Panel() With {.Dock = DockStyle.Top, .Height = 54, .BackColor = cAzulOsc}
        head.Controls.Add(New Label() With {
            .Text = "Permisos — " & _rol, .Dock = DockStyle.Fill, .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 14, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(16, 0, 0, 0)})
        Dim hint As New Label() With {
            .Dock = DockStyle.Top, .Height = 26,
            .Text = "El Administrador siempre ve todo. Revisá las tres pestañas antes de guardar.",
            .ForeColor = Color.FromArgb(100, 116, 139), .Padding = New Padding(16, 4, 0, 0)}

        ' Usuarios que usan este rol
        Dim usuarios As New List(Of String)()
        Dim errorUsuarios As String = Nothing
        ' If the query fails, the error message is kept so the label can report it instead of the
        ' "no active user" warning.
        Try
            ' The stored Rol is trimmed and lowercased and compared with the lowercased, trimmed
            ' parameter, so a stored " Vendedor " matches a _rol of "vendedor". Inactive users are
            ' excluded.
            Dim td As DataTable = BaseDatos.ObtenerTabla(
                "SELECT Nombre, Usuario FROM Usuarios " &
                "WHERE LOWER(LTRIM(RTRIM(Rol)))=LOWER(@Rol) AND Activo=1 ORDER BY Nombre",
                BaseDatos.Param("@Rol", _rol.Trim()))
            For Each r As System.Data.DataRow In td.Rows
                Dim nom As String = Convert.ToString(r("Nombre")).Trim()
                ' A blank display name falls back to the login name, so no user appears as an
                ' empty entry in the list.
                If nom = "" Then nom = Convert.ToString(r("Usuario")).Trim()
                usuarios.Add(nom)
            Next
        Catch ex As Exception
            errorUsuarios = ex.Message
        End Try
        Dim lblUsers As New Label() With {
            .Dock = DockStyle.Top, .Height = 24, .Padding = New Padding(16, 2, 0, 0),
            .AutoEllipsis = True, .Font = New Font("Segoe UI Semibold", 9)}
        ' A query error takes priority over the "no users" warning, because an empty list after a
        ' failure would falsely suggest the role is unused.
        If errorUsuarios IsNot Nothing Then
            lblUsers.Text = "No se pudieron leer los usuarios de este rol: " & errorUsuarios
            lblUsers.ForeColor = Color.FromArgb(100, 116, 139)
        ElseIf usuarios.Count = 0 Then
            lblUsers.Text = "⚠ Ningún usuario activo tiene este rol. Revisá en Usuarios qué rol tiene asignado cada uno."
            lblUsers.ForeColor = Color.FromArgb(185, 28, 28)
        Else
            lblUsers.Text = "Usuarios con este rol: " & String.Join(", ", usuarios)
            lblUsers.ForeColor = Color.FromArgb(22, 101, 52)
        End If

        ' ---- Pestañas ----
        Dim tabs As New TabControl() With {
            .Dock = DockStyle.Fill, .Font = New Font("Segoe UI Semibold", 9.5F),
            .Padding = New Point(14, 5)}

        ' Both sets are read once here and only used to set each checkbox's initial state; later
        ' edits live only in the checkboxes until Guardar runs.
        Dim den As HashSet(Of String) = Permisos.DenegadosDeRol(_rol)
        Dim perm As HashSet(Of String) = Permisos.PermitidosDeRol(_rol)

        ' ===== Pestaña 1: Pantallas y botones (deniegos) =====
        Dim tA As FlowLayoutPanel = NuevaPestana(tabs, "Pantallas y botones")
        AgregarAyuda(tA, "Destildá lo que este rol NO puede ver o usar.")

        ' The "Ver" key uses the display title while button keys use the entity, so this row
        ' yields "sec:Agenda" but "btn:Turnos:Nuevo". Renaming a title changes its saved key.
        AgregarSeccion(tA, den, "Agenda", "Turnos", "abmsinelim")
        AgregarSeccion(tA, den, "Clientes", "Clientes", "abm")
        AgregarSeccion(tA, den, "Mascotas", "Mascotas", "abm")
        AgregarSeccion(tA, den, "Producto", "Productos", "abm")
        AgregarSeccion(tA, den, "Rubros", "Categorias", "abm")
        AgregarSeccion(tA, den, "Especies", "Especies", "abm")
        AgregarSeccion(tA, den, "Razas", "Razas", "abm")
        AgregarSeccion(tA, den, "Proveedores", "Proveedores", "abm")
        AgregarSeccion(tA, den, "Sucursales", "Sucursales", "abm")
        AgregarSeccion(tA, den, "Listas de precios", "ListasPrecios", "abm")
        AgregarSeccion(tA, den, "Formas de pago", "FormasPago", "abm")

        AgregarTitulo(tA, "Ventas")
        AgregarSeccion(tA, den, "Ventas", "Ventas", "abm")
        ' Standalone button keys are written out in full and go into the same _checks dictionary
        ' as the section rows, so they are saved as denials like any other.
        AgregarTool(tA, den, "Venta — Pago en domicilio", "btn:Ventas:Domicilio")
        AgregarTool(tA, den, "Venta — Cambiar forma de pago", "btn:Ventas:CambiarPago")
        AgregarTool(tA, den, "Venta — Devolución / N. crédito", "btn:Ventas:Devolucion")
        AgregarSeccion(tA, den, "Pedidos", "Pedidos", "abm")
        ' "veronly" rows get only the "Ver" checkbox, so this key set is just "sec:Cuenta
        ' corriente".
        AgregarSeccion(tA, den, "Cuenta corriente", "Cuenta corriente", "veronly")
        AgregarTool(tA, den, "Cuenta corriente — Registrar pago", "btn:CtaCte:Pago")
        AgregarSeccion(tA, den, "Caja / Gastos", "Caja", "veronly")

        AgregarTitulo(tA, "Stock")
        AgregarSeccion(tA, den, "Stock", "Stock", "veronly")
        AgregarTool(tA, den, "Stock — Mover stock", "btn:Stock:Mover")
        AgregarSeccion(tA, den, "Vencimientos", "Vencimientos", "veronly")
        AgregarSeccion(tA, den, "Histórico ingreso", "Histórico ingreso", "veronly")
        AgregarTool(tA, den, "Ingreso stock", "tool:IngresoMercaderia")
        AgregarTool(tA, den, "Lista de precios", "tool:ListaPrecios")
        AgregarTool(tA, den, "Fraccionar bolsas", "tool:Fraccionado")

        AgregarTitulo(tA, "Otros")
        AgregarSeccion(tA, den, "Recordatorios", "Recordatorios", "abmsinelim")
        AgregarSeccion(tA, den, "Servicios", "Servicios", "abm")
        AgregarSeccion(tA, den, "Tipos de servicio", "TiposServicio", "abm")
        AgregarSeccion(tA, den, "Usuarios", "Usuarios", "abm")
        AgregarSeccion(tA, den, "Roles", "Roles", "abm")
        AgregarSeccion(tA, den, "AFIP / ARCA", "FacturasAfip", "veronly")

        ' ===== Pestaña 2: Informes (permitidos opt-in). Por defecto un rol no ve ningún informe. =====
        Dim tB As FlowLayoutPanel = NuevaPestana(tabs, "Informes")
        AgregarAyuda(tB, "Tildá los informes que este rol puede ver. Por defecto un rol no ve ninguno." & vbCrLf & _
            "Si tiene al menos uno tildado, le aparece el botón INFORMES en el menú.")
        Dim barra As New Panel() With {.Width = 610, .Height = 26, .Margin = New Padding(0, 0, 0, 2)}
        Dim lnkTodos As New LinkLabel() With {.Text = "Marcar todos", .Location = New Point(0, 4), .AutoSize = True}
        Dim lnkNinguno As New LinkLabel() With {.Text = "Ninguno", .Location = New Point(100, 4), .AutoSize = True}
        ' Both links act only on _checksInf, so the denial checkboxes on the other tabs are not
        ' touched.
        AddHandler lnkTodos.LinkClicked, Sub(sender, ea) MarcarInformes(True)
        AddHandler lnkNinguno.LinkClicked, Sub(sender, ea) MarcarInformes(False)
        barra.Controls.Add(lnkTodos) : barra.Controls.Add(lnkNinguno)
        tB.Controls.Add(barra)
        ' Permisos.Informes is read as a two-column table: column 0 builds the key after "inf:"
        ' and column 1 is the caption shown.
        For i As Integer = 0 To Permisos.Informes.GetLength(0) - 1
            AgregarInforme(tB, perm, Permisos.Informes(i, 1), "inf:" & Permisos.Informes(i, 0))
        Next
        AgregarTitulo(tB, "Costos y ganancias")
        AgregarAyuda(tB, "Quién ve el costo, el margen y la ganancia se elige en cada usuario:" & vbCrLf & _
            "Usuarios → Editar → ""Puede ver costo y margen"".")

        ' ===== Pestaña 3: Herramientas =====
        Dim tC As FlowLayoutPanel = NuevaPestana(tabs, "Herramientas")
        AgregarAyuda(tC, "Destildá lo que este rol NO puede usar.")
        ' Tool rows on this tab use the same denial logic as tab 1: an unchecked box adds its
        ' "tool:" key to the denied list.
        AgregarTool(tC, den, "Backup", "tool:Backup")
        AgregarTool(tC, den, "ARCA / Facturación", "tool:ARCA")
        AgregarTool(tC, den, "Mi Empresa", "tool:Empresa")
        AgregarTool(tC, den, "Notificaciones", "tool:Notificaciones")
        AgregarTool(tC, den, "Manual", "tool:Manual")
        AgregarTool(tC, den, "Licencia", "tool:Licencia")
        AgregarTool(tC, den, "Conexión BD", "tool:Conexion")

        ' Pie con botones (Dock Bottom)
        Dim foot As New Panel() With {.Dock = DockStyle.Bottom, .Height = 56, .BackColor = Color.FromArgb(245, 248, 250), .Padding = New Padding(14, 11, 14, 11)}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Dock = DockStyle.Right, .Width = 140, .BackColor = Color.FromArgb(34, 150, 90), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 10)}
        btnGuardar.FlatAppearance.BorderSize = 0
        ' Guardar is the only path that persists changes; closing the form any other way drops
        ' every checkbox edit.
        AddHandler btnGuardar.Click, AddressOf Guardar
        Dim btnCan As New Button() With {.Text = "Cancelar", .Dock = DockStyle.Right, .Width = 110, .BackColor = Color.White, .ForeColor = Color.FromArgb(100, 116, 139), .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0, 0, 8, 0)}
        btnCan.FlatAppearance.BorderColor = Color.FromArgb(210, 218, 228)
        ' Close on a modal dialog returns DialogResult.Cancel to the caller, so nothing is saved.
        AddHandler btnCan.Click, Sub() Close()
        foot.Controls.Add(btnGuardar)
        foot.Controls.Add(New Panel() With {.Dock = DockStyle.Right, .Width = 8})
        foot.Controls.Add(btnCan)

        ' Orden de docking: Fill primero, luego los Top/Bottom (el último añadido Top queda arriba).
        Controls.Add(tabs)      ' Fill
        Controls.Add(foot)      ' Bottom
        Controls.Add(lblUsers)  ' Top (debajo de hint)
        Controls.Add(hint)      ' Top
        Controls.Add(head)      ' Top
    End Sub

    ''' <summary>
    ''' Fila de sección con sus checks: "Ver" (sec:X) + botones (btn:E:X) según el
    ''' modo ("abm", "abmsinelim", "veronly").
    ''' </summary>
    Private Sub AgregarSeccion(ByVal cont As FlowLayoutPanel, ByVal den As HashSet(Of String),
                               ByVal titulo As String, ByVal entidad As String, ByVal modo As String)
        Dim fila As New Panel() With {.Width = 610, .Height = 30, .Margin = New Padding(0, 1, 0, 1)}
        fila.Controls.Add(New Label() With {
            .Text = titulo, .Location = New Point(0, 6), .Width = 200,
            .Font = New Font("Segoe UI Semibold", 9.5F), .ForeColor = Color.FromArgb(20, 45, 75)})
        ' The x position advances per checkbox: "Ver" at 204, "Nuevo" at 274, "Editar" at 358 and
        ' "Eliminar" at 442 in "abm" mode.
        Dim xr As Integer = 204
        AgregarChk(fila, den, "Ver", "sec:" & titulo, xr) : xr += 70
        ' "abmsinelim" gets Nuevo and Editar but skips the Eliminar check below. Any mode other
        ' than these and "abm" shows only "Ver".
        If modo = "abm" OrElse modo = "abmsinelim" Then
            AgregarChk(fila, den, "Nuevo", "btn:" & entidad & ":Nuevo", xr) : xr += 84
            AgregarChk(fila, den, "Editar", "btn:" & entidad & ":Editar", xr) : xr += 84
        End If
        If modo = "abm" Then
            AgregarChk(fila, den, "Eliminar", "btn:" & entidad & ":Eliminar", xr)
        End If
        cont.Controls.Add(fila)
    End Sub

    ''' <summary>Fila con un único check "Usar" para una herramienta de la barra.</summary>
    Private Sub AgregarTool(ByVal cont As FlowLayoutPanel, ByVal den As HashSet(Of String),
                            ByVal titulo As String, ByVal clave As String)
        Dim fila As New Panel() With {.Width = 610, .Height = 28, .Margin = New Padding(0, 1, 0, 1)}
        fila.Controls.Add(New Label() With {
            .Text = titulo, .Location = New Point(0, 5), .Width = 200,
            .Font = New Font("Segoe UI Semibold", 9.5F), .ForeColor = Color.FromArgb(20, 45, 75)})
        ' A tool row has one checkbox at the same x as a section's "Ver", so the two kinds of row
        ' line up.
        AgregarChk(fila, den, "Usar", clave, 204)
        cont.Controls.Add(fila)
    End Sub

    Private Sub AgregarChk(ByVal fila As Panel, ByVal den As HashSet(Of String),
                           ByVal texto As String, ByVal clave As String, ByVal x As Integer)
        ' Checked means allowed: a box is ticked unless its exact key is in the denied set. A key
        ' that is missing from the set therefore starts allowed.
        Dim chk As New CheckBox() With {
            .Text = texto, .Location = New Point(x, 5), .AutoSize = True,
            .Checked = Not den.Contains(clave)}
        ' Indexer assignment overwrites on a duplicate key, so if two rows produced the same key,
        ' only the last checkbox would be read when saving.
        _checks(clave) = chk
        fila.Controls.Add(chk)
    End Sub

    ''' <summary>Un informe más en la pestaña Informes: check directo (sin cabecera ni subchecks).</summary>
    Private Sub AgregarInforme(ByVal cont As FlowLayoutPanel, ByVal perm As HashSet(Of String),
                               ByVal titulo As String, ByVal clave As String)
        Dim fila As New Panel() With {.Width = 610, .Height = 26, .Margin = New Padding(0, 0, 0, 0)}
        ' Unlike AgregarChk, this starts unchecked unless the key is explicitly permitted, so a
        ' role sees no report by default.
        Dim chk As New CheckBox() With {
            .Text = titulo, .Location = New Point(12, 4), .AutoSize = True,
            .Checked = perm.Contains(clave)}
        ' The same duplicate-key rule applies here: a repeated report key keeps only the last
        ' checkbox.
        _checksInf(clave) = chk
        fila.Controls.Add(chk)
        cont.Controls.Add(fila)
    End Sub

    ''' <summary>Tilda o destilda todos los informes de la pestaña (excepto los que NO son informes, como Costos).</summary>
    Private Sub MarcarInformes(ByVal valor As Boolean)
        For Each kv As KeyValuePair(Of String, CheckBox) In _checksInf
            ' The key "inf:VerCostos" is left as it is by both links, whether or not such an entry
            ' exists in the report table.
            If kv.Key <> "inf:VerCostos" Then kv.Value.Checked = valor
        Next
    End Sub

    Private Sub Guardar(ByVal sender As Object, ByVal e As EventArgs)
        ' Denials are derived from the checkboxes rather than the loaded set. For example, if only
        ' "btn:Ventas:Devolucion" is unticked, deniedList holds exactly that one key.
        Dim deniedList As New List(Of String)()
        For Each kv As KeyValuePair(Of String, CheckBox) In _checks
            If Not kv.Value.Checked Then deniedList.Add(kv.Key)
        Next
        ' Only ticked report keys are collected. With none ticked, permList is empty and the role
        ' sees no reports.
        Dim permList As New List(Of String)()
        For Each kv As KeyValuePair(Of String, CheckBox) In _checksInf
            If kv.Value.Checked Then permList.Add(kv.Key)
        Next
        Try
            ' Both lists are complete snapshots of every checkbox built in Construir, not just the
            ' ones that changed.
            Permisos.GuardarRol(_rol, deniedList, permList)
            MessageBox.Show("Permisos guardados para el rol """ & _rol & """." & vbCrLf & _
                "El usuario los ve al volver a iniciar sesión.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Setting DialogResult closes the modal form with OK. On an exception it stays unset,
            ' so the dialog remains open with the user's edits intact.
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MessageBox.Show("No se pudieron guardar los permisos: " & ex.Message,
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
