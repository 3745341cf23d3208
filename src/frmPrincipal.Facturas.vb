' Prints and opens sales invoices from the main form's grid tabs, and marks a selected invoice as
' voided in the FacturasAfip table. Grid printing is passed to ImpresionTabla.Imprimir, with a
' title and a one-line filter summary built from the tab's filter controls. The print, view and
' void actions all start from IdSeleccionado, and each treats a value of zero or less as "nothing
' selected". Invoice printing sets the shared fields comprobanteVentaId and
' comprobanteFilaSiguiente just before the PrintPage handler runs, so those fields must be set
' before Print is called.
Imports System.Data.SQLite

Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    Private Function ColumnasVisiblesOrdenadas(grilla As DataGridView) As List(Of DataGridViewColumn)
        Dim columnas As New List(Of DataGridViewColumn)
        For Each c As DataGridViewColumn In grilla.Columns
            If c.Visible Then columnas.Add(c)
        Next
        ' The columns come from grilla.Columns in collection order, so they are sorted by
        ' DisplayIndex to follow the left-to-right order the user actually sees, including any
        ' columns the user has dragged.
        columnas.Sort(Function(a, b) a.DisplayIndex.CompareTo(b.DisplayIndex))
        Return columnas
    End Function

    Private Sub ImprimirDataGridView(grilla As DataGridView, titulo As String, Optional subtitulo As String = "")
        ' With the default subtitulo the printout gets an empty subtitle line.
        ImpresionTabla.Imprimir(Me, grilla, titulo, subtitulo, True)
    End Sub

    Private Sub ImprimirGrilla(nombreTab As String)
        ' Tabs without a registered grid are ignored without a message.
        If Not grillas.ContainsKey(nombreTab) Then Exit Sub

        Dim tituloImpresion As String = nombreTab
        Dim filtrosAplicados As New List(Of String)()
        ' Only the "Informes" tab and tabs whose entity is "Ventas" add control-based filters.
        ' Every other tab can only get the search-box text as a filter.
        If nombreTab = "Informes" Then
            If cboInformeTipo IsNot Nothing AndAlso cboInformeTipo.Text <> "" Then tituloImpresion = "Informe: " & cboInformeTipo.Text
            If chkInformeFecha IsNot Nothing AndAlso chkInformeFecha.Checked Then filtrosAplicados.Add("Del " & dtpInformeDesde.Value.ToString("dd/MM/yyyy") & " al " & dtpInformeHasta.Value.ToString("dd/MM/yyyy"))
            For Each item In New Dictionary(Of String, ComboBox) From {
                {"Sucursal", cboInformeSucursal},
                {"Cliente", cboInformeCliente},
                {"Rubro", cboInformeRubro},
                {"Proveedor", cboInformeProveedor},
                {"Forma de pago", cboInformePrecio}
            }
                ' SelectedIndex > 0 skips both the first list item and no selection (-1), so only
                ' a later choice is printed as a filter.
                If item.Value IsNot Nothing AndAlso item.Value.SelectedIndex > 0 Then filtrosAplicados.Add(item.Key & ": " & item.Value.Text)
            Next
            If txtInformeProducto IsNot Nothing AndAlso txtInformeProducto.Text.Trim() <> "" Then filtrosAplicados.Add("Producto: " & txtInformeProducto.Text.Trim())
        ElseIf entidades.ContainsKey(nombreTab) AndAlso entidades(nombreTab) = "Ventas" Then
            If chkVtaFecha IsNot Nothing AndAlso chkVtaFecha.Checked Then filtrosAplicados.Add("Del " & dtpVtaDesde.Value.ToString("dd/MM/yyyy") & " al " & dtpVtaHasta.Value.ToString("dd/MM/yyyy"))
            For Each item In New Dictionary(Of String, ComboBox) From {
                {"Sucursal", cboVtaSucursal},
                {"Forma de pago", cboVtaFormaPago},
                {"Rubro", cboVtaRubro},
                {"Proveedor", cboVtaProveedor}
            }
                If item.Value IsNot Nothing AndAlso item.Value.SelectedIndex > 0 Then filtrosAplicados.Add(item.Key & ": " & item.Value.Text)
            Next
        End If
        ' The search filter is added last, so in the subtitle it always follows the date and combo
        ' filters.
        If txtBuscarGrilla.ContainsKey(nombreTab) AndAlso txtBuscarGrilla(nombreTab).Text.Trim() <> "" Then filtrosAplicados.Add("Búsqueda: " & txtBuscarGrilla(nombreTab).Text.Trim())

        ' Filters are joined with a spaced middle dot, e.g. "Sucursal: X   ·   Búsqueda: y". With
        ' no filters the subtitle is empty.
        ImpresionTabla.Imprimir(Me, grillas(nombreTab), tituloImpresion, String.Join("   ·   ", filtrosAplicados), True)
    End Sub

    ''' <summary>
    ''' Splits anchoTotal across the columns in proportion to FillWeight, with each weight raised to
    ''' at least 1. For weights 100, 50 and 0.5 at 600: the total weight is 151, giving 397, 199 and
    ''' 4. CInt rounds each share on its own, so the sum can be a little above or below anchoTotal.
    ''' </summary>
    Private Function CalcularAnchosImpresion(columnas As List(Of DataGridViewColumn), anchoTotal As Integer) As List(Of Integer)
        Dim pesoTotal As Single = 0
        For Each c In columnas
            pesoTotal += Math.Max(1.0F, c.FillWeight)
        Next
        ' This keeps the divisor non-zero. An empty list gets a total weight of 1 and returns an
        ' empty result.
        pesoTotal = Math.Max(1.0F, pesoTotal)

        Dim anchos As New List(Of Integer)()
        For Each c In columnas
            anchos.Add(CInt((Math.Max(1.0F, c.FillWeight) / pesoTotal) * anchoTotal))
        Next
        Return anchos
    End Function

    Private Sub ImprimirFacturaSeleccionada(nombreTab As String)
        Try
            Dim idFactura As Integer = IdSeleccionado(nombreTab)
            If idFactura <= 0 Then
                MessageBox.Show("Seleccioná una venta para imprimir la factura.", "Factura", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Both fields are set before the document exists, so when PrintPage fires they hold
            ' this sale's Id and a counter reset to zero rather than values left from an earlier
            ' print job.
            comprobanteVentaId = idFactura : comprobanteFilaSiguiente = 0
            Using doc As New System.Drawing.Printing.PrintDocument()
                doc.DocumentName = "Factura venta " & comprobanteVentaId.ToString()
                AddHandler doc.PrintPage, AddressOf ImprimirFacturaVenta
                Using dialogo As New PrintDialog()
                    dialogo.Document = doc
                    dialogo.UseEXDialog = True
                    ' Printing only happens if the user confirms the dialog. Cancelling closes
                    ' both Using blocks without printing.
                    If dialogo.ShowDialog(Me) = DialogResult.OK Then
                        doc.Print()
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' The stack trace is shown along with the message, unlike the warning dialogs in the
            ' view actions.
            MessageBox.Show("No se pudo imprimir la factura:" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.Message & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.StackTrace, "Factura", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub VerFacturaSeleccionada(nombreTab As String)
        Try
            Dim idFactura As Integer = IdSeleccionado(nombreTab)
            ' With no selection, this opens the same form call used by VerFacturaModelo instead of
            ' showing a "select a sale" message.
            If idFactura <= 0 Then
                Using frm As New frmFacturaVenta(0, True, False)
                    frm.ShowDialog(Me)
                End Using
                Exit Sub
            End If

            Using frm As New frmFacturaVenta(idFactura, False, False)
                frm.ShowDialog(Me)
            End Using
        Catch ex As Exception
            ' Any failure, including one thrown by the form for the selected Id, falls back to the
            ' same blank form after the warning.
            MessageBox.Show("No se pudo leer la venta seleccionada. Se abrirá una factura estándar vacía." & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.Message, "Factura", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Using frm As New frmFacturaVenta(0, True, False)
                frm.ShowDialog(Me)
            End Using
        End Try
    End Sub

    Private Sub VerComprobanteVentaSinArca(nombreTab As String)
        Try
            Dim idFactura As Integer = IdSeleccionado(nombreTab)
            ' Unlike VerFacturaSeleccionada, a missing selection here stops with a message and
            ' never opens a blank form.
            If idFactura <= 0 Then
                MessageBox.Show("Seleccioná una venta para ver el comprobante.", "Comprobante sin ARCA", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            Using frm As New frmFacturaVenta(idFactura, False, True)
                frm.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudo abrir el comprobante:" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.Message, "Comprobante sin ARCA", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub VerFacturaModelo()
        Try
            Using frm As New frmFacturaVenta(0, True, False)
                frm.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudo abrir la factura modelo:" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.Message & Chr(13) & Chr(10) & Chr(13) & Chr(10) & ex.StackTrace, "Factura", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' This procedure has no Try block, so exceptions from the queries or CargarTodo reach the
    ''' caller. The checks run in a fixed order: selection, row exists, not already voided,
    ''' confirmation, reason. Only after all of them does the UPDATE run, followed by the audit
    ''' insert.
    ''' </summary>
    Private Sub AnularFacturaSeleccionada(nombreTab As String)
        Dim idFactura As Integer = IdSeleccionado(nombreTab)
        If idFactura <= 0 Then
            MessageBox.Show("Seleccioná una factura para anular.", "Anular factura", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim dt As DataTable = BaseDatos.ObtenerTabla(
            "SELECT TOP 1 Id, VentaId, PuntoVenta, TipoComprobante, NumeroComprobante, Estado, ImporteTotal " &
            "FROM FacturasAfip WHERE Id=@Id",
            New SQLiteParameter() {BaseDatos.Param("@Id", idFactura)})

        If dt.Rows.Count = 0 Then
            MessageBox.Show("No se encontró la factura seleccionada.", "Anular factura", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim f As DataRow = dt.Rows(0)
        ' The comparison ignores case, so "anulada" also stops a second void. A missing Estado
        ' reads as "" and passes the check.
        If String.Equals(ValorFila(f, "Estado", ""), "Anulada", StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show("La factura ya está anulada.", "Anular factura", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' If either value is missing, ValorFila's "" default leaves that side of the dash empty.
        Dim numero As String = ValorFila(f, "PuntoVenta", "") & "-" & ValorFila(f, "NumeroComprobante", "")
        If MessageBox.Show("Vas a marcar como ANULADA la factura " & numero & "." & vbCrLf &
                           vbCrLf &
                           "Esto no borra la venta ni elimina el CAE. Si es una factura fiscal ya autorizada, la anulación contable se hace con la nota de crédito correspondiente.",
                           "Confirmar anulación", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
            Exit Sub
        End If

        ' InputBox returns an empty string on Cancel, so cancelling the prompt ends up in the same
        ' "needs a reason" branch as a blank entry.
        Dim motivo As String = InputBox("Motivo de la anulación:", "Anular factura", "Anulación administrativa").Trim()
        If motivo = "" Then
            MessageBox.Show("La anulación necesita un motivo.", "Anular factura", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        BaseDatos.EjecutarSQL("UPDATE FacturasAfip SET Estado='Anulada', FechaAnulacion=GETDATE(), MotivoAnulacion=@Motivo, AnuladaPorUsuarioId=@UsuarioId WHERE Id=@Id",
            New SQLiteParameter() {
                BaseDatos.Param("@Motivo", motivo),
                BaseDatos.Param("@UsuarioId", Sesion.UsuarioId),
                BaseDatos.Param("@Id", idFactura)
            })
        ' The audit Detalle repeats the invoice number and the reason, so the log entry is
        ' readable even without reading the FacturasAfip row.
        BaseDatos.EjecutarSQL("INSERT INTO Auditoria (UsuarioId, Tabla, RegistroId, Accion, Detalle) " &
            "VALUES (@UsuarioId, 'FacturasAfip', @Id, 'Anular', @Detalle)",
            New SQLiteParameter() {
                BaseDatos.Param("@UsuarioId", Sesion.UsuarioId),
                BaseDatos.Param("@Id", idFactura),
                BaseDatos.Param("@Detalle", "Factura " & numero & " anulada. Motivo: " & motivo)
            })
        ' The grids are reloaded so the new Estado is visible before the success message appears.
        CargarTodo()
        MessageBox.Show("Factura anulada correctamente.", "Anular factura", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
End Class
