' Part of the main form. It deletes products along with the rows that depend on them, supplies
' record values and default values for a generic add/edit form, and builds the field descriptors
' that form uses. It also highlights the active navigation button and creates the cards and
' buttons of the home screen. The field helpers return CampoFormulario objects whose options come
' from BaseDatos.ObtenerTabla queries or from literal lists, and the name-to-value dictionaries
' built by CargarRegistro and ValoresDefault are keyed by the same field names. The metric
' builders style a Label passed in by the caller, so the caller keeps that reference and updates
' its Text later.
Imports Forms = System.Windows.Forms

Partial Public Class frmPrincipal
    Inherits Form

    ' ── Eliminar productos reales de la base junto con sus dependencias ──────
    ' Hace backup silencioso antes de borrar; ProductoStockSucursal y
    ' ProductoCostosProveedor snapshotean los datos del producto y se borran
    ' primero. Las referencias opcionales (DetalleVentas, Pedidos) se nullean
    ' para no perder historial.
    Private Sub BorrarProductosDeBd(ByVal idsCsv As String)
        ' Empty or blank input returns before the backup, so no backup is taken and nothing is
        ' touched.
        If String.IsNullOrWhiteSpace(idsCsv) Then Return
        Dim idsValidos As New List(Of String)
        ' Each comma-separated piece is trimmed and parsed as Long, and pieces that do not parse
        ' are dropped; for example " 12, abc ,7" yields the list 12 and 7.
        For Each parte As String In idsCsv.Split(","c)
            Dim valor As Long
            If Long.TryParse(parte.Trim(), valor) Then idsValidos.Add(valor.ToString())
        Next
        ' If no piece parsed, the method returns before the backup prompt and before any SQL runs.
        If idsValidos.Count = 0 Then Return
        ' The list is rebuilt from the parsed numbers, so only numeric text reaches the IN clauses
        ' below; "12,7" becomes "... IN (12,7)".
        idsCsv = String.Join(",", idsValidos)
        Try
            ' The backup runs before any change. If it throws, the user is asked whether to
            ' continue, and any answer other than Yes returns before the first statement.
            BaseDatos.HacerBackupSilencioso()
        Catch ex As Exception
            If Forms.MessageBox.Show("No se pudo hacer el backup automático:" & vbCrLf & ex.Message & vbCrLf & vbCrLf & _
                "¿Eliminar igual, sin backup?",
                "Backup", Forms.MessageBoxButtons.YesNo, Forms.MessageBoxIcon.Warning) <> Forms.DialogResult.Yes Then Return
        End Try
        ' Dependent rows are removed or unlinked first and the Productos rows go last, so the
        ' final delete does not leave other tables pointing at ids that no longer exist.
        BaseDatos.EjecutarSQL("DELETE FROM ProductoStockSucursal WHERE ProductoId IN (" & idsCsv & ")")
        BaseDatos.EjecutarSQL("DELETE FROM ProductoCostosProveedor WHERE ProductoId IN (" & idsCsv & ")")
        ' Stock movements are deleted outright, unlike sales details and orders below, whose rows
        ' remain.
        BaseDatos.EjecutarSQL("DELETE FROM MovimientosStock WHERE ProductoId IN (" & idsCsv & ")")
        ' Sales detail and order rows keep their history; only their ProductoId is cleared to
        ' NULL.
        BaseDatos.EjecutarSQL("UPDATE DetalleVentas SET ProductoId=NULL WHERE ProductoId IN (" & idsCsv & ")")
        BaseDatos.EjecutarSQL("UPDATE Pedidos SET ProductoId=NULL WHERE ProductoId IN (" & idsCsv & ")")
        BaseDatos.EjecutarSQL("DELETE FROM Productos WHERE Id IN (" & idsCsv & ")")
    End Sub

#Region "ABM genérico"

    ' Devuelve un diccionario Columna → Valor con los datos del registro (o vacío).
    Private Function CargarRegistro(ByVal tabla As String, ByVal id As Integer) As Dictionary(Of String, Object)
        ' The table name is wrapped in double quotes with inner quotes doubled, and a Nothing name
        ' becomes an empty name. The id goes in as the @Id parameter rather than as text.
        Dim dt = BaseDatos.ObtenerTabla("SELECT * FROM """ & If(tabla, "").Replace("""", """""") & """ WHERE Id=@Id", BaseDatos.Param("@Id", id))
        Dim res As New Dictionary(Of String, Object)
        ' When no row matches, callers get an empty dictionary, so Count = 0 signals "not found".
        If dt.Rows.Count = 0 Then Return res
        ' One entry per column of the first row, keyed by column name, so keys match the
        ' CampoFormulario names built from the same columns.
        For Each col As DataColumn In dt.Columns
            res(col.ColumnName) = If(dt.Rows(0)(col) Is DBNull.Value, DBNull.Value, dt.Rows(0)(col))
        Next
        Return res
    End Function

    ' Valores por defecto para un alta nueva.
    Private Function ValoresDefault(ByVal campos As List(Of CampoFormulario)) As Dictionary(Of String, Object)
        Dim dic As New Dictionary(Of String, Object)
        For Each c As CampoFormulario In campos
            ' Section entries are headings with an empty name (see Seccion), so they get no value.
            If c.Tipo = TipoCampo.Seccion Then Continue For
            ' Checks start ticked and date-times start at the current moment. Whole and decimal
            ' numbers start at 0, and every other type, including combos and text, starts as
            ' DBNull.
            Select Case c.Tipo
                Case TipoCampo.Check : dic(c.Nombre) = True
                Case TipoCampo.FechaHora : dic(c.Nombre) = Date.Now
                Case TipoCampo.Entero, TipoCampo.DecimalNumero : dic(c.Nombre) = 0
                Case Else : dic(c.Nombre) = DBNull.Value
            End Select
        Next
        Return dic
    End Function

    ' ── Helpers para construir campos ─────────────────────────────────────────
    Private Function Combo(ByVal nombre As String, ByVal etiqueta As String, ByVal sql As String,
                            Optional ByVal requerido As Boolean = False,
                            Optional ByVal permiteVacio As Boolean = True) As CampoFormulario
        ' The options are the whole result table of the given query. Required and allow-empty are
        ' independent: by default a combo is optional and offers an empty choice.
        Dim f As New CampoFormulario(nombre, etiqueta, TipoCampo.Combo, requerido)
        f.Opciones = BaseDatos.ObtenerTabla(sql)
        f.PermiteVacio = permiteVacio
        Return f
    End Function

    ''' <summary>
    ''' The combo is always created not required. Its enabled and required states are linked to the
    ''' ModoManual field with both flags False, the opposite of TextoManualTurno, so the two helpers
    ''' pair up as alternatives under the same check.
    ''' </summary>
    Private Function ComboTurno(ByVal nombre As String, ByVal etiqueta As String, ByVal sql As String) As CampoFormulario
        Dim f As New CampoFormulario(nombre, etiqueta, TipoCampo.Combo, False)
        f.Opciones = BaseDatos.ObtenerTabla(sql)
        f.PermiteVacio = True
        f.HabilitadoPorCheck = "ModoManual"
        f.HabilitadoCuandoCheck = False
        f.RequeridoPorCheck = "ModoManual"
        f.RequeridoCuandoCheck = False
        Return f
    End Function

    ''' <summary>
    ''' The field is created not required. When requerido is True, the requirement comes only
    ''' through the ModoManual link; when it is False, RequeridoPorCheck is Nothing and no link is
    ''' set.
    ''' </summary>
    Private Function TextoManualTurno(ByVal nombre As String, ByVal etiqueta As String, ByVal requerido As Boolean) As CampoFormulario
        Dim f As New CampoFormulario(nombre, etiqueta, TipoCampo.Texto, False)
        f.HabilitadoPorCheck = "ModoManual"
        f.HabilitadoCuandoCheck = True
        f.RequeridoPorCheck = If(requerido, "ModoManual", Nothing)
        f.RequeridoCuandoCheck = True
        Return f
    End Function

    ' Combo simple con valores literales (sin tabla externa).
    Private Function Lista(ByVal nombre As String, ByVal etiqueta As String, ByVal items As IEnumerable(Of String)) As CampoFormulario
        ' Each item fills both Id and Texto, so the stored value equals the text shown. The combo
        ' is required and offers no empty choice, and an empty items sequence gives a combo with
        ' no options.
        Dim dt As New DataTable()
        dt.Columns.Add("Id", GetType(String))
        dt.Columns.Add("Texto", GetType(String))
        For Each s As String In items
            dt.Rows.Add(s, s)
        Next
        Dim f As New CampoFormulario(nombre, etiqueta, TipoCampo.Combo, True)
        f.Opciones = dt
        f.PermiteVacio = False
        Return f
    End Function

    ''' <summary>
    ''' The empty name is what ValoresDefault relies on to skip section headings.
    ''' </summary>
    Private Function Seccion(ByVal texto As String) As CampoFormulario
        Return New CampoFormulario("", texto, TipoCampo.Seccion, False)
    End Function
#End Region

#Region "Navegación activa"

    ''' <summary>Actualiza el color de fondo del botón activo en el nav pills y en el menú lateral.</summary>
    Private Sub ActualizarNavActiva(ByVal tabActivo As String)
        Dim colorActivoNav = Color.FromArgb(29, 158, 117)
        Dim colorInactivoText = Color.FromArgb(100, 116, 139)
        Dim colorBorderNav = Color.FromArgb(226, 232, 240)

        ' Nav pills de arriba
        Dim tabNormalizado = If(tabActivo = "Mascotas", "Clientes", tabActivo)
        ' In the top pills, "Mascotas" is mapped to "Clientes", so that pill lights up; the
        ' sidebar loop below compares the raw tab name instead. Each pill's icon is redrawn white
        ' when active and grey otherwise.
        For Each kvp As KeyValuePair(Of String, Button) In navBtns
            Dim esActivo = (kvp.Key = tabNormalizado)
            Dim icono = ObtenerIconoNav(kvp.Key)
            kvp.Value.BackColor = If(esActivo, colorActivoNav, Color.White)
            kvp.Value.ForeColor = If(esActivo, Color.White, colorInactivoText)
            kvp.Value.FlatAppearance.BorderColor = If(esActivo, colorActivoNav, colorBorderNav)
            kvp.Value.Image = CrearIconoMenu(icono, If(esActivo, Color.White, colorInactivoText))
        Next

        ' Menú lateral
        Dim colorActivoSidebar = Color.FromArgb(0, 120, 190)
        Dim colorInactivoSidebarText = Color.FromArgb(30, 41, 59)
        Dim colorInactivoSidebarIcon = Color.FromArgb(100, 116, 139)
        ' Sidebar buttons take their icon key from their Tag rather than from ObtenerIconoNav, and
        ' use a different active colour from the pills.
        For Each kvp As KeyValuePair(Of String, Button) In menuBtns
            Dim esActivo = (kvp.Key = tabActivo)
            Dim icono = Convert.ToString(kvp.Value.Tag)
            kvp.Value.BackColor = If(esActivo, colorActivoSidebar, Color.White)
            kvp.Value.ForeColor = If(esActivo, Color.White, colorInactivoSidebarText)
            kvp.Value.FlatAppearance.BorderColor = If(esActivo, colorActivoSidebar, colorBorderNav)
            kvp.Value.Image = CrearIconoMenu(icono, If(esActivo, Color.White, colorInactivoSidebarIcon))
        Next
    End Sub

    ''' <summary>
    ''' Maps a tab name to an icon key; "Producto" maps to "stock" and any unknown name falls back
    ''' to "inicio".
    ''' </summary>
    Private Function ObtenerIconoNav(ByVal tabName As String) As String
        Select Case tabName
            Case "Inicio"
                Return "inicio"
            Case "Agenda"
                Return "agenda"
            Case "Clientes"
                Return "clientes"
            Case "Mascotas"
                Return "mascotas"
            Case "Producto"
                Return "stock"
            Case "Ventas"
                Return "ventas"
            Case "Recordatorios"
                Return "recordatorios"
            Case Else
                Return "inicio"
        End Select
    End Function

#End Region

#Region "Pantalla Principal - Helpers de UI"

    ''' <summary>
    ''' Returns a two-row panel split 42/58 percent, with the coloured upper-case title above and
    ''' the caller's label below. The label is reset to "0" and restyled here, so the caller keeps
    ''' it to show the real value later.
    ''' </summary>
    Private Function CrearMetricaHeader(ByVal titulo As String, ByVal valorLbl As Label, ByVal color As Color) As Control
        Dim p As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .BackColor = Color.White,
            .Padding = New Padding(8, 4, 4, 4),
            .Margin = New Padding(2)
        }
        p.RowStyles.Add(New RowStyle(SizeType.Percent, 42.0F))
        p.RowStyles.Add(New RowStyle(SizeType.Percent, 58.0F))

        p.Controls.Add(New Label() With {
            .Text = "● " & titulo.ToUpperInvariant(),
            .Dock = DockStyle.Fill,
            .ForeColor = color,
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Bold),
            .TextAlign = ContentAlignment.BottomLeft,
            .AutoEllipsis = True
        }, 0, 0)

        valorLbl.Text = "0"
        valorLbl.Dock = DockStyle.Fill
        valorLbl.Font = New Font("Courier New", 14.0F, FontStyle.Bold)
        valorLbl.ForeColor = Color.FromArgb(15, 23, 42)
        valorLbl.TextAlign = ContentAlignment.TopLeft
        p.Controls.Add(valorLbl, 0, 1)

        Return p
    End Function

    ''' <summary>
    ''' The card has a 30-pixel icon column spanning the first two rows, plus a fixed 18-pixel title
    ''' row, a fill row for the value and a 20-pixel description row.
    ''' </summary>
    Private Function CrearCardMetricaHome(ByVal titulo As String, ByVal valorLbl As Label, ByVal color As Color, ByVal icono As String, ByVal descripcion As String) As Control
        Dim card As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 10, 0),
            .BackColor = Color.White,
            .ColumnCount = 2,
            .RowCount = 3,
            .Padding = New Padding(16, 14, 16, 12)
        }
        card.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        card.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 30.0F))
        card.RowStyles.Add(New RowStyle(SizeType.Absolute, 18.0F))
        card.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        card.RowStyles.Add(New RowStyle(SizeType.Absolute, 20.0F))

        card.Controls.Add(New Label() With {
            .Text = "● " & titulo.ToUpperInvariant(),
            .Dock = DockStyle.Fill,
            .ForeColor = color,
            .Font = New Font("Segoe UI Semibold", 7.5F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True
        }, 0, 0)

        Dim pic As New PictureBox() With {
            .Image = CrearIconoMenu(icono, color),
            .SizeMode = PictureBoxSizeMode.CenterImage,
            .BackColor = Color.White,
            .Dock = DockStyle.Fill
        }
        card.Controls.Add(pic, 1, 0)
        ' Setting the row span after adding makes the icon cover the title and value rows of
        ' column 1.
        card.SetRowSpan(pic, 2)

        ' A case-sensitive match on "Ventas" picks a money layout. "Ventas hoy" starts at "$ 0,00"
        ' in green 15-pt Segoe UI, while "Turnos" starts at "0" in dark 26-pt Courier New.
        valorLbl.Text = If(titulo.Contains("Ventas"), "$ 0,00", "0")
        valorLbl.Dock = DockStyle.Fill
        valorLbl.Font = If(titulo.Contains("Ventas"),
            New Font("Segoe UI", 15.0F, FontStyle.Bold),
            New Font("Courier New", 26.0F, FontStyle.Bold))
        valorLbl.ForeColor = If(titulo.Contains("Ventas"), Color.FromArgb(29, 158, 117), Color.FromArgb(26, 26, 26))
        valorLbl.TextAlign = ContentAlignment.MiddleLeft
        valorLbl.AutoEllipsis = True
        card.Controls.Add(valorLbl, 0, 1)

        card.Controls.Add(New Label() With {
            .Text = descripcion,
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(107, 114, 128),
            .Font = New Font("Segoe UI", 7.5F),
            .TextAlign = ContentAlignment.BottomLeft,
            .AutoEllipsis = True
        }, 0, 2)

        Return card
    End Function

    Private Function CrearCardModulo(ByVal nombre As String, ByVal descripcion As String, ByVal color As Color, ByVal icono As String, ByVal accion As Action) As Control
        Dim verde = Color.FromArgb(29, 158, 117)

        Dim card As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 6, 6),
            .BackColor = Color.White,
            .ColumnCount = 2,
            .RowCount = 2,
            .Padding = New Padding(10, 8, 10, 8),
            .Cursor = Cursors.Hand
        }
        card.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 38.0F))
        card.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        card.RowStyles.Add(New RowStyle(SizeType.Percent, 55.0F))
        card.RowStyles.Add(New RowStyle(SizeType.Percent, 45.0F))

        ' Espacio para ícono (mayor)
        Dim pic As New PictureBox() With {
            .Image = CrearIconoMenu(icono, color),
            .SizeMode = PictureBoxSizeMode.CenterImage,
            .BackColor = Color.FromArgb(240, 253, 244),
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 8, 0),
            .Cursor = Cursors.Hand
        }

        ' The icon spans both rows of the 38-pixel left column, leaving the title and description
        ' stacked in the right column.
        card.SetRowSpan(pic, 2)
        card.Controls.Add(pic, 0, 0)

        ' Título
        Dim lblTit As New Label() With {
            .Text = nombre,
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(26, 26, 26),
            .TextAlign = ContentAlignment.BottomLeft,
            .AutoEllipsis = True,
            .Cursor = Cursors.Hand
        }
        card.Controls.Add(lblTit, 1, 0)

        ' Descripción
        Dim lblDesc As New Label() With {
            .Text = descripcion,
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.FromArgb(107, 114, 128),
            .TextAlign = ContentAlignment.TopLeft,
            .AutoEllipsis = True,
            .Cursor = Cursors.Hand
        }
        card.Controls.Add(lblDesc, 1, 1)

        ' Hover effect - card
        Dim hoverAction As Action(Of Boolean) = Sub(hover)
                                                    card.BackColor = If(hover, Color.FromArgb(240, 255, 250), Color.White)
                                                End Sub

        ' Mouse events go to whichever control is under the pointer, so each child is wired too.
        ' Moving from the card onto a label raises the card's leave and then the label's enter,
        ' which leaves the hover colour on.
        AddHandler card.MouseEnter, Sub() hoverAction(True)
        AddHandler card.MouseLeave, Sub() hoverAction(False)
        AddHandler pic.MouseEnter, Sub() hoverAction(True)
        AddHandler pic.MouseLeave, Sub() hoverAction(False)
        AddHandler lblTit.MouseEnter, Sub() hoverAction(True)
        AddHandler lblTit.MouseLeave, Sub() hoverAction(False)
        AddHandler lblDesc.MouseEnter, Sub() hoverAction(True)
        AddHandler lblDesc.MouseLeave, Sub() hoverAction(False)

        ' Click handler
        AddHandler card.Click, Sub() accion()
        ' Clicks on the card or on any of its three children all run the same action, so the whole
        ' card behaves as one button.
        AddHandler pic.Click, Sub() accion()
        AddHandler lblTit.Click, Sub() accion()
        AddHandler lblDesc.Click, Sub() accion()

        Return card
    End Function

    ''' <summary>
    ''' The text gets two leading spaces to separate it from the image, and hover colouring comes
    ''' from FlatAppearance.MouseOverBackColor instead of event handlers.
    ''' </summary>
    Private Function CrearBtnAccesoRapido(ByVal texto As String, ByVal colorIcono As Color, ByVal icono As String, ByVal accion As Action) As Control
        Dim verde = Color.FromArgb(29, 158, 117)
        Dim btn As New Button() With {
            .Text = "  " & texto,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 0, 5),
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(26, 26, 26),
            .FlatStyle = FlatStyle.Flat,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", 9.0F),
            .Image = CrearIconoMenu(icono, colorIcono),
            .ImageAlign = ContentAlignment.MiddleLeft,
            .TextImageRelation = TextImageRelation.ImageBeforeText,
            .Padding = New Padding(8, 0, 0, 0),
            .Cursor = Cursors.Hand
        }
        btn.FlatAppearance.BorderColor = Color.FromArgb(229, 231, 235)
        btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(240, 255, 250)

        AddHandler btn.Click, Sub() accion()
        Return btn
    End Function

    ''' <summary>
    ''' This card only reacts to hover, with no click action, and its icon is always drawn in the
    ''' green colour whatever the caller passes.
    ''' </summary>
    Private Function CrearCardValor(ByVal titulo As String, ByVal subtitulo As String, ByVal icono As String) As Control
        Dim verde = Color.FromArgb(29, 158, 117)
        Dim card As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 10, 0),
            .BackColor = Color.White,
            .ColumnCount = 2,
            .RowCount = 2,
            .Padding = New Padding(14, 12, 14, 12)
        }
        card.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 30.0F))
        card.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        card.RowStyles.Add(New RowStyle(SizeType.Percent, 55.0F))
        card.RowStyles.Add(New RowStyle(SizeType.Percent, 45.0F))

        Dim pic As New PictureBox() With {
            .Image = CrearIconoMenu(icono, verde),
            .SizeMode = PictureBoxSizeMode.CenterImage,
            .BackColor = Color.White,
            .Dock = DockStyle.Fill
        }
        card.SetRowSpan(pic, 2)
        card.Controls.Add(pic, 0, 0)

        Dim lblTit As New Label() With {
            .Text = titulo,
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(26, 26, 26),
            .TextAlign = ContentAlignment.BottomLeft,
            .AutoEllipsis = True
        }
        card.Controls.Add(lblTit, 1, 0)

        Dim lblSub As New Label() With {
            .Text = subtitulo,
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 8.0F),
            .ForeColor = Color.FromArgb(107, 114, 128),
            .TextAlign = ContentAlignment.TopLeft,
            .AutoEllipsis = True
        }
        card.Controls.Add(lblSub, 1, 1)

        ' Hover effect
        Dim hoverAction As Action(Of Boolean) = Sub(hover)
                                                    card.BackColor = If(hover, Color.FromArgb(240, 255, 250), Color.White)
                                                End Sub

        ' Hover is wired on the card and its two labels, so pointer moves between them keep the
        ' light background.
        AddHandler card.MouseEnter, Sub() hoverAction(True)
        AddHandler card.MouseLeave, Sub() hoverAction(False)
        AddHandler lblTit.MouseEnter, Sub() hoverAction(True)
        AddHandler lblTit.MouseLeave, Sub() hoverAction(False)
        AddHandler lblSub.MouseEnter, Sub() hoverAction(True)
        AddHandler lblSub.MouseLeave, Sub() hoverAction(False)

        Return card
    End Function

#End Region

End Class
