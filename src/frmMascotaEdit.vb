' A modal dialog that creates or edits one pet row in the Mascotas table for a given client, with
' all data access going through BaseDatos. The constructor builds the controls, fills the species
' and breed combos from the database, and then, only when an id is given, copies the existing row
' into the controls. The photo is kept as raw bytes in _foto. Loading a file, pressing the remove
' button, or reading the stored row sets it, and saving writes it back. Guardar validates the
' name, maps empty choices to DBNull and runs UPDATE when an id exists or INSERT otherwise. It
' sets DialogResult to OK only after the SQL succeeds.
Imports System.Data.SQLite

Public Class frmMascotaEdit
    Inherits Form

    ''' <summary>
    ''' When this is null the dialog creates a new row; when it has a value, that value picks the
    ''' title, triggers CargarMascota and makes Guardar run UPDATE instead of INSERT.
    ''' </summary>
    Private ReadOnly _id As Integer?
    ''' <summary>
    ''' Written to ClienteId on both INSERT and UPDATE, so saving an existing pet also assigns it to
    ''' this client.
    ''' </summary>
    Private ReadOnly _clienteId As Integer
    Private ReadOnly cAzulOsc As Color = Color.FromArgb(8, 37, 67)

    Private txtNombre As TextBox
    Private txtColor As TextBox
    Private txtChip As TextBox
    Private txtAler As TextBox
    Private txtMed As TextBox
    Private txtObs As TextBox
    Private cboEspecie As ComboBox : Private cboRaza As ComboBox : Private cboSexo As ComboBox
    Private nudPeso As NumericUpDown
    Private chkCastrado As CheckBox, chkActiva As CheckBox
    Private pic As PictureBox
    ''' <summary>
    ''' Bytes written to the Foto column on every save; Nothing means no photo and is passed to
    ''' ParamBin as is.
    ''' </summary>
    Private _foto As Byte() = Nothing

    Public Sub New(id As Integer?, clienteId As Integer)
        _id = id : _clienteId = clienteId
        Text = If(id.HasValue, "Editar mascota", "Nueva mascota")
        ShowIcon = False : StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(680, 520) : BackColor = Color.White
        Font = New Font("Segoe UI", 9.5F) : FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        Try
            ' If the icon can't be extracted the error is ignored and the form keeps its default
            ' icon.
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try
        ' Order matters: Construir creates the combos that CargarCombos binds, and the combos must
        ' have their rows before CargarMascota sets SelectedValue on them.
        Construir() : CargarCombos()
        If _id.HasValue Then CargarMascota()
    End Sub

    Private Sub Construir()
        Dim pnlCab As New Panel With {.Dock = DockStyle.Top, .Height = 46, .BackColor = cAzulOsc}
        pnlCab.Controls.Add(New Label With {.Text = "Mascota", .Dock = DockStyle.Fill,
                                            .ForeColor = Color.White,
                                            .Font = New Font("Segoe UI Semibold", 12, FontStyle.Bold),
                                            .TextAlign = ContentAlignment.MiddleLeft,
                                            .Padding = New Padding(16, 0, 0, 0)})

        ' Foto
        Dim pnlFoto As New Panel With {.Dock = DockStyle.Left, .Width = 200, .Padding = New Padding(12), .BackColor = Color.White}
        pic = New PictureBox With {.Dock = DockStyle.Top, .Height = 176, .SizeMode = PictureBoxSizeMode.Zoom,
                                   .BorderStyle = BorderStyle.FixedSingle,
                                   .BackColor = Color.FromArgb(245, 248, 250)}
        Dim btnFoto As New Button With {.Text = "Cargar foto", .Dock = DockStyle.Top, .Height = 30, .Margin = New Padding(0, 6, 0, 0),
                                        .BackColor = Color.FromArgb(0, 120, 190), .ForeColor = Color.White,
                                        .FlatStyle = FlatStyle.Flat}
        Dim btnQuitar As New Button With {.Text = "Quitar foto", .Dock = DockStyle.Top, .Height = 28, .FlatStyle = FlatStyle.Flat}
        AddHandler btnFoto.Click, AddressOf CargarFoto
        ' Clears both the preview and the bytes, so the next save writes Foto with no photo.
        AddHandler btnQuitar.Click, Sub()
                                        _foto = Nothing
                                        pic.Image = Nothing
                                    End Sub
        ' Controls docked to the same edge stack with the last added nearest the edge, so adding
        ' in this order puts pic at the top, then btnFoto, then btnQuitar.
        pnlFoto.Controls.Add(btnQuitar) : pnlFoto.Controls.Add(btnFoto) : pnlFoto.Controls.Add(pic)

        ' Twelve rows match the FilaGrid calls for indexes 0 to 11.
        Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 12,
                                               .BackColor = Color.White, .Padding = New Padding(10, 8, 12, 8)}
        ' The label column has a fixed width of 110 px, and the input column takes the rest.
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        txtNombre = New TextBox : txtColor = New TextBox : txtChip = New TextBox
        cboEspecie = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cboRaza = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        cboSexo = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        ' The empty first item lets sex stay unset; Guardar turns an empty text into NULL.
        cboSexo.Items.AddRange(New Object() {"", "Macho", "Hembra", "Otro"})
        ' CargarMascota clamps stored weights to this Maximum, because assigning a Value outside
        ' the range throws.
        nudPeso = New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 9999, .TextAlign = HorizontalAlignment.Right}
        chkCastrado = New CheckBox With {.Text = "Castrado", .AutoSize = True}
        chkActiva = New CheckBox With {.Text = "Activa", .Checked = True, .AutoSize = True}
        txtAler = New TextBox With {.Multiline = True, .Height = 34, .ScrollBars = ScrollBars.Vertical}
        txtMed = New TextBox With {.Multiline = True, .Height = 34, .ScrollBars = ScrollBars.Vertical}
        txtObs = New TextBox With {.Multiline = True, .Height = 34, .ScrollBars = ScrollBars.Vertical}

        FilaGrid(grid, 0, "Nombre", txtNombre)
        FilaGrid(grid, 1, "Especie", cboEspecie)
        FilaGrid(grid, 2, "Raza", cboRaza)
        FilaGrid(grid, 3, "Sexo", cboSexo)
        FilaGrid(grid, 4, "Color", txtColor)
        FilaGrid(grid, 5, "Peso kg", nudPeso)
        FilaGrid(grid, 6, "Chip", txtChip)
        ' An empty label leaves column 0 blank, so the checkbox sits alone in the input column.
        FilaGrid(grid, 7, "", chkCastrado)
        FilaGrid(grid, 8, "Alergias", txtAler)
        FilaGrid(grid, 9, "Medicación", txtMed)
        FilaGrid(grid, 10, "Observac.", txtObs)
        FilaGrid(grid, 11, "", chkActiva)

        Dim pnlBot As New Panel With {.Dock = DockStyle.Bottom, .Height = 52, .BackColor = Color.FromArgb(245, 248, 250),
                                      .Padding = New Padding(14, 10, 14, 10)}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Dock = DockStyle.Right, .Width = 130,
                                           .BackColor = Color.FromArgb(34, 150, 90), .ForeColor = Color.White,
                                           .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 10)}
        btnGuardar.FlatAppearance.BorderSize = 0
        AddHandler btnGuardar.Click, AddressOf Guardar
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Dock = DockStyle.Right, .Width = 110, .FlatStyle = FlatStyle.Flat,
                                            .Margin = New Padding(0, 0, 8, 0)}
        ' Setting DialogResult on a modal form closes it, and nothing is saved.
        AddHandler btnCancelar.Click, Sub() DialogResult = DialogResult.Cancel
        ' Under the same docking rule, btnGuardar sits at the right edge, the 8 px panel is a gap,
        ' and btnCancelar goes to its left.
        pnlBot.Controls.Add(btnGuardar) : pnlBot.Controls.Add(New Panel With {.Dock = DockStyle.Right, .Width = 8}) : pnlBot.Controls.Add(btnCancelar)

        ' grid is added first so it is docked last and fills whatever space the photo panel,
        ' bottom bar and header leave.
        Controls.Add(grid) : Controls.Add(pnlFoto) : Controls.Add(pnlBot) : Controls.Add(pnlCab)
    End Sub

    Private Sub FilaGrid(grid As TableLayoutPanel, fila As Integer, etiqueta As String, ctrl As Control)
        ' Tall controls get their height plus 6 px for the 3 px top and bottom margin set below;
        ' for example, a multiline box of 34 px gets a 40 px row. All others get 32 px.
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, If(ctrl.Height > 30, ctrl.Height + 6, 32)))
        If etiqueta <> "" Then
            grid.Controls.Add(New Label With {.Text = etiqueta, .Dock = DockStyle.Fill,
                                              .TextAlign = ContentAlignment.MiddleLeft,
                                              .ForeColor = Color.FromArgb(20, 45, 75)}, 0, fila)
        End If
        ctrl.Dock = DockStyle.Fill : ctrl.Margin = New Padding(0, 3, 0, 3)
        grid.Controls.Add(ctrl, 1, fila)
    End Sub

    Private Sub CargarCombos()
        ' Each combo shows the Texto column and returns Id as SelectedValue. A "(ninguno)" row
        ' with a DBNull Id is put at position 0 so that "no species" or "no breed" can be chosen
        ' and later saved as NULL.
        Dim dtE = BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Especies ORDER BY Nombre")
        dtE.Rows.InsertAt(FilaVacia(dtE), 0)
        cboEspecie.DisplayMember = "Texto" : cboEspecie.ValueMember = "Id" : cboEspecie.DataSource = dtE

        Dim dtR = BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Razas ORDER BY Nombre")
        dtR.Rows.InsertAt(FilaVacia(dtR), 0)
        cboRaza.DisplayMember = "Texto" : cboRaza.ValueMember = "Id" : cboRaza.DataSource = dtR
    End Sub

    Private Function FilaVacia(dt As DataTable) As DataRow
        Dim r = dt.NewRow()
        ' Guardar maps this DBNull Id to a NULL column value.
        r("Id") = DBNull.Value : r("Texto") = "(ninguno)" : Return r
    End Function

    Private Sub CargarMascota()
        Dim dt = BaseDatos.ObtenerTabla("SELECT * FROM Mascotas WHERE Id=@Id", New SQLiteParameter() {BaseDatos.Param("@Id", _id.Value)})
        ' With no matching row, the controls keep their defaults.
        If dt.Rows.Count = 0 Then Return
        Dim r = dt.Rows(0)
        txtNombre.Text = Convert.ToString(r("Nombre"))
        ' When the stored id is NULL, the combo stays on the "(ninguno)" row. The Id columns are
        ' Int64 (SQLite), and Mono only matches a value of the same type.
        If r("EspecieId") IsNot DBNull.Value Then cboEspecie.SelectedValue = Convert.ToInt64(r("EspecieId"))
        If r("RazaId") IsNot DBNull.Value Then cboRaza.SelectedValue = Convert.ToInt64(r("RazaId"))
        ' A NULL Sexo converts to an empty string, which selects the blank item.
        cboSexo.Text = Convert.ToString(r("Sexo"))
        txtColor.Text = Convert.ToString(r("Color"))
        ' Stored weights above the control's Maximum are clamped; for example, 12000 shows as
        ' 9999.
        If r("PesoKg") IsNot DBNull.Value Then nudPeso.Value = Math.Min(Convert.ToDecimal(r("PesoKg")), nudPeso.Maximum)
        txtChip.Text = Convert.ToString(r("Chip"))
        ' Only a stored value of exactly 1 checks the box; NULL or any other number leaves it
        ' unchecked.
        chkCastrado.Checked = (r("Castrado") IsNot DBNull.Value AndAlso Convert.ToInt32(r("Castrado")) = 1)
        txtAler.Text = Convert.ToString(r("Alergias"))
        txtMed.Text = Convert.ToString(r("MedicacionHabitual"))
        txtObs.Text = Convert.ToString(r("Observaciones"))
        ' Unlike Castrado, a NULL here counts as active, and any nonzero value checks the box.
        chkActiva.Checked = (r("Activa") Is DBNull.Value OrElse Convert.ToInt32(r("Activa")) <> 0)
        ' The column check lets loading work against a table without a Foto column. If decoding
        ' fails after the cast, the bytes stay in _foto and are written back unchanged on save,
        ' with no preview shown.
        If dt.Columns.Contains("Foto") AndAlso r("Foto") IsNot DBNull.Value Then
            Try
                _foto = DirectCast(r("Foto"), Byte())
                Using ms = New IO.MemoryStream(_foto)
                    pic.Image = Image.FromStream(ms)
                End Using
            Catch
            End Try
        End If
    End Sub

    Private Sub CargarFoto(sender As Object, e As EventArgs)
        ' Cancelling the file dialog leaves the current photo and bytes untouched.
        Using ofd As New OpenFileDialog With {.Filter = "Imágenes|*.jpg;*.jpeg;*.png;*.bmp;*.gif"}
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                ' The source image is disposed once the resized copy is made, which releases the
                ' file Image.FromFile keeps open.
                Using orig = Image.FromFile(ofd.FileName)
                    Dim imgRedim = Redimensionar(orig, 500, 500)
                    pic.Image = imgRedim
                    Using ms = New IO.MemoryStream()
                        ' Every loaded file is re-encoded as JPEG whatever its original format, so
                        ' new photos are always stored as JPEG bytes. If anything here throws, the
                        ' error is shown in a message box.
                        imgRedim.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
                        _foto = ms.ToArray()
                    End Using
                End Using
            Catch ex As Exception
                MessageBox.Show("No se pudo cargar la imagen: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Function Redimensionar(original As Image, maxAncho As Integer, maxAlto As Integer) As Image
        ' The smaller of the two ratios makes both sides fit the box while keeping the aspect
        ' ratio; for example, 2000x1000 gives min(0.25, 0.5) = 0.25 and a result of 500x250.
        Dim escala As Double = Math.Min(CDbl(maxAncho) / original.Width, CDbl(maxAlto) / original.Height)
        ' Images are never enlarged; for example, 300x200 gives min(1.67, 2.5), which is clamped
        ' to 1, so the result stays 300x200.
        If escala >= 1.0 Then escala = 1.0
        Dim ancho = CInt(original.Width * escala), alto = CInt(original.Height * escala)
        Dim bmp As New Bitmap(ancho, alto)
        Using g = Graphics.FromImage(bmp)
            ' Bicubic interpolation keeps downscaled photos smooth.
            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(original, 0, 0, ancho, alto)
        End Using
        Return bmp
    End Function

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' The name is the only required field; a name of only spaces is rejected and the dialog
        ' stays open.
        If txtNombre.Text.Trim() = "" Then
            MessageBox.Show("El nombre de la mascota es obligatorio.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' SelectedValue is Nothing when nothing is selected and DBNull for the "(ninguno)" row;
        ' both become DBNull so the column is stored as NULL. Otherwise it is the Int64 Id from
        ' the bound table.
        Dim vEsp As Object = If(cboEspecie.SelectedValue Is Nothing OrElse cboEspecie.SelectedValue Is DBNull.Value, DBNull.Value, cboEspecie.SelectedValue)
        Dim vRaza As Object = If(cboRaza.SelectedValue Is Nothing OrElse cboRaza.SelectedValue Is DBNull.Value, DBNull.Value, cboRaza.SelectedValue)
        Dim vSexo As Object = If(cboSexo.Text <> "", CObj(cboSexo.Text), DBNull.Value)
        Try
            If _id.HasValue Then
                ' Every column, Foto included, is overwritten, so a photo removed in the dialog is
                ' also cleared in the database.
                BaseDatos.EjecutarSQL("UPDATE Mascotas SET ClienteId=@Cli,Nombre=@Nom,EspecieId=@Esp,RazaId=@Raza,Sexo=@Sexo,Color=@Color,PesoKg=@Peso,Chip=@Chip,Castrado=@Cast,Alergias=@Ale,MedicacionHabitual=@Med,Observaciones=@Obs,Activa=@Act,Foto=@Foto WHERE Id=@Id",
                    New SQLiteParameter() {BaseDatos.Param("@Cli", _clienteId), BaseDatos.Param("@Nom", txtNombre.Text.Trim()),
                     BaseDatos.Param("@Esp", vEsp), BaseDatos.Param("@Raza", vRaza), BaseDatos.Param("@Sexo", vSexo),
                     BaseDatos.Param("@Color", txtColor.Text.Trim()), BaseDatos.Param("@Peso", nudPeso.Value),
                     BaseDatos.Param("@Chip", txtChip.Text.Trim()), BaseDatos.Param("@Cast", chkCastrado.Checked),
                     BaseDatos.Param("@Ale", txtAler.Text.Trim()), BaseDatos.Param("@Med", txtMed.Text.Trim()),
                     BaseDatos.Param("@Obs", txtObs.Text.Trim()), BaseDatos.Param("@Act", chkActiva.Checked),
                     BaseDatos.ParamBin("@Foto", _foto), BaseDatos.Param("@Id", _id.Value)})
            Else
                BaseDatos.EjecutarSQL("INSERT INTO Mascotas (ClienteId,Nombre,EspecieId,RazaId,Sexo,Color,PesoKg,Chip,Castrado,Alergias,MedicacionHabitual,Observaciones,Activa,Foto) VALUES (@Cli,@Nom,@Esp,@Raza,@Sexo,@Color,@Peso,@Chip,@Cast,@Ale,@Med,@Obs,@Act,@Foto)",
                    New SQLiteParameter() {BaseDatos.Param("@Cli", _clienteId), BaseDatos.Param("@Nom", txtNombre.Text.Trim()),
                     BaseDatos.Param("@Esp", vEsp), BaseDatos.Param("@Raza", vRaza), BaseDatos.Param("@Sexo", vSexo),
                     BaseDatos.Param("@Color", txtColor.Text.Trim()), BaseDatos.Param("@Peso", nudPeso.Value),
                     BaseDatos.Param("@Chip", txtChip.Text.Trim()), BaseDatos.Param("@Cast", chkCastrado.Checked),
                     BaseDatos.Param("@Ale", txtAler.Text.Trim()), BaseDatos.Param("@Med", txtMed.Text.Trim()),
                     BaseDatos.Param("@Obs", txtObs.Text.Trim()), BaseDatos.Param("@Act", chkActiva.Checked),
                     BaseDatos.ParamBin("@Foto", _foto)})
            End If
            ' Reached only when the SQL ran without throwing; this closes the dialog with OK.
            DialogResult = DialogResult.OK
        Catch ex As Exception
            ' On failure the dialog stays open with all inputs intact, so the user can correct
            ' them and save again.
            MessageBox.Show("No se pudo guardar la mascota: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
