' Builds and runs the current-account tab of the main form. It has two views: a list of clients
' who bought on account or made payments, and the account of a single client.
' AgregarTabCuentaCorriente creates the controls and wires their events. The shared field
' _ccClienteId picks the active view, and AjustarModoCc switches the filter bars, buttons and
' header texts to match it. Each reload goes through CargarCuentaCorriente, which loads either the
' list or one client. The list data is kept in _ccDatosLista and the pet names in _ccMascotas, and
' FiltrarListaDeudores filters them in memory.
Imports System.Data.SQLite

Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    ' --- Pestaña "Cuenta corriente" -------------------------------------------
    ' Lista de clientes con cuenta corriente: lo que se llevó a cuenta
    ' (Ventas.MontoCtaCte) y lo que pagaron (PagosCuentaCorriente). Doble clic
    ' registra un pago; «Ver cuenta» abre la cuenta de un cliente renglón a
    ' renglón.
    ' Nothing cuando la pantalla muestra la lista; con un cliente elegido, se
    ' muestra la cuenta corriente de ese cliente.
    ' Última carga de la lista y las mascotas activas de cada cliente, para
    ' el buscador.
    ' Se pidió recargar mientras otra pestaña estaba a la vista.
    Private Sub AgregarTabCuentaCorriente()
        ' Without the section permission the tab is never built and its control fields stay
        ' Nothing, which is why AjustarModoCc and CargarCuentaCorriente check for Nothing before
        ' using them.
        If Not Permisos.Puede("sec:Cuenta corriente") Then Return
        Dim tab As New TabPage("Cuenta corriente") With {.BackColor = Color.White}

        Dim colFondo As Color = Color.FromArgb(245, 248, 250)
        Dim colBarra As Color = Color.FromArgb(241, 245, 249)
        Dim colAcento As Color = Color.FromArgb(21, 101, 192)

        ' --- Encabezado: título + ayuda -------------------------------------
        Dim pnlHead As New Panel With {.Dock = DockStyle.Top, .Height = 58, .BackColor = Color.White, .Padding = New Padding(16, 8, 16, 4)}
        lblCcTitulo = New Label With {
            .Dock = DockStyle.Top, .Height = 28, .Font = New Font("Segoe UI Semibold", 13.0F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(15, 23, 42), .TextAlign = ContentAlignment.MiddleLeft
        }
        lblCcAyuda = New Label With {
            .Dock = DockStyle.Top, .Height = 18, .Font = New Font("Segoe UI", 9.0F),
            .ForeColor = Color.FromArgb(100, 116, 139), .TextAlign = ContentAlignment.MiddleLeft
        }
        pnlHead.Controls.Add(lblCcAyuda)
        ' With DockStyle.Top the control added last is docked first and sits highest, so the title
        ' is added after the help text to appear above it.
        pnlHead.Controls.Add(lblCcTitulo)

        ' --- Barra de acciones ------------------------------------------------
        Dim pnlBar As New FlowLayoutPanel With {
            .Dock = DockStyle.Top, .Height = 46, .BackColor = colFondo, .Padding = New Padding(8, 0, 8, 0), .WrapContents = False
        }
        ' Volver gets an empty icon key, so it never receives a theme icon. AjustarModoCc shows it
        ' only in the single-client view.
        btnCcVolver = BotonBarraCc("← Volver a la lista", "", False)
        AddHandler btnCcVolver.Click, Sub() MostrarListaCc()
        Dim btnCcActualizar As Button = BotonBarraCc("Actualizar", "actualizar", False)
        AddHandler btnCcActualizar.Click, Sub() CargarCuentaCorriente()
        ' The only button built as principal, so it is the only one drawn in green with a white
        ' icon.
        btnCcPago = BotonBarraCc("Registrar pago", "pago", True)
        AddHandler btnCcPago.Click, Sub() RegistrarPagoCta()
        btnCcVerCuenta = BotonBarraCc("Ver cuenta", "comprobante", False)
        AddHandler btnCcVerCuenta.Click, Sub() VerCuentaDelSeleccionado()
        Dim btnCcExcel As Button = BotonBarraCc("Excel", "excel", False)
        ' Exports whatever dgvCc is showing at that moment: the client list or one client's
        ' account.
        AddHandler btnCcExcel.Click, Sub() ExportarDataGridView(dgvCc, "Cuenta corriente")
        Dim btnCcImprimir As Button = BotonBarraCc("Imprimir", "imprimir", False)
        AddHandler btnCcImprimir.Click, Sub() ImprimirCuentaCorriente()
        ' Volver y Actualizar van primero, separados de las acciones sobre la
        ' cuenta.
        pnlBar.Controls.Add(btnCcVolver)
        pnlBar.Controls.Add(btnCcActualizar)
        pnlBar.Controls.Add(SeparadorBarraCc())
        pnlBar.Controls.Add(btnCcPago)
        pnlBar.Controls.Add(btnCcVerCuenta)
        pnlBar.Controls.Add(SeparadorBarraCc())
        pnlBar.Controls.Add(btnCcExcel)
        pnlBar.Controls.Add(btnCcImprimir)

        ' --- Fila de filtros (solo en la vista de lista) --------------------
        Dim pnlFiltros As New FlowLayoutPanel With {
            .Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = True, .BackColor = colBarra, .Padding = New Padding(8, 4, 8, 8)
        }
        txtCcBuscar = New TextBox With {.Width = 260, .Margin = New Padding(0, 5, 0, 0), .Font = New Font("Segoe UI", 10.0F), .BorderStyle = BorderStyle.FixedSingle}
        cboCcGrupo = NuevoComboFiltro(180)
        cboCcMostrar = NuevoComboFiltro(200)
        cboCcMostrar.Items.AddRange(New Object() {"Los que deben", "Con saldo a favor", "Todos con cuenta corriente"})
        ' Index 0 ("Los que deben") is the default view, and Limpiar returns to it.
        cboCcMostrar.SelectedIndex = 0
        LlenarComboFiltro(cboCcGrupo, "SELECT Id, Nombre AS Texto FROM GruposClientes WHERE Activo=1 ORDER BY Nombre", "Todos", "Sin grupo", -1)
        pnlFiltros.Controls.Add(GrupoFiltro("Buscar cliente, mascota o teléfono:", txtCcBuscar, 0, colBarra))
        pnlFiltros.Controls.Add(GrupoFiltro("Grupo:", cboCcGrupo, 18, colBarra))
        pnlFiltros.Controls.Add(GrupoFiltro("Mostrar:", cboCcMostrar, 18, colBarra))
        Dim btnLimpiar As Button = NuevoBotonFiltro("Limpiar", 96,
            Sub()
                txtCcBuscar.Text = ""
                ' The guard avoids setting an index on an empty combo when the group query filled
                ' nothing.
                If cboCcGrupo.Items.Count > 0 Then cboCcGrupo.SelectedIndex = 0
                cboCcMostrar.SelectedIndex = 0
                FiltrarListaDeudores()
            End Sub)
        btnLimpiar.Margin = New Padding(18, 4, 0, 0)
        pnlFiltros.Controls.Add(btnLimpiar)
        AddHandler txtCcBuscar.TextChanged, Sub() FiltrarListaDeudores()
        ' SelectionChangeCommitted fires only on user changes, so the code that sets SelectedIndex
        ' or SelectedValue (Limpiar, the reload) does not trigger extra filtering. TextChanged, by
        ' contrast, also fires when Limpiar clears the box.
        AddHandler cboCcGrupo.SelectionChangeCommitted, Sub() FiltrarListaDeudores()
        AddHandler cboCcMostrar.SelectionChangeCommitted, Sub() FiltrarListaDeudores()
        ' Kept in a field so AjustarModoCc can hide it while a single client's account is open.
        pnlCcFiltrosLista = pnlFiltros

        ' --- Barra de la vista de la cuenta de un cliente --------------------
        pnlCcFiltrosCuenta = CrearBarraFiltrosCc()

        ' --- Franja del total ------------------------------------------------
        Dim pnlTotal As New Panel With {.Dock = DockStyle.Top, .Height = 36, .BackColor = Color.FromArgb(238, 244, 250)}
        lblCcTotal = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(16, 0, 16, 0), .Font = New Font("Segoe UI Semibold", 11.0F, FontStyle.Bold), .ForeColor = colAcento, .Text = ""}
        pnlTotal.Controls.Add(lblCcTotal)

        ' --- Grilla -----------------------------------------------------------
        dgvCc = New DataGridView With {
            .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .ReadOnly = True, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .BackgroundColor = Color.White, .BorderStyle = BorderStyle.None
        }
        EstiloGrillaPetShop(dgvCc)
        AddHandler dgvCc.CellDoubleClick, AddressOf CcDobleClic
        AddHandler dgvCc.CellFormatting, AddressOf ResaltarCc
        AddHandler dgvCc.KeyDown, Sub(s, e)
                                      ' Enter reuses the double-click handler with column 0 and
                                      ' the current row, so both gestures do the same thing. The
                                      ' key is marked handled so the grid does not also process
                                      ' it.
                                      If e.KeyCode = Keys.Enter AndAlso dgvCc.CurrentRow IsNot Nothing Then
                                          e.Handled = True
                                          CcDobleClic(dgvCc, New DataGridViewCellEventArgs(0, dgvCc.CurrentRow.Index))
                                      End If
                                  End Sub

        ' The grid is added first because docking runs from the last-added control. The header
        ' ends up on top, the bars stack below it, and the Fill grid takes the space that is left.
        tab.Controls.Add(dgvCc)
        tab.Controls.Add(pnlTotal)
        tab.Controls.Add(pnlCcFiltrosCuenta)
        ' La barra de la lista se alterna con la de la cuenta de un cliente.
        tab.Controls.Add(pnlCcFiltrosLista)
        tab.Controls.Add(pnlBar)
        tab.Controls.Add(pnlHead)
        tabs.TabPages.Add(tab)
        ' The tab starts in list mode. Only titles and visibility are set here; no data is loaded
        ' until CargarCuentaCorriente runs.
        _ccClienteId = Nothing
        AjustarModoCc()
    End Sub

    ' --- Barra de acciones de la cuenta corriente -----------------------------
    ' Botón de la barra: si no trae ícono y hay clave, toma el ícono del tema y
    ' se ensancha para hacerle lugar. El principal (Registrar pago) va en verde
    ' con texto e ícono blancos.
    Private Function BotonBarraCc(texto As String, clave As String, principal As Boolean) As Button
        Dim b As New Button With {.Text = texto}
        TemaPribera.EstiloBtnBarra(b, "", Color.FromArgb(21, 101, 192), False)
        ' The theme styling may already have set an image; an icon is added only when none was set
        ' and a key was given.
        If b.Image Is Nothing AndAlso clave <> "" Then
            ' The icon is tinted white on the green principal button and blue on the others, to
            ' match each button's text color.
            Dim ico As Image = TemaPribera.IconoBarra(clave, Nothing, If(principal, Color.White, Color.FromArgb(21, 101, 192)))
            If ico IsNot Nothing Then
                b.Image = ico
                b.Width += 23
            End If
        End If
        If principal Then
            Dim verde As Color = Color.FromArgb(0, 150, 100)
            b.BackColor = verde
            b.ForeColor = Color.White
            b.FlatAppearance.BorderColor = verde
            ' The hover and pressed shades are both derived from the same green, so the colors
            ' stay consistent if the base color changes.
            b.FlatAppearance.MouseOverBackColor = TemaPribera.MezclarColor(verde, Color.White, 0.14F)
            b.FlatAppearance.MouseDownBackColor = TemaPribera.MezclarColor(verde, Color.Black, 0.12F)
        End If
        Return b
    End Function

    Private Function SeparadorBarraCc() As Control
        ' The 1-pixel-wide panel acts as a vertical divider. The top and bottom margins of 12 plus
        ' its height of 22 add up to 46, the bar's height, so it sits centered.
        Return New Panel With {.Width = 1, .Height = 22, .BackColor = Color.FromArgb(203, 213, 225), .Margin = New Padding(6, 12, 12, 12)}
    End Function

    ' --- Lista de clientes <-> cuenta de uno solo ------------------------------
    ' Los filtros son exclusivos de la lista: se ocultan al entrar a la cuenta
    ' corriente de un cliente.
    Private Sub AjustarModoCc()
        ' Everything visible is derived from this one flag, so changing the view only requires
        ' setting _ccClienteId and calling this method.
        Dim enCuenta As Boolean = _ccClienteId IsNot Nothing
        If pnlCcFiltrosLista IsNot Nothing Then pnlCcFiltrosLista.Visible = Not enCuenta
        If pnlCcFiltrosCuenta IsNot Nothing Then pnlCcFiltrosCuenta.Visible = enCuenta
        If btnCcVolver IsNot Nothing Then btnCcVolver.Visible = enCuenta
        If btnCcVerCuenta IsNot Nothing Then btnCcVerCuenta.Visible = Not enCuenta
        ' Registrar pago depends only on the permission, not on the view, because ClienteElegidoCc
        ' can pick a client in both views.
        If btnCcPago IsNot Nothing Then btnCcPago.Visible = Permisos.Puede("btn:CtaCte:Pago")
        ' Reads _ccClienteNombre, so callers must set the name before calling this method, as
        ' MostrarCuentaCliente does.
        If lblCcTitulo IsNot Nothing Then lblCcTitulo.Text = If(enCuenta, "Cuenta de " & _ccClienteNombre, "Quién debe")
        If lblCcAyuda IsNot Nothing Then
            lblCcAyuda.Text = If(enCuenta,
                "Ventas a cuenta y pagos, con el saldo renglón a renglón.  Doble clic en un pago: corregirlo o anularlo  ·  en una venta: ver qué llevó.",
                "Doble clic en un cliente para registrar su pago  ·  «Ver cuenta» muestra sus compras a cuenta y sus pagos.")
        End If
    End Sub

    Private Sub MostrarListaCc()
        ' The state is cleared before loading because CargarCuentaCorriente picks the view from
        ' _ccClienteId.
        _ccClienteId = Nothing
        _ccClienteNombre = ""
        AjustarModoCc()
        CargarCuentaCorriente()
    End Sub

    Private Sub MostrarCuentaCliente(clienteId As Integer)
        _ccClienteId = clienteId
        ' The name is looked up before AjustarModoCc runs so the title already shows it.
        _ccClienteNombre = NombreClienteCc(clienteId)
        AjustarModoCc()
        CargarCuentaCorriente()
    End Sub

    Private Sub RegistrarPagoCta()
        Dim id As Integer = ClienteElegidoCc()
        ' ClienteElegidoCc returns 0 after showing its message, so nothing more happens when no
        ' client is chosen.
        If id > 0 Then RegistrarPagoCc(id)
    End Sub

    Private Sub VerCuentaDelSeleccionado()
        Dim id As Integer = ClienteElegidoCc()
        If id > 0 Then MostrarCuentaCliente(id)
    End Sub

    ' Cliente al que se le va a cobrar / abrir la cuenta: el que está abierto,
    ' o el de la fila seleccionada de la lista.
    Private Function ClienteElegidoCc() As Integer
        ' In the single-client view the open client wins, whatever row is selected in the grid.
        If _ccClienteId IsNot Nothing Then Return _ccClienteId.Value
        ' A missing column, a missing current row or a null cell all fall through to the message
        ' and return 0.
        If dgvCc IsNot Nothing AndAlso dgvCc.CurrentRow IsNot Nothing AndAlso dgvCc.Columns.Contains("ClienteId") Then
            Dim v As Object = dgvCc.CurrentRow.Cells("ClienteId").Value
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return Convert.ToInt32(v)
        End If
        MessageBox.Show("Elegí un cliente de la lista.", "Cuenta corriente", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return 0
    End Function

    Private Function NombreClienteCc(clienteId As Integer) As String
        Try
            ' A missing client or any query error (the error is swallowed) gives the generic name
            ' "Cliente".
            Dim dt As DataTable = BaseDatos.ObtenerTabla("SELECT Apellido, Nombre FROM Clientes WHERE Id=@id", New SQLiteParameter("@id", clienteId))
            If dt.Rows.Count > 0 Then Return NombreCompletoCc(dt.Rows(0)("Apellido"), dt.Rows(0)("Nombre"))
        Catch
        End Try
        Return "Cliente"
    End Function

    Private Shared Function NombreCompletoCc(apellido As Object, nombre As Object) As String
        Dim a As String = If(apellido Is Nothing OrElse IsDBNull(apellido), "", Convert.ToString(apellido).Trim())
        Dim n As String = If(nombre Is Nothing OrElse IsDBNull(nombre), "", Convert.ToString(nombre).Trim())
        ' Example: "Pérez " and "Ana" give "Pérez, Ana". If only one part exists it is returned
        ' alone, and if both are empty the result is "".
        If a <> "" AndAlso n <> "" Then Return a & ", " & n
        Return a & n
    End Function

    ' Saldo del cliente = todas sus compras a cuenta menos todos sus pagos.
    ' Negativo = saldo a favor.
    Private Function SaldoClienteCc(clienteId As Integer) As Decimal
        Try
            ' Example: on-account sales of 1500 and 400 (plus an annulled sale of 300, which is
            ' ignored) and payments of 2000 give -100, a balance of 100 in the client's favor.
            Dim v As Object = BaseDatos.ObtenerValor(
                "SELECT ISNULL((SELECT SUM(ISNULL(MontoCtaCte,0)) FROM Ventas WHERE ClienteId=@id AND ISNULL(Estado,'')<>'Anulada'),0)" &
                " - ISNULL((SELECT SUM(Monto) FROM PagosCuentaCorriente WHERE ClienteId=@id),0)", New SQLiteParameter("@id", clienteId))
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return Convert.ToDecimal(v)
        Catch ex As Exception
            MessageBox.Show("No se pudo calcular el saldo del cliente: " & ex.Message, "Cuenta corriente", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' A failed query also returns 0, after the error has been shown.
        Return 0D
    End Function

    Private Shared Function DecimalCc(o As Object) As Decimal
        If o Is Nothing OrElse IsDBNull(o) Then Return 0D
        ' Conversion order: a Decimal is returned as is; otherwise the text is parsed with the
        ' current culture; then Convert.ToDecimal is tried. Any remaining failure gives 0.
        If TypeOf o Is Decimal Then Return CDec(o)
        Dim d As Decimal
        If Decimal.TryParse(Convert.ToString(o), d) Then Return d
        Try
            Return Convert.ToDecimal(o)
        Catch
            Return 0D
        End Try
    End Function

    ''' <summary>
    ''' Returns Object so that a missing or unparseable date becomes DBNull.Value instead of a
    ''' made-up date.
    ''' </summary>
    Private Shared Function FechaCc(o As Object) As Object
        If o Is Nothing OrElse IsDBNull(o) Then Return DBNull.Value
        If TypeOf o Is Date Then Return o
        Dim d As Date
        If Date.TryParse(Convert.ToString(o), d) Then Return d
        Return DBNull.Value
    End Function

    Private Shared Function TextoBusquedaCc(s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        ' FormD splits accented letters into a base letter plus a combining mark. Dropping the
        ' marks turns "Ñandú" into "nandu", so comparisons made with the result ignore case and
        ' accents.
        Dim desc As String = s.ToLowerInvariant().Normalize(System.Text.NormalizationForm.FormD)
        Dim sb As New System.Text.StringBuilder(desc.Length)
        For Each ch As Char In desc
            If System.Globalization.CharUnicodeInfo.GetUnicodeCategory(ch) <> System.Globalization.UnicodeCategory.NonSpacingMark Then sb.Append(ch)
        Next
        Return sb.ToString()
    End Function

    ' --- Carga ------------------------------------------------------------------
    Private Sub CargarCuentaCorriente()
        ' Nothing to load if the tab was never built.
        If dgvCc Is Nothing Then Return
        ' The tab is recognized by its title. While another tab is selected, the load is skipped
        ' and _ccPendiente records that a reload was requested.
        If tabs IsNot Nothing AndAlso tabs.SelectedTab IsNot Nothing AndAlso tabs.SelectedTab.Text <> "Cuenta corriente" Then
            _ccPendiente = True
            Return
        End If
        If _ccClienteId IsNot Nothing Then
            CargarCuentaDeCliente(_ccClienteId.Value)
        Else
            CargarListaDeudores()
        End If
    End Sub

    ' Trae a cada cliente con ventas a cuenta o pagos registrados, con lo que
    ' se llevó a cuenta y lo que pagó; los filtros se aplican después en
    ' memoria.
    Private Sub CargarListaDeudores()
        Try
            ' The chosen group is remembered before the combo is refilled and then restored. The
            ' Catch absorbs a failed restore, and the next check falls back to the first item when
            ' nothing ends up selected.
            Dim grupoSel As Integer = ValorComboFiltro(cboCcGrupo)
            LlenarComboFiltro(cboCcGrupo, "SELECT Id, Nombre AS Texto FROM GruposClientes WHERE Activo=1 ORDER BY Nombre", "Todos", "Sin grupo", -1)
            Try
                cboCcGrupo.SelectedValue = grupoSel
            Catch
            End Try
            If cboCcGrupo.SelectedIndex < 0 AndAlso cboCcGrupo.Items.Count > 0 Then cboCcGrupo.SelectedIndex = 0

            ' A client appears if they have at least one non-annulled sale with a nonzero
            ' on-account amount, or any payment at all. Example: a client with only payments shows
            ' ACuenta 0 and their total paid.
            _ccDatosLista = BaseDatos.ObtenerTabla(
                "SELECT c.Id AS ClienteId, c.Apellido, c.Nombre, ISNULL(c.GrupoId,0) AS GrupoId, ISNULL(g.Nombre,'') AS Grupo," &
                " ISNULL(c.Telefono,'') AS Telefono, ISNULL(c.WhatsApp,'') AS WhatsApp," &
                " ISNULL(v.ACuenta,0) AS ACuenta, ISNULL(p.Pagado,0) AS Pagado, v.Ultima AS UltimaCompra, p.UltimoPago" &
                " FROM Clientes c" &
                " LEFT JOIN GruposClientes g ON g.Id=c.GrupoId" &
                " LEFT JOIN (SELECT ClienteId, SUM(MontoCtaCte) AS ACuenta, MAX(Fecha) AS Ultima FROM Ventas" &
                " WHERE ClienteId IS NOT NULL AND ISNULL(MontoCtaCte,0)<>0 AND ISNULL(Estado,'')<>'Anulada' GROUP BY ClienteId) v ON v.ClienteId=c.Id" &
                " LEFT JOIN (SELECT ClienteId, SUM(Monto) AS Pagado, MAX(Fecha) AS UltimoPago FROM PagosCuentaCorriente GROUP BY ClienteId) p ON p.ClienteId=c.Id" &
                " WHERE v.ClienteId IS NOT NULL OR p.ClienteId IS NOT NULL")

            ' Mascotas activas por cliente, para el buscador.
            _ccMascotas.Clear()
            Try
                ' If this query fails, the error is swallowed and the list still loads; the search
                ' just cannot match pet names.
                Dim mas As DataTable = BaseDatos.ObtenerTabla("SELECT ClienteId, Nombre FROM Mascotas WHERE Activa=1 AND ClienteId IS NOT NULL ORDER BY Nombre")
                For Each mr As DataRow In mas.Rows
                    Dim cid As Integer = Convert.ToInt32(mr("ClienteId"))
                    Dim nm As String = Convert.ToString(mr("Nombre")).Trim()
                    If nm = "" Then Continue For
                    ' Names are joined per client in name order. Example: "Luna" and then "Toby"
                    ' for the same client give "Luna, Toby". Blank names are skipped.
                    If _ccMascotas.ContainsKey(cid) Then
                        _ccMascotas(cid) &= ", " & nm
                    Else
                        _ccMascotas(cid) = nm
                    End If
                Next
            Catch
            End Try

            ' Filtering runs only after both the client data and the pet names are ready.
            FiltrarListaDeudores()
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar la cuenta corriente: " & ex.Message, "Cuenta corriente", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
