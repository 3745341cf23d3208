' Lets the user edit the SQL Server connection string in a fixed dialog and save it to
' conexion.cfg next to the executable. The text box starts with BaseDatos.CadenaConexionActual.
' Guardar trims the text, rejects it if empty, writes the file and closes the dialog with OK.
' Cancelar closes it with Cancel. The form only reads BaseDatos, so a saved string applies only
' after a restart.
Imports System.IO
Imports System.Windows.Forms

Public Class frmConexion

    Public Sub New()
        Text = "Conexión a Base de Datos"
        ShowIcon = False
        ClientSize = New Size(640, 260)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        Font = New Font("Segoe UI", 9)
        Construir()
    End Sub

    Private Sub Construir()
        Dim body As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(18), .BackColor = Color.White}
        ' Top-docked controls stack from the last added: help line first, caption last, so the
        ' caption shows on top.
        Dim ayuda As New Label() With {.Text = "Se guardará en conexion.cfg. Reiniciá el sistema para usar la nueva conexión.", .Dock = DockStyle.Top, .Height = 34, .ForeColor = Color.FromArgb(85, 95, 105)}
        body.Controls.Add(ayuda)
        ' Prefilled with the current string, so saving without edits rewrites the same value to
        ' the file.
        txtConexion = New TextBox() With {.Dock = DockStyle.Top, .Height = 86, .Multiline = True, .ScrollBars = ScrollBars.Vertical, .Text = BaseDatos.CadenaConexionActual}
        body.Controls.Add(txtConexion)
        body.Controls.Add(New Label() With {.Text = "Cadena de conexión SQL Server", .Dock = DockStyle.Top, .Height = 24})
        Controls.Add(body)

        ' With RightToLeft flow the first button added, Guardar, sits at the right edge and
        ' Cancelar lands to its left.
        Dim footer As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 54, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(18, 8, 18, 8), .BackColor = Color.FromArgb(245, 248, 250)}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Width = 110, .Height = 32, .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Width = 110, .Height = 32, .FlatStyle = FlatStyle.Flat}
        AddHandler btnGuardar.Click, AddressOf Guardar
        ' Setting DialogResult on a modally shown form closes it, so Cancelar needs no explicit
        ' Close call.
        AddHandler btnCancelar.Click, Sub() DialogResult = DialogResult.Cancel
        footer.Controls.Add(btnGuardar)
        footer.Controls.Add(btnCancelar)
        Controls.Add(footer)
        ' The header goes last so it takes its Top strip before the body fills what is left.
        Controls.Add(New Label() With {.Text = "  Conexión BD", .Dock = DockStyle.Top, .Height = 42, .BackColor = Color.FromArgb(8, 37, 67), .ForeColor = Color.White, .Font = New Font("Segoe UI", 13, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft})
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Trimming makes whitespace-only input count as empty: "   " becomes "" and is rejected
        ' below without touching the file.
        Dim texto As String = txtConexion.Text.Trim()
        If texto = "" Then
            MessageBox.Show("La cadena de conexión no puede estar vacía.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Overwrites the whole of conexion.cfg in the program's own folder. If the write throws,
        ' the error is shown, DialogResult stays unset and the dialog remains open.
        Try
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "conexion.cfg"), texto)
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar la conexión: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        MessageBox.Show("Conexión guardada. Reiniciá el sistema para aplicarla.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Set only after a successful write, so the caller of ShowDialog gets OK only when
        ' conexion.cfg was actually saved.
        DialogResult = DialogResult.OK
    End Sub
End Class
