''' <summary>
''' Builds a dialog that edits the ARCA electronic-invoicing settings and runs three actions through
''' ArcaFacturacionService: testing the connection, reading the last authorized number, and
''' requesting a CAE. The constructor creates every control first and then fills them from
''' ArcaConfig.Cargar. LeerConfig and LeerSolicitud rebuild the config and the request from whatever
''' is on screen at that moment. Each action builds its own service from those values and runs
''' inside EjecutarAccion, which shows a wait cursor and sends any exception to MostrarError. The
''' total box is recalculated whenever the net or the VAT amount changes.
''' </summary>
Public Class frmArca

    ' The optional service addresses of arca.cfg have no field on screen; they are kept from the
    ' loaded file so the actions use them and Guardar configuración does not drop them.
    Private urlWsaaGuardada As String = ""
    Private urlWsfeGuardada As String = ""

    Public Sub New()
        Text = "ARCA - Facturación Electrónica"
        ShowIcon = False
        ClientSize = New Size(820, 560)
        MinimumSize = New Size(720, 500)
        StartPosition = FormStartPosition.CenterParent
        Font = New Font("Segoe UI", 9.0F)

        ' Construir must run first, because the controls that CargarConfig fills are only created
        ' inside the Crear methods.
        Construir()
        CargarConfig()
    End Sub

    Private Sub Construir()
        Dim encabezado As New Label With {
            .Text = "  ARCA - Configuración y Facturación",
            .Dock = DockStyle.Top,
            .Height = 42,
            .BackColor = Color.FromArgb(8, 37, 67),
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI", 13.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' Two fixed 142-pixel rows hold the connection and receipt groups, and the third row takes
        ' the remaining height, so only the result area grows with the window.
        Dim principal As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(12), .ColumnCount = 1, .RowCount = 3, .BackColor = Color.FromArgb(248, 250, 252)}
        principal.RowStyles.Add(New RowStyle(SizeType.Absolute, 142))
        principal.RowStyles.Add(New RowStyle(SizeType.Absolute, 142))
        principal.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim gbConexion As New GroupBox With {.Text = "Conexión", .Dock = DockStyle.Fill, .Padding = New Padding(8)}
        Dim gbComprobante As New GroupBox With {.Text = "Comprobante", .Dock = DockStyle.Fill, .Padding = New Padding(8)}
        Dim gbResultado As New GroupBox With {.Text = "Resultado", .Dock = DockStyle.Fill, .Padding = New Padding(8)}

        CrearConexion(gbConexion)
        CrearComprobante(gbComprobante)
        CrearResultado(gbResultado)

        principal.Controls.Add(gbConexion, 0, 0)
        principal.Controls.Add(gbComprobante, 0, 1)
        principal.Controls.Add(gbResultado, 0, 2)

        ' The Fill panel is added before the Top header because docking lays out the collection
        ' from its last item back; this way the header claims its 42 pixels first and the panel
        ' fills the rest.
        Controls.Add(principal)
        Controls.Add(encabezado)
    End Sub

    Private Sub CrearConexion(contenedor As GroupBox)
        Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 6, .RowCount = 3}
        ' Absolute columns hold the labels and percent columns split the leftover width among the
        ' fields.
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 86))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 50))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 26))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 82))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20))
        For indice As Integer = 0 To 2
            grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        Next

        cboAmbiente = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        ' Index 1 means production; CargarConfig and LeerConfig both depend on this item order.
        cboAmbiente.Items.AddRange(New Object() {"HOMO - Pruebas", "PROD - Producción"})
        txtCuit = New TextBox With {.Dock = DockStyle.Fill}
        ' Assigning a value below Minimum throws, so CargarConfig clamps the stored point of sale
        ' to at least 1 before setting it.
        nudPuntoVenta = New NumericUpDown With {.Dock = DockStyle.Fill, .Minimum = 1, .Maximum = 99999}
        txtCertificado = New TextBox With {.Dock = DockStyle.Fill}
        Dim btnCertificado As New Button With {.Text = "Buscar", .Dock = DockStyle.Fill}
        txtPassword = New TextBox With {.Dock = DockStyle.Fill, .UseSystemPasswordChar = True}
        Dim btnGuardar As New Button With {.Text = "Guardar configuración", .Dock = DockStyle.Fill, .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}

        grid.Controls.Add(LabelForm("Ambiente:"), 0, 0)
        grid.Controls.Add(cboAmbiente, 1, 0)
        grid.Controls.Add(LabelForm("CUIT:"), 2, 0)
        grid.Controls.Add(txtCuit, 3, 0)
        grid.Controls.Add(LabelForm("Pto. venta:"), 4, 0)
        grid.Controls.Add(nudPuntoVenta, 5, 0)

        grid.Controls.Add(LabelForm("Certificado:"), 0, 1)
        grid.Controls.Add(txtCertificado, 1, 1)
        ' The certificate path spans columns 1 to 4 so the Buscar button sits alone in column 5.
        grid.SetColumnSpan(txtCertificado, 4)
        grid.Controls.Add(btnCertificado, 5, 1)

        grid.Controls.Add(LabelForm("Clave PFX:"), 0, 2)
        grid.Controls.Add(txtPassword, 1, 2)
        ' The password spans columns 1 and 2, column 3 stays empty, and the save button spans
        ' columns 4 and 5.
        grid.SetColumnSpan(txtPassword, 2)
        grid.Controls.Add(btnGuardar, 4, 2)
        grid.SetColumnSpan(btnGuardar, 2)

        contenedor.Controls.Add(grid)

        AddHandler btnCertificado.Click, AddressOf BuscarCertificado
        AddHandler btnGuardar.Click, AddressOf GuardarConfig
    End Sub

    Private Sub CrearComprobante(contenedor As GroupBox)
        Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 6, .RowCount = 3}
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 112))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 34))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 72))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 26))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 52))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20))
        For indice As Integer = 0 To 2
            grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        Next

        cboTipoComprobante = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        ' CodigoCombo uses the number before the first dash of each item, so every item text must
        ' start with its numeric code; index 0 is the default that CargarConfig selects.
        cboTipoComprobante.Items.AddRange(New Object() {"6 - Factura B", "1 - Factura A", "11 - Factura C"})
        cboConcepto = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        cboConcepto.Items.AddRange(New Object() {"1 - Productos", "2 - Servicios", "3 - Productos y servicios"})
        cboDocTipo = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        cboDocTipo.Items.AddRange(New Object() {"99 - Consumidor final", "80 - CUIT", "96 - DNI"})
        txtDocNro = New TextBox With {.Dock = DockStyle.Fill, .Text = "0"}
        txtNeto = New TextBox With {.Dock = DockStyle.Fill, .Text = "0"}
        txtIva = New TextBox With {.Dock = DockStyle.Fill, .Text = "0"}
        txtTotal = New TextBox With {.Dock = DockStyle.Fill, .Text = "0"}

        grid.Controls.Add(LabelForm("Tipo:"), 0, 0)
        grid.Controls.Add(cboTipoComprobante, 1, 0)
        grid.Controls.Add(LabelForm("Concepto:"), 2, 0)
        grid.Controls.Add(cboConcepto, 3, 0)
        grid.SetColumnSpan(cboConcepto, 3)

        grid.Controls.Add(LabelForm("Documento:"), 0, 1)
        grid.Controls.Add(cboDocTipo, 1, 1)
        grid.Controls.Add(LabelForm("Número:"), 2, 1)
        grid.Controls.Add(txtDocNro, 3, 1)
        grid.SetColumnSpan(txtDocNro, 3)

        grid.Controls.Add(LabelForm("Neto:"), 0, 2)
        grid.Controls.Add(txtNeto, 1, 2)
        grid.Controls.Add(LabelForm("IVA:"), 2, 2)
        grid.Controls.Add(txtIva, 3, 2)
        grid.Controls.Add(LabelForm("Total:"), 4, 2)
        grid.Controls.Add(txtTotal, 5, 2)

        contenedor.Controls.Add(grid)
        ' Only the net and VAT boxes trigger recalculation, so a value typed into Total is
        ' overwritten the next time either of them changes.
        AddHandler txtNeto.TextChanged, AddressOf RecalcularTotal
        AddHandler txtIva.TextChanged, AddressOf RecalcularTotal
    End Sub

    Private Sub CrearResultado(contenedor As GroupBox)
        Dim acciones As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 38}
        Dim btnProbar As New Button With {.Text = "Probar conexión", .Size = New Size(135, 30)}
        Dim btnUltimo As New Button With {.Text = "Ver último número", .Size = New Size(145, 30)}
        Dim btnSolicitar As New Button With {.Text = "Solicitar CAE", .Size = New Size(125, 30), .BackColor = Color.FromArgb(0, 120, 70), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        acciones.Controls.AddRange(New Control() {btnProbar, btnUltimo, btnSolicitar})

        ' This single read-only box receives the output of every action and every error message.
        txtResultado = New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical, .ReadOnly = True}
        contenedor.Controls.Add(txtResultado)
        ' The result box is added before the Top button strip for the same docking-order reason as
        ' in Construir.
        contenedor.Controls.Add(acciones)
        ' Under Mono a multiline TextBox goes back to its own 20-pixel height when its handle is
        ' created, after the Fill layout, so that layout runs again once the dialog is shown.
        AddHandler Shown, Sub() contenedor.PerformLayout()

        AddHandler btnProbar.Click, AddressOf ProbarConexion
        AddHandler btnUltimo.Click, AddressOf VerUltimo
        AddHandler btnSolicitar.Click, AddressOf SolicitarCae
    End Sub

    Private Sub CargarConfig()
        Dim config As ArcaConfig = ArcaConfig.Cargar()
        ' A production config selects index 1 and any other config selects the testing item.
        cboAmbiente.SelectedIndex = If(config.EsProduccion, 1, 0)
        txtCuit.Text = config.Cuit
        ' Example: a stored point of sale of 0 shows as 1 instead of throwing on assignment.
        nudPuntoVenta.Value = Math.Max(1, config.PuntoVenta)
        txtCertificado.Text = config.CertificadoPfx
        txtPassword.Text = config.CertificadoPassword
        urlWsaaGuardada = config.UrlWsaa
        urlWsfeGuardada = config.UrlWsfe
        ' The receipt fields are not read from the config; each opening starts with Factura B,
        ' concept 3 and consumer final.
        cboTipoComprobante.SelectedIndex = 0
        cboConcepto.SelectedIndex = 2
        cboDocTipo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Ambiente is written back as "PROD" or "HOMO" from the combo index. The password is the only
    ''' text taken untrimmed, and the two URLs come from the stored fields so saving keeps them.
    ''' </summary>
    Private Function LeerConfig() As ArcaConfig
        Return New ArcaConfig With {
            .Ambiente = If(cboAmbiente.SelectedIndex = 1, "PROD", "HOMO"),
            .Cuit = txtCuit.Text.Trim(),
            .PuntoVenta = Convert.ToInt32(nudPuntoVenta.Value),
            .CertificadoPfx = txtCertificado.Text.Trim(),
            .CertificadoPassword = txtPassword.Text,
            .UrlWsaa = urlWsaaGuardada,
            .UrlWsfe = urlWsfeGuardada
        }
    End Function

    ''' <summary>
    ''' Each number is parsed through ValorDecimal with 0 as the fallback argument. Total is taken
    ''' from its box rather than recomputed, and CLng rounds a fractional document number to a whole
    ''' one.
    ''' </summary>
    Private Function LeerSolicitud() As ArcaFacturaSolicitud
        Return New ArcaFacturaSolicitud With {
            .ComprobanteTipo = CodigoCombo(cboTipoComprobante),
            .Concepto = CodigoCombo(cboConcepto),
            .DocTipo = CodigoCombo(cboDocTipo),
            .DocNro = CLng(ValorDecimal(txtDocNro.Text, 0R)),
            .ImporteNeto = CDec(ValorDecimal(txtNeto.Text, 0R)),
            .ImporteIva = CDec(ValorDecimal(txtIva.Text, 0R)),
            .ImporteTotal = CDec(ValorDecimal(txtTotal.Text, 0R))
        }
    End Function

    Private Sub BuscarCertificado(sender As Object, e As EventArgs)
        Using dialogo As New OpenFileDialog()
            dialogo.Filter = "Certificados PFX/P12|*.pfx;*.p12|Todos los archivos|*.*"
            If dialogo.ShowDialog() = DialogResult.OK Then
                txtCertificado.Text = dialogo.FileName
            End If
        End Using
    End Sub

    Private Sub GuardarConfig(sender As Object, e As EventArgs)
        Try
            Dim config As ArcaConfig = LeerConfig()
            ' Validar runs before Guardar. An exception from either one goes to MostrarError, and
            ' the success text is then not shown.
            config.Validar()
            config.Guardar()
            ' The message shows the path returned by ArcaConfig.RutaArchivo, so the user sees
            ' where the file was written.
            txtResultado.Text = "Configuración guardada en " & ArcaConfig.RutaArchivo()
        Catch ex As Exception
            MostrarError(ex)
        End Try
    End Sub

    Private Sub ProbarConexion(sender As Object, e As EventArgs)
        ' The service is built from the current screen values, so unsaved edits take effect
        ' without pressing Guardar configuración.
        EjecutarAccion(Sub()
                           Dim servicio As New ArcaFacturacionService(LeerConfig())
                           txtResultado.Text = servicio.ProbarConexion()
                       End Sub)
    End Sub

    Private Sub VerUltimo(sender As Object, e As EventArgs)
        EjecutarAccion(Sub()
                           Dim servicio As New ArcaFacturacionService(LeerConfig())
                           ' Only the selected receipt type code is passed here; the point of sale
                           ' reaches the service through the config.
                           Dim numero = servicio.ObtenerUltimoComprobante(CodigoCombo(cboTipoComprobante))
                           txtResultado.Text = "Último comprobante autorizado: " & numero.ToString()
                       End Sub)
    End Sub

    Private Sub SolicitarCae(sender As Object, e As EventArgs)
        ' Answering No returns before any service is created or any request is read.
        If MessageBox.Show("¿Solicitar CAE en ARCA con estos datos?", "Confirmar", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Return
        EjecutarAccion(Sub()
                           Dim servicio As New ArcaFacturacionService(LeerConfig())
                           ' LeerConfig and LeerSolicitud run inside the lambda, so their
                           ' conversion errors are also caught by EjecutarAccion and shown.
                           Dim autorizacion As ArcaFacturaResultado = servicio.SolicitarCAE(LeerSolicitud())
                           txtResultado.Text = "Resultado: " & autorizacion.Resultado & vbCrLf &
                                               "Comprobante: " & autorizacion.PuntoVenta & "-" & autorizacion.ComprobanteNumero & vbCrLf &
                                               "CAE: " & autorizacion.CAE & vbCrLf &
                                               "Vencimiento: " & autorizacion.VencimientoCAE & vbCrLf &
                                               "Observaciones: " & autorizacion.Observaciones
                       End Sub)
    End Sub

    ''' <summary>
    ''' The action runs synchronously on the UI thread, so the form does not respond until it
    ''' returns. Finally restores the cursor whether the action succeeds or throws.
    ''' </summary>
    Private Sub EjecutarAccion(accion As Action)
        Try
            Cursor = Cursors.WaitCursor
            accion.Invoke()
        Catch ex As Exception
            MostrarError(ex)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub RecalcularTotal(sender As Object, e As EventArgs)
        ' Example: net "100" and VAT "21" give "121.00", with the decimal separator following the
        ' current culture.
        txtTotal.Text = (ValorDecimal(txtNeto.Text, 0R) + ValorDecimal(txtIva.Text, 0R)).ToString("0.00")
    End Sub

    Private Sub MostrarError(ex As Exception)
        ' The message goes both to the result box, where it stays visible, and to a modal error
        ' box.
        txtResultado.Text = ex.Message
        MessageBox.Show(ex.Message, "ARCA", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Function CodigoCombo(combo As ComboBox) As Integer
        ' A combo with no selection yields code 0 instead of failing on Nothing.
        If combo.SelectedItem Is Nothing Then Return 0
        ' Example: "11 - Factura C" splits at the dash into "11 ", which is trimmed and read as
        ' 11; ValorEntero receives 0 as its fallback.
        Return ValorEntero(combo.SelectedItem.ToString().Split("-"c)(0).Trim(), 0)
    End Function

    Private Function LabelForm(texto As String) As Label
        ' The wider right margin of 8 separates each label from the field in the next column.
        Return New Label With {.Text = texto, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(3, 3, 8, 3)}
    End Function
End Class
