''' <summary>
''' Builds a borderless login dialog entirely in code, with a gradient brand panel on the left that
''' also serves as the drag handle and a form column on the right holding two rounded inputs and the
''' buttons. After building the controls, the constructor calls CargarMarcaEmpresa, which may
''' replace the subtitle and title with a stored company name and logo and ignores any database
''' error. Ingresar looks up an active user by the trimmed user name and the password as typed. On a
''' match it fills Sesion and sets DialogResult to OK, while Salir, the close button and Escape set
''' Cancel, so the caller reads the outcome from ShowDialog. Every rounded shape comes from
''' RutaRedondeada, used both as control Regions and as painted outlines.
''' </summary>
Public Class frmLogin

    ''' <summary>
    ''' Brand color shared by the left panel's base color, the Ingresar button and the focused input
    ''' outline, so changing it restyles all three at once.
    ''' </summary>
    Private ReadOnly cMarca As Color = Color.FromArgb(0, 120, 190)
    Private ReadOnly cTexto As Color = Color.FromArgb(15, 23, 42)
    Private ReadOnly cGris As Color = Color.FromArgb(110, 120, 135)
    Private ReadOnly cBordeInput As Color = Color.FromArgb(214, 222, 232)

    Public Sub New()
        Me.Text = "JalnoLin - Ingreso"
        Me.StartPosition = FormStartPosition.CenterScreen
        ' With no border there is no title bar, so the window can only be moved through
        ' ArrastreDown/ArrastreMove and closed through btnCerrar, Salir or Escape.
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(780, 460)
        Me.BackColor = Color.White
        Me.Font = New Font("Segoe UI", 10)
        Me.DoubleBuffered = True

        ' ============ PANEL IZQUIERDO (marca) ============
        Dim panelIzq As New Panel()
        panelIzq.Dock = DockStyle.Left
        panelIzq.Width = 330
        panelIzq.BackColor = cMarca
        ' The BackColor shows only until PintarMarca paints the gradient over the whole client
        ' area.
        AddHandler panelIzq.Paint, AddressOf PintarMarca
        AddHandler panelIzq.MouseDown, AddressOf ArrastreDown
        AddHandler panelIzq.MouseMove, AddressOf ArrastreMove
        ' Clearing the flag on mouse up stops ArrastreMove from moving the window on later mouse
        ' moves over the panel.
        AddHandler panelIzq.MouseUp, Sub() _drag = False

        ' Logo opcional (arriba del nombre, si está cargado en Configuración).
        picLogo.Location = New Point(45, 80)
        picLogo.Size = New Size(240, 90)
        picLogo.SizeMode = PictureBoxSizeMode.Zoom
        picLogo.BackColor = Color.Transparent
        ' Stays hidden unless CargarMarcaEmpresa decodes a logo, in which case it takes the
        ' title's place.
        picLogo.Visible = False

        ' Marca principal: siempre "PRIBERA"
        lblTitulo.Text = "PRIBERA"
        lblTitulo.Font = New Font("Segoe UI", 46, FontStyle.Bold)
        lblTitulo.ForeColor = Color.White
        lblTitulo.BackColor = Color.Transparent
        lblTitulo.AutoSize = False
        lblTitulo.Location = New Point(40, 165)
        lblTitulo.Size = New Size(270, 74)
        lblTitulo.TextAlign = ContentAlignment.MiddleLeft
        ' The title covers part of the panel, so it gets the same drag handlers; otherwise
        ' pressing on the text would not move the window.
        AddHandler lblTitulo.MouseDown, AddressOf ArrastreDown
        AddHandler lblTitulo.MouseMove, AddressOf ArrastreMove
        AddHandler lblTitulo.MouseUp, Sub() _drag = False

        lblSubtitulo.Text = "Sistema para pet shops, baños y veterinarias"
        lblSubtitulo.ForeColor = Color.FromArgb(223, 240, 250)
        lblSubtitulo.BackColor = Color.Transparent
        lblSubtitulo.Font = New Font("Segoe UI", 10.5)
        lblSubtitulo.Location = New Point(44, 245)
        lblSubtitulo.Size = New Size(250, 60)

        Dim lblVersion As New Label()
        lblVersion.Text = "v1.1.1"
        lblVersion.ForeColor = Color.FromArgb(190, 220, 235)
        lblVersion.BackColor = Color.Transparent
        lblVersion.Font = New Font("Segoe UI", 8.5)
        lblVersion.Location = New Point(44, 418)
        lblVersion.Size = New Size(120, 20)

        panelIzq.Controls.Add(picLogo)
        panelIzq.Controls.Add(lblTitulo)
        panelIzq.Controls.Add(lblSubtitulo)
        panelIzq.Controls.Add(lblVersion)

        ' ============ PANEL DERECHO (formulario) ============
        Dim panelDer As New Panel()
        panelDer.Dock = DockStyle.Fill
        panelDer.BackColor = Color.White

        ' Shared left edge and width for every row of the right column: the right panel is 780 -
        ' 330 = 450 wide, and 52 + 346 = 398 leaves a matching 52-pixel margin on the right.
        Dim X As Integer = 52
        Dim W As Integer = 346

        Dim lblBienvenida As New Label()
        lblBienvenida.Text = "Iniciar sesión"
        lblBienvenida.Location = New Point(X, 82)
        lblBienvenida.Size = New Size(W, 38)
        lblBienvenida.Font = New Font("Segoe UI Semibold", 20, FontStyle.Bold)
        lblBienvenida.ForeColor = cTexto

        Dim lblSub As New Label()
        lblSub.Text = "Ingresá tus datos para continuar"
        lblSub.Location = New Point(X, 122)
        lblSub.Size = New Size(W, 22)
        lblSub.ForeColor = cGris

        Dim lblU As New Label()
        lblU.Text = "USUARIO"
        lblU.Location = New Point(X, 174)
        lblU.Size = New Size(W, 18)
        lblU.Font = New Font("Segoe UI Semibold", 8, FontStyle.Bold)
        lblU.ForeColor = cGris

        ' The text box is placed inside a rounded 46-pixel container at y = 194, and the
        ' container, not the text box, is what panelDer receives.
        Dim cUsuario = CrearInputContenedor(X, 194, W, txtUsuario, False)
        txtUsuario.Text = ""

        Dim lblP As New Label()
        lblP.Text = "CONTRASEÑA"
        lblP.Location = New Point(X, 250)
        lblP.Size = New Size(W, 18)
        lblP.Font = New Font("Segoe UI Semibold", 8, FontStyle.Bold)
        lblP.ForeColor = cGris

        Dim cPass = CrearInputContenedor(X, 270, W, txtPassword, True)
        txtPassword.Text = ""

        ' Ingresar writes the failure message here, and nothing clears it because a successful
        ' match closes the dialog.
        lblError.ForeColor = Color.Firebrick
        lblError.Location = New Point(X, 320)
        lblError.Size = New Size(W, 18)
        lblError.Font = New Font("Segoe UI", 8.5)

        Dim btnIngresar As New Button()
        btnIngresar.Text = "Ingresar"
        btnIngresar.Location = New Point(X, 344)
        btnIngresar.Size = New Size(W, 46)
        btnIngresar.BackColor = cMarca
        btnIngresar.ForeColor = Color.White
        btnIngresar.FlatStyle = FlatStyle.Flat
        btnIngresar.Font = New Font("Segoe UI Semibold", 11.5, FontStyle.Bold)
        btnIngresar.Cursor = Cursors.Hand
        btnIngresar.FlatAppearance.BorderSize = 0
        btnIngresar.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 105, 165)
        AddHandler btnIngresar.Click, AddressOf Ingresar
        ' A Region is a fixed shape, so it is rebuilt on every Resize to follow the new size.
        AddHandler btnIngresar.Resize, Sub() RedondearControl(btnIngresar, 12)

        Dim btnSalir As New Button()
        btnSalir.Text = "Salir"
        btnSalir.Location = New Point(X, 400)
        btnSalir.Size = New Size(W, 38)
        btnSalir.BackColor = Color.White
        btnSalir.ForeColor = cGris
        btnSalir.FlatStyle = FlatStyle.Flat
        btnSalir.Cursor = Cursors.Hand
        btnSalir.FlatAppearance.BorderColor = cBordeInput
        ' Setting DialogResult on a modal form closes it, and Cancel tells the caller that no
        ' login took place.
        AddHandler btnSalir.Click, Sub() DialogResult = DialogResult.Cancel
        AddHandler btnSalir.Resize, Sub() RedondearControl(btnSalir, 12)

        ' Botón cerrar (✕) arriba a la derecha
        Dim btnCerrar As New Button()
        btnCerrar.Text = "✕"
        btnCerrar.Size = New Size(34, 30)
        ' 736 + 34 = 770 leaves a 10-pixel gap to the 780-pixel client edge, and the Top|Right
        ' anchor keeps that gap if the form is resized.
        btnCerrar.Location = New Point(736, 10)
        btnCerrar.FlatStyle = FlatStyle.Flat
        btnCerrar.BackColor = Color.White
        btnCerrar.ForeColor = Color.FromArgb(150, 160, 175)
        btnCerrar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnCerrar.Cursor = Cursors.Hand
        btnCerrar.FlatAppearance.BorderSize = 0
        btnCerrar.FlatAppearance.MouseOverBackColor = Color.FromArgb(245, 230, 230)
        AddHandler btnCerrar.Click, Sub() DialogResult = DialogResult.Cancel

        panelDer.Controls.AddRange(New Control() {lblBienvenida, lblSub, lblU, cUsuario, lblP, cPass, lblError, btnIngresar, btnSalir, btnCerrar})

        ' Controls added later are docked first, so panelIzq claims the left 330 pixels and
        ' panelDer fills the remaining 450.
        Me.Controls.Add(panelDer)
        Me.Controls.Add(panelIzq)

        ' Runs after every label and the picture box exist, because it may overwrite or hide them.
        CargarMarcaEmpresa()

        ' Enter triggers Ingresar and Escape clicks Salir.
        Me.AcceptButton = btnIngresar
        Me.CancelButton = btnSalir
        Me.ActiveControl = txtUsuario

        ' Bordes redondeados
        RedondearControl(btnIngresar, 12)
        RedondearControl(btnSalir, 12)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Deferred to OnShown so the window size is final, and radius 18 matches the outline drawn
        ' in OnPaint.
        AplicarBordesRedondeados(18)
    End Sub

    ' ===== Input con borde redondeado y resaltado al enfocar =====
    Private Function CrearInputContenedor(x As Integer, y As Integer, w As Integer, txt As TextBox, esPass As Boolean) As Panel
        ' A text box at (14,14) with width w - 28 leaves 14 pixels of padding on each side, so for
        ' w = 346 the box is 318 wide.
        Dim cont As New Panel() With {.Location = New Point(x, y), .Size = New Size(w, 46), .BackColor = Color.White}
        txt.BorderStyle = BorderStyle.None
        txt.Font = New Font("Segoe UI", 12)
        txt.Location = New Point(14, 14)
        txt.Width = w - 28
        If esPass Then txt.PasswordChar = "●"c
        cont.Controls.Add(txt)
        ' The outline reads ContainsFocus at paint time: brand color at width 1.6 when focused,
        ' border gray at width 1.2 otherwise. The rectangle is one pixel smaller so the right and
        ' bottom strokes stay inside the panel.
        AddHandler cont.Paint, Sub(s, e)
                                   e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                                   Using ruta As Drawing2D.GraphicsPath = RutaRedondeada(New Rectangle(0, 0, cont.Width - 1, cont.Height - 1), 12)
                                       Using p As New System.Drawing.Pen(If(cont.ContainsFocus, cMarca, cBordeInput), If(cont.ContainsFocus, 1.6F, 1.2F))
                                           e.Graphics.DrawPath(p, ruta)
                                       End Using
                                   End Using
                               End Sub
        ' A focus change does not repaint the container on its own, so Enter and Leave invalidate
        ' it to switch the outline.
        AddHandler txt.Enter, Sub() cont.Invalidate()
        AddHandler txt.Leave, Sub() cont.Invalidate()
        Return cont
    End Function

    ' ===== Redondeo =====
    Private Shared Function RutaRedondeada(rect As Rectangle, radio As Integer) As Drawing2D.GraphicsPath
        Dim path As New Drawing2D.GraphicsPath()
        Dim d As Integer = radio * 2
        path.AddArc(rect.X, rect.Y, d, d, 180, 90)
        path.AddArc(rect.Right - d, rect.Y, d, d, 270, 90)
        path.AddArc(rect.Right - d, rect.Bottom - d, d, d, 0, 90)
        path.AddArc(rect.X, rect.Bottom - d, d, d, 90, 90)
        path.CloseAllFigures()
        Return path
    End Function

    Private Sub RedondearControl(c As Control, radio As Integer)
        ' A zero width or height gives no usable shape, so the call does nothing.
        If c.Width <= 0 OrElse c.Height <= 0 Then Return
        Using ruta As Drawing2D.GraphicsPath = RutaRedondeada(New Rectangle(0, 0, c.Width, c.Height), radio)
            ' A Region clips both painting and mouse hits, so the cut corners are neither drawn
            ' nor clickable.
            c.Region = New Region(ruta)
        End Using
    End Sub

    Private Sub AplicarBordesRedondeados(radio As Integer)
        ' Uses the full window size, which equals the client size because the form has no border.
        Using ruta As Drawing2D.GraphicsPath = RutaRedondeada(New Rectangle(0, 0, Me.Width, Me.Height), radio)
            Me.Region = New Region(ruta)
        End Using
    End Sub

    ' ===== Panel izquierdo: gradiente + círculos decorativos =====
    Private Sub PintarMarca(sender As Object, e As PaintEventArgs)
        Dim p As Panel = CType(sender, Panel)
        ' A gradient brush cannot be built on an empty rectangle, which is what a collapsed panel
        ' has.
        If p.ClientRectangle.Width = 0 OrElse p.ClientRectangle.Height = 0 Then Return
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using brocha As New Drawing2D.LinearGradientBrush(p.ClientRectangle, Color.FromArgb(13, 42, 78), Color.FromArgb(0, 130, 200), Drawing2D.LinearGradientMode.ForwardDiagonal)
            e.Graphics.FillRectangle(brocha, p.ClientRectangle)
        End Using
        ' Alpha 28 of 255 is about 11% white. Positions are relative to the panel size, so with a
        ' width of 330 the first circle spans x 190 to 410 and hangs off the top-right corner.
        Using circulos As New SolidBrush(Color.FromArgb(28, 255, 255, 255))
            e.Graphics.FillEllipse(circulos, p.Width - 140, -70, 220, 220)
            e.Graphics.FillEllipse(circulos, -90, p.Height - 150, 200, 200)
        End Using
        Using circulos2 As New SolidBrush(Color.FromArgb(22, 255, 255, 255))
            e.Graphics.FillEllipse(circulos2, p.Width - 60, p.Height - 120, 150, 150)
        End Using
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' Drawn one pixel inside the window so the stroke stays within the region that
        ' AplicarBordesRedondeados sets with the same radius.
        Using path As Drawing2D.GraphicsPath = RutaRedondeada(New Rectangle(0, 0, Me.Width - 1, Me.Height - 1), 18)
            Using p As New System.Drawing.Pen(Color.FromArgb(205, 214, 224))
                e.Graphics.DrawPath(p, path)
            End Using
        End Using
    End Sub

    ' ===== Arrastrar ventana (form sin borde, se mueve desde el panel de marca) =====
    Private _drag As Boolean
    Private _off As Point
    Private Sub ArrastreDown(sender As Object, e As MouseEventArgs)
        ' Screen coordinates from Cursor.Position keep the offset valid whichever control got the
        ' press. For example, with the window at (100,50) and the cursor at (160,90), _off is
        ' (60,40).
        If e.Button = MouseButtons.Left Then _drag = True : _off = New Point(Cursor.Position.X - Me.Left, Cursor.Position.Y - Me.Top)
    End Sub
    Private Sub ArrastreMove(sender As Object, e As MouseEventArgs)
        ' Continuing that example, moving the cursor to (300,200) places the window at (240,160).
        If _drag Then Me.Location = New Point(Cursor.Position.X - _off.X, Cursor.Position.Y - _off.Y)
    End Sub

    ''' <summary>Si hay datos en Configuración de empresa, actualiza el texto debajo de la marca principal
    ''' con el nombre comercial. Opcional: no afecta el flujo si la tabla aún no existe.</summary>
    Private Sub CargarMarcaEmpresa()
        Try
            ' Only the first row by Id is read, and any exception from a missing table, missing
            ' columns or the connection falls into the empty Catch, which keeps the default texts.
            Dim dt = BaseDatos.ObtenerTabla("SELECT TOP 1 NombreFantasia, Logo FROM ConfiguracionEmpresa ORDER BY Id")
            If dt.Rows.Count = 0 Then Return
            Dim r = dt.Rows(0)
            ' A name made only of spaces counts as empty and keeps the default subtitle.
            If Not IsDBNull(r("NombreFantasia")) AndAlso CStr(r("NombreFantasia")).Trim() <> "" Then
                lblSubtitulo.Text = CStr(r("NombreFantasia")).Trim()
            End If
            If Not IsDBNull(r("Logo")) Then
                Dim img = ImagenDesdeBytes(CType(r("Logo"), Byte()))
                If img IsNot Nothing Then
                    picLogo.Image = img
                    picLogo.Visible = True
                    ' The title is hidden only after the logo decodes, so a bad image keeps the
                    ' text title.
                    lblTitulo.Visible = False
                End If
            End If
        Catch
            ' Opcional: si no hay tabla o columnas aún, se mantiene el texto por defecto.
        End Try
    End Sub

    Private Function ImagenDesdeBytes(bytes As Byte()) As Image
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
        Try
            Using ms As New IO.MemoryStream(bytes)
                ' An image from FromStream depends on its stream staying open, so copying it into
                ' a new Bitmap allows both the stream and the original image to be disposed.
                Using img = Image.FromStream(ms)
                    Return New Bitmap(img)
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub Ingresar(sender As Object, e As EventArgs)
        ' The user name is trimmed but the password is sent as typed, and Activo=1 leaves out
        ' disabled accounts. A wrong password and an inactive account both return zero rows and
        ' show the same message.
        Dim dt = BaseDatos.ObtenerTabla("SELECT TOP 1 Id, Nombre, Usuario, Rol FROM Usuarios WHERE Usuario=@usuario AND Password=@password AND Activo=1",
            BaseDatos.Param("@usuario", txtUsuario.Text.Trim()),
            BaseDatos.Param("@password", txtPassword.Text))
        If dt.Rows.Count = 0 Then
            lblError.Text = "Usuario o contraseña incorrectos."
            ' Selecting the password lets the user retype it at once.
            txtPassword.SelectAll()
            txtPassword.Focus()
            Return
        End If
        Dim r = dt.Rows(0)
        ' Sesion is filled before DialogResult is set, so the caller sees these values as soon as
        ' ShowDialog returns.
        Sesion.UsuarioId = CInt(r("Id"))
        Sesion.Nombre = CStr(r("Nombre"))
        Sesion.Usuario = CStr(r("Usuario"))
        Sesion.Rol = CStr(r("Rol"))
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
