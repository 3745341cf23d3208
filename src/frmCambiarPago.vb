' A modal dialog that changes the payment method of one sale, identified by the id given to the
' constructor. The constructor builds the controls, and then Cargar fills the method list, reads
' the sale's current method, total, pay-on-delivery flag and notes into fields, and shows the
' sale's change history. Guardar uses that snapshot to write the new method, the account amount
' and the rebuilt notes back to the sale. It then appends a history row with the old and new
' values and closes with OK. Cancel closes without writing anything.
Imports System.Data.SQLite

Public Class frmCambiarPago
    Inherits Form

    ''' <summary>
    ''' The sale this dialog edits. It is fixed at construction and used as the key in every query.
    ''' </summary>
    Private ReadOnly _ventaId As Integer
    ''' <summary>
    ''' _total, _fpActual, _domActual and _obsActual hold the sale as Cargar read it. Guardar writes
    ''' them to history as the "previous" values and rebuilds the notes from _obsActual.
    ''' </summary>
    Private _total As Decimal = 0D
    Private _fpActual As String = ""
    Private _domActual As Boolean = False
    Private _obsActual As String = ""
    ''' <summary>
    ''' Set after the sale query finishes without an exception, even when no row matched the id.
    ''' Guardar does nothing while this is False.
    ''' </summary>
    Private _ventaLeida As Boolean = False
    Private ReadOnly cAzulOsc As Color = Color.FromArgb(8, 37, 67)

    Private lblActual As Label
    Private cboForma As ComboBox
    Private chkDomicilio As CheckBox
    Private dgvHist As DataGridView

    Public Sub New(ByVal ventaId As Integer)
        _ventaId = ventaId
        Text = "Cambiar forma de pago"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        ClientSize = New Size(500, 440)
        BackColor = Color.White
        Font = New Font("Segoe UI", 9.5F)
        ' If the icon cannot be extracted, the error is ignored and the dialog opens without the
        ' executable's icon.
        Try : Icon = Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath) : Catch : End Try
        ' Construir must run before Cargar, because Cargar fills cboForma, lblActual, chkDomicilio
        ' and dgvHist.
        Construir()
        Cargar()
    End Sub

    Private Sub Construir()
        ' Encabezado azul
        Dim pHead As New Panel() With {.Dock = DockStyle.Top, .Height = 46, .BackColor = cAzulOsc}
        pHead.Controls.Add(New Label() With {.Text = "Cambiar forma de pago", .Dock = DockStyle.Fill,
                           .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 12, FontStyle.Bold),
                           .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(16, 0, 0, 0)})

        ' Historial abajo
        Dim gbHist As New GroupBox() With {.Text = "Historial de cambios", .Dock = DockStyle.Bottom, .Height = 150,
                           .Padding = New Padding(8), .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                           .BackColor = Color.White}
        dgvHist = New DataGridView() With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False,
            .ReadOnly = True, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None, .Font = New Font("Segoe UI", 8.5F)}
        dgvHist.EnableHeadersVisualStyles = False
        dgvHist.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(12, 43, 94)
        dgvHist.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        gbHist.Controls.Add(dgvHist)

        Dim pForm As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(18, 14, 18, 8), .BackColor = Color.White}
        lblActual = New Label() With {.Text = "Forma de pago actual: —", .Dock = DockStyle.Top, .Height = 26, .ForeColor = Color.FromArgb(100, 116, 139)}
        Dim lblNueva As New Label() With {.Text = "Nueva forma de pago:", .Dock = DockStyle.Top, .Height = 24}
        cboForma = New ComboBox() With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 10)}
        Dim sep As New Panel() With {.Dock = DockStyle.Top, .Height = 10}
        chkDomicilio = New CheckBox() With {.Text = "Sigue como ""pago en domicilio"" (aún no cobrado)", .Dock = DockStyle.Top,
                           .Height = 28, .ForeColor = Color.FromArgb(20, 45, 75)}
        ' Controls docked to Top that are added later sit higher, so this reversed order shows
        ' lblActual first and chkDomicilio last.
        pForm.Controls.Add(chkDomicilio) : pForm.Controls.Add(sep) : pForm.Controls.Add(cboForma)
        pForm.Controls.Add(lblNueva) : pForm.Controls.Add(lblActual)

        ' Pie
        Dim pFoot As New Panel() With {.Dock = DockStyle.Bottom, .Height = 54, .BackColor = Color.FromArgb(245, 248, 250), .Padding = New Padding(14, 10, 14, 10)}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Dock = DockStyle.Right, .Width = 130, .BackColor = Color.FromArgb(34, 150, 90),
            .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 10F)}
        btnGuardar.FlatAppearance.BorderSize = 0
        AddHandler btnGuardar.Click, AddressOf Guardar
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Dock = DockStyle.Right, .Width = 110, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0, 0, 8, 0)}
        ' Setting DialogResult on a modal form closes it.
        AddHandler btnCancelar.Click, Sub() DialogResult = System.Windows.Forms.DialogResult.Cancel
        pFoot.Controls.Add(btnGuardar) : pFoot.Controls.Add(New Panel() With {.Dock = DockStyle.Right, .Width = 8}) : pFoot.Controls.Add(btnCancelar)

        ' The last control added is docked first, so pHead takes the top, pFoot the bottom, gbHist
        ' sits above the footer, and pForm fills what remains.
        Controls.Add(pForm) : Controls.Add(gbHist) : Controls.Add(pFoot) : Controls.Add(pHead)
    End Sub

    Private Sub Cargar()
        ' "Efectivo" is always the first option, even if the FormasPago query fails. The Contains
        ' check below keeps it from being listed twice.
        cboForma.Items.Add("Efectivo")
        Try
            Dim t = BaseDatos.ObtenerTabla("SELECT Nombre FROM FormasPago WHERE Activo=1 ORDER BY Nombre")
            For Each r As DataRow In t.Rows
                Dim n = Convert.ToString(r("Nombre")).Trim()
                ' Blank names and exact duplicates are skipped.
                If n <> "" AndAlso Not cboForma.Items.Contains(n) Then cboForma.Items.Add(n)
            Next
        Catch : End Try

        Try
            Dim t = BaseDatos.ObtenerTabla("SELECT FormaPago, Total, ISNULL(PagoEnDomicilio,0) AS Dom, Observaciones FROM Ventas WHERE Id=@Id", BaseDatos.Param("@Id", _ventaId))
            If t.Rows.Count > 0 Then
                _fpActual = Convert.ToString(t.Rows(0)("FormaPago"))
                ' A null Total becomes 0, and Guardar may later store that as the account amount.
                _total = If(t.Rows(0)("Total") Is DBNull.Value, 0D, Convert.ToDecimal(t.Rows(0)("Total")))
                _domActual = Convert.ToInt32(t.Rows(0)("Dom")) = 1
                _obsActual = Convert.ToString(t.Rows(0)("Observaciones"))
                lblActual.Text = "Forma de pago actual: " & If(_fpActual = "", "—", _fpActual) & If(_domActual, "   (pendiente en domicilio)", "")
                chkDomicilio.Checked = _domActual
                ' A current method that is inactive or not listed is appended so that it can still
                ' be preselected. Contains is case-sensitive but the loop below is not. For
                ' example, a stored "efectivo" is appended, yet the loop selects "Efectivo" at
                ' index 0.
                If Not cboForma.Items.Contains(_fpActual) AndAlso _fpActual <> "" Then cboForma.Items.Add(_fpActual)
                For i = 0 To cboForma.Items.Count - 1
                    If String.Equals(Convert.ToString(cboForma.Items(i)), _fpActual, StringComparison.OrdinalIgnoreCase) Then cboForma.SelectedIndex = i : Exit For
                Next
            End If
            _ventaLeida = True
        Catch ex As Exception
            MessageBox.Show("No se pudo leer la venta: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Falls back to the first item when nothing matched, for example when the sale was not
        ' found or its method is empty.
        If cboForma.SelectedIndex < 0 AndAlso cboForma.Items.Count > 0 Then cboForma.SelectedIndex = 0

        ' The history loads even when reading the sale failed.
        CargarHistorial()
    End Sub

    Private Sub CargarHistorial()
        Try
            ' The LEFT JOIN keeps history rows whose user is missing and shows them with an empty
            ' name. The newest change is listed first.
            Dim t = BaseDatos.ObtenerTabla("SELECT h.Fecha, ISNULL(u.Nombre,'') AS Usuario, ISNULL(h.FormaAnterior,'') AS [De], ISNULL(h.FormaNueva,'') AS [A] FROM HistorialPagoVenta h LEFT JOIN Usuarios u ON u.Id=h.UsuarioId WHERE h.VentaId=@V ORDER BY h.Fecha DESC",
                                 BaseDatos.Param("@V", _ventaId))
            dgvHist.DataSource = t
            If dgvHist.Columns.Contains("Fecha") Then dgvHist.Columns("Fecha").DefaultCellStyle.Format = "dd/MM/yy HH:mm"
        Catch : End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Returns silently when there is no selection or the sale was never read.
        If cboForma.SelectedItem Is Nothing OrElse Not _ventaLeida Then Exit Sub
        Dim nueva As String = Convert.ToString(cboForma.SelectedItem)
        ' Only methods whose name contains "corriente" or "cta" carry the full total as the
        ' account amount. For example, "Cuenta Corriente" gives _total, while "Efectivo" and
        ' "Tarjeta" give 0, which clears any earlier amount.
        Dim montoCta As Decimal = If(nueva.ToLowerInvariant().Contains("corriente") OrElse nueva.ToLowerInvariant().Contains("cta"), _total, 0D)
        ' Observaciones keeps its existing text; only the pay-on-delivery note is added or removed.
        Dim marcaDom As String = "PAGO EN DOMICILIO (a cobrar en la entrega)"
        ' Every copy of the marker is removed before it is re-added, so toggling the box never
        ' stacks it. For example, "Dejar en portería PAGO EN DOMICILIO (a cobrar en la entrega)"
        ' becomes "Dejar en portería", and if the box is checked the marker is appended again
        ' after one space.
        Dim obsBase As String = _obsActual.Replace(marcaDom, "").Trim()
        Dim obsDom As String = If(chkDomicilio.Checked, If(obsBase = "", marcaDom, obsBase & " " & marcaDom), obsBase)
        Try
            ' The history insert runs only if this update returns without an exception. On any
            ' error the message is shown and the dialog stays open.
            BaseDatos.EjecutarSQL("UPDATE Ventas SET FormaPago=@Fp, MontoCtaCte=@Cta, PagoEnDomicilio=@Dom, Observaciones=@Obs WHERE Id=@Id",
                        BaseDatos.Param("@Fp", nueva), BaseDatos.Param("@Cta", montoCta), BaseDatos.Param("@Dom", chkDomicilio.Checked), BaseDatos.Param("@Obs", obsDom), BaseDatos.Param("@Id", _ventaId))
            ' The previous values come from the snapshot taken at load time and are not read again
            ' at save.
            BaseDatos.EjecutarSQL("INSERT INTO HistorialPagoVenta (VentaId, FormaAnterior, FormaNueva, DomicilioAnterior, DomicilioNuevo, UsuarioId) VALUES (@V,@FA,@FN,@DA,@DN,@U)",
                        BaseDatos.Param("@V", _ventaId), BaseDatos.Param("@FA", _fpActual), BaseDatos.Param("@FN", nueva), BaseDatos.Param("@DA", _domActual), BaseDatos.Param("@DN", chkDomicilio.Checked), BaseDatos.Param("@U", Sesion.UsuarioId))
            ' Closes the dialog with OK so that the caller can tell a change was saved.
            DialogResult = System.Windows.Forms.DialogResult.OK
        Catch ex As Exception
            MessageBox.Show("No se pudo cambiar la forma de pago: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
