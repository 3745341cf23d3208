' Builds a modal dialog for editing a single company-settings record, and stores it in the
' ConfiguracionEmpresa table through the BaseDatos helper. The constructor creates the controls
' first and then fills them from the lowest-Id row. Guardar writes everything back as row Id 1,
' inserting it the first time and updating it afterwards. The optional logo lives in _logoBytes,
' which both the logo buttons and the save path share. Loaded images are shrunk to fit 300x120,
' then kept as PNG bytes for the Logo column.
Imports System.Data.SQLite
Imports System.Drawing.Imaging
Imports System.IO

Partial Public Class frmConfigEmpresa

    ''' <summary>
    ''' Nothing means the company has no logo, and Guardar then writes NULL to the Logo column.
    ''' Cargar fills it from the database, the load button replaces it with PNG bytes and the remove
    ''' button clears it.
    ''' </summary>
    Private _logoBytes As Byte() ' bytes del logo (si el usuario carga uno)

    ''' <summary>
    ''' Construir must run before Cargar, because Cargar writes into the text boxes, the numeric
    ''' box, the check box and the picture box that Construir creates.
    ''' </summary>
    Public Sub New()
        Text = "Configuración de Empresa"
        ShowIcon = False
        ClientSize = New Size(620, 575)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        BackColor = Color.White
        Font = New Font("Segoe UI", 9)
        Construir()
        Cargar()
    End Sub

    ''' <summary>
    ''' Creates every control and docks it into place. The dialog has a header strip, a body panel
    ''' holding the field grid and the logo group, and a button footer.
    ''' </summary>
    Private Sub Construir()
        Dim header As New Label With {.Text = "  Mi Empresa", .Dock = DockStyle.Top, .Height = 42, .BackColor = Color.FromArgb(8, 37, 67), .ForeColor = Color.White, .Font = New Font("Segoe UI", 13, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft}

        Dim wrap As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(18)}
        ' Nine fixed 34-pixel rows plus 10 pixels give a height of 316. The grid uses Dock Top
        ' instead of Fill, so its size comes from this value.
        Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Top, .Height = 9 * 34 + 10, .ColumnCount = 2, .RowCount = 9}
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For i As Integer = 0 To 8
            grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        Next

        txtRazon = New TextBox With {.Dock = DockStyle.Fill}
        txtFantasia = New TextBox With {.Dock = DockStyle.Fill}
        txtCuit = New TextBox With {.Dock = DockStyle.Fill}
        txtIva = New TextBox With {.Dock = DockStyle.Fill}
        ' The range is 1 to 99999, which is why Cargar raises a stored value below 1 before
        ' assigning it.
        nudPuntoVenta = New NumericUpDown With {.Dock = DockStyle.Fill, .Minimum = 1, .Maximum = 99999}
        txtDomicilio = New TextBox With {.Dock = DockStyle.Fill}
        txtTelefono = New TextBox With {.Dock = DockStyle.Fill}
        txtEmail = New TextBox With {.Dock = DockStyle.Fill}
        chkArca = New CheckBox With {.Text = "Usar facturación ARCA/AFIP", .Dock = DockStyle.Fill}

        AgregarFila(grid, 0, "Razón social", txtRazon)
        AgregarFila(grid, 1, "Nombre fantasía", txtFantasia)
        AgregarFila(grid, 2, "CUIT", txtCuit)
        AgregarFila(grid, 3, "Condición IVA", txtIva)
        AgregarFila(grid, 4, "Punto de venta", nudPuntoVenta)
        AgregarFila(grid, 5, "Domicilio", txtDomicilio)
        AgregarFila(grid, 6, "Teléfono", txtTelefono)
        AgregarFila(grid, 7, "Email", txtEmail)
        ' The checkbox sits in the value column of the last row and has no label in column 0.
        grid.Controls.Add(chkArca, 1, 8)

        ' ────────────── Sección logo ──────────────
        Dim grpLogo As New GroupBox With {
            .Text = "Logo para comprobantes",
            .Dock = DockStyle.Top,
            .Height = 155,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .Padding = New Padding(12)
        }

        ' The fixed locations of these controls inside the group box are chosen to match the group
        ' box's 155-pixel height.
        picLogo = New PictureBox With {
            .Location = New Point(12, 24),
            .Size = New Size(150, 110),
            .BorderStyle = BorderStyle.FixedSingle,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.FromArgb(240, 240, 240)
        }
        ' Mostrar placeholder de "Sin imagen"
        MostrarPlaceholder(picLogo)

        Dim lblLogoInfo As New Label With {
            .Text = "Formatos: JPG, PNG, BMP" & vbCrLf &
                    "Tamaño recomendado: 300x120 px" & vbCrLf &
                    "Se muestra en el encabezado y comprobantes.",
            .Location = New Point(180, 26),
            .Size = New Size(360, 58),
            .Font = New Font("Segoe UI", 8.5, FontStyle.Regular),
            .ForeColor = Color.FromArgb(80, 80, 100)
        }

        Dim btnCargarLogo As New Button With {
            .Text = "Cargar imagen...",
            .Location = New Point(180, 104),
            .Size = New Size(150, 30),
            .BackColor = Color.FromArgb(0, 140, 190),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }

        Dim btnQuitarLogo As New Button With {
            .Text = "Sin logo",
            .Location = New Point(340, 104),
            .Size = New Size(100, 30),
            .FlatStyle = FlatStyle.Flat
        }

        ' These handlers are the only code that changes _logoBytes after the dialog has loaded.
        AddHandler btnCargarLogo.Click, AddressOf CargarLogoClick
        AddHandler btnQuitarLogo.Click, AddressOf QuitarLogoClick

        grpLogo.Controls.AddRange({picLogo, lblLogoInfo, btnCargarLogo, btnQuitarLogo})

        ' Both children are docked Top, and by the same last-added-first rule the grid takes the
        ' top strip. The logo group therefore sits directly below the fields.
        wrap.Controls.Add(grpLogo)
        wrap.Controls.Add(grid)
        Controls.Add(wrap)

        Dim footer As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 54, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(18, 8, 18, 8), .BackColor = Color.FromArgb(245, 248, 250)}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Width = 110, .Height = 32, .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Width = 110, .Height = 32, .FlatStyle = FlatStyle.Flat}
        AddHandler btnGuardar.Click, AddressOf Guardar
        ' Setting DialogResult on a form shown modally closes it, so Cancel discards every edit
        ' without touching the database.
        AddHandler btnCancelar.Click, Sub() DialogResult = DialogResult.Cancel
        footer.Controls.Add(btnGuardar)
        footer.Controls.Add(btnCancelar)
        ' The footer is added after the Fill panel, so it claims its bottom strip first and the
        ' body fills only the remaining space.
        Controls.Add(footer)
        ' Docked controls are laid out from the last added to the first: the header goes last so it
        ' takes its Top strip before the body fills what is left.
        Controls.Add(header)
    End Sub

    ''' <summary>
    ''' If the table is empty the method returns early, leaving the fields blank and the "Sin logo"
    ''' placeholder in place, and the first save then inserts the row.
    ''' </summary>
    Private Sub Cargar()
        ' LIMIT 1 with ORDER BY Id reads the lowest-Id row, which is row 1 once Guardar has run.
        Dim dt = BaseDatos.ObtenerTabla("SELECT * FROM ConfiguracionEmpresa ORDER BY Id LIMIT 1")
        If dt.Rows.Count = 0 Then Return
        Dim r = dt.Rows(0)
        txtRazon.Text = Controles.ValorTexto(r("RazonSocial"))
        txtFantasia.Text = Controles.ValorTexto(r("NombreFantasia"))
        txtCuit.Text = Controles.ValorTexto(r("Cuit"))
        txtIva.Text = Controles.ValorTexto(r("CondicionIva"))
        ' Math.Max keeps the value at or above the control's Minimum of 1; for example, a stored 0
        ' loads as 1.
        nudPuntoVenta.Value = Math.Max(1, Controles.ValorEntero(r("PuntoVenta"), 1))
        txtDomicilio.Text = Controles.ValorTexto(r("Domicilio"))
        txtTelefono.Text = Controles.ValorTexto(r("Telefono"))
        txtEmail.Text = Controles.ValorTexto(r("Email"))
        chkArca.Checked = Convert.ToBoolean(r("UsaFacturacionAfip"))

        ' Cargar logo si existe y tiene columna Logo
        If dt.Columns.Contains("Logo") AndAlso Not IsDBNull(r("Logo")) Then
            ' The bytes are kept even when they fail to decode, so saving without touching the
            ' logo writes them back unchanged.
            _logoBytes = r("Logo")
            Dim img = ObtenerImagenDesdeBytes(_logoBytes)
            If img IsNot Nothing Then picLogo.Image = img
        End If
    End Sub

    ''' <summary>
    ''' Blank or whitespace-only razón social stops the save before any database write. All text
    ''' fields are trimmed before they are stored.
    ''' </summary>
    Private Sub Guardar(sender As Object, e As EventArgs)
        If txtRazon.Text.Trim = "" Then
            MessageBox.Show("Cargá la razón social.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Guarda logo como Binary si hay bytes
        Dim logoParam As New SQLiteParameter("@Logo", DbType.Binary) With {
            .Value = If(_logoBytes IsNot Nothing, CType(_logoBytes, Object), DBNull.Value)
        }
        ' The @Logo parameter is built with an explicit Binary type, and its Object cast lets both
        ' branches of If share one type. A removed logo therefore stores NULL. The fixed Id of 1
        ' with ON CONFLICT makes repeated saves update the same row instead of adding new ones,
        ' and FechaActualizacion is refreshed on both the insert and the update paths.
        BaseDatos.EjecutarSQL("INSERT INTO ConfiguracionEmpresa (Id, RazonSocial, NombreFantasia, Cuit, CondicionIva, PuntoVenta, Domicilio, Telefono, Email, UsaFacturacionAfip, Logo, FechaActualizacion) " &
                              "VALUES (1, @Razon, @Fantasia, @Cuit, @Iva, @PuntoVenta, @Domicilio, @Telefono, @Email, @Arca, @Logo, CURRENT_TIMESTAMP) " &
                              "ON CONFLICT(Id) DO UPDATE SET RazonSocial=@Razon, NombreFantasia=@Fantasia, Cuit=@Cuit, CondicionIva=@Iva, PuntoVenta=@PuntoVenta, " &
                              "Domicilio=@Domicilio, Telefono=@Telefono, Email=@Email, UsaFacturacionAfip=@Arca, Logo=@Logo, FechaActualizacion=CURRENT_TIMESTAMP",
                              BaseDatos.Param("@Razon", txtRazon.Text.Trim), BaseDatos.Param("@Fantasia", txtFantasia.Text.Trim),
                              BaseDatos.Param("@Cuit", txtCuit.Text.Trim), BaseDatos.Param("@Iva", txtIva.Text.Trim),
                              BaseDatos.Param("@PuntoVenta", Convert.ToInt32(nudPuntoVenta.Value)),
                              BaseDatos.Param("@Domicilio", txtDomicilio.Text.Trim), BaseDatos.Param("@Telefono", txtTelefono.Text.Trim),
                              BaseDatos.Param("@Email", txtEmail.Text.Trim), BaseDatos.Param("@Arca", chkArca.Checked),
                              logoParam)
        MessageBox.Show("Configuración guardada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Closing with OK tells the caller that the configuration changed.
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' On success the preview and _logoBytes are both replaced. If the file cannot be read or
    ''' decoded, the exception is shown and neither is assigned.
    ''' </summary>
    Private Sub CargarLogoClick(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Title = "Seleccionar logo de la empresa"
            dlg.Filter = "Imágenes (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp"
            ' Cancelling the file dialog leaves the current logo untouched.
            If dlg.ShowDialog() <> DialogResult.OK Then Return

            Try
                ' Whatever the source format, the stored bytes are always PNG of the resized
                ' image, so the database never holds the original file.
                Using img As Image = Image.FromFile(dlg.FileName)
                    ' Redimensionar si es muy grande (máx 300x120)
                    Using redimensionada As Image = RedimensionarImagen(img, 300, 120)
                        ' The PictureBox gets its own copy because redimensionada is disposed when this
                        ' Using block ends.
                        picLogo.Image = New Bitmap(redimensionada)
                        ' Guardar como bytes PNG
                        Using ms As New MemoryStream()
                            ' The bytes are encoded from the same resized image that is shown, so
                            ' the preview matches what will be saved.
                            redimensionada.Save(ms, ImageFormat.Png)
                            _logoBytes = ms.ToArray()
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' The caught message is shown to the user, who can then pick another file.
                MessageBox.Show("No se pudo cargar la imagen: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The change only takes effect in the database when Guardar runs; cancelling the dialog keeps
    ''' the stored logo.
    ''' </summary>
    Private Sub QuitarLogoClick(sender As Object, e As EventArgs)
        If MessageBox.Show("¿Quitar el logo?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            _logoBytes = Nothing
            picLogo.Image = Nothing
            MostrarPlaceholder(picLogo)
        End If
    End Sub

    ''' <summary>
    ''' Scales proportionally so the result fits inside maxAncho by maxAlto. It always returns a new
    ''' Bitmap, which the caller must dispose.
    ''' </summary>
    Private Function RedimensionarImagen(original As Image, maxAncho As Integer, maxAlto As Integer) As Image
        Dim ratioAncho As Double = CDbl(maxAncho) / original.Width
        Dim ratioAlto As Double = CDbl(maxAlto) / original.Height
        Dim scale As Double = Math.Min(ratioAncho, ratioAlto)
        ' Images that already fit are copied but never enlarged. For example, 200x100 against
        ' 300x120 gives ratios 1.5 and 1.2, so the copy is returned unchanged.
        If scale >= 1 Then Return New Bitmap(original)
        ' A 600x200 image gives ratios 0.5 and 0.6, so the scale is 0.5 and the result is 300x100.
        ' The Max with 1 keeps very thin images from reaching zero; for example, 3000x10 scales by
        ' 0.1 to a height of 1.
        Dim newW As Integer = Math.Max(1, CInt(original.Width * scale))
        Dim newH As Integer = Math.Max(1, CInt(original.Height * scale))
        Dim dest As New Bitmap(newW, newH, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(dest)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(original, 0, 0, newW, newH)
        End Using
        Return dest
    End Function

    ''' <summary>
    ''' Empty or missing bytes and undecodable data all return Nothing, so callers only need one
    ''' null check.
    ''' </summary>
    Private Function ObtenerImagenDesdeBytes(bytes As Byte()) As Image
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
        Try
            Using ms As New MemoryStream(bytes)
                Using img As Image = Image.FromStream(ms)
                    ' Image.FromStream needs its stream to stay open for as long as the image
                    ' lives. Copying into a new Bitmap breaks that link, so the MemoryStream can
                    ' be disposed here.
                    Return New Bitmap(img)
                End Using
            End Using
        Catch
            ' Any decode failure is swallowed, and Cargar then keeps showing the placeholder.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Draws a grey "Sin logo" card sized to the PictureBox, 150x110 here, and assigns it as the
    ''' image.
    ''' </summary>
    Private Sub MostrarPlaceholder(pic As PictureBox)
        Dim bmp As New Bitmap(pic.Width, pic.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.FromArgb(220, 220, 230))
            ' Width and height minus one keep the right and bottom border lines inside the bitmap.
            g.DrawRectangle(Pens.LightGray, New Rectangle(0, 0, bmp.Width - 1, bmp.Height - 1))
            Using sf As New StringFormat()
                sf.Alignment = StringAlignment.Center
                sf.LineAlignment = StringAlignment.Center
                g.DrawString("Sin logo", New Font("Segoe UI", 8, FontStyle.Italic), Brushes.Gray,
                             New RectangleF(0, 0, bmp.Width, bmp.Height), sf)
            End Using
        End Using
        pic.Image = bmp
    End Sub

    ''' <summary>
    ''' Places the label in column 0 and the editor in column 1 of the given row, with both filling
    ''' their cells.
    ''' </summary>
    Private Sub AgregarFila(grid As TableLayoutPanel, fila As Integer, etiqueta As String, control As Control)
        grid.Controls.Add(New Label With {.Text = etiqueta, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, fila)
        grid.Controls.Add(control, 1, fila)
    End Sub
End Class
