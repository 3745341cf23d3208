' Builds one tab per data section on the main form. Each tab has an action bar whose buttons
' depend on the role's permissions and on the entity kind, optional search and status filters, and
' a read-only DataGridView; for Turnos, Recordatorios and Pedidos a calendar panel is shown and
' the grid starts hidden. AgregarTab stores the grid, the entity kind, the search box, the status
' combo and the counter label in dictionaries keyed by the tab's name, and the small handlers
' above it find them again by that same name when they run. The action bar's height is recomputed
' from its wrapped buttons. A separate modal dialog for percentage changes by category or supplier
' is wired to a VentanaAjustePorcentajes instance and reloads the product grid when prices
' changed.
Partial Public Class frmPrincipal
    Inherits Form

    ' ----------------------------------------------------------------
    '  Tab dinámico de grilla
    ' ----------------------------------------------------------------

    ' Actualizar y combo Activos / Inactivos / Todos: recarga la grilla del tab.
    Private Sub RecargarGrilla(origen As String, nombre As String)
        ' The name is taken out of _grillasPendientes before the load is attempted, so the entry
        ' is gone whether or not CargarGrilla succeeds.
        _grillasPendientes.Remove(nombre)
        Try
            ' A failed load is caught and shown as a warning instead of being thrown on. The tab
            ' stays in place, and pressing Actualizar calls this method again as a retry.
            CargarGrilla(nombre, origen)
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar " & nombre & ": " & ex.Message & vbCrLf & "Tocá Actualizar para reintentar.", "PRIBERA", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' La barra de acciones crece para mostrar las filas de botones que envuelve.
    Private Sub EmpaquetarBarraAcciones(pnl As Panel, flw As FlowLayoutPanel)
        ' Asks the FlowLayoutPanel how tall it needs to be when held to its current width, and
        ' takes that or 46 px, whichever is larger. For example, buttons that wrap into two rows
        ' needing 80 px give an 80 px bar, while a single row shorter than 46 px keeps the bar at
        ' 46.
        pnl.Height = Math.Max(46, flw.GetPreferredSize(New Size(flw.Width, 0)).Height)
    End Sub

    ' Doble clic en una fila: abre su edición (AFIP / ARCA no tiene editor).
    Private Sub NavegarHijoDesdeGrilla(nombre As String, e As DataGridViewCellEventArgs)
        ' RowIndex is -1 for a double-click on the column header, so header clicks open nothing.
        ' entidades is filled at the end of AgregarTab, so the lookup uses the entity kind stored
        ' for this tab, not the tab's caption.
        If e.RowIndex < 0 OrElse entidades(nombre) = "FacturasAfip" Then Return
        AbrirAbmSeleccionado(nombre)
    End Sub

    Private Sub AbrirDetalleVenta(nombreTab As String)
        ' Any id of zero or less is treated as "no sale selected" and only shows the prompt.
        Dim id As Integer = IdSeleccionado(nombreTab)
        If id <= 0 Then
            MessageBox.Show("Seleccioná una venta.", "Ver detalle", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        VerDetalleVenta(id)
    End Sub

    ' "Marcar todos": tilda todas las filas visibles (filtradas) de Productos.
    Private Sub SeleccionarTodosProductos(nombre As String)
        Dim grilla = grillas(nombre)
        ' Grids without a _Sel column are left untouched, so the button does nothing on them.
        If Not grilla.Columns.Contains("_Sel") Then Return
        ' The value is written straight into each row's _Sel cell in the grid's Rows collection.
        For Each row As DataGridViewRow In grilla.Rows
            row.Cells("_Sel").Value = True
        Next
        ' Forces a repaint so the new check values show at once rather than on the next paint.
        grilla.Invalidate()
    End Sub

    ' Buscador avanzado de Agenda, Recordatorios y Pedidos (texto vacío vuelve al calendario).
    Private Sub EjecutarBusquedaAvanzada(nombre As String, campo As String, texto As String)
        ' Dispatches on the entity kind stored for the tab. Any kind other than these three falls
        ' through and nothing happens.
        Select Case entidades(nombre)
            Case "Turnos" : BuscarHistorialAgenda(nombre, texto, campo)
            Case "Recordatorios" : BuscarHistorialRecordatorios(nombre, texto, campo)
            Case "Pedidos" : BuscarHistorialPedidos(nombre, texto, campo)
        End Select
    End Sub

    ' La fila elegida en la grilla de Agenda es el turno sobre el que actúan Editar y Eliminar,
    ' solo mientras la grilla se ve (búsqueda): oculta, sus recargas no pisan el turno elegido.
    Private Sub VerDetalleGenerico(nombre As String, dgv As DataGridView)
        If Not dgv.Visible Then Return
        ' Resets the chosen id to 0 when there is no current row, no Id column, or a database null
        ' in that cell. Zero is what means "nothing chosen" for the actions that read
        ' turnoSeleccionadoId.
        If dgv.CurrentRow Is Nothing OrElse Not dgv.Columns.Contains("Id") OrElse IsDBNull(dgv.CurrentRow.Cells("Id").Value) Then
            turnoSeleccionadoId = 0
        Else
            ' Convert.ToInt32 accepts the Id whatever numeric type the column holds, so the code
            ' does not depend on the column's exact type.
            turnoSeleccionadoId = Convert.ToInt32(dgv.CurrentRow.Cells("Id").Value)
        End If
    End Sub

    ''' <summary>
    ''' Builds a whole tab in a fixed order: action buttons, search panel, status combo,
    ''' Excel/Imprimir row, counter label, grid, then the calendar or plain grid layout. At the end
    ''' it registers everything under nombre. origen ends up in dgv.Tag and is captured by the
    ''' reload handlers. entidad chooses which extra buttons and panels appear. editable=False hides
    ''' the create, edit and delete group and the status combo.
    ''' </summary>
    Private Sub AgregarTab(nombre As String, origen As String,
                            entidad As String, Optional editable As Boolean = True)

        ' Control de permisos: si el rol no puede ver la sección, no
        ' se agrega el tab.
        If Not Permisos.Puede("sec:" & nombre) Then Return

        ' The caption is nombre itself, the same string used as the key in every dictionary filled
        ' below.
        Dim tab As New TabPage(nombre) With {.BackColor = Color.White}

        ' Barra de acciones
        Dim pnlBarra As New Panel With {
            .Dock = DockStyle.Top, .Height = 46,
            .BackColor = Color.FromArgb(245, 248, 250)
        }
        ' Fila superior extra (solo Productos y Proveedores)
        Dim pnlFilaSuperior As Panel = Nothing
        ' Buttons wrap onto more rows when the bar is narrower than they are, so none is left out
        ' of view (AutoScroll is off).
        Dim flw As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(245, 248, 250),
            .Padding = New Padding(8, 0, 8, 0), .Margin = New Padding(0),
            .WrapContents = True,
            .AutoScroll = False
        }

        ' Actualizar is added for every tab the role may see, whatever the values of editable and
        ' the button permissions.
        Dim btnAct As New Button With {.Text = "Actualizar"}
        TemaPribera.EstiloBtnBarra(btnAct, "actualizar", Color.FromArgb(20, 85, 115), False)
        ' The lambda captures this call's origen and nombre, so each tab's button reloads its own
        ' grid even though many tabs share this method.
        AddHandler btnAct.Click, Sub() RecargarGrilla(origen, nombre)
        flw.Controls.Add(btnAct)

        If entidad = "Ventas" Then
            Dim nombreDetalle As String = nombre
            Dim btnDet As New Button With {.Text = "Ver detalle"}
            TemaPribera.EstiloBtnBarra(btnDet, "manual", Color.FromArgb(0, 120, 190), True)
            AddHandler btnDet.Click, Sub() AbrirDetalleVenta(nombreDetalle)
            flw.Controls.Add(btnDet)
        End If

        ' When editable is False this whole block is skipped. A read-only tab can then still show
        ' Actualizar, Ver detalle, Comp. s/ ARCA's sibling buttons are gone, and only buttons
        ' added outside the block remain: Anular, the Productos price buttons, Excel and Imprimir.
        If editable Then
            ' Botones Nuevo / Editar / Eliminar solo si el rol los tiene;
            ' sin ellos la grilla queda en consulta.
            If Permisos.Puede("btn:" & entidad & ":Nuevo") Then
                Dim btnNuevo As New Button With {.Text = "Nuevo"}
                TemaPribera.EstiloBtnBarra(btnNuevo, "servicios", Color.FromArgb(0, 150, 100), True)
                AddHandler btnNuevo.Click, Sub() AbrirAbm(entidad)
                flw.Controls.Add(btnNuevo)
            End If
            If Permisos.Puede("btn:" & entidad & ":Editar") Then
                ' For Ventas the edit button is labelled Ver, but it still calls
                ' AbrirAbmSeleccionado, the same as Editar on other entities.
                Dim btnEd As New Button With {.Text = If(entidad = "Ventas", "Ver", "Editar")}
                TemaPribera.EstiloBtnBarra(btnEd, "manual", Color.FromArgb(20, 85, 115), False)
                AddHandler btnEd.Click, Sub() AbrirAbmSeleccionado(nombre)
                flw.Controls.Add(btnEd)
            End If
            ' Recordatorios and Turnos never get a bar Eliminar button, even when the role holds
            ' the Eliminar permission.
            If entidad <> "Recordatorios" AndAlso entidad <> "Turnos" AndAlso
               Permisos.Puede("btn:" & entidad & ":Eliminar") Then
                Dim btnDel As New Button With {.Text = "Eliminar"}
                TemaPribera.EstiloBtnBarra(btnDel, "salir", Color.FromArgb(170, 60, 60), False)
                AddHandler btnDel.Click, Sub() EliminarSeleccionado(nombre)
                flw.Controls.Add(btnDel)
            End If

            ' The Mascotas shortcut needs the role to see the Mascotas section, not just the
            ' Clientes one.
            If entidad = "Clientes" AndAlso Permisos.Puede("sec:Mascotas") Then
                Dim btnM As New Button With {.Text = "Mascotas"}
                TemaPribera.EstiloBtnBarra(btnM, "mascotas", Color.FromArgb(90, 110, 170), True)
                AddHandler btnM.Click, Sub() IrAMascotasDeCliente(nombre)
                flw.Controls.Add(btnM)
            End If

            ' Grupos has no permission key of its own; it reuses the Clientes edit permission.
            If entidad = "Clientes" AndAlso Permisos.Puede("btn:Clientes:Editar") Then
                Dim btnGr As New Button With {.Text = "Grupos"}
                TemaPribera.EstiloBtnBarra(btnGr, "clientes", Color.FromArgb(120, 70, 160), True)
                AddHandler btnGr.Click, Sub() AbrirGruposDesdeClientes(nombre)
                flw.Controls.Add(btnGr)
            End If

            ' The Cliente shortcut from Mascotas appears only if the role may open the Clientes
            ' section.
            If entidad = "Mascotas" AndAlso Permisos.Puede("sec:Clientes") Then
                Dim btnCli As New Button With {.Text = "Cliente"}
                TemaPribera.EstiloBtnBarra(btnCli, "clientes", Color.FromArgb(90, 110, 170), True)
                AddHandler btnCli.Click, Sub() IrAClienteDeMascota(nombre)
                flw.Controls.Add(btnCli)
            End If

            ' Permisos, Aplicar lista and Importar lista check no button permission, only that the
            ' tab is editable and visible to the role.
            If entidad = "Roles" Then
                Dim btnPerm As New Button With {.Text = "Permisos"}
                TemaPribera.EstiloBtnBarra(btnPerm, "usuarios", Color.FromArgb(120, 70, 160), True)
                AddHandler btnPerm.Click, Sub() AbrirPermisosRol(nombre)
                flw.Controls.Add(btnPerm)
            End If

            ' Aplicar una lista de precios al catálogo
            If entidad = "ListasPrecios" Then
                Dim btnAplicar As New Button With {.Text = "Aplicar lista"}
                TemaPribera.EstiloBtnBarra(btnAplicar, "precios", Color.FromArgb(0, 140, 190), True)
                AddHandler btnAplicar.Click, Sub() AplicarListaPrecioSeleccionada(nombre)
                flw.Controls.Add(btnAplicar)
            End If

            ' Cambiar la forma de pago de una venta
            If entidad = "Ventas" AndAlso Permisos.Puede("btn:Ventas:CambiarPago") Then
                Dim btnCambiarPago As New Button With {.Text = "Forma de pago"}
                TemaPribera.EstiloBtnBarra(btnCambiarPago, "precios", Color.FromArgb(0, 140, 190), True)
                AddHandler btnCambiarPago.Click, Sub() CambiarPagoVenta(nombre)
                flw.Controls.Add(btnCambiarPago)
            End If

            If entidad = "Proveedores" Then
                Dim btnImportarLista As New Button With {.Text = "Importar lista"}
                TemaPribera.EstiloBtnBarra(btnImportarLista, "precios", Color.FromArgb(0, 140, 190), True)
                AddHandler btnImportarLista.Click, Sub() ImportarListaProveedor()
                flw.Controls.Add(btnImportarLista)
            End If

            ' These three Productos buttons sit inside the editable block, unlike Recalcular
            ' precios and the percentage button further down.
            If entidad = "Productos" Then
                ' Botón "Eliminar sel." para productos (borrado masivo de seleccionados)
                Dim nombreEliminarSel As String = nombre
                Dim btnEliminarSel As New Button With {.Text = "Eliminar sel."}
                TemaPribera.EstiloBtnBarra(btnEliminarSel, "salir", Color.FromArgb(180, 50, 50), True)
                AddHandler btnEliminarSel.Click, Sub() EliminarProductosSeleccionados(nombreEliminarSel)
                flw.Controls.Add(btnEliminarSel)

                ' Botón "Marcar todos" para seleccionar todos los productos visibles (filtrados)
                Dim nombreMarcarTodos As String = nombre
                Dim btnMarcarTodos As New Button With {.Text = "Marcar todos"}
                TemaPribera.EstiloBtnBarra(btnMarcarTodos, "servicios", Color.FromArgb(21, 101, 192), True)
                AddHandler btnMarcarTodos.Click, Sub() SeleccionarTodosProductos(nombreMarcarTodos)
                flw.Controls.Add(btnMarcarTodos)

                ' Botón "Histórico" para productos
                Dim nombreHistorico As String = nombre
                Dim btnHistorico As New Button With {.Text = "Histórico"}
                TemaPribera.EstiloBtnBarra(btnHistorico, "stock", Color.FromArgb(0, 120, 90), True)
                AddHandler btnHistorico.Click, Sub() VerHistoricoProductoSeleccionado(nombreHistorico)
                flw.Controls.Add(btnHistorico)
            End If

            ' Botón "Comp. s/ ARCA" para ventas
            If entidad = "Ventas" Then
                Dim btnCompS As New Button With {.Text = "Comp. s/ ARCA"}
                TemaPribera.EstiloBtnBarra(btnCompS, "ventas", Color.FromArgb(0, 105, 120), True)
                AddHandler btnCompS.Click, Sub() VerComprobanteVentaSinArca(nombre)
                flw.Controls.Add(btnCompS)

                ' Factura de la venta seleccionada: verla e imprimirla (manual, sección Ventas).
                If Permisos.Puede("btn:Ventas:Editar") Then
                    Dim btnVerFac As New Button With {.Text = "Ver factura"}
                    TemaPribera.EstiloBtnBarra(btnVerFac, "ventas", Color.FromArgb(0, 105, 120), True)
                    AddHandler btnVerFac.Click, Sub() VerFacturaSeleccionada(nombre)
                    flw.Controls.Add(btnVerFac)
                    Dim btnImpFac As New Button With {.Text = "Imprimir factura"}
                    TemaPribera.EstiloBtnBarra(btnImpFac, "manual", Color.FromArgb(8, 37, 67), True)
                    AddHandler btnImpFac.Click, Sub() ImprimirFacturaSeleccionada(nombre)
                    flw.Controls.Add(btnImpFac)
                End If
            End If
        End If

        ' Botón "Anular" para facturas AFIP
        If entidad = "FacturasAfip" Then
            ' Anular sits outside the editable block, so it appears on the FacturasAfip tab
            ' whatever value editable has.
            Dim btnAnular As New Button With {.Text = "Anular"}
            TemaPribera.EstiloBtnBarra(btnAnular, "salir", Color.FromArgb(170, 70, 60), True)
            ' Anular is added even when editable is False.
            AddHandler btnAnular.Click, Sub() AnularFacturaSeleccionada(nombre)
            flw.Controls.Add(btnAnular)
        End If

        ' Botones específicos de Productos (recalcular precios y ajuste por porcentaje)
        If entidad = "Productos" Then
            ' Local copies of nombre and origen are captured by the two lambdas below; both
            ' buttons take the tab name, and Recalcular also takes origen.
            Dim nombreRecalc As String = nombre
            Dim origenRecalc As String = origen
            Dim btnRecalcular As New Button With {.Text = "Recalcular precios"}
            TemaPribera.EstiloBtnBarra(btnRecalcular, "stock", Color.FromArgb(21, 101, 192), True)
            ' Like the Productos buttons below it, this one is added even when editable is False.
            AddHandler btnRecalcular.Click, Sub() RecalcularPreciosTodos(nombreRecalc, origenRecalc)
            flw.Controls.Add(btnRecalcular)

            Dim btnAjusteMasivo As New Button With {.Text = "% por rubro / proveedor"}
            TemaPribera.EstiloBtnBarra(btnAjusteMasivo, "stock", Color.FromArgb(123, 31, 162), True)
            AddHandler btnAjusteMasivo.Click, Sub() AbrirAjusteMasivoProductos(nombreRecalc)
            flw.Controls.Add(btnAjusteMasivo)
        End If

        ' Excel is created for every tab. Whether it goes into this bar or into the Productos top
        ' row is decided just below.
        Dim btnXls As New Button With {.Text = "Excel"}
        TemaPribera.EstiloBtnBarra(btnXls, "backup", Color.FromArgb(88, 145, 70), True)
        AddHandler btnXls.Click, Sub() ExportarGrilla(nombre)
        flw.Controls.Add(btnXls)

        ' The Imprimir button gets its handler here but is not placed yet; where it goes depends
        ' on whether the tab is Productos.
        Dim btnPdf As New Button With {.Text = "Imprimir"}
        TemaPribera.EstiloBtnBarra(btnPdf, "manual", Color.FromArgb(8, 37, 67), True)
        AddHandler btnPdf.Click, Sub() ImprimirGrilla(nombre)

        ' En Productos no agregamos Excel y PDF a la barra; se agregan en una fila aparte
        Dim esProductos As Boolean = (entidad = "Productos")

        ' Si no es Productos, agregarlos normal a la barra
        If Not esProductos Then
            ' For every entity except Productos, Excel and Imprimir are the last two buttons
            ' placed before the bar is ordered.
            flw.Controls.Add(btnXls)
            flw.Controls.Add(btnPdf)
        End If

        ' Ordering runs after every button is in the FlowLayoutPanel, so it sees the full set. For
        ' Productos, Excel and Imprimir are not part of it.
        TemaPribera.OrdenarBarraAcciones(flw)
        ' flw is added first because later-added docked controls claim the panel's edges first.
        ' This Fill panel therefore keeps whatever width the right-docked search and status panels
        ' leave.
        pnlBarra.Controls.Add(flw)
        ' Reacomodar la barra de acciones cuando cambia su tamaño
        ' (el wrap de los botones depende del ancho del panel).
        ' SizeChanged también dispara en el primer layout y en maximizar.
        ' HandleCreated is wired as well, so packing also runs once the panel's window exists,
        ' not only on later size changes.
        Dim ajustarBarra As EventHandler = Sub(s, ev) EmpaquetarBarraAcciones(pnlBarra, flw)
        AddHandler pnlBarra.SizeChanged, ajustarBarra
        AddHandler pnlBarra.HandleCreated, ajustarBarra


        ' ── Barra de búsqueda ────────────────────────────────────────────────
        ' Buscador libre por palabras (BuscadorPalabras), alineado a la derecha
        ' de la barra de acciones.
        If entidad = "Clientes" OrElse entidad = "Mascotas" OrElse
           entidad = "Ventas" OrElse entidad = "Servicios" OrElse
           entidad = "Productos" OrElse entidad = "Proveedores" Then
            ' Only these six entities get the free-word search box. Turnos, Recordatorios and
            ' Pedidos build their own field-based search further down.
            Dim nombreBuscar As String = nombre
            Dim pnlFiltros As New Panel With {
            .Width = 340, .Dock = DockStyle.Right,
            .BackColor = Color.FromArgb(245, 248, 250),
            .Padding = New Padding(10, 0, 10, 0)
        }
            Dim tlyB As New TableLayoutPanel With {
            .Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1,
            .BackColor = Color.FromArgb(245, 248, 250)
        }
            ' The label and the clear button size to their content and the text box takes the
            ' remaining width. In the 340 px panel with 10 px padding on each side, that leaves
            ' 320 px for the three cells.
            tlyB.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            tlyB.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            tlyB.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

            Dim lblB As New Label With {
            .Text = "Buscar:", .AutoSize = True, .Anchor = AnchorStyles.Left,
            .Margin = New Padding(0, 0, 8, 0),
            .ForeColor = Color.FromArgb(100, 116, 139),
            .Font = New Font("Segoe UI Semibold", 10)
        }
            Dim txt As New TextBox With {
            .Anchor = AnchorStyles.Left Or AnchorStyles.Right,
            .Font = New Font("Segoe UI", 11), .BorderStyle = BorderStyle.FixedSingle,
            .Margin = New Padding(0, 0, 0, 0)
        }
            ' The clear button is fixed at 30 by 28 px with a 6 px left margin, so it always keeps
            ' the same space next to the text box.
            Dim btnX As New Button With {
            .Text = ChrW(&H2715), .Anchor = AnchorStyles.None,
            .Size = New Size(30, 28), .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.White, .ForeColor = Color.FromArgb(120, 130, 150),
            .Font = New Font("Segoe UI", 9), .Margin = New Padding(6, 0, 0, 0)
        }
            btnX.FlatAppearance.BorderColor = Color.FromArgb(210, 218, 228)

            ' Lógica multi-palabra: buscador reutilizable (BuscadorPalabras) bindeado
            ' a esta grilla. FuenteTabla devuelve el DataTable de la grilla.
            Dim bp As BuscadorPalabras = BuscadorPalabras.Activar(txt, Sub(t) FiltrarGrillaTexto(nombreBuscar, t))
            ' The lambda reads the grid's table when a search runs, not now, so it sees tables
            ' loaded after the tab is built. Before the first load, it returns Nothing.
            bp.FuenteTabla = Function() TablaDeGrilla(nombreBuscar)
            If entidad = "Productos" Then
                ' For Productos the word matching is limited to these two columns. Other entities
                ' keep whatever columns BuscadorPalabras uses when ColumnasPalabras is not set.
                bp.ColumnasPalabras = New String() {"Descripcion producto", "Proveedor"}
            End If

            ' El botón ✕ deja el buscador vacío.
            AddHandler btnX.Click, Sub() txt.Text = ""

            tlyB.Controls.Add(lblB, 0, 0)
            tlyB.Controls.Add(txt, 1, 0)
            tlyB.Controls.Add(btnX, 2, 0)
            pnlFiltros.Controls.Add(tlyB)
            ' The box is stored under the tab name. Turnos stores its own box further down, while
            ' the Recordatorios and Pedidos boxes are not stored in this dictionary.
            txtBuscarGrilla(nombre) = txt

            ' En Productos y Proveedores, el buscador va en un panel separado arriba de todo
            If entidad = "Productos" OrElse entidad = "Proveedores" Then
                ' pnlFilaSuperior is created only here, so it is non-Nothing exactly for
                ' Productos and Proveedores. The status combo, the Excel/PDF row and the counter
                ' test it to choose between this row and the action bar.
                pnlFilaSuperior = New Panel With {
                    .Dock = DockStyle.Top, .Height = 46,
                    .BackColor = Color.FromArgb(245, 248, 250)
                }
                pnlFiltros.Dock = DockStyle.Right
                pnlFilaSuperior.Controls.Add(pnlFiltros)
            Else
                ' Para otras entidades, va en la barra de acciones
                pnlBarra.Controls.Add(pnlFiltros)
            End If
        End If

        ' ── Combo de filtro por estado (solo entidades con estado lógico) ───
        ' Combo Activos / Inactivos / Todos. El valor vive por grilla en
        ' cboEstadoGrilla y al cambiarlo se recarga la grilla.
        If editable AndAlso EntidadTieneEstado(entidad) Then
            ' The status combo is built only for editable tabs whose entity has a logical state.
            ' Its panel is 180 px wide and docks right.
            Dim nombreEstado As String = nombre
            Dim pnlEstado As New Panel With {
            .Dock = DockStyle.Right, .Width = 180,
            .BackColor = Color.FromArgb(245, 248, 250),
            .Padding = New Padding(6, 9, 8, 9)
        }
            Dim lblEstado As New Label With {
            .Dock = DockStyle.Left, .Width = 50, .Text = "Estado:",
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(100, 116, 139)
        }
            Dim cbo As New ComboBox With {
            .Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Segoe UI", 9)
        }
            cbo.Items.AddRange(New String() {"Activos", "Inactivos", "Todos"})
            cbo.SelectedIndex = If(entidad = "FormasPago", 2, 0)   ' default: FormasPago → Todos; el resto → Activos
            ' The handler is attached after SelectedIndex is set, so choosing the default value
            ' while building does not start a reload.
            AddHandler cbo.SelectedIndexChanged, Sub() RecargarGrilla(origen, nombreEstado)
            pnlEstado.Controls.Add(cbo)
            ' The label is added after the Fill combo so it claims the left 50 px first. The combo
            ' fills the rest: 180 minus 14 px padding minus 50 leaves 116 px.
            pnlEstado.Controls.Add(lblEstado)
            ' The combo is stored per tab name; nothing in this file reads it back.
            cboEstadoGrilla(nombre) = cbo
            ' Para Productos y Proveedores, va en el panel de arriba
            ' Para otras entidades, va en la barra de acciones
            If pnlFilaSuperior IsNot Nothing Then
                ' In the top row, pnlEstado is added after the right-docked search panel, so it
                ' takes the outer right edge and the search box sits to its left.
                pnlFilaSuperior.Controls.Add(pnlEstado)
            Else
                pnlBarra.Controls.Add(pnlEstado)
            End If
        End If


        ' ── Fila con botones Excel/PDF para Productos ────────────────────────
        If esProductos Then
            ' A 250 px panel that does not wrap, holding the two export buttons on the left of the
            ' Productos top row.
            Dim flwExcelPdf As New FlowLayoutPanel With {
            .Dock = DockStyle.Left, .Width = 250, .WrapContents = False,
            .BackColor = Color.FromArgb(245, 248, 250),
            .Padding = New Padding(6, 0, 0, 0), .Margin = New Padding(0)
        }
            ' Excel and Imprimir get their parent only here for Productos, because the Not
            ' esProductos branch above skipped them.
            flwExcelPdf.Controls.Add(btnXls)
            flwExcelPdf.Controls.Add(btnPdf)

            ' Va en el panel de arriba; si no existe, los botones vuelven a la barra
            If pnlFilaSuperior IsNot Nothing Then
                pnlFilaSuperior.Controls.Add(flwExcelPdf)
            Else
                flw.Controls.Add(btnXls)
                flw.Controls.Add(btnPdf)
            End If
        End If

        ' ── Label de conteo para Productos y Proveedores ────────────────────
        If entidad = "Productos" OrElse entidad = "Proveedores" Then
            ' The label starts empty and 150 px wide, with 12 px left padding and the text centred
            ' vertically.
            Dim lblConteo As New Label With {
        .Dock = DockStyle.Left,
        .AutoSize = False,
        .Width = 150,
        .TextAlign = ContentAlignment.MiddleLeft,
        .Padding = New Padding(12, 0, 0, 0),
        .Font = New Font("Segoe UI", 9),
        .ForeColor = Color.FromArgb(71, 85, 105),
        .Text = ""
    }
            ' Guardar el label para actualizarlo con el conteo real
            lblConteoProductos(nombre) = lblConteo
            ' Va en el panel de arriba; si no existe, en la barra de acciones
            If pnlFilaSuperior IsNot Nothing Then
                ' Added last among the top-row controls, so it docks first and sits at the far
                ' left, with the Excel/Imprimir panel to its right.
                pnlFilaSuperior.Controls.Add(lblConteo)
            Else
                pnlBarra.Controls.Add(lblConteo)
            End If
        End If

        ' ── Grilla ─────────────────────────────────────────────────────
        Dim dgv As New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True,
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None
        }
        ' Every grid gets FormatearStock. Ventas grids also get ResaltarNotaCredito, and both run
        ' on each CellFormatting in the order they were attached.
        AddHandler dgv.CellFormatting, AddressOf FormatearStock
        If entidad = "Ventas" Then
            AddHandler dgv.CellFormatting, AddressOf ResaltarNotaCredito
        End If
        ' Double-click passes the tab name, so NavegarHijoDesdeGrilla can find the entity and the
        ' selected row through the shared dictionaries.
        AddHandler dgv.CellDoubleClick, Sub(s, ev) NavegarHijoDesdeGrilla(nombre, ev)
        EstiloGrillaPetShop(dgv)

        ' ── Turnos: buscador avanzado en la barra de acciones ──────────────
        If entidad = "Turnos" Then
            Dim nombreTurnos As String = nombre
            Dim clrAzul = Color.FromArgb(59, 130, 246)

            Dim pnlBuscadorTurnos As New Panel With {
                .Width = 540, .Dock = DockStyle.Right,
                .BackColor = Color.FromArgb(245, 248, 250)
            }
            Dim tlyBarraTurnos As New TableLayoutPanel With {
                .Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1,
                .BackColor = Color.FromArgb(245, 248, 250),
                .Padding = New Padding(4, 8, 6, 8)
            }
            tlyBarraTurnos.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            ' Fixed columns: 130 px field combo, 84 px Buscar button, 36 px clear button, with the
            ' text box getting the rest. The 540 px panel minus 10 px horizontal padding is 530,
            ' and 530 minus 250 leaves 280 px for the text.
            tlyBarraTurnos.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
            tlyBarraTurnos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            tlyBarraTurnos.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 84))
            tlyBarraTurnos.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 36))
            Dim cboMotBuscarTurnos As New ComboBox With {
                .Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList,
                .Font = New Font("Segoe UI", 8.5F), .Margin = New Padding(0, 0, 4, 0),
                .FlatStyle = FlatStyle.Flat
            }
            cboMotBuscarTurnos.Items.AddRange(New String() {
                "Todos los campos", "Cliente", "Mascota", "Servicio", "Estado", "Tipo",
                "Especie", "Responsable", "Sucursal", "Telefono", "WhatsApp"})
            cboMotBuscarTurnos.SelectedIndex = 0
            Dim txtBusTurnos As New TextBox With {
                .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 9),
                .BorderStyle = BorderStyle.FixedSingle, .Margin = New Padding(2, 0, 4, 0)
            }
            Dim btnBuscarTurnos As New Button With {
                .Text = "Buscar", .Dock = DockStyle.Fill,
                .BackColor = clrAzul, .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 8.5F),
                .Margin = New Padding(0)
            }
            btnBuscarTurnos.FlatAppearance.BorderSize = 0
            AplicarIconoBoton(btnBuscarTurnos, "actualizar", Color.White)
            ' The button and the Enter key both send the current field and text. The clear button
            ' further down sends an empty text instead.
            AddHandler btnBuscarTurnos.Click, Sub() EjecutarBusquedaAvanzada(nombreTurnos, cboMotBuscarTurnos.Text, txtBusTurnos.Text)
            AddHandler txtBusTurnos.KeyDown, Sub(s, ev)
                                                 If ev.KeyCode = Keys.Enter Then
                                                     ' Marks the Enter keystroke as handled so the
                                                     ' single-line text box does not process it any
                                                     ' further.
                                                     ev.SuppressKeyPress = True
                                                     EjecutarBusquedaAvanzada(nombreTurnos, cboMotBuscarTurnos.Text, txtBusTurnos.Text)
                                                 End If
                                             End Sub
            Dim btnBuscarLimpTurnos As New Button With {
                .Text = ChrW(&H2715), .Dock = DockStyle.Fill,
                .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(245, 248, 250),
                .ForeColor = Color.FromArgb(120, 130, 150), .Font = New Font("Segoe UI", 9),
                .Margin = New Padding(2, 0, 0, 0)
            }
            btnBuscarLimpTurnos.FlatAppearance.BorderSize = 0
            AddHandler btnBuscarLimpTurnos.Click, Sub()
                                                      ' The box is emptied first and an empty string is
                                                      ' then searched explicitly; per
                                                      ' EjecutarBusquedaAvanzada, that returns the tab to
                                                      ' the calendar.
                                                      txtBusTurnos.Text = ""
                                                      EjecutarBusquedaAvanzada(nombreTurnos, cboMotBuscarTurnos.Text, "")
                                                  End Sub
            tlyBarraTurnos.Controls.Add(cboMotBuscarTurnos, 0, 0)
            tlyBarraTurnos.Controls.Add(txtBusTurnos, 1, 0)
            tlyBarraTurnos.Controls.Add(btnBuscarTurnos, 2, 0)
            tlyBarraTurnos.Controls.Add(btnBuscarLimpTurnos, 3, 0)
            pnlBuscadorTurnos.Controls.Add(tlyBarraTurnos)
            ' Turnos stores its own search box under the tab name, in the same dictionary the
            ' free-word search tabs use.
            txtBuscarGrilla(nombre) = txtBusTurnos
            pnlBarra.Controls.Add(pnlBuscadorTurnos)

            ' The grid is captured under its own local name for the SelectionChanged lambda. It is
            ' the only one of the three calendar entities that tracks the selected row.
            Dim dgvTurnos As DataGridView = dgv
            ' Selection changes drive VerDetalleGenerico, which acts only while the grid is shown.
            AddHandler dgv.SelectionChanged, Sub() VerDetalleGenerico(nombreTurnos, dgvTurnos)
        End If

        ' ── Recordatorios: buscador avanzado en la barra de acciones ────────
        If entidad = "Recordatorios" Then
            ' Same four-column layout and widths as Turnos, with a different field list. This grid
            ' does not track the selected row.
            Dim nombreRec As String = nombre
            Dim clrAzul = Color.FromArgb(59, 130, 246)
            Dim pnlBuscadorRec As New Panel With {
                .Width = 540, .Dock = DockStyle.Right,
                .BackColor = Color.FromArgb(245, 248, 250)
            }
            Dim tlyBarraRec As New TableLayoutPanel With {
                .Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1,
                .BackColor = Color.FromArgb(245, 248, 250),
                .Padding = New Padding(4, 8, 6, 8)
            }
            tlyBarraRec.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            tlyBarraRec.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
            tlyBarraRec.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            tlyBarraRec.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 84))
            tlyBarraRec.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 36))
            Dim cboMotBuscarRec As New ComboBox With {
                .Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList,
                .Font = New Font("Segoe UI", 8.5F), .Margin = New Padding(0, 0, 4, 0),
                .FlatStyle = FlatStyle.Flat
            }
            cboMotBuscarRec.Items.AddRange(New String() {
                "Todos los campos", "Cliente", "Mascota", "Tipo", "Estado", "Canal", "Mensaje"})
            cboMotBuscarRec.SelectedIndex = 0
            Dim txtBusRec As New TextBox With {
                .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 9),
                .BorderStyle = BorderStyle.FixedSingle, .Margin = New Padding(2, 0, 4, 0)
            }
            Dim btnBuscarRec As New Button With {
                .Text = "Buscar", .Dock = DockStyle.Fill,
                .BackColor = clrAzul, .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 8.5F),
                .Margin = New Padding(0)
            }
            btnBuscarRec.FlatAppearance.BorderSize = 0
            AplicarIconoBoton(btnBuscarRec, "actualizar", Color.White)
            Dim btnLimpRec As New Button With {
                .Text = ChrW(&H2715), .Dock = DockStyle.Fill,
                .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(245, 248, 250),
                .ForeColor = Color.FromArgb(120, 130, 150), .Font = New Font("Segoe UI", 9),
                .Margin = New Padding(2, 0, 0, 0)
            }
            btnLimpRec.FlatAppearance.BorderSize = 0
            ' The handlers are attached after both buttons exist. The behaviour matches Turnos:
            ' Buscar and Enter search, and the clear button empties the box and searches an empty
            ' string.
            AddHandler btnBuscarRec.Click, Sub() EjecutarBusquedaAvanzada(nombreRec, cboMotBuscarRec.Text, txtBusRec.Text)
            AddHandler txtBusRec.KeyDown, Sub(s, ev)
                                              If ev.KeyCode = Keys.Enter Then
                                                  ev.SuppressKeyPress = True
                                                  EjecutarBusquedaAvanzada(nombreRec, cboMotBuscarRec.Text, txtBusRec.Text)
                                              End If
                                          End Sub
            AddHandler btnLimpRec.Click, Sub()
                                             txtBusRec.Text = ""
                                             EjecutarBusquedaAvanzada(nombreRec, cboMotBuscarRec.Text, "")
                                         End Sub
            tlyBarraRec.Controls.Add(cboMotBuscarRec, 0, 0)
            tlyBarraRec.Controls.Add(txtBusRec, 1, 0)
            tlyBarraRec.Controls.Add(btnBuscarRec, 2, 0)
            tlyBarraRec.Controls.Add(btnLimpRec, 3, 0)
            pnlBuscadorRec.Controls.Add(tlyBarraRec)
            pnlBarra.Controls.Add(pnlBuscadorRec)
        End If

        ' ── Pedidos: buscador avanzado en la barra de acciones ─────────────
        If entidad = "Pedidos" Then
            ' Same layout as the other two field searches, with Pedidos fields. The search box is
            ' not stored in txtBuscarGrilla.
            Dim nombrePed As String = nombre
            Dim clrAzul = Color.FromArgb(59, 130, 246)
            Dim pnlBuscadorPed As New Panel With {
                .Width = 540, .Dock = DockStyle.Right,
                .BackColor = Color.FromArgb(245, 248, 250)
            }
            Dim tlyBarraPed As New TableLayoutPanel With {
                .Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1,
                .BackColor = Color.FromArgb(245, 248, 250),
                .Padding = New Padding(4, 8, 6, 8)
            }
            tlyBarraPed.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            tlyBarraPed.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
            tlyBarraPed.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            tlyBarraPed.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 84))
            tlyBarraPed.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 36))
            Dim cboMotBuscarPed As New ComboBox With {
                .Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList,
                .Font = New Font("Segoe UI", 8.5F), .Margin = New Padding(0, 0, 4, 0),
                .FlatStyle = FlatStyle.Flat
            }
            cboMotBuscarPed.Items.AddRange(New String() {
                "Todos los campos", "Cliente", "Producto", "Detalle pedido", "Estado", "Canal", "Telefono"})
            cboMotBuscarPed.SelectedIndex = 0
            Dim txtBusPed As New TextBox With {
                .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 9),
                .BorderStyle = BorderStyle.FixedSingle, .Margin = New Padding(2, 0, 4, 0)
            }
            Dim btnBuscarPed As New Button With {
                .Text = "Buscar", .Dock = DockStyle.Fill,
                .BackColor = clrAzul, .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 8.5F),
                .Margin = New Padding(0)
            }
            btnBuscarPed.FlatAppearance.BorderSize = 0
            AplicarIconoBoton(btnBuscarPed, "actualizar", Color.White)
            Dim btnLimpPed As New Button With {
                .Text = ChrW(&H2715), .Dock = DockStyle.Fill,
                .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(245, 248, 250),
                .ForeColor = Color.FromArgb(120, 130, 150), .Font = New Font("Segoe UI", 9),
                .Margin = New Padding(2, 0, 0, 0)
            }
            btnLimpPed.FlatAppearance.BorderSize = 0
            AddHandler btnBuscarPed.Click, Sub() EjecutarBusquedaAvanzada(nombrePed, cboMotBuscarPed.Text, txtBusPed.Text)
            AddHandler txtBusPed.KeyDown, Sub(s, ev)
                                              If ev.KeyCode = Keys.Enter Then
                                                  ev.SuppressKeyPress = True
                                                  EjecutarBusquedaAvanzada(nombrePed, cboMotBuscarPed.Text, txtBusPed.Text)
                                              End If
                                          End Sub
            AddHandler btnLimpPed.Click, Sub()
                                             txtBusPed.Text = ""
                                             EjecutarBusquedaAvanzada(nombrePed, cboMotBuscarPed.Text, "")
                                         End Sub
            tlyBarraPed.Controls.Add(cboMotBuscarPed, 0, 0)
            tlyBarraPed.Controls.Add(txtBusPed, 1, 0)
            tlyBarraPed.Controls.Add(btnBuscarPed, 2, 0)
            tlyBarraPed.Controls.Add(btnLimpPed, 3, 0)
            pnlBuscadorPed.Controls.Add(tlyBarraPed)
            pnlBarra.Controls.Add(pnlBuscadorPed)
        End If

        ' ── Contenido del tab: calendario (grilla oculta) o grilla ─────────
        If entidad = "Pedidos" Then
            dgv.Dock = DockStyle.Fill
            ' The grid starts hidden, so the calendar is what shows until the grid's Visible is
            ' changed.
            dgv.Visible = False
            Dim pnlCalPed = CrearCalendarioPedidos(nombre)
            Dim pnlTabPed As New Panel With {.Dock = DockStyle.Fill}
            ' The grid and the calendar share one Fill panel. Both stay in the tab, so the view
            ' can switch without rebuilding anything.
            pnlTabPed.Controls.Add(dgv)
            pnlTabPed.Controls.Add(pnlCalPed)
            ' The calendar panel is stored by tab name, the same way the Agenda and Recordatorios
            ' calendars are stored below.
            panelCalendarioPedidos(nombre) = pnlCalPed
            tab.Controls.Add(pnlTabPed)
        ElseIf entidad = "Turnos" Then
            dgv.Dock = DockStyle.Fill
            dgv.Visible = False  ' Ocultamos la grilla, mostramos el calendario
            Dim pnlCal = CrearCalendarioAgenda(nombre)
            Dim pnlTabCal As New Panel With {.Dock = DockStyle.Fill}
            pnlTabCal.Controls.Add(dgv)
            pnlTabCal.Controls.Add(pnlCal)
            panelCalendarioAgenda(nombre) = pnlCal
            tab.Controls.Add(pnlTabCal)
        ElseIf entidad = "Recordatorios" Then
            dgv.Dock = DockStyle.Fill
            dgv.Visible = False  ' Mostramos el calendario
            Dim pnlCal = CrearCalendarioRecordatorios(nombre)
            Dim pnlTabCal As New Panel With {.Dock = DockStyle.Fill}
            pnlTabCal.Controls.Add(dgv)
            pnlTabCal.Controls.Add(pnlCal)
            panelCalendarioRecordatorios(nombre) = pnlCal
            tab.Controls.Add(pnlTabCal)
        Else
            ' All other entities put the grid straight into the tab page, with Fill dock.
            tab.Controls.Add(dgv)
        End If

        ' Agregar panel de KPIs si es Ventas
        If entidad = "Ventas" Then tab.Controls.Add(CrearKpisVentas())

        ' Agregar panel de filtros de Ventas (debe ir debajo del KPI panel)
        If entidad = "Ventas" Then tab.Controls.Add(CrearBarraFiltrosVentas(nombre, origen))

        ' The tab's content was added first. The top row and then the action bar are added last,
        ' so they dock first: the action bar takes the very top and the top row sits under it.
        If pnlFilaSuperior IsNot Nothing Then
            tab.Controls.Add(pnlFilaSuperior)
        End If
        tab.Controls.Add(pnlBarra)
        ' The tab is made visible before its grid and entity are stored. The handlers built above
        ' only read these dictionaries when they run, by which point they are filled.
        tabs.TabPages.Add(tab)
        grillas(nombre) = dgv
        entidades(nombre) = entidad
        ' The Tag keeps origen on the grid itself, next to the copies captured by the reload
        ' lambdas.
        dgv.Tag = origen   ' tag para recargar
    End Sub

    ' "% por rubro / proveedor": se escribe un % nuevo por rubro, proveedor, ambos o producto, se ve
    ' el precio que resulta y se graba en la lista (sucursal) elegida. El estado y los manejadores
    ' están en VentanaAjustePorcentajes / ContextoAjustePorcentajes / EstadoAjustePorcentajes (frmPrincipal.Precios.AjusteMasivo.vb).
    Private Sub AbrirAjusteMasivoProductos(nombreGrilla As String)
        ' A 1000 by 620 resizable dialog without minimize or maximize. Using disposes it once
        ' ShowDialog returns, after the reload check below.
        Using dlg As New Form() With {.Text = "% por rubro / proveedor", .ShowIcon = False, .StartPosition = FormStartPosition.CenterParent, .Size = New Size(1000, 620), .MinimizeBox = False, .MaximizeBox = False, .FormBorderStyle = FormBorderStyle.Sizable, .BackColor = Color.White}
            Controles.AdaptarPantalla(dlg)
            ' The window, context and state objects are chained in a single expression. The state
            ' holds a reference to this form as principal, and the context holds the dialog.
            Dim c As New VentanaAjustePorcentajes With {.contexto = New ContextoAjustePorcentajes(Nothing) With {.dialogo = dlg, .estado = New EstadoAjustePorcentajes With {.principal = Me}}}
            Dim gris As Color = Color.FromArgb(100, 116, 139)
            Dim lb As Func(Of String, Label) = Function(t) New Label() With {.Text = t, .AutoSize = True, .ForeColor = gris, .Margin = New Padding(0, 8, 4, 0)}

            ' ── Lista, agrupación y búsqueda ──
            Dim filtros As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 44, .BackColor = Color.White, .WrapContents = False, .Padding = New Padding(8, 8, 8, 4)}
            c.cboLista = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 180, .Margin = New Padding(0, 4, 12, 0), .DisplayMember = "Nombre", .ValueMember = "Id"}
            ' DisplayMember and ValueMember are set before the DataSource, so the combo shows each
            ' active branch's name and carries its Id. Branches come sorted by name.
            c.cboLista.DataSource = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Sucursales WHERE Activa=1 ORDER BY Nombre")
            c.cboAgrupar = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 150, .Margin = New Padding(0, 4, 12, 0)}
            c.cboAgrupar.Items.AddRange(New Object() {"Rubro", "Proveedor", "Rubro y proveedor"})
            ' The default grouping is set before its handler is attached further down, so this
            ' assignment does not call CboAgruparCambio.
            c.cboAgrupar.SelectedIndex = 0
            c.txtBuscar = New TextBox() With {.Width = 200, .Margin = New Padding(0, 4, 0, 0), .Font = New Font("Segoe UI", 10.0!), .BorderStyle = BorderStyle.FixedSingle}
            Dim btnLimpiar As New Button() With {.Text = "✕", .Size = New Size(28, 26), .Margin = New Padding(2, 4, 0, 0), .FlatStyle = FlatStyle.Flat}
            filtros.Controls.AddRange(New Control() {lb("Lista:"), c.cboLista, lb("Agrupar por:"), c.cboAgrupar, lb("Buscar producto:"), c.txtBuscar, btnLimpiar})

            ' ── Grilla: una fila por clave; solo "Nuevo" se edita ──
            c.grilla = New DataGridView() With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .SelectionMode = DataGridViewSelectionMode.CellSelect, .EditMode = DataGridViewEditMode.EditOnEnter}
            EstiloGrillaPetShop(c.grilla)
            c.colRubro = New DataGridViewTextBoxColumn() With {.Name = "Rubro", .HeaderText = "Rubro", .ReadOnly = True}
            c.colProveedor = New DataGridViewTextBoxColumn() With {.Name = "Proveedor", .HeaderText = "Proveedor", .ReadOnly = True}
            c.colProducto = New DataGridViewTextBoxColumn() With {.Name = "Producto", .HeaderText = "Producto", .ReadOnly = True, .FillWeight = 200}
            c.colCantidad = New DataGridViewTextBoxColumn() With {.Name = "Productos", .HeaderText = "Productos", .ReadOnly = True, .FillWeight = 60}
            ' The hidden Clave column holds the key that filasDeClave, guardarEscrito and
            ' mostrarPrecioNuevo read for each row.
            c.grilla.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Clave", .Visible = False})
            c.grilla.Columns.AddRange(c.colRubro, c.colProveedor, c.colProducto, c.colCantidad)
            c.grilla.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Actual", .HeaderText = "% actual", .ReadOnly = True})
            ' Nuevo is the only column not marked ReadOnly, and EditOnEnter puts it into edit mode
            ' as soon as it gets focus.
            c.grilla.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Nuevo", .HeaderText = "Nuevo %", .FillWeight = 70})
            c.grilla.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "Precio", .HeaderText = "Precio nuevo", .ReadOnly = True})

            ' ── Pie: % para todas, borrar, aplicar y estado ──
            Dim pie As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 48, .BackColor = Color.FromArgb(245, 248, 250), .WrapContents = False, .Padding = New Padding(8, 8, 8, 4)}
            c.txtPorcentajeTodas = New TextBox() With {.Width = 70, .Margin = New Padding(0, 4, 4, 0), .Font = New Font("Segoe UI", 10.0!), .BorderStyle = BorderStyle.FixedSingle}
            Dim btnTodas As New Button() With {.Text = "Aplicar a todas las filas", .AutoSize = True, .FlatStyle = FlatStyle.Flat}
            Dim btnBorrar As New Button() With {.Text = "Borrar lo escrito", .AutoSize = True, .FlatStyle = FlatStyle.Flat}
            Dim btnAplicar As New Button() With {.Text = "Aplicar todo a la base", .AutoSize = True, .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(123, 31, 162), .ForeColor = Color.White, .Margin = New Padding(12, 3, 3, 3)}
            c.lblEstado = New Label() With {.AutoSize = True, .ForeColor = gris, .Margin = New Padding(12, 8, 0, 0)}
            pie.Controls.AddRange(New Control() {lb("% para todas:"), c.txtPorcentajeTodas, btnTodas, btnBorrar, btnAplicar, c.lblEstado})

            ' The dialog's own routines are stored as delegates on the window object, so its
            ' handlers reach rebuilding and reloading through these fields.
            c.reconstruirFilas = AddressOf c.ConstruirFilas
            c.recargar = AddressOf c.CargarProductos
            ' Formats with at most two decimals, drops trailing zeros and uses the state's culture
            ' for the decimal separator. For example 10 gives "10 %", and 12.345 gives 12.35 plus
            ' " %".
            c.formatoPorcentaje = Function(d) d.ToString("0.##", c.contexto.estado.cultura) & " %"
            c.nivelDeClave = Function(clave) If(clave.StartsWith("I"), 3, If(clave.Contains("|"), 2, If(clave.StartsWith("P"), 1, 0)))
            ' Filas de tablaProductos de una clave de cualquier agrupación (armada como en VentanaAjustePorcentajes.ConstruirFilas).
            c.filasDeClave = Function(clave)
                        ' The state's filasPorClave map is used when it holds the key. Otherwise
                        ' all product rows are scanned, and the result is not written back into
                        ' the map here.
                        If c.contexto.estado.filasPorClave.ContainsKey(clave) Then Return c.contexto.estado.filasPorClave(clave)
                        Dim filas As New List(Of DataRow)
                        For Each r As DataRow In c.contexto.estado.tablaProductos.Rows
                            Dim cat As String = "C" & Convert.ToString(r("Cat")), prov As String = "P" & Convert.ToString(r("Prov"))
                            ' Builds the row's four possible keys and compares the given key with
                            ' the one at that key's level. A row with Cat 5, Prov 3 and Id 42
                            ' gives {C5, P3, C5|P3, I42}, so the key "P3" at level 1 matches it.
                            If clave = {cat, prov, cat & "|" & prov, "I" & Convert.ToString(r("Id"))}(c.nivelDeClave(clave)) Then filas.Add(r)
                        Next
                        Return filas
                    End Function
            ' Guarda (o quita, si quedó vacío) el % escrito en la fila, bajo su clave.
            c.guardarEscrito = Sub(fila)
                        Dim clave As String = Convert.ToString(fila.Cells("Clave").Value)
                        Dim texto As String = Convert.ToString(fila.Cells("Nuevo").Value).Trim()
                        ' Blank text removes the key, so nothing is kept for that row. Other text
                        ' is stored as written, trimmed, and is parsed later rather than here.
                        If texto = "" Then c.contexto.estado.porcentajesEscritos.Remove(clave) Else c.contexto.estado.porcentajesEscritos(clave) = texto
                    End Sub
            ' Vista previa: Costo Bien × (1 + % escrito) de los productos de la fila (mínimo a máximo).
            c.mostrarPrecioNuevo = Sub(fila)
                        Dim pct As Decimal
                        ' When the percentage does not parse, the preview shows "% no válido",
                        ' except when the cell is blank, which simply clears the preview.
                        If Not LeerPorcentajeCelda(fila.Cells("Nuevo").Value, pct) Then
                            fila.Cells("Precio").Value = If(Convert.ToString(fila.Cells("Nuevo").Value).Trim() = "", "", "% no válido")
                            Return
                        End If
                        ' Takes each matching product's Costo Bien, keeps only costs above zero,
                        ' and applies (1 + pct/100) rounded to cents. Costs of 80 and 100 at 25 %
                        ' give 100.00 and 125.00.
                        Dim precios As List(Of Decimal) = c.filasDeClave(Convert.ToString(fila.Cells("Clave").Value)).Select(Function(r) CostoBienDeFila(r)).Where(Function(x) x > 0).Select(Function(x) Math.Round(x * (1 + pct / 100D), 2)).ToList()
                        ' No rows, or only rows with zero or negative cost, show "sin costo"
                        ' instead of a price.
                        If precios.Count = 0 Then
                            fila.Cells("Precio").Value = "sin costo"
                        ElseIf precios.Min() = precios.Max() Then
                            fila.Cells("Precio").Value = "$ " & precios.Min().ToString("N2")
                        Else
                            fila.Cells("Precio").Value = "$ " & precios.Min().ToString("N2") & " a $ " & precios.Max().ToString("N2")
                        End If
                    End Sub

            ' The list and grouping handlers are attached only now, after their initial values are
            ' set, so building the dialog does not fire them.
            AddHandler c.cboLista.SelectedIndexChanged, AddressOf c.CboListaCambio
            AddHandler c.cboAgrupar.SelectedIndexChanged, AddressOf c.CboAgruparCambio
            ' The search object returned by Activar is not kept here; the text box calls
            ' BusquedaCambiada through it.
            BuscadorPalabras.Activar(c.txtBuscar, AddressOf c.BusquedaCambiada)
            AddHandler btnLimpiar.Click, AddressOf c.LimpiarBusqueda
            AddHandler c.grilla.CellEndEdit, AddressOf c.GrillaCellEndEdit
            AddHandler btnTodas.Click, AddressOf c.AplicarATodasLasFilas
            AddHandler btnBorrar.Click, AddressOf c.BorrarEscrito
            AddHandler btnAplicar.Click, AddressOf c.AplicarEnBase
            ' DialogoMostrado runs when the dialog is first displayed, after all controls and
            ' handlers are in place.
            AddHandler dlg.Shown, AddressOf c.DialogoMostrado

            ' The grid is added first so it fills what the bars leave.
            dlg.Controls.Add(c.grilla)
            ' The footer and filter bars are added after the grid, so they dock first to the
            ' bottom and the top, and the grid fills the space between them.
            dlg.Controls.Add(pie)
            dlg.Controls.Add(filtros)
            ' ShowDialog blocks until the dialog closes, so the check below sees the state as the
            ' dialog left it.
            dlg.ShowDialog(Me)
            ' The Productos grid is reloaded only when the dialog marked prices as changed. The
            ' literal "Productos" is passed as origin, not the tab's stored origen.
            If c.contexto.estado.preciosCambiados Then CargarGrilla(nombreGrilla, "Productos")
        End Using
    End Sub
End Class
