' Builds a modal edit dialog from a list of field descriptions and returns the entered values to
' the caller. The constructor sizes the form and calls Construir, which lays fields out in one
' column or two, creates each editor through CrearControl, and records them by name in
' dictionaries. Those dictionaries are the shared state that ObtenerValor, the validation methods,
' the checkbox dependencies and the supplier formula preview all read. The caller shows the dialog
' and then reads DialogResult, the public DebeEliminar and AplicarFormula flags, and ObtenerValor
' for each field name.
Imports System.Drawing.Imaging
Imports System.IO

Public Class frmEdicion
    Inherits Form

    ''' <summary>
    ''' Field descriptions in display order. Layout, sizing, validation and value lookup all walk
    ''' this same list, so its order decides row placement and which message appears first.
    ''' </summary>
    Private ReadOnly _campos As List(Of CampoFormulario)
    ''' <summary>
    ''' Maps a field name to the control that holds its value. For a Formula field wrapped with a
    ''' Calcular button, this is the inner editor and not the wrapper. Section and help rows never
    ''' get an entry.
    ''' </summary>
    Private ReadOnly _controles As New Dictionary(Of String, Control)
    ''' <summary>
    ''' Caption label for each input field, kept so ActualizarDependencias can grey it out when its
    ''' control is disabled.
    ''' </summary>
    Private ReadOnly _etiquetas As New Dictionary(Of String, Label)
    ''' <summary>
    ''' Image bytes per image field, because the PictureBox only shows a copy. A Nothing entry means
    ''' the photo was removed, and ObtenerValor then returns DBNull.
    ''' </summary>
    Private ReadOnly _imagenes As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Never Nothing after the constructor, so lookups only need ContainsKey.
    ''' </summary>
    Private ReadOnly _valoresIniciales As Dictionary(Of String, Object)

    ''' <summary>
    ''' Set only by the Eliminar button. That button closes the dialog with Cancel, so the caller
    ''' must check this flag to tell a delete from a plain cancel.
    ''' </summary>
    Public DebeEliminar As Boolean = False
    ''' <summary>
    ''' True only when the dialog closes through the "Guardar y aplicar fórmula" button. Guardar
    ''' resets it to False.
    ''' </summary>
    Public AplicarFormula As Boolean = False
    Private ReadOnly _permiteEliminar As Boolean
    Private ReadOnly _mostrarAplicarFormula As Boolean

    ''' <summary>
    ''' The client size is computed from the fields before Construir runs, so _campos has to be
    ''' assigned first. Construir reads Me.Text for the header label, so the title must be set
    ''' before it runs too.
    ''' </summary>
    Public Sub New(titulo As String, campos As List(Of CampoFormulario), Optional valoresIniciales As Dictionary(Of String, Object) = Nothing, Optional permiteEliminar As Boolean = False, Optional mostrarAplicarFormula As Boolean = False)
        _campos = campos
        _valoresIniciales = If(valoresIniciales, New Dictionary(Of String, Object))
        _permiteEliminar = permiteEliminar
        _mostrarAplicarFormula = mostrarAplicarFormula

        Me.Text = titulo
        Me.ShowIcon = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimizeBox = False
        ' Width and height depend only on the field list. See CalcularAlto for how the height is
        ' accumulated and clamped.
        Me.ClientSize = New Size(CalcularAncho(), CalcularAlto())
        Me.BackColor = Color.White
        Me.Font = New Font("Segoe UI", 9.0!)

        Construir()
    End Sub

    ''' <summary>
    ''' Gets a typed value by looking at which kind of control was built for the field. It returns
    ''' DBNull for unknown names, blank text, an empty combo row or a missing image. Integer and
    ''' decimal fields are converted with Convert, which can throw FormatException or
    ''' OverflowException on bad text. ValidarRequeridos catches those two exceptions.
    ''' </summary>
    Public Function ObtenerValor(nombre As String) As Object
        If Not _controles.ContainsKey(nombre) Then Return DBNull.Value

        Dim ctrl = _controles(nombre)
        ' A date-time field is stored as a panel holding two pickers, so it is recognised by its
        ' field type rather than by its control type.
        Dim campoActual = _campos.FirstOrDefault(Function(c) c.Nombre = nombre AndAlso c.Tipo = TipoCampo.FechaHora)

        If campoActual IsNot Nothing Then
            Dim pnl = ctrl
            Dim datePicker As DateTimePicker = Nothing
            Dim timePicker As DateTimePicker = Nothing

            If pnl IsNot Nothing Then
                For Each child As Control In pnl.Controls
                    Dim dtp = TryCast(child, DateTimePicker)
                    If dtp IsNot Nothing Then
                        ' The time picker is told apart by the "hora" tag set in CrearControl. Any
                        ' other picker in the panel is taken as the date.
                        If dtp.Tag IsNot Nothing AndAlso Convert.ToString(dtp.Tag) = "hora" Then
                            timePicker = dtp
                        Else
                            datePicker = dtp
                        End If
                    End If
                Next
            End If

            If datePicker IsNot Nothing AndAlso timePicker IsNot Nothing Then
                ' Joins the date part of one picker with the time of day of the other. For
                ' example, a date of 03/05/2024 and a time of 14:30 give 03/05/2024 14:30.
                Return datePicker.Value.Date.Add(timePicker.Value.TimeOfDay)
            ElseIf datePicker IsNot Nothing Then
                Return datePicker.Value
            Else
                Return DBNull.Value
            End If

        ElseIf TypeOf ctrl Is TextBox Then
            Dim texto = DirectCast(ctrl, TextBox).Text.Trim()
            If texto = "" Then Return DBNull.Value
            ' A TextBox is only ever created for a listed field, so First finds a match here.
            Dim campoTexto = _campos.First(Function(c) c.Nombre = nombre)

            If campoTexto.Tipo = TipoCampo.Entero Then Return Convert.ToInt32(texto)
            If campoTexto.Tipo = TipoCampo.DecimalNumero Then Return Convert.ToDecimal(texto)

            Return texto

        ElseIf TypeOf ctrl Is ComboBox Then
            Dim combo = DirectCast(ctrl, ComboBox)
            ' The blank row added for PermiteVacio has a DBNull Id, so choosing it reads as "no
            ' value", just like having no selection.
            If combo.SelectedValue Is Nothing OrElse combo.SelectedValue Is DBNull.Value Then Return DBNull.Value
            Return combo.SelectedValue

        ElseIf TypeOf ctrl Is DateTimePicker Then
            Return DirectCast(ctrl, DateTimePicker).Value

        ElseIf TypeOf ctrl Is CheckBox Then
            ' A checkbox always yields True or False and never DBNull, so a required check field
            ' always passes validation.
            Return DirectCast(ctrl, CheckBox).Checked

        ElseIf _campos.FirstOrDefault(Function(c) c.Nombre = nombre AndAlso c.Tipo = TipoCampo.Imagen) IsNot Nothing Then
            If _imagenes.ContainsKey(nombre) AndAlso _imagenes(nombre) IsNot Nothing Then Return _imagenes(nombre)
            Return DBNull.Value
        End If

        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Builds the whole form. It fills a TableLayoutPanel with the fields, then wires dependencies
    ''' and the formula preview, then adds the button bar and the header. The dependency and formula
    ''' steps come after the loop because they look up other fields' controls by name, and those
    ''' controls must already exist.
    ''' </summary>
    Private Sub Construir()
        Dim tablaCampos As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .ColumnCount = If(UsarDosColumnas(), 4, 2),
            .Padding = New Padding(18),
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink
        }
        ' In two-column mode each row holds two label and control pairs (columns 0-1 and 2-3). The
        ' fixed 120-pixel label columns leave the rest to be split evenly between the two editors.
        If UsarDosColumnas() Then
            tablaCampos.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
            tablaCampos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
            tablaCampos.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
            tablaCampos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        Else
            tablaCampos.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 165))
            tablaCampos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        End If

        Dim fila = 0
        ' Tells which half of the current row the next two-column field goes into: 0 for left, 1
        ' for right. A value of 1 means the left half of row fila is taken and the right half is
        ' still free.
        Dim slotDerecha As Integer = 0

        For Each campo In _campos
            If campo.Tipo = TipoCampo.Seccion Then
                ' A section header always starts on its own row. If a left-hand field is waiting
                ' for a partner, the row is closed first so the header does not overlap it.
                If UsarDosColumnas() AndAlso slotDerecha <> 0 Then fila = fila + 1 : slotDerecha = 0

                tablaCampos.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
                Dim encabezado = CrearEncabezadoSeccion(campo.Etiqueta)
                tablaCampos.Controls.Add(encabezado, 0, fila)
                ' Headers and help text span every column, so the column count must match the one
                ' chosen above.
                tablaCampos.SetColumnSpan(encabezado, If(UsarDosColumnas(), 4, 2))
                fila = fila + 1
            ElseIf campo.Tipo = TipoCampo.Ayuda Then
                If UsarDosColumnas() AndAlso slotDerecha <> 0 Then fila = fila + 1 : slotDerecha = 0

                tablaCampos.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
                Dim ayuda As New Label() With {
                    .Text = campo.Etiqueta,
                    .Dock = DockStyle.Fill,
                    .TextAlign = ContentAlignment.MiddleLeft,
                    .ForeColor = Color.FromArgb(200, 40, 40),
                    .Font = New Font("Segoe UI", 8.5!, FontStyle.Italic)
                }
                tablaCampos.Controls.Add(ayuda, 0, fila)
                tablaCampos.SetColumnSpan(ayuda, If(UsarDosColumnas(), 4, 2))
                fila = fila + 1
            Else
                Dim altoControl = 38
                If campo.Tipo = TipoCampo.Multilinea Then altoControl = 86
                If campo.Tipo = TipoCampo.Imagen Then altoControl = 150

                ' Multiline, image and OcupaFila fields take a whole row only in two-column mode.
                ' In one-column mode every field already has its own row.
                Dim ocupaFilaCompleta = UsarDosColumnas() AndAlso (campo.Tipo = TipoCampo.Multilinea OrElse campo.Tipo = TipoCampo.Imagen OrElse campo.OcupaFila)

                ' A row style is added only when a new row begins. The second field of a pair
                ' reuses the row and height that the first field opened.
                If Not UsarDosColumnas() OrElse slotDerecha = 0 OrElse ocupaFilaCompleta Then
                    ' A full-row field cannot share a row with a pending left field, so that row
                    ' is closed first.
                    If ocupaFilaCompleta AndAlso slotDerecha <> 0 Then fila = fila + 1 : slotDerecha = 0
                    tablaCampos.RowStyles.Add(New RowStyle(SizeType.Absolute, altoControl))
                End If

                Dim etiqueta As New Label() With {
                    .Text = campo.Etiqueta,
                    .Dock = DockStyle.Fill,
                    .TextAlign = ContentAlignment.MiddleLeft,
                    .ForeColor = Color.FromArgb(20, 45, 75)
                }

                Dim controlCampo = CrearControl(campo)
                ' The Formula field gets a Calcular button beside it, but only when a
                ' ResultadoFormulaCosto field exists, as checked inside
                ' CrearControlFormulaConBoton.
                Dim controlLayout As Control = If(campo.Nombre = "Formula", CrearControlFormulaConBoton(controlCampo), controlCampo)

                If UsarDosColumnas() Then
                    If ocupaFilaCompleta Then
                        tablaCampos.Controls.Add(etiqueta, 0, fila)
                        tablaCampos.Controls.Add(controlLayout, 1, fila)
                        tablaCampos.SetColumnSpan(controlLayout, 3)
                        fila = fila + 1
                        slotDerecha = 0
                    Else
                        ' Left slot uses columns 0 and 1, right slot uses columns 2 and 3.
                        ' Example: with plain fields A, B and C, A goes to row 0 columns 0-1, B to
                        ' row 0 columns 2-3 (which moves fila to 1), and C to row 1 columns 0-1.
                        Dim columnaBase = slotDerecha * 2
                        tablaCampos.Controls.Add(etiqueta, columnaBase, fila)
                        tablaCampos.Controls.Add(controlLayout, columnaBase + 1, fila)
                        If slotDerecha = 0 Then
                            slotDerecha = 1
                        Else
                            slotDerecha = 0
                            fila = fila + 1
                        End If
                    End If
                Else
                    tablaCampos.Controls.Add(etiqueta, 0, fila)
                    tablaCampos.Controls.Add(controlLayout, 1, fila)
                    fila = fila + 1
                End If

                ' The bare control is stored, not the layout wrapper, so value reads and enabling
                ' act on the editor itself.
                _controles(campo.Nombre) = controlCampo
                _etiquetas(campo.Nombre) = etiqueta
            End If
        Next

        ConfigurarDependencias()
        ConfigurarResultadoFormulaProveedor()

        ' In a right-to-left flow the first button added sits at the far right. The order is apply
        ' formula (if shown), save, cancel, and finally delete at the far left.
        Dim botones As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom,
            .Height = 54,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(18, 8, 18, 8),
            .BackColor = Color.FromArgb(245, 248, 250)
        }
        Dim textoGuardar = If(_mostrarAplicarFormula, "Guardar sin aplicar fórmula", "Guardar")
        Dim anchoGuardar = If(_mostrarAplicarFormula, 200, 110)

        Dim btnGuardar As New Button() With {.Text = textoGuardar, .Width = anchoGuardar, .Height = 32, .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        btnGuardar.FlatAppearance.BorderSize = 0
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Width = 110, .Height = 32, .FlatStyle = FlatStyle.Flat, .BackColor = Color.White}
        btnCancelar.FlatAppearance.BorderColor = Color.FromArgb(200, 210, 220)

        ' Saving only closes the dialog after ValidarRequeridos passes. Otherwise the form stays
        ' open with a message.
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnCancelar.Click, Sub()
                                          DialogResult = DialogResult.Cancel
                                      End Sub

        If _mostrarAplicarFormula Then
            Dim btnAplicarFormula As New Button() With {.Text = "Guardar y aplicar fórmula", .Width = 210, .Height = 32, .BackColor = Color.FromArgb(21, 101, 192), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(3, 3, 10, 3)}
            btnAplicarFormula.FlatAppearance.BorderSize = 0
            ' Runs the same validation as Guardar, but marks AplicarFormula. Setting DialogResult
            ' on a modal form closes it.
            AddHandler btnAplicarFormula.Click, Sub()
                                                    If ValidarRequeridos() Then
                                                        Me.AplicarFormula = True
                                                        Me.DialogResult = DialogResult.OK
                                                    End If
                                                End Sub
            botones.Controls.Add(btnAplicarFormula)
        End If

        botones.Controls.Add(btnGuardar)
        botones.Controls.Add(btnCancelar)

        If _permiteEliminar Then
            Dim btnEliminar As New Button() With {
                .Text = "Eliminar",
                .Width = 110,
                .Height = 32,
                .BackColor = Color.FromArgb(200, 55, 55),
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat,
                .Margin = New Padding(3, 3, 16, 3)
            }
            btnEliminar.FlatAppearance.BorderSize = 0
            ' The delete button does not trigger control validation, so a record can be deleted
            ' even when its fields hold invalid input.
            btnEliminar.CausesValidation = False
            AddHandler btnEliminar.Click, Sub()
                                              Me.DebeEliminar = True
                                              Me.DialogResult = DialogResult.Cancel
                                          End Sub
            botones.Controls.Add(btnEliminar)
        End If

        Dim header As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 46,
            .BackColor = Color.FromArgb(0, 140, 190)
        }
        header.Controls.Add(New Label() With {
            .Text = Me.Text,
            .Dock = DockStyle.Fill,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 12.0!),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(18, 0, 0, 0)
        })

        ' The scrollable panel lets a tall field table fit inside the height capped by
        ' CalcularAlto.
        Dim contenedor As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True}
        contenedor.Controls.Add(tablaCampos)

        ' The Fill panel is added first. WinForms docks controls in reverse order of addition, so
        ' this panel is laid out last and fills the space left between the header and the button
        ' bar.
        Me.Controls.Add(contenedor)
        Me.Controls.Add(botones)
        Me.Controls.Add(header)
        ' Pressing Enter triggers Guardar and pressing Escape triggers Cancelar.
        Me.AcceptButton = btnGuardar
        Me.CancelButton = btnCancelar
    End Sub

    ''' <summary>
    ''' Creates the upper-case section caption with a thin rule along its bottom edge. A Nothing
    ''' text becomes an empty caption.
    ''' </summary>
    Private Function CrearEncabezadoSeccion(texto As String) As Control
        Dim lbl As New Label() With {
            .Text = If(texto, "").ToUpperInvariant(),
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI Semibold", 8.5!, FontStyle.Bold),
            .ForeColor = Color.FromArgb(0, 120, 165),
            .TextAlign = ContentAlignment.BottomLeft,
            .Margin = New Padding(0, 10, 0, 2),
            .Padding = New Padding(0, 0, 0, 3)
        }
        AddHandler lbl.Paint, Sub(s, e)
                                  Using pen As New Pen(Color.FromArgb(210, 225, 235))
                                      ' The line is drawn one pixel above the label's bottom edge
                                      ' on each repaint, so it follows the label when it is
                                      ' resized.
                                      e.Graphics.DrawLine(pen, 0, lbl.Height - 1, lbl.Width, lbl.Height - 1)
                                  End Using
                              End Sub
        Return lbl
    End Function

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' A bound combo has its rows only once the form gives it a binding context, so the
        ' initial values are chosen again here.
        For Each campo In _campos.Where(Function(c) c.Tipo = TipoCampo.Combo AndAlso _valoresIniciales.ContainsKey(c.Nombre))
            SeleccionarValorCombo(TryCast(_controles(campo.Nombre), ComboBox), _valoresIniciales(campo.Nombre))
        Next
    End Sub

    ''' <summary>
    ''' Focuses the first field whose stored control is enabled and selectable. Checkboxes are
    ''' skipped. This runs after the dependencies have been applied, so fields disabled by a
    ''' checkbox are passed over.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        For Each campo In _campos
            If campo.Tipo = TipoCampo.Seccion Then Continue For
            If _controles.ContainsKey(campo.Nombre) Then
                Dim ctrl = _controles(campo.Nombre)
                If ctrl.Enabled AndAlso ctrl.CanSelect AndAlso Not TypeOf ctrl Is CheckBox Then
                    ctrl.Focus()
                    Exit For
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates the editor for one field and preloads its initial value, if there is one. Text,
    ''' password and multiline fields, and any unlisted type, fall through to a TextBox.
    ''' </summary>
    Private Function CrearControl(campo As CampoFormulario) As Control
        Dim valor As Object = Nothing
        If _valoresIniciales.ContainsKey(campo.Nombre) Then valor = _valoresIniciales(campo.Nombre)

        Select Case campo.Tipo
            Case TipoCampo.Combo
                Dim combo As New ComboBox() With {
                    .Anchor = AnchorStyles.Left Or AnchorStyles.Right,
                    .DropDownStyle = ComboBoxStyle.DropDownList
                }

                ' When no options table is supplied, an empty one with Id and Texto columns is
                ' created so that the member bindings below still resolve.
                Dim opciones = If(campo.Opciones, New DataTable())
                If opciones.Columns.Count = 0 Then
                    opciones.Columns.Add("Id")
                    opciones.Columns.Add("Texto")
                End If

                ' Inserts a blank row at the top with a DBNull Id, so the user can clear the
                ' selection. This row is added to the options table itself.
                If campo.PermiteVacio Then
                    Dim filaVacia = opciones.NewRow()
                    filaVacia("Id") = DBNull.Value
                    filaVacia("Texto") = ""
                    opciones.Rows.InsertAt(filaVacia, 0)
                End If

                combo.DataSource = opciones
                combo.ValueMember = "Id"
                combo.DisplayMember = "Texto"

                ' This first selection attempt may find no items yet. OnLoad repeats it once the
                ' binding context exists.
                If valor IsNot Nothing AndAlso valor IsNot DBNull.Value Then
                    SeleccionarValorCombo(combo, valor)
                End If
                Return combo
            Case TipoCampo.FechaHora
                Dim pnl As New FlowLayoutPanel() With {
                    .Anchor = AnchorStyles.Left,
                    .AutoSize = True,
                    .WrapContents = False,
                    .FlowDirection = FlowDirection.LeftToRight,
                    .Margin = New Padding(0, 6, 0, 0),
                    .BackColor = Color.Transparent
                }

                Dim dtpFecha As New DateTimePicker() With {
                    .Width = 116,
                    .Format = DateTimePickerFormat.Custom,
                    .CustomFormat = "dd/MM/yyyy",
                    .Margin = New Padding(0, 0, 6, 0)
                }
                Dim dtpHora As New DateTimePicker() With {
                    .Width = 78,
                    .Format = DateTimePickerFormat.Custom,
                    .CustomFormat = "HH:mm",
                    .ShowUpDown = True,
                    .Tag = "hora",
                    .Margin = New Padding(0)
                }

                ' Both pickers get the same DateTime. One shows only the date and the other only
                ' the time, so ObtenerValor can put them back together. Without an initial value
                ' they keep the picker default.
                If valor IsNot Nothing AndAlso valor IsNot DBNull.Value Then
                    Dim dt = Convert.ToDateTime(valor)
                    dtpFecha.Value = dt
                    dtpHora.Value = dt
                End If

                pnl.Controls.Add(dtpFecha)
                pnl.Controls.Add(dtpHora)
                Return pnl
            Case TipoCampo.Check
                Dim chk As New CheckBox() With {
                    .Dock = DockStyle.Fill,
                    .TextAlign = ContentAlignment.MiddleLeft
                }
                If valor IsNot Nothing AndAlso valor IsNot DBNull.Value Then chk.Checked = Convert.ToBoolean(valor)
                Return chk
            Case TipoCampo.Imagen
                Return CrearControlImagen(campo, valor)
            Case Else
                Dim txt As New TextBox()
                If campo.Tipo = TipoCampo.Multilinea Then
                    txt.Dock = DockStyle.Fill
                    txt.Multiline = True
                    txt.Height = 76
                    txt.ScrollBars = ScrollBars.Vertical
                Else
                    txt.Anchor = AnchorStyles.Left Or AnchorStyles.Right
                End If
                If campo.Tipo = TipoCampo.Password Then txt.PasswordChar = "*"c

                ' A read-only box is styled as a result display and left out of tab order. This is
                ' how the formula result fields can be shown, if they are declared as read-only.
                If campo.SoloLectura Then
                    txt.ReadOnly = True
                    txt.BackColor = Color.FromArgb(232, 244, 251)
                    txt.ForeColor = Color.FromArgb(0, 90, 150)
                    txt.Font = New Font("Segoe UI Semibold", 10.0!, FontStyle.Bold)
                    txt.BorderStyle = BorderStyle.FixedSingle
                    txt.TabStop = False
                End If

                If valor IsNot Nothing AndAlso valor IsNot DBNull.Value Then txt.Text = Convert.ToString(valor)
                Return txt
        End Select
    End Function

    ''' <summary>
    ''' Selects the first row whose Id or Texto equals the given value, ignoring case and
    ''' surrounding spaces. For example, a value of 5 matches a row with Id "5", and "norte" matches
    ''' a row with Texto "Norte". Rows are DataRowView items because the data source is a DataTable.
    ''' </summary>
    Private Sub SeleccionarValorCombo(combo As ComboBox, valor As Object)
        If combo Is Nothing OrElse valor Is Nothing OrElse valor Is DBNull.Value Then Return

        Dim valorTexto = Convert.ToString(valor).Trim()

        For i = 0 To combo.Items.Count - 1
            Dim fila = TryCast(combo.Items(i), DataRowView)
            If fila Is Nothing Then Continue For

            Dim idActual = Convert.ToString(fila("Id")).Trim()
            Dim textoActual = Convert.ToString(fila("Texto")).Trim()

            If String.Equals(valorTexto, idActual, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(valorTexto, textoActual, StringComparison.OrdinalIgnoreCase) Then
                combo.SelectedIndex = i
                Return
            End If
        Next

        ' When no row matches, the raw value is assigned as SelectedValue and left to the binding
        ' to resolve.
        combo.SelectedValue = valor
    End Sub

    ''' <summary>
    ''' Recalculates the formula preview whenever the formula text or the base cost changes. It runs
    ''' once at the end so an edit form opens with the result already filled in. Nothing is wired
    ''' when the form has no Formula field.
    ''' </summary>
    Private Sub ConfigurarResultadoFormulaProveedor()
        If Not _controles.ContainsKey("Formula") Then Return

        If _controles.ContainsKey("CostoFormulaBase") Then
            Dim costoFormulaBase = TryCast(_controles("CostoFormulaBase"), TextBox)
            If costoFormulaBase IsNot Nothing Then AddHandler costoFormulaBase.TextChanged, Sub() CalcularResultadoFormulaProveedor()
        End If

        Dim formula = TryCast(_controles("Formula"), TextBox)
        If formula IsNot Nothing Then AddHandler formula.TextChanged, Sub() CalcularResultadoFormulaProveedor()

        CalcularResultadoFormulaProveedor()
    End Sub

    ''' <summary>
    ''' Fills the result boxes from the formula and base cost. All three result boxes are cleared
    ''' when the formula is blank. A missing, unreadable or non-positive base cost shows a prompt
    ''' instead of a result. The price and percentage boxes are optional and are updated only if
    ''' they exist.
    ''' </summary>
    Private Sub CalcularResultadoFormulaProveedor()
        If Not _controles.ContainsKey("Formula") OrElse Not _controles.ContainsKey("CostoFormulaBase") OrElse Not _controles.ContainsKey("ResultadoFormulaCosto") Then Return

        Dim formula = TryCast(_controles("Formula"), TextBox)
        Dim costoBase = TryCast(_controles("CostoFormulaBase"), TextBox)
        Dim resultadoCosto = TryCast(_controles("ResultadoFormulaCosto"), TextBox)
        Dim resultadoPrecio = If(_controles.ContainsKey("ResultadoFormulaPrecio"), TryCast(_controles("ResultadoFormulaPrecio"), TextBox), Nothing)
        Dim resultadoPorcentaje = If(_controles.ContainsKey("ResultadoFormulaPorcentaje"), TryCast(_controles("ResultadoFormulaPorcentaje"), TextBox), Nothing)

        If formula Is Nothing OrElse costoBase Is Nothing OrElse resultadoCosto Is Nothing Then Return

        Dim textoFormula = formula.Text.Trim()
        If textoFormula = "" Then
            resultadoCosto.Text = ""
            If resultadoPrecio IsNot Nothing Then resultadoPrecio.Text = ""
            If resultadoPorcentaje IsNot Nothing Then resultadoPorcentaje.Text = ""
            Return
        End If

        Dim costoBaseValor As Decimal
        If Not TryLeerDecimal(costoBase.Text.Trim(), costoBaseValor) OrElse costoBaseValor <= 0 Then
            resultadoCosto.Text = "Ingrese costo formula"
            If resultadoPrecio IsNot Nothing Then resultadoPrecio.Text = ""
            If resultadoPorcentaje IsNot Nothing Then resultadoPorcentaje.Text = ""
            Return
        End If

        Dim mensajeError As String = ""
        Dim costoCalculado As Decimal
        Dim precioVenta As Decimal
        ' Calculation errors are reported through mensajeError and shown in the cost box, so a bad
        ' formula never raises an exception here.
        If CalculadoraFormulaProveedor.TryCalcularCostoYPrecioVenta(textoFormula, costoBaseValor, costoCalculado, precioVenta, mensajeError) Then
            resultadoCosto.Text = costoCalculado.ToString("N2")
            If resultadoPrecio IsNot Nothing Then resultadoPrecio.Text = precioVenta.ToString("N2")
            If resultadoPorcentaje IsNot Nothing Then
                ' The percentage is the increase of the computed cost over the base. Example: base
                ' 100 and computed 125 give (125 - 100) / 100 * 100 = 25.00 %. Dividing here is
                ' safe because the base was already checked to be greater than zero.
                Dim porcentajeSuba = (((costoCalculado - costoBaseValor) / costoBaseValor) * 100D)
                resultadoPorcentaje.Text = porcentajeSuba.ToString("N2") & " %"
            End If
        Else
            resultadoCosto.Text = mensajeError
            If resultadoPrecio IsNot Nothing Then resultadoPrecio.Text = ""
            If resultadoPorcentaje IsNot Nothing Then resultadoPorcentaje.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Parses with the current culture first. If that fails, it retries under invariant rules with
    ''' every comma turned into a dot, so text the current culture rejects still gets a second
    ''' chance.
    ''' </summary>
    Private Function TryLeerDecimal(texto As String, ByRef valor As Decimal) As Boolean
        If Decimal.TryParse(texto, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, valor) Then Return True
        Return Decimal.TryParse(texto.Replace(","c, "."c), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, valor)
    End Function

    ''' <summary>
    ''' Puts the formula editor in a two-column table with a fixed 92-pixel Calcular button beside
    ''' it. When there is no cost result field to update, the editor is returned unchanged.
    ''' </summary>
    Private Function CrearControlFormulaConBoton(controlFormula As Control) As Control
        If _campos.Any(Function(c) c.Nombre = "ResultadoFormulaCosto") = False Then Return controlFormula

        Dim tabla As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0)
        }
        tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))

        Dim btnCalcular As New Button() With {
            .Text = "Calcular",
            .Dock = DockStyle.Fill,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(0, 140, 190),
            .ForeColor = Color.White,
            .Margin = New Padding(6, 0, 0, 0)
        }
        AddHandler btnCalcular.Click, Sub() CalcularResultadoFormulaProveedor()

        tabla.Controls.Add(controlFormula, 0, 0)
        tabla.Controls.Add(btnCalcular, 1, 0)
        Return tabla
    End Function

    ''' <summary>
    ''' Links each field that has HabilitadoPorCheck to its controlling checkbox. Names that are
    ''' missing, or controls that are not checkboxes, are ignored. It then applies the current state
    ''' once so fields start out correctly enabled or disabled.
    ''' </summary>
    Private Sub ConfigurarDependencias()
        For Each campo In _campos
            If String.IsNullOrWhiteSpace(campo.HabilitadoPorCheck) Then Continue For
            If Not _controles.ContainsKey(campo.HabilitadoPorCheck) Then Continue For

            Dim chk = TryCast(_controles(campo.HabilitadoPorCheck), CheckBox)
            If chk IsNot Nothing Then AddHandler chk.CheckedChanged, Sub() ActualizarDependencias()
        Next

        ActualizarDependencias()
    End Sub

    Private Sub ActualizarDependencias()
        For Each campo In _campos
            If String.IsNullOrWhiteSpace(campo.HabilitadoPorCheck) Then Continue For
            If Not _controles.ContainsKey(campo.Nombre) Then Continue For
            If Not _controles.ContainsKey(campo.HabilitadoPorCheck) Then Continue For

            Dim chk = TryCast(_controles(campo.HabilitadoPorCheck), CheckBox)
            If chk Is Nothing Then Continue For

            ' The field is enabled when the checkbox state equals HabilitadoCuandoCheck. For
            ' example, with HabilitadoCuandoCheck False, ticking the box disables the field.
            Dim habilitar = (chk.Checked = campo.HabilitadoCuandoCheck)
            ' For the wrapped Formula field this disables only the inner editor, not its Calcular
            ' button.
            _controles(campo.Nombre).Enabled = habilitar
            If _etiquetas.ContainsKey(campo.Nombre) Then
                _etiquetas(campo.Nombre).ForeColor = If(habilitar, Color.FromArgb(20, 45, 75), Color.FromArgb(135, 145, 155))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a photo area with a 150-pixel preview and buttons to load or remove a photo. Initial
    ''' bytes are stored as they are in _imagenes even if they cannot be decoded. In that case the
    ''' placeholder stays visible.
    ''' </summary>
    Private Function CrearControlImagen(campo As CampoFormulario, valor As Object) As Control
        Dim tabla As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0, 2, 0, 6)
        }
        tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim pic As New PictureBox() With {
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.FixedSingle,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.FromArgb(240, 240, 240)
        }
        ' Drawn before layout, so the placeholder uses the PictureBox's default size. It is
        ' replaced if an initial image decodes.
        MostrarPlaceholder(pic)

        If valor IsNot Nothing AndAlso valor IsNot DBNull.Value Then
            _imagenes(campo.Nombre) = DirectCast(valor, Byte())
            Dim img = ObtenerImagenDesdeBytes(_imagenes(campo.Nombre))
            If img IsNot Nothing Then pic.Image = img
        End If

        Dim botones As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(12, 18, 0, 0)
        }

        Dim btnCargar As New Button() With {.Text = "Cargar foto...", .Width = 150, .Height = 30, .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        Dim btnQuitar As New Button() With {.Text = "Sin foto", .Width = 150, .Height = 30, .FlatStyle = FlatStyle.Flat, .Margin = New Padding(0, 8, 0, 0)}

        AddHandler btnCargar.Click, Sub() CargarImagen(campo.Nombre, pic)
        AddHandler btnQuitar.Click, Sub()
                                        ' Storing Nothing instead of removing the key makes
                                        ' ObtenerValor return DBNull, so a required photo reports
                                        ' as missing.
                                        _imagenes(campo.Nombre) = Nothing
                                        pic.Image = Nothing
                                        MostrarPlaceholder(pic)
                                    End Sub

        botones.Controls.Add(btnCargar)
        botones.Controls.Add(btnQuitar)

        tabla.Controls.Add(pic, 0, 0)
        tabla.Controls.Add(botones, 1, 0)

        Return tabla
    End Function

    ''' <summary>
    ''' Loads a chosen file, scales it down to fit within 480 by 360, and stores it as PNG bytes.
    ''' The stored bytes are always the scaled PNG, not the original file. A load failure shows a
    ''' message and leaves the previous image and bytes untouched.
    ''' </summary>
    Private Sub CargarImagen(nombreCampo As String, pic As PictureBox)
        Using dlg As New OpenFileDialog()
            dlg.Title = "Seleccionar foto"
            dlg.Filter = "Imágenes (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp"
            If dlg.ShowDialog() <> DialogResult.OK Then Return

            Try
                Using img = Drawing.Image.FromFile(dlg.FileName)
                    Using r = RedimensionarImagen(img, 480, 360)
                        ' Both the source image and the resized one are disposed at the end of
                        ' their Using blocks, so the PictureBox is given its own copy.
                        pic.Image = New Bitmap(r)

                        Using ms As New MemoryStream()
                            r.Save(ms, ImageFormat.Png)
                            _imagenes(nombreCampo) = ms.ToArray()
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                MessageBox.Show("No se pudo cargar la imagen: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Scales by the smaller of the two ratios so the image fits both limits and keeps its shape.
    ''' Example: 1000 by 500 gives ratios 0.48 and 0.72, so 0.48 is used and the result is 480 by
    ''' 240. When the image already fits, an unscaled copy is returned so the caller can dispose the
    ''' result as usual.
    ''' </summary>
    Private Function RedimensionarImagen(original As Drawing.Image, maxAncho As Integer, maxAlto As Integer) As Drawing.Image
        Dim ratioAncho = maxAncho / original.Width
        Dim ratioAlto = maxAlto / original.Height
        Dim ratio = Math.Min(ratioAncho, ratioAlto)

        If ratio >= 1.0 Then Return New Bitmap(original)

        ' Math.Max keeps each side at least one pixel, because a very thin image could otherwise
        ' round down to zero.
        Dim nuevoAncho = Math.Max(1, CInt(original.Width * ratio))
        Dim nuevoAlto = Math.Max(1, CInt(original.Height * ratio))
        Dim bmp As New Bitmap(nuevoAncho, nuevoAlto, Imaging.PixelFormat.Format32bppArgb)

        Using g = Drawing.Graphics.FromImage(bmp)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(original, 0, 0, nuevoAncho, nuevoAlto)
        End Using

        Return bmp
    End Function

    ''' <summary>
    ''' Decodes stored bytes into a standalone Bitmap. Copying it lets the memory stream be
    ''' disposed, since an image read from a stream depends on that stream staying open. Empty,
    ''' missing or undecodable bytes give Nothing.
    ''' </summary>
    Private Function ObtenerImagenDesdeBytes(bytes As Byte()) As Drawing.Image
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
        Try
            Using ms As New MemoryStream(bytes)
                Using original = Drawing.Image.FromStream(ms)
                    Return New Bitmap(original)
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Draws a grey "Sin foto" card sized to the PictureBox. Math.Max keeps the Bitmap valid when
    ''' the box still has zero width or height.
    ''' </summary>
    Private Sub MostrarPlaceholder(pic As PictureBox)
        Dim bmp As New Bitmap(Math.Max(1, pic.Width), Math.Max(1, pic.Height))
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.FromArgb(220, 220, 230))
            g.DrawRectangle(Pens.LightGray, New Rectangle(0, 0, bmp.Width - 1, bmp.Height - 1))
            Using fmt As New StringFormat()
                fmt.Alignment = StringAlignment.Center
                fmt.LineAlignment = StringAlignment.Center
                Using fuente As New Font("Segoe UI", 8.0!, FontStyle.Italic)
                    g.DrawString("Sin foto", fuente, Brushes.Gray, New RectangleF(0, 0, bmp.Width, bmp.Height), fmt)
                End Using
            End Using
        End Using
        pic.Image = bmp
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If ValidarRequeridos() Then
            AplicarFormula = False
            DialogResult = DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' Checks fields in list order and stops at the first problem. A conversion failure in
    ''' ObtenerValor reports the field as invalid, and a required field with no value reports as
    ''' incomplete. Both cases return False and keep the dialog open.
    ''' </summary>
    Private Function ValidarRequeridos() As Boolean
        For Each campo In _campos
            Dim valorCampo As Object
            Try
                valorCampo = ObtenerValor(campo.Nombre)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
                MessageBox.Show("Valor no válido en: " & campo.Etiqueta, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End Try
            If EsCampoRequerido(campo) AndAlso valorCampo Is DBNull.Value Then
                MessageBox.Show("Completá: " & campo.Etiqueta, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' A field linked through RequeridoPorCheck to an existing checkbox is required exactly when
    ''' that box's state equals RequeridoCuandoCheck. In that case the fixed Requerido flag is
    ''' ignored. Otherwise Requerido decides.
    ''' </summary>
    Private Function EsCampoRequerido(campo As CampoFormulario) As Boolean
        If Not String.IsNullOrWhiteSpace(campo.RequeridoPorCheck) AndAlso _controles.ContainsKey(campo.RequeridoPorCheck) Then
            Dim chk = TryCast(_controles(campo.RequeridoPorCheck), CheckBox)
            If chk IsNot Nothing Then Return (chk.Checked = campo.RequeridoCuandoCheck)
        End If

        Return campo.Requerido
    End Function

    ''' <summary>
    ''' Estimates the client height with the same row heights that Construir uses, starting from 188
    ''' pixels for the header, button bar and padding. One-column example: one section, three text
    ''' fields and one multiline field give 188 + 34 + 3 × 38 + 86 = 422. The result is kept between
    ''' 250 and the smaller of 900 or the screen working height minus 70.
    ''' </summary>
    Private Function CalcularAlto() As Integer
        Dim alto As Integer = 188

        If UsarDosColumnas() Then
            Dim slotDerecha As Integer = 0
            For Each campo In _campos
                If campo.Tipo = TipoCampo.Seccion Then
                    If slotDerecha <> 0 Then slotDerecha = 0
                    alto = alto + 34
                ElseIf campo.Tipo = TipoCampo.Ayuda Then
                    If slotDerecha <> 0 Then slotDerecha = 0
                    alto = alto + 30
                Else
                    Dim altoControl = 38
                    If campo.Tipo = TipoCampo.Multilinea Then altoControl = 86
                    If campo.Tipo = TipoCampo.Imagen Then altoControl = 150

                    If campo.Tipo = TipoCampo.Multilinea OrElse campo.Tipo = TipoCampo.Imagen OrElse campo.OcupaFila Then
                        If slotDerecha <> 0 Then slotDerecha = 0
                        alto = alto + altoControl
                        slotDerecha = 0
                    ElseIf slotDerecha = 0 Then
                        alto = alto + 38
                        slotDerecha = 1
                    Else
                        slotDerecha = 0
                    End If
                End If
            Next
        Else
            For Each campo In _campos
                If campo.Tipo = TipoCampo.Seccion Then
                    alto = alto + 34
                ElseIf campo.Tipo = TipoCampo.Ayuda Then
                    alto = alto + 30
                ElseIf campo.Tipo = TipoCampo.Multilinea Then
                    alto = alto + 86
                ElseIf campo.Tipo = TipoCampo.Imagen Then
                    alto = alto + 150
                Else
                    alto = alto + 38
                End If
            Next
        End If

        Dim maxAlto = Screen.PrimaryScreen.WorkingArea.Height - 70
        Return Math.Min(Math.Max(alto, 250), Math.Min(900, maxAlto))
    End Function

    Private Function CalcularAncho() As Integer
        Return If(UsarDosColumnas(), 860, 560)
    End Function

    ''' <summary>
    ''' Switches to the two-column layout when more than 12 entries are not section headers. Help
    ''' rows count toward that total, so 13 plain fields trigger it.
    ''' </summary>
    Private Function UsarDosColumnas() As Boolean
        Return _campos.Where(Function(c) c.Tipo <> TipoCampo.Seccion).Count() > 12
    End Function
End Class
