Imports System.Globalization
Imports System.Windows.Forms

Public Class frmLicencia
    Inherits Form

    ''' <summary>
    ''' Set once from the constructor argument and read only by the close button's handler.
    ''' </summary>
    Private ReadOnly bloquearCierre As Boolean

    ''' <summary>
    ''' Builds the whole dialog in code with fixed pixel positions inside a 460x300 client area,
    ''' then fills in the licence status before the form is shown.
    ''' </summary>
    Public Sub New(Optional licenciaVencida As Boolean = False)
        bloquearCierre = licenciaVencida
        Text = "Licencia PRIBERA"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(460, 300)
        BackColor = Color.White
        Font = New Font("Segoe UI", 10.0!)

        Dim titulo As New Label() With {
            .Text = "Licencia del sistema",
            .Font = New Font("Segoe UI Semibold", 18.0!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(8, 37, 67),
            .Location = New Point(24, 20),
            .Size = New Size(400, 34)
        }

        lblEstado.Location = New Point(26, 66)
        lblEstado.Size = New Size(405, 42)
        lblEstado.ForeColor = Color.FromArgb(20, 45, 75)

        Dim lblCodigo As New Label() With {
            .Text = "Código de renovación",
            .Location = New Point(26, 120),
            .Size = New Size(250, 22)
        }
        txtCodigo.Location = New Point(26, 145)
        txtCodigo.Size = New Size(405, 29)
        ' The code is upper-cased as it is typed, so AplicarCodigo always receives upper-case text
        ' whatever the keyboard state.
        txtCodigo.CharacterCasing = CharacterCasing.Upper

        Dim lblWhats As New Label() With {
            .Text = "¿No tenés código? Pedilo por WhatsApp al 11 5555 0199 o a licencias@soporte.example",
            .Location = New Point(26, 182),
            .Size = New Size(405, 40),
            .ForeColor = Color.FromArgb(90, 100, 115),
            .Font = New Font("Segoe UI", 9.0!)
        }
        Dim lnkWhats As New LinkLabel() With {
            .Text = "Escribir por WhatsApp",
            .Location = New Point(26, 222),
            .AutoSize = True,
            .Font = New Font("Segoe UI Semibold", 9.0!)
        }
        ' Any exception from Process.Start is caught and discarded, so the dialog stays open if
        ' the link cannot be launched.
        AddHandler lnkWhats.LinkClicked, Sub()
                                            Try
                                                Process.Start("https://wa.me/5491155550199?text=" & Uri.EscapeDataString("Hola! Quiero el código de licencia de JalnoLin."))
                                            Catch
                                            End Try
                                        End Sub

        Dim btnActualizar As New Button() With {
            .Text = "Actualizar",
            .Location = New Point(26, 248),
            .Size = New Size(125, 34),
            .BackColor = Color.FromArgb(0, 140, 190),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat
        }
        AddHandler btnActualizar.Click, AddressOf ActualizarLicencia

        Dim btnCerrar As New Button() With {
            .Text = If(licenciaVencida, "Salir", "Cerrar"),
            .Location = New Point(306, 248),
            .Size = New Size(125, 34),
            .FlatStyle = FlatStyle.Flat
        }
        ' Setting DialogResult closes the modal form. When the licence has expired, closing gives
        ' Cancel, while a successful renewal gives OK; otherwise both give OK.
        AddHandler btnCerrar.Click, Sub() DialogResult = If(bloquearCierre, DialogResult.Cancel, DialogResult.OK)

        Controls.AddRange(New Control() {titulo, lblEstado, lblCodigo, txtCodigo, lblWhats, lnkWhats, btnActualizar, btnCerrar})
        ' Enter triggers the renewal and Esc triggers the close button, so the keyboard follows
        ' the same Cancel/OK rule as the mouse.
        AcceptButton = btnActualizar
        CancelButton = btnCerrar
        ' The status is read only here, once; after a successful renewal the form closes instead
        ' of refreshing.
        MostrarEstado()
    End Sub

    Private Sub MostrarEstado()
        Dim estado = LicenciaService.ObtenerEstado()
        ' Negative day counts are clamped, so -3 is shown as 0 days remaining.
        Dim diasRestantes = If(estado.DiasRestantes < 0, 0, estado.DiasRestantes)
        ' A fixed pattern with the invariant culture keeps the separators as '/' whatever the
        ' system locale.
        Dim fecha = Convert.ToDateTime(estado.FechaLimite).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        lblEstado.Text = "Válida hasta: " & fecha & " (" & diasRestantes.ToString() & " días restantes)"
        ' For a licence that is no longer valid, the text set above is replaced, so the clamped
        ' day count is not shown.
        If Not estado.EstaVigente Then
            lblEstado.Text = "Licencia vencida el " & fecha & ". Ingresá un código para continuar."
        End If
    End Sub

    Private Sub ActualizarLicencia(sender As Object, e As EventArgs)
        Dim mensaje As String = ""
        ' The same mensaje variable is shown on both paths. On failure the form stays open and the
        ' entered code is selected and focused, ready to be retyped.
        If Not LicenciaService.AplicarCodigo(txtCodigo.Text, mensaje) Then
            MessageBox.Show(mensaje, "Licencia", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCodigo.SelectAll()
            txtCodigo.Focus()
            Return
        End If
        MessageBox.Show(mensaje, "Licencia", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Closes the dialog with OK only after the code was accepted.
        DialogResult = DialogResult.OK
    End Sub

End Class
