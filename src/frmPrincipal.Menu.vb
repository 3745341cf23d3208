' Builds the main form's left navigation menu, its bottom alert strip, and the small drawn icons
' the menu buttons use. ConstruirMenu gathers buttons into a list, filtering each one through a
' Permisos check, then docks them into a scrolling panel above a fixed exit button. Navigation
' buttons come from BotonMenuNav, which also records them in menuBtns for tab selection, while
' action buttons run a lambda that usually opens a dialog. CrearBotonMenu styles every button and
' gives it a 22x22 icon from CrearIconoMenu, chosen by a short key string.
Imports System.Drawing.Drawing2D

Partial Public Class frmPrincipal
    Inherits Form

    ''' <summary>
    ''' Each call creates and adds a new menu panel and registers its navigation buttons in menuBtns
    ''' again.
    ''' </summary>
    Private Sub ConstruirMenu()
        ' The width is fixed at 178 pixels, and the inner scroll panel takes whatever height the
        ' footer leaves.
        Dim menu As New Panel() With {.Dock = DockStyle.Left, .Width = 178, .BackColor = Color.White}

        ' Passing peligro=True gives the exit button red text and icon. Docking it at the bottom
        ' keeps it visible while the list scrolls.
        Dim pieMenu As Button = CrearBotonMenu("Salir", "salir", Sub() Salir(), True)
        pieMenu.Dock = DockStyle.Bottom

        Dim sepInferior As New Panel() With {
        .Dock = DockStyle.Bottom,
        .Height = 1,
        .BackColor = Color.FromArgb(226, 232, 240),
        .Margin = New Padding(0)
        }

        ' AutoScroll lets the list scroll when the permitted buttons, each a fixed 38 pixels tall,
        ' are taller than the window.
        Dim scrollMenu As New Panel() With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.White,
        .AutoScroll = True,
        .Padding = New Padding(6, 8, 6, 4)
        }

        ' Items are collected in top-to-bottom display order. Some entries may be Nothing when
        ' BotonMenuNav rejects a tab.
        Dim controlesMenu As New List(Of Control)()

        ' Section items check keys prefixed "sec:" and tool items check "tool:". A denied check
        ' leaves the item out entirely rather than disabling it.
        If Permisos.Puede("sec:Ventas") Then
            Dim btnVenta As Control = CrearBotonVentaDestacado()
            controlesMenu.Add(btnVenta)
            controlesMenu.Add(CrearSeparadorMenu())
        End If

        ' Each BotonMenuNav call does its own "sec:" check, so any of these lines may add Nothing
        ' to the list.
        controlesMenu.Add(BotonMenuNav("Cuenta corriente", "clientes", "Cuenta corriente"))
        controlesMenu.Add(BotonMenuNav("Caja / Gastos", "precios", "Caja / Gastos"))
        controlesMenu.Add(BotonMenuNav("Formas de pago", "precios", "Formas de pago"))
        controlesMenu.Add(BotonMenuNav("Pedidos", "agenda", "Pedidos"))
        controlesMenu.Add(BotonMenuNav("Listas de precios", "precios", "Listas de precios"))
        controlesMenu.Add(BotonMenuNav("Sucursales", "empresa", "Sucursales"))
        controlesMenu.Add(BotonMenuNav("Proveedores", "clientes", "Proveedores"))
        controlesMenu.Add(BotonMenuNav("Rubros", "stock", "Rubros"))
        controlesMenu.Add(BotonMenuNav("Stock", "stock", "Stock"))
        controlesMenu.Add(BotonMenuNav("Vencimientos", "recordatorios", "Vencimientos"))
        ' Each click creates a new form instance and hands it to MostrarDialogo.
        If Permisos.Puede("tool:IngresoMercaderia") Then controlesMenu.Add(CrearBotonMenu("Ingreso stock", "stock", Sub() MostrarDialogo(New frmIngresoMercaderia())))
        If Permisos.Puede("tool:ListaPrecios") Then controlesMenu.Add(CrearBotonMenu("Lista de precios", "precios", Sub() MostrarDialogo(New frmListaPrecios())))
        controlesMenu.Add(BotonMenuNav("Histórico ingreso", "backup", "Histórico ingreso"))
        If Permisos.Puede("tool:Fraccionado") Then controlesMenu.Add(CrearBotonMenu("Fraccionado", "stock", Sub() MostrarDialogo(New frmFraccionamiento())))
        controlesMenu.Add(BotonMenuNav("Servicios", "servicios", "Servicios"))
        controlesMenu.Add(BotonMenuNav("Tipos de servicio", "servicios", "Tipos de servicio"))
        controlesMenu.Add(BotonMenuNav("Usuarios", "usuarios", "Usuarios"))
        controlesMenu.Add(BotonMenuNav("Roles", "usuarios", "Roles"))
        controlesMenu.Add(CrearSeparadorMenu())
        controlesMenu.Add(BotonMenuNav("Razas", "mascotas", "Razas"))
        controlesMenu.Add(BotonMenuNav("Especies", "mascotas", "Especies"))
        controlesMenu.Add(CrearSeparadorMenu())
        controlesMenu.Add(CrearBotonMenu("Actualizar", "actualizar", Sub() CargarTodo()))
        If Permisos.Puede("tool:Backup") Then controlesMenu.Add(CrearBotonMenu("Backup", "backup", Sub() EjecutarBackup()))
        ' The extra arguments pick the special-color style: a solid green button with white text
        ' and icon.
        If Permisos.Puede("tool:ARCA") Then controlesMenu.Add(CrearBotonMenu("ARCA", "arca", Sub() MostrarDialogo(New frmArca()), False, True, Color.FromArgb(0, 140, 110)))
        ' The shown text differs from the key. SeleccionarTab and menuBtns use "Informes".
        If Permisos.PuedeAlgunInforme() Then controlesMenu.Add(BotonMenuNav("INFORMES", "backup", "Informes"))

        controlesMenu.Add(CrearSeparadorMenu())
        If Permisos.Puede("tool:Empresa") Then controlesMenu.Add(CrearBotonMenu("Mi Empresa", "empresa", Sub() MostrarDialogo(New frmConfigEmpresa())))
        If Permisos.Puede("tool:Notificaciones") Then controlesMenu.Add(CrearBotonMenu("Notificaciones", "actualizar", Sub() AbrirConfigNotificaciones()))
        If Permisos.Puede("tool:Manual") Then controlesMenu.Add(CrearBotonMenu("Manual", "manual", Sub() MostrarDialogo(New frmManual())))
        If Permisos.Puede("tool:Licencia") Then controlesMenu.Add(CrearBotonMenu("Licencia", "licencia", Sub() MostrarDialogo(New frmLicencia(False))))
        If Permisos.Puede("tool:Conexion") Then controlesMenu.Add(CrearBotonMenu("Conexion BD", "conexion", Sub() MostrarDialogo(New frmConexion())))

        ' Controls docked Top stack so that the one added last ends up highest. Adding in reverse
        ' puts the first list entry at the top of the menu.
        For i As Integer = controlesMenu.Count - 1 To 0 Step -1
            Dim c As Control = controlesMenu(i)
            If c Is Nothing Then Continue For
            scrollMenu.Controls.Add(c)
        Next

        ' Docking is resolved from the last-added control back to the first. The footer and
        ' separator therefore claim the bottom edge before the Fill panel takes the rest, and
        ' another order would let the list cover them.
        menu.Controls.Add(scrollMenu)
        menu.Controls.Add(sepInferior)
        menu.Controls.Add(pieMenu)

        Controls.Add(menu)
    End Sub

    ''' <summary>
    ''' Builds a 25-pixel strip along the bottom of the form to host lblAlertas; the label's text is
    ''' set elsewhere.
    ''' </summary>
    Private Sub ConstruirAlertas()
        Dim panel As New Panel() With {
            .Dock = DockStyle.Bottom,
            .Height = 25,
            .BackColor = Color.FromArgb(255, 248, 220)
        }
        ' The label fills the strip with centered text, so the message stays centered at any form
        ' width.
        lblAlertas.Dock = DockStyle.Fill
        lblAlertas.Font = New Font("Segoe UI", 8, FontStyle.Bold)
        lblAlertas.ForeColor = Color.FromArgb(80, 60, 0)
        lblAlertas.TextAlign = ContentAlignment.MiddleCenter

        panel.Controls.Add(lblAlertas)
        Controls.Add(panel)
    End Sub

    ''' <summary>
    ''' Shared factory for every menu button: it picks colors first, then applies layout, font, icon
    ''' and the click action. colorEspecial is read only when usarColorEspecial is True; otherwise
    ''' its empty default is ignored.
    ''' </summary>
    Private Function CrearBotonMenu(texto As String, icono As String, accion As Action, Optional peligro As Boolean = False, Optional usarColorEspecial As Boolean = False, Optional colorEspecial As Color = Nothing) As Button
        Dim btn As New Button() With {.Text = texto, .Dock = DockStyle.Top, .Height = 38}

        Dim colorFondo As Color = Color.White
        Dim colorTexto As Color = Color.FromArgb(30, 41, 59)
        Dim colorIcono As Color = Color.FromArgb(100, 116, 139)
        Dim colorHover As Color = Color.FromArgb(241, 245, 249)
        Dim colorBorde As Color = Color.FromArgb(226, 232, 240)

        ' The special color wins when both flags are set. Hover and border equal the background,
        ' so such a button shows no hover change.
        If usarColorEspecial Then
            colorFondo = colorEspecial
            colorTexto = Color.White
            colorIcono = Color.White
            colorHover = colorEspecial
            colorBorde = colorEspecial
        ElseIf peligro Then
            colorTexto = Color.FromArgb(185, 28, 28)
            colorIcono = Color.FromArgb(185, 28, 28)
            colorHover = Color.FromArgb(254, 242, 242)
        End If

        btn.BackColor = colorFondo
        btn.ForeColor = colorTexto
        btn.FlatStyle = FlatStyle.Flat
        btn.TextAlign = ContentAlignment.MiddleLeft
        btn.TextImageRelation = TextImageRelation.ImageBeforeText
        btn.ImageAlign = ContentAlignment.MiddleLeft
        btn.Padding = New Padding(8, 0, 0, 0)
        btn.Font = New Font("Segoe UI", 8.5!, FontStyle.Bold)
        ' The icon is drawn in the chosen icon color, so it matches the button's style, for
        ' example white on the special-color button.
        btn.Image = CrearIconoMenu(icono, colorIcono)
        btn.FlatAppearance.BorderColor = colorBorde
        btn.FlatAppearance.MouseOverBackColor = colorHover
        ' The lambda runs accion on each click. A Nothing accion would throw when the button is
        ' clicked.
        AddHandler btn.Click, Sub() accion()
        TemaPribera.SinTema(btn)
        Return btn
    End Function

    ''' <summary>
    ''' Returns Nothing without building a button when the "sec:" permission for the tab is missing.
    ''' Otherwise a click selects the tab by tabName, not by the displayed text.
    ''' </summary>
    Private Function BotonMenuNav(texto As String, icono As String, tabName As String) As Button
        ' Informes skips this check because ConstruirMenu already gates it with PuedeAlgunInforme.
        If tabName <> "Informes" AndAlso Not Permisos.Puede("sec:" & tabName) Then Return Nothing
        Dim btn = CrearBotonMenu(texto, icono, Sub() SeleccionarTab(tabName))
        ' Tag keeps the icon key with the button, so any code holding the button can tell which
        ' icon it was built with.
        btn.Tag = icono
        ' Stores the button under its tab name so other code can reach it by tab.
        menuBtns(tabName) = btn
        Return btn
    End Function

    ''' <summary>
    ''' Draws a 22x22 icon from GDI+ lines and shapes. Several keys share one drawing, and an
    ''' unknown key falls through to a filled circle. The bitmap is returned undisposed because it
    ''' stays in use as the button image.
    ''' </summary>
    Private Function CrearIconoMenu(tipo As String, color As Color) As Image
        Dim bmp As New Bitmap(22, 22)

        Using g = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' A transparent background lets the button color show around the strokes, including
            ' the hover and special colors.
            g.Clear(Color.Transparent)

            ' A 2-pixel pen keeps strokes bold at this size. Pen and brush share one color, so
            ' outlines and fills match.
            Using pen As New Pen(color, 2.0F), brush As New SolidBrush(color)
                Select Case tipo
                    Case "inicio"
                        g.DrawRectangle(pen, 5, 10, 12, 8)
                        g.DrawLines(pen, {New Point(4, 11), New Point(11, 5), New Point(18, 11)})
                    Case "agenda"
                        g.DrawRectangle(pen, 4, 5, 14, 14)
                        g.DrawLine(pen, 4, 9, 18, 9)
                        g.FillEllipse(brush, 8, 13, 3, 3)
                    Case "clientes", "usuarios"
                        g.FillEllipse(brush, 8, 4, 6, 6)
                        g.DrawArc(pen, 5, 11, 12, 9, 200, 140)
                    Case "mascotas"
                        g.FillEllipse(brush, 8, 11, 7, 6)
                        g.FillEllipse(brush, 5, 8, 4, 4)
                        g.FillEllipse(brush, 10, 6, 4, 4)
                        g.FillEllipse(brush, 15, 8, 4, 4)
                    Case "stock"
                        g.DrawRectangle(pen, 5, 6, 12, 12)
                        g.DrawLine(pen, 5, 10, 17, 10)
                    ' The circle spans 5 to 17 around (11,11). A vertical stroke from y 8 to 15
                    ' and a horizontal one from x 8 to 14 cross near the center to form a plus.
                    Case "precios", "ventas"
                        g.DrawEllipse(pen, 5, 5, 12, 12)
                        g.DrawLine(pen, 11, 8, 11, 15)
                        g.DrawLine(pen, 8, 11, 14, 11)
                    ' Clock face: both hands start at the center (11,11), one going up to (11,7)
                    ' and one down-right to (15,13).
                    Case "recordatorios"
                        g.DrawEllipse(pen, 5, 5, 12, 12)
                        g.DrawLine(pen, 11, 11, 11, 7)
                        g.DrawLine(pen, 11, 11, 15, 13)
                    Case "servicios", "arca"
                        g.FillRectangle(brush, 10, 4, 3, 14)
                        g.FillRectangle(brush, 5, 9, 13, 3)
                    Case "backup"
                        g.DrawRectangle(pen, 5, 5, 12, 12)
                        g.DrawLine(pen, 8, 9, 14, 9)
                        g.DrawLine(pen, 8, 13, 14, 13)
                    Case "empresa"
                        g.DrawRectangle(pen, 5, 8, 12, 10)
                        g.DrawLine(pen, 8, 8, 8, 5)
                        g.DrawLine(pen, 12, 8, 12, 5)
                    Case "conexion"
                        g.DrawLine(pen, 6, 11, 16, 11)
                        g.FillEllipse(brush, 4, 9, 4, 4)
                        g.FillEllipse(brush, 14, 9, 4, 4)
                    Case "licencia"
                        g.DrawRectangle(pen, 5, 7, 12, 10)
                        g.FillEllipse(brush, 8, 10, 3, 3)
                    Case "manual"
                        g.DrawRectangle(pen, 6, 5, 11, 14)
                        g.DrawLine(pen, 9, 9, 15, 9)
                        g.DrawLine(pen, 9, 13, 15, 13)
                    ' The arc starts at 40 degrees and sweeps 280 clockwise from the right,
                    ' leaving an 80-degree gap on the right side. The triangle near the top right
                    ' forms the arrow tip.
                    Case "actualizar"
                        g.DrawArc(pen, 5, 5, 12, 12, 40, 280)
                        g.FillPolygon(brush, {New Point(16, 5), New Point(18, 10), New Point(13, 9)})
                    Case "salir"
                        g.DrawRectangle(pen, 5, 5, 9, 12)
                        g.DrawLine(pen, 10, 11, 18, 11)
                        g.DrawLine(pen, 15, 8, 18, 11)
                        g.DrawLine(pen, 15, 14, 18, 11)
                    Case "carrito"
                        g.DrawLine(pen, 2, 4, 5, 4)
                        g.DrawLines(pen, {New Point(5, 4), New Point(7, 13), New Point(17, 13), New Point(19, 6), New Point(6, 6)})
                        g.FillEllipse(brush, 7, 15, 3, 3)
                        g.FillEllipse(brush, 14, 15, 3, 3)
                    ' Fallback for any key without its own drawing, so every button still gets an
                    ' icon.
                    Case Else
                        g.FillEllipse(brush, 6, 6, 10, 10)
                End Select
            End Using
        End Using

        Return bmp
    End Function

End Class
