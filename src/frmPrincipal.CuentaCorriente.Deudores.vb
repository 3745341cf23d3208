Imports System.Data.SQLite

Partial Public Class frmPrincipal
    Inherits Form

    ' ==========================================================================
    ' CUENTA CORRIENTE — CAMPOS
    ' ==========================================================================

    ' Vista del tab: cliente abierto y la lista precargada (para filtrar sin
    ' reconsultar la base a cada tecla).


    ' ==========================================================================
    ' LISTA DE DEUDORES
    ' ==========================================================================

    ''' Rearma la lista desde _ccDatosLista según lo que se elige mostrar
    ''' (deben / a favor / todos), el grupo y la búsqueda. La búsqueda admite
    ''' varias palabras: todas tienen que estar, sin importar el orden. Los
    ''' totales de arriba siguen lo que se MUESTRA.
    Private Sub FiltrarListaDeudores()
        ' This does nothing while a client's statement is open, because the grid holds the
        ' statement then and rebuilding the list would replace it. It also does nothing before the
        ' list data is loaded.
        If dgvCc Is Nothing OrElse _ccClienteId.HasValue OrElse _ccDatosLista Is Nothing Then Exit Sub

        ' Mode 0 lists clients who owe, 1 those with credit, and any other index lists all. With
        ' no combo, mode 0 is used.
        Dim idxModo As Integer = If(cboCcMostrar Is Nothing, 0, cboCcMostrar.SelectedIndex)

        ' Here 0 means no group filter, a positive value keeps that group, and -1 keeps only
        ' clients whose group value is 0 or less.
        Dim grupoId As Integer = ValorComboFiltro(cboCcGrupo)

        ' Búsqueda de varias palabras: todas tienen que estar, sin importar
        ' el orden. El texto del cliente pasa por el mismo arreglo
        ' (TextoBusquedaCc).
        Dim palabras As New List(Of String)
        ' The search text and the client fields both pass through TextoBusquedaCc, because
        ' Contains compares them exactly. Double spaces leave empty pieces, which are skipped.
        For Each w In TextoBusquedaCc(If(txtCcBuscar Is Nothing, "", txtCcBuscar.Text)).Split(" "c)
            If w.Trim() <> "" Then palabras.Add(w.Trim())
        Next

        Dim resultado As New DataTable()
            resultado.Columns.Add("ClienteId", GetType(Integer))
            resultado.Columns.Add("Cliente", GetType(String))
            resultado.Columns.Add("Mascotas", GetType(String))
            resultado.Columns.Add("Grupo", GetType(String))
            resultado.Columns.Add("Teléfono", GetType(String))
            resultado.Columns.Add("WhatsApp", GetType(String))
            resultado.Columns.Add("Compró a cuenta", GetType(Decimal))
            resultado.Columns.Add("Pagó", GetType(Decimal))
            resultado.Columns.Add("Debe", GetType(Decimal))
            resultado.Columns.Add("Última compra a cuenta", GetType(Date))
            resultado.Columns.Add("Último pago", GetType(Date))

            Dim totalDebe As Decimal = 0 : Dim totalFavor As Decimal = 0
            Dim cantDebe As Integer = 0 : Dim cantFavor As Integer = 0

            For Each fila As DataRow In _ccDatosLista.Rows
                Dim cliId As Integer = Convert.ToInt32(fila("ClienteId"))
                Dim aCta As Decimal = DecimalCc(fila("ACuenta"))
                Dim pagado As Decimal = DecimalCc(fila("Pagado"))
                Dim saldo As Decimal = aCta - pagado
                ' The 0.005 margin treats anything under half a cent as settled. A balance of
                ' 0.004 is neither owed nor credit, and it is listed only in the "all" mode.
                If idxModo = 0 AndAlso saldo <= 0.005D Then Continue For
                If idxModo = 1 AndAlso saldo >= -0.005D Then Continue For

                Dim grupoDe As Integer = Convert.ToInt32(DecimalCc(fila("GrupoId")))
                If grupoId > 0 AndAlso grupoDe <> grupoId Then Continue For
                If grupoId = -1 AndAlso grupoDe > 0 Then Continue For

                Dim nombreArmado As String = NombreCompletoCc(fila("Apellido"), fila("Nombre"))

                Dim mascs As String = If(_ccMascotas.ContainsKey(cliId), _ccMascotas(cliId), "")
                Dim tel As String = Convert.ToString(fila("Telefono"))
                Dim wa As String = Convert.ToString(fila("WhatsApp"))

                If palabras.Count > 0 Then
                    ' The group name is included so a group can also be found by typing.
                    Dim campos As String = TextoBusquedaCc(nombreArmado & " " & mascs & " " & tel & " " & wa & " " & Convert.ToString(fila("Grupo")))
                    Dim todas As Boolean = True
                    For Each p In palabras
                        If Not campos.Contains(p) Then todas = False : Exit For
                    Next
                    If Not todas Then Continue For
                End If

                ' Balances within half a cent of zero count in neither total, though in the "all"
                ' mode they still count as listed clients.
                If saldo > 0.005D Then
                    cantDebe += 1 : totalDebe += saldo
                ElseIf saldo < -0.005D Then
                    cantFavor += 1 : totalFavor += -saldo
                End If

                ' Values must follow the order of the Columns.Add calls above.
                resultado.Rows.Add(cliId, nombreArmado, mascs,
                    Convert.ToString(fila("Grupo")), tel, wa,
                    aCta, pagado, saldo, FechaCc(fila("UltimaCompra")), FechaCc(fila("UltimoPago")))
            Next

        ' Orden: quien más debe arriba (y en "A favor": quien más tiene a
        ' favor).
        Dim vista As DataView = resultado.DefaultView
        ' In the credit mode balances are negative, so ascending order puts the largest credit
        ' first, e.g. -500 before -20.
        vista.Sort = If(idxModo = 1, "Debe ASC, Cliente ASC", "Debe DESC, Cliente ASC")
        Dim ordenada As DataTable = vista.ToTable()

        ' Recordar el cliente de la fila actual para volver a seleccionarlo
        ' después del rearmado (más abajo).
        Dim idAMantener As Integer = 0
        ' The selected client is read before DataSource is replaced, because rebinding resets the
        ' current row.
        If dgvCc.CurrentRow IsNot Nothing AndAlso dgvCc.Columns.Contains("ClienteId") Then
            Dim vCelda As Object = dgvCc.CurrentRow.Cells("ClienteId").Value
            If vCelda IsNot Nothing AndAlso Not IsDBNull(vCelda) Then idAMantener = Convert.ToInt32(vCelda)
        End If

        dgvCc.DataSource = ordenada
        If dgvCc.Columns.Contains("ClienteId") Then dgvCc.Columns("ClienteId").Visible = False
        For Each clave In {"Compró a cuenta", "Pagó", "Debe"}
            If dgvCc.Columns.Contains(clave) Then
                dgvCc.Columns(clave).DefaultCellStyle.Format = "N2"
                dgvCc.Columns(clave).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                dgvCc.Columns(clave).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                dgvCc.Columns(clave).HeaderCell.Style.Padding = New Padding(0, 0, 8, 0)
                dgvCc.Columns(clave).FillWeight = 85.0F
                dgvCc.Columns(clave).MinimumWidth = 96
            End If
        Next
        For Each clave In {"Última compra a cuenta", "Último pago"}
            If dgvCc.Columns.Contains(clave) Then
                dgvCc.Columns(clave).DefaultCellStyle.Format = "dd/MM/yyyy"
                dgvCc.Columns(clave).FillWeight = 80.0F
            End If
        Next
        If dgvCc.Columns.Contains("Cliente") Then dgvCc.Columns("Cliente").FillWeight = 170.0F
        If dgvCc.Columns.Contains("Mascotas") Then dgvCc.Columns("Mascotas").FillWeight = 120.0F

        ' If the remembered client was filtered out, no row matches and the grid keeps its default
        ' selection.
        If idAMantener > 0 Then
            For Each r As DataGridViewRow In dgvCc.Rows
                If Convert.ToInt32(r.Cells("ClienteId").Value) = idAMantener Then
                    ' Focus goes to the "Cliente" cell because ClienteId is hidden, and a
                    ' DataGridView does not accept a hidden column's cell as CurrentCell.
                    dgvCc.CurrentCell = r.Cells("Cliente")
                    Exit For
                End If
            Next
        End If


        ' Totales. "Deben" y "a favor" se cuentan por separado. En "A favor"
        ' el total es plata que hay que devolverles. "Filtrado" cuando el
        ' grupo o el buscador achican la lista.
        Dim porFiltro As Boolean = (palabras.Count > 0 OrElse grupoId <> 0)
        Dim pref As String = If(porFiltro, "Filtrado  —  ", "")
        Select Case idxModo
            Case 0
                lblCcTotal.Text = pref & cantDebe.ToString() & If(cantDebe = 1, " cliente debe", " clientes deben") _
                & "     ·     Total adeudado: $ " & totalDebe.ToString("N2")
                lblCcTotal.ForeColor = If(cantDebe > 0, Color.FromArgb(185, 28, 28), Color.FromArgb(22, 101, 52))
                If cantDebe = 0 Then lblCcTotal.Text = pref & "Nadie debe plata" & If(porFiltro, " con estos filtros.", ".")
            Case 1
                lblCcTotal.Text = pref & cantFavor.ToString() & If(cantFavor = 1, " cliente con saldo a favor", " clientes con saldo a favor") _
                & "     ·     Total a favor: $ " & totalFavor.ToString("N2")
                lblCcTotal.ForeColor = Color.FromArgb(22, 101, 52)
            Case Else
                lblCcTotal.Text = pref & resultado.Rows.Count.ToString() & If(resultado.Rows.Count = 1, " cliente con cuenta corriente", " clientes con cuenta corriente") _
                & "     ·     Deben: $ " & totalDebe.ToString("N2") _
                & If(totalFavor > 0, "     ·     A favor: $ " & totalFavor.ToString("N2"), "")
                lblCcTotal.ForeColor = If(totalDebe > 0, Color.FromArgb(185, 28, 28), Color.FromArgb(22, 101, 52))
        End Select

        ' The net of what is shown, e.g. 300 owed and 50 credit give 250.
        _ccSaldoActual = totalDebe - totalFavor
    End Sub


    ' ==========================================================================
    ' CUENTA CORRIENTE — DETALLE DE UN CLIENTE EN EL GRID (ESTILO EXTRACTO)
    ' ==========================================================================

    ''' Arma el extracto (ventas, notas de crédito y pagos con su saldo
    ''' corrido) y lo carga en el grid del tab. Deja los totales resumidos
    ''' arriba y el saldo del cliente para "registrar pago" (lblCcTotal y
    ''' _ccSaldoActual).
    Private Sub CargarCuentaDeCliente(clienteId As Integer)
        Try
            ' Condiciones de rubro y proveedor para las ventas; con esos
            ' filtros los pagos no cumplen. El saldo corrido se calcula contra
            ' todo el historial; lo que se SUMA en "Compró/Pagó" sí depende de
            ' los filtros de la barra.
            Dim condsV As List(Of String) = CondRubroProveedorVenta(ValorComboFiltro(cboCcRubro), ValorComboFiltro(cboCcProveedor))
            Dim hayFiltro As Boolean = condsV.Count > 0
            Dim filtraFechas As Boolean = chkCcFecha IsNot Nothing AndAlso chkCcFecha.Checked
            ' Without pickers the range is left open.
            Dim desdeC As Date = If(dtpCcDesde Is Nothing, Date.MinValue, dtpCcDesde.Value.Date)
            ' The end is the last second of the chosen day, so anything that day up to 23:59:59 is
            ' included.
            Dim hastaC As Date = If(dtpCcHasta Is Nothing, Date.MaxValue, dtpCcHasta.Value.Date.AddDays(1).AddSeconds(-1))
            ' With a category or supplier filter, only sales get a real match test. Payments are
            ' given a fixed 0, because they have no category or supplier, so they leave the grid
            ' and the "Pagó" total.
            Dim selV As String = If(hayFiltro, "CASE WHEN " & String.Join(" AND ", condsV) & " THEN 1 ELSE 0 END", "1")
            ' Both SELECTs of the UNION ALL must keep the same column count and order. ORDER BY 1
            ' sorts by Fecha so the running balance is computed in date order. Voided sales are
            ' left out entirely, while voided payments (Monto 0) are listed but add nothing.
            Dim dt As DataTable = BaseDatos.ObtenerTabla(
                    "SELECT v.Fecha, CASE WHEN v.Estado='Devolución' THEN 'Nota de crédito' ELSE 'Venta' END AS Tipo, " &
                    "v.Id AS Comprobante, ISNULL(mm.Nombre,'') AS Mascota, ISNULL(v.FormaPago,'') AS Detalle, " &
                    "v.Total AS Total, ISNULL(v.MontoCtaCte,0) AS Debe, 0 AS Haber, '' AS _Obs, " & selV & " AS _Coincide " &
                    "FROM Ventas v LEFT JOIN Mascotas mm ON mm.Id=v.MascotaId " &
                    "WHERE v.ClienteId=@c AND ISNULL(v.Estado,'')<>'Anulada' " &
                    "UNION ALL " &
                    "SELECT Fecha, CASE WHEN Monto=0 THEN 'Pago anulado' ELSE 'Pago' END AS Tipo, " &
                    "Id AS Comprobante, '' AS Mascota, ISNULL(FormaPago,'') AS Detalle, " &
                    "0 AS Total, 0 AS Debe, Monto AS Haber, ISNULL(Observaciones,'') AS _Obs, " & If(hayFiltro, "0", "1") & " AS _Coincide " &
                    "FROM PagosCuentaCorriente WHERE ClienteId=@c ORDER BY 1",
                    BaseDatos.Param("@c", clienteId))

            ' Saldo corrido y leyenda de las observaciones en la columna de
            ' detalle. Con filtros, solo lo que cumple suma a los totales y
            ' queda en la grilla.
            dt.Columns.Add("Saldo", GetType(Decimal))
            ' The running balance covers every row, before any row is dropped. A filtered view
            ' still shows each row's true account balance, e.g. a 1000 sale on account followed by
            ' a 400 payment gives 600.
            Dim saldoCorrido As Decimal = 0, totCompro As Decimal = 0, totPago As Decimal = 0
            Dim fueraDeFiltro As New List(Of DataRow)
            ' Rows that fail the filter are collected here and removed after the loop, because
            ' removing them from Rows during the For Each would break the enumeration.
            For Each fila As DataRow In dt.Rows
                Dim debeFila As Decimal = DecimalCc(fila("Debe"))
                Dim haberFila As Decimal = DecimalCc(fila("Haber"))
                saldoCorrido += debeFila - haberFila
                fila("Saldo") = saldoCorrido
                Dim obs As String = Convert.ToString(fila("_Obs")).Trim()
                If obs <> "" Then
                    ' Obs ya lleva la leyenda de las correcciones manuales
                    ' ([Corregido ...] / ANULADO ...).
                    fila("Detalle") = (Convert.ToString(fila("Detalle")) & "  —  " & obs).Trim()
                End If
                Dim fechaFila As Date = Date.MinValue
                Dim vF As Object = FechaCc(fila("Fecha"))
                ' A missing date becomes Date.MinValue, which falls outside any date range taken
                ' from the pickers.
                If Not IsDBNull(vF) Then fechaFila = CDate(vF)
                Dim coincide As Boolean = Convert.ToInt32(DecimalCc(fila("_Coincide"))) = 1 _
                    AndAlso (Not filtraFechas OrElse (fechaFila >= desdeC AndAlso fechaFila <= hastaC))
                If coincide Then
                    totCompro += debeFila : totPago += haberFila
                Else
                    fueraDeFiltro.Add(fila)
                End If
            Next
            For Each fuera As DataRow In fueraDeFiltro
                dt.Rows.Remove(fuera)
            Next
            ' The helper columns are removed so they don't show up in the grid.
            dt.Columns.Remove("_Coincide") : dt.Columns.Remove("_Obs")
            ' This is the whole-account balance, unaffected by the bar filters.
            _ccSaldoActual = saldoCorrido   ' que "Registrar pago" arranque sugiriendo la deuda

            dgvCc.DataSource = dt
            If dgvCc.Columns.Contains("Fecha") Then dgvCc.Columns("Fecha").DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
            For Each clave In {"Total", "Debe", "Haber", "Saldo"}
                If dgvCc.Columns.Contains(clave) Then
                    dgvCc.Columns(clave).DefaultCellStyle.Format = "N2"
                    dgvCc.Columns(clave).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    dgvCc.Columns(clave).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                    dgvCc.Columns(clave).HeaderCell.Style.Padding = New Padding(0, 0, 8, 0)
                    dgvCc.Columns(clave).FillWeight = 80.0F
                End If
            Next
            ' Nombres propios de la cuenta: "Debe" (lo que se fió) pasa a
            ' "A cuenta", "Haber" (lo que pagó) a "Pagó" y "Total" a
            ' "Total venta".
            If dgvCc.Columns.Contains("Comprobante") Then dgvCc.Columns("Comprobante").HeaderText = "N°" : dgvCc.Columns("Comprobante").FillWeight = 50.0F
            If dgvCc.Columns.Contains("Total") Then dgvCc.Columns("Total").HeaderText = "Total venta"
            If dgvCc.Columns.Contains("Debe") Then dgvCc.Columns("Debe").HeaderText = "A cuenta"
            If dgvCc.Columns.Contains("Haber") Then dgvCc.Columns("Haber").HeaderText = "Pagó"
            If dgvCc.Columns.Contains("Detalle") Then dgvCc.Columns("Detalle").FillWeight = 170.0F


            Dim hayFiltros As Boolean = filtraFechas OrElse hayFiltro
            Dim pref As String = If(hayFiltros, "Filtrado  —  ", "")
            Dim resumenSaldo As String
            If saldoCorrido > 0.005D Then
                resumenSaldo = "DEBE: $ " & saldoCorrido.ToString("N2")
            ElseIf saldoCorrido < -0.005D Then
                resumenSaldo = "Saldo a favor: $ " & Math.Abs(saldoCorrido).ToString("N2")
            Else
                resumenSaldo = "Al día ✓"
            End If
            lblCcTotal.Text = pref & "Compró a cuenta: $ " & totCompro.ToString("N2") _
                            & "     ·     Pagó: $ " & totPago.ToString("N2") _
                            & "     ·     " & resumenSaldo _
                            & If(hayFiltros, " (toda la cuenta)", "")
            lblCcTotal.ForeColor = If(saldoCorrido > 0.005D, Color.FromArgb(185, 28, 28), Color.FromArgb(22, 101, 52))

            Try
                ' This scrolls to the newest movement. Setting the scroll index can throw when the
                ' grid has no room to show rows.
                If dgvCc.Rows.Count > 0 Then dgvCc.FirstDisplayedScrollingRowIndex = dgvCc.Rows.Count - 1
            Catch
                ' Si no se puede, se queda arriba.
            End Try
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar la cuenta corriente: " & ex.Message,
                            "Cuenta corriente", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' Colorea la grilla de cuentas corrientes. En la LISTA (sin cliente
    ''' abierto): "Debe" en rojo y más grueso cuando hay deuda, en verde
    ''' cuando hay saldo a favor. En el DETALLE (extracto): las notas de
    ''' crédito en rojo, los pagos en verde suave, y los pagos anulados
    ''' apagados (monto cero).
    Private Sub ResaltarCc(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Header cells arrive with index -1.
        If dgvCc Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
        Dim nombre As String = dgvCc.Columns(e.ColumnIndex).Name

        ' In the list "Debe" is the balance. In the statement it is each row's amount on account,
        ' so only "Saldo" is coloured there.
        If (nombre = "Debe" AndAlso Not _ccClienteId.HasValue) OrElse nombre = "Saldo" Then
            Dim v As Decimal = DecimalCc(e.Value)
            If v > 0.005D Then
                e.CellStyle.ForeColor = Color.FromArgb(185, 28, 28)
                e.CellStyle.Font = _fuenteCcNegrita
            ElseIf v < -0.005D Then
                e.CellStyle.ForeColor = Color.FromArgb(22, 101, 52)
            End If
        End If

        If _ccClienteId.HasValue AndAlso dgvCc.Columns.Contains("Tipo") Then
            Dim cTipo As String = Convert.ToString(dgvCc.Rows(e.RowIndex).Cells("Tipo").Value)
            ' Payment rows are shaded on every cell, while a credit note is marked only in its
            ' Tipo cell.
            If cTipo = "Pago" Then
                e.CellStyle.BackColor = Color.FromArgb(240, 253, 244)
            ElseIf cTipo = "Pago anulado" Then
                e.CellStyle.ForeColor = Color.FromArgb(148, 163, 184)
            ElseIf cTipo = "Nota de crédito" AndAlso nombre = "Tipo" Then
                e.CellStyle.ForeColor = Color.FromArgb(185, 28, 28)
            End If
        End If
    End Sub

    ' === ACCIONES DE COBRANZA ===

    ''' Registra un pago del cliente (monto, fecha, forma y observaciones
    ''' salen del diálogo), guarda la fila, refresca y avisa cómo quedó el
    ''' saldo.
    Private Sub RegistrarPagoCc(clienteId As Integer)
        If Not Permisos.Puede("btn:CtaCte:Pago") Then
            MessageBox.Show("Tu usuario no tiene permiso para registrar pagos.", "Cuenta corriente", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim nombreCli As String = NombreClienteCc(clienteId)
        ' The balance is read before saving, because the message below computes the new balance
        ' from it.
        Dim saldoCli As Decimal = SaldoClienteCc(clienteId)
        Dim datosP As New DatosPagoCc With {.Monto = 0D, .Fecha = Date.Now}
        If DialogoPagoCc("Registrar pago", nombreCli, saldoCli, datosP, False, 0D) <> "guardar" Then Exit Sub
        ' A zero amount would make the new payment look like a voided one, so only amounts above 0
        ' are saved.
        If datosP.Monto <= 0D Then
            MessageBox.Show("Ingresá un monto mayor a 0.", "Registrar pago", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Try
            BaseDatos.EjecutarSQL(
                "INSERT INTO PagosCuentaCorriente (ClienteId, Fecha, Monto, FormaPago, Observaciones, UsuarioId) " &
                "VALUES (@c,@f,@m,@fp,@o,@u)",
                BaseDatos.Param("@c", clienteId), BaseDatos.Param("@f", datosP.Fecha),
                BaseDatos.Param("@m", datosP.Monto), BaseDatos.Param("@fp", datosP.Forma),
                BaseDatos.Param("@o", datosP.Obs), BaseDatos.Param("@u", Sesion.UsuarioId))
        Catch ex As Exception
            MessageBox.Show("No se pudo registrar el pago: " & ex.Message, "Registrar pago", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        CargarTodo()
        ' For example, a 1000 balance and a 1200 payment leave 200 in the client's favour.
        Dim nuevoSaldo As Decimal = saldoCli - datosP.Monto
        MessageBox.Show("Pago registrado: $ " & datosP.Monto.ToString("N2") & " de " & nombreCli & Chr(13) & Chr(10) & Chr(13) & Chr(10) & _
                        If(nuevoSaldo > 0.005D, "Le queda debiendo: $ " & nuevoSaldo.ToString("N2"), _
                           If(nuevoSaldo < -0.005D, "Le queda saldo a favor: $ " & Math.Abs(nuevoSaldo).ToString("N2"), "Quedó al día.")), _
                        "Registrar pago", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' Corrección sin borrar: el pago queda visible en el extracto con su
    ''' corrección y quién hizo el cambio. El monto, la forma o la fecha se
    ''' pueden corregir (observación "Corregido ... antes ..."); anular deja
    ''' el pago con monto cero y la leyenda en observaciones, así la deuda del
    ''' cliente vuelve a subir sola. Nada se borra físicamente.
    Private Sub EditarPagoCc(pagoId As Integer)
        Dim dtP As DataTable
        Try
            dtP = BaseDatos.ObtenerTabla("SELECT ClienteId, Fecha, Monto, ISNULL(FormaPago,'') AS FormaPago, " &
                "ISNULL(Observaciones,'') AS Observaciones FROM PagosCuentaCorriente WHERE Id=@id",
                BaseDatos.Param("@id", pagoId))
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el pago: " & ex.Message, "Pago", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        If dtP.Rows.Count = 0 Then Exit Sub
        Dim fP As DataRow = dtP.Rows(0)
        Dim montoOriginal As Decimal = DecimalCc(fP("Monto"))
        ' Monto 0 marks a voided payment, the same mark the statement uses for "Pago anulado".
        ' Such a payment cannot be corrected again, so it opens read-only, as it does for users
        ' without permission.
        If montoOriginal = 0D OrElse Not Permisos.Puede("btn:CtaCte:Pago") Then
            VerDetallePago(pagoId) : Exit Sub
        End If
        Dim clienteId As Integer = Convert.ToInt32(fP("ClienteId"))
        Dim formaOrig As String = Convert.ToString(fP("FormaPago"))
        Dim obsOrig As String = Convert.ToString(fP("Observaciones"))
        Dim vFecha As Object = FechaCc(fP("Fecha"))
        Dim fechaOrig As Date = If(IsDBNull(vFecha), Date.Now, CDate(vFecha))
        Dim datosP As New DatosPagoCc With {.Monto = montoOriginal, .Forma = formaOrig, .Fecha = fechaOrig, .Obs = obsOrig}
        Dim nombreCli As String = NombreClienteCc(clienteId)
        Dim accion As String = DialogoPagoCc("Corregir pago N° " & pagoId, nombreCli, SaldoClienteCc(clienteId), datosP, True, montoOriginal)
        ' User and time are read once so the correction and void notes carry the same values.
        Dim usuario As String = Sesion.Nombre
        Dim cuando As String = Date.Now.ToString("dd/MM/yyyy HH:mm")
        Try
            If accion = "guardar" Then
                ' Saving 0 here would make the payment look voided without the ANULADO note, so
                ' voiding has its own action.
                If datosP.Monto <= 0D Then
                    MessageBox.Show("El monto tiene que ser mayor a 0. Para dejar el pago sin efecto usá «Anular pago».", "Corregir pago", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End If
                ' Dates are compared to the minute. When nothing changed, nothing is written and
                ' no correction note is stamped.
                If datosP.Monto = montoOriginal AndAlso datosP.Forma = formaOrig AndAlso datosP.Fecha.ToString("yyyyMMddHHmm") = fechaOrig.ToString("yyyyMMddHHmm") AndAlso datosP.Obs = obsOrig Then Exit Sub
                Dim detCorr As String = "[Corregido " & cuando & " por " & usuario & ": antes $ " & montoOriginal.ToString("N2") & If(formaOrig <> "", " " & formaOrig, "") & " del " & fechaOrig.ToString("dd/MM/yyyy") & "]"
                ' The note is appended to the dialog's observations. Those start as the old text,
                ' so earlier notes stay unless the user deletes them.
                BaseDatos.EjecutarSQL("UPDATE PagosCuentaCorriente SET Monto=@m, FormaPago=@fp, Fecha=@f, Observaciones=@o WHERE Id=@id",
                    BaseDatos.Param("@m", datosP.Monto), BaseDatos.Param("@fp", datosP.Forma),
                    BaseDatos.Param("@f", datosP.Fecha), BaseDatos.Param("@o", (datosP.Obs & " " & detCorr).Trim()),
                    BaseDatos.Param("@id", pagoId))
            ElseIf accion = "anular" Then
                ' The default button is No, so pressing Enter does not void the payment.
                Dim resp As DialogResult = MessageBox.Show("¿Anular el pago de $ " & montoOriginal.ToString("N2") & " del " & fechaOrig.ToString("dd/MM/yyyy") & " de " & nombreCli & "?" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & _
                    "La deuda del cliente vuelve a subir $ " & montoOriginal.ToString("N2") & ". El pago queda en la cuenta como ANULADO.", _
                        "Anular pago", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
                If resp <> DialogResult.Yes Then Exit Sub
                ' The void note goes before the earlier observations and keeps the previous amount
                ' and method.
                Dim leyAnu As String = "ANULADO " & cuando & " por " & usuario & " (era $ " & montoOriginal.ToString("N2") & If(formaOrig <> "", " " & formaOrig, "") & ")."
                ' Only Monto and Observaciones change. Date and payment method stay, so the voided
                ' payment keeps its place in the statement.
                BaseDatos.EjecutarSQL("UPDATE PagosCuentaCorriente SET Monto=0, Observaciones=@o WHERE Id=@id",
                    BaseDatos.Param("@o", (leyAnu & " " & obsOrig).Trim()),
                    BaseDatos.Param("@id", pagoId))
            Else
                Exit Sub
            End If
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar el cambio: " & ex.Message, "Pago", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        CargarTodo()  ' recalcula la cuenta y el resumen
    End Sub

    ''' Lee el monto tipeado a mano en un NumericUpDown. Si el texto no es un
    ''' número (o está vacío), devuelve 0.
    Private Shared Function MontoTecleado(n As NumericUpDown) As Decimal
        ' Text is read instead of Value because Value only catches up with typed text after
        ' validation. The result is not limited to the control's Minimum or Maximum.
        Dim t As String = If(n.Text, "").Trim()
        If t = "" Then Return 0D
        Dim v As Decimal
        ' The current culture is used, so with a comma as decimal separator "1.234,50" gives
        ' 1234.50.
        If Decimal.TryParse(t, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, v) Then Return v
        Return 0D
    End Function

End Class
