' Implements a modal picker dialog that lists active clients together with their active pets and
' hands the chosen pair back to the caller through its public properties. Typing in the search box
' re-runs a LIKE query on each change and rebinds the grid. Choosing a row, or the "no client"
' button, fills the properties and sets DialogResult to OK, which ends the dialog. The caller
' should read ClienteId, MascotaId and their texts, or SinCliente, only after an OK result.
Imports System.Data.SQLite

Public Class frmBuscarCliente
    Inherits Form

    ''' <summary>
    ''' Output values for the caller; both ids stay Nothing until a row is chosen, and MascotaId can
    ''' stay Nothing even then.
    ''' </summary>
    Public Property ClienteId As Integer? = Nothing
    Public Property ClienteTexto As String = ""
    Public Property MascotaId As Integer? = Nothing
    Public Property MascotaTexto As String = ""
    ''' <summary>
    ''' True only after the "Sin cliente" button; that path clears both ids but leaves the two text
    ''' properties unchanged.
    ''' </summary>
    Public Property SinCliente As Boolean = False

    Private txtBuscar As TextBox
    Private dgv As DataGridView
    Private ReadOnly cAzulOsc As Color = Color.FromArgb(8, 37, 67)

    Public Sub New()
        Text = "Buscar cliente / mascota"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(820, 520)
        MinimumSize = New Size(620, 400)
        BackColor = Color.White
        Font = New Font("Segoe UI", 9.5F)
        ' A failure to read the executable's icon is ignored, so the form simply shows without
        ' one.
        Try : Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath) : Catch : End Try
        Construir()
        ' On Load: Mono rebuilds the grid's columns when the form is shown, which would bring
        ' back the id columns hidden by a search run earlier.
        AddHandler Load, Sub() Buscar("")
    End Sub

    Private Sub Construir()
        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = cAzulOsc}
        pnlTop.Controls.Add(New Label With {.Text = "Buscar cliente / mascota", .Dock = DockStyle.Fill, .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 13, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(16, 0, 0, 0)})

        Dim pnlBus As New Panel With {.Dock = DockStyle.Top, .Height = 46, .BackColor = Color.White, .Padding = New Padding(14, 8, 14, 8)}
        pnlBus.Controls.Add(New Label With {.Text = "Buscar (cliente, DNI, tel. o mascota):", .AutoSize = True, .Location = New Point(0, 9), .ForeColor = Color.FromArgb(100, 116, 139)})
        txtBuscar = New TextBox With {.Location = New Point(258, 5), .Width = 340, .Font = New Font("Segoe UI", 11), .BorderStyle = BorderStyle.FixedSingle}
        ' Every keystroke triggers a new database query and a rebind of the grid.
        AddHandler txtBuscar.TextChanged, Sub() Buscar(txtBuscar.Text)
        pnlBus.Controls.Add(txtBuscar)

        dgv = New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True,
            .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None, .MultiSelect = False}
        dgv.EnableHeadersVisualStyles = False
        dgv.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(12, 43, 94)
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)
        ' RowIndex is -1 for the header row, so double-clicking a header does not select anything.
        AddHandler dgv.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then Seleccionar()

        Dim pnlBot As New Panel With {.Dock = DockStyle.Bottom, .Height = 56, .BackColor = Color.FromArgb(245, 248, 250), .Padding = New Padding(14, 11, 14, 11)}
        Dim btnOK As New Button With {.Text = "Elegir", .Dock = DockStyle.Right, .Width = 160, .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 10)}
        btnOK.FlatAppearance.BorderSize = 0
        AddHandler btnOK.Click, Sub() Seleccionar()
        Dim btnCancel As New Button With {.Text = "Cancelar", .Dock = DockStyle.Right, .Width = 110, .BackColor = Color.White, .ForeColor = Color.FromArgb(100, 116, 139), .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0, 0, 8, 0)}
        btnCancel.FlatAppearance.BorderColor = Color.FromArgb(210, 218, 228)
        AddHandler btnCancel.Click, Sub() Close()
        Dim btnSin As New Button With {.Text = "Sin cliente (Consumidor Final)", .Dock = DockStyle.Left, .Width = 240, .BackColor = Color.White,
            .ForeColor = Color.FromArgb(20, 45, 75), .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.5F)}
        btnSin.FlatAppearance.BorderColor = Color.FromArgb(210, 218, 228)
        AddHandler btnSin.Click,
            Sub()
                SinCliente = True
                ClienteId = Nothing
                MascotaId = Nothing
                DialogResult = DialogResult.OK
            End Sub
        pnlBot.Controls.Add(btnOK)
        pnlBot.Controls.Add(New Panel With {.Dock = DockStyle.Right, .Width = 8})
        pnlBot.Controls.Add(btnCancel)
        pnlBot.Controls.Add(btnSin)

        ' Docking is laid out in reverse order of adding: pnlTop goes at the very top, pnlBus
        ' below it, pnlBot at the bottom, and the grid fills what is left.
        Controls.Add(dgv)
        Controls.Add(pnlBot)
        Controls.Add(pnlBus)
        Controls.Add(pnlTop)
        ActiveControl = txtBuscar
    End Sub

    Private Sub Buscar(q As String)
        Dim t As String = If(q, "").Trim()
        ' The text is wrapped for a substring match, so typing "per" gives "%per%". An empty
        ' search gives "%%", which the query ignores.
        Dim likeParam As String = "%" & t & "%"
        ' The LEFT JOINs give one row per active pet, or a single row with a NULL MascotaId for a
        ' client without active pets. Keeping Activa = 1 in the ON clause keeps those clients in
        ' the list.
        Dim sql As String =
            "SELECT c.Id AS ClienteId, c.Apellido + ', ' + c.Nombre AS Cliente, m.Id AS MascotaId, " &
            "ISNULL(m.Nombre, '— sin mascota —') AS Mascota, ISNULL(e.Nombre, '') AS Especie, " &
            "ISNULL(c.DNI, '') AS DNI, ISNULL(c.Telefono, '') AS [Teléfono] " &
            "FROM Clientes c " &
            "LEFT JOIN Mascotas m ON m.ClienteId = c.Id AND m.Activa = 1 " &
            "LEFT JOIN Especies e ON e.Id = m.EspecieId " &
            "WHERE c.Activo = 1 "
        ' With no search text, no filter is added, so every active client is listed.
        If t <> "" Then
            sql &= "AND (c.Apellido LIKE @q OR c.Nombre LIKE @q OR c.DNI LIKE @q OR c.Telefono LIKE @q OR m.Nombre LIKE @q) "
        End If
        sql &= "ORDER BY c.Apellido, c.Nombre, m.Nombre"
        Try
            ' Binding a new table regenerates the columns, so the id columns are hidden again and
            ' the widths reapplied after every query.
            dgv.DataSource = BaseDatos.ObtenerTabla(sql, New SQLiteParameter() {BaseDatos.Param("@q", likeParam)})
            If dgv.Columns.Contains("ClienteId") Then dgv.Columns("ClienteId").Visible = False
            If dgv.Columns.Contains("MascotaId") Then dgv.Columns("MascotaId").Visible = False
            If dgv.Columns.Contains("Cliente") Then dgv.Columns("Cliente").FillWeight = 190
            If dgv.Columns.Contains("Mascota") Then dgv.Columns("Mascota").FillWeight = 140
            If dgv.Columns.Contains("Especie") Then dgv.Columns("Especie").FillWeight = 90
            If dgv.Columns.Contains("DNI") Then dgv.Columns("DNI").FillWeight = 90
            If dgv.Columns.Contains("Teléfono") Then dgv.Columns("Teléfono").FillWeight = 100
        Catch ex As Exception
            ' On error the grid keeps whatever it showed before.
            MessageBox.Show("No se pudo buscar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the output properties from the current row and closes the dialog with OK. It returns
    ''' silently when there is no row, no id column or no ClienteId.
    ''' </summary>
    Private Sub Seleccionar()
        If dgv.CurrentRow Is Nothing Then Return
        ' The column is missing if no query has bound data yet.
        If Not dgv.Columns.Contains("ClienteId") Then Return
        Dim v = dgv.CurrentRow.Cells("ClienteId").Value
        If v Is Nothing OrElse v Is DBNull.Value Then Return
        ClienteId = Convert.ToInt32(v)
        ClienteTexto = Convert.ToString(dgv.CurrentRow.Cells("Cliente").Value)
        ' Mascota opcional: puede ser NULL (cliente sin mascotas activas)
        Dim vm = dgv.CurrentRow.Cells("MascotaId").Value
        If vm Is Nothing OrElse vm Is DBNull.Value Then
            MascotaId = Nothing
            MascotaTexto = ""
        Else
            MascotaId = Convert.ToInt32(vm)
            MascotaTexto = Convert.ToString(dgv.CurrentRow.Cells("Mascota").Value)
        End If
        ' Setting DialogResult ends a dialog opened with ShowDialog. Cancel uses Close instead, so
        ' the caller never sees OK.
        DialogResult = DialogResult.OK
    End Sub

End Class
