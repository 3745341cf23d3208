Imports System.Data.SQLite

Partial Public Class frmPrincipal
    Inherits Form

    ' Diccionario nombre de pestaña -> grilla

    ' Informes: filtros

    ' ==== Doble clic en grilla de Informes: ver detalle de la venta ====
    ' Etiqueta del pseudo-medio "Cuenta corriente" en el informe por forma de pago.

    ' ---- Informes detallados ----
    ' Doble clic en una fila de Informes -> ver el detalle:
    '  - Informe con una columna VentaId -> venta puntual.
    '  - Informe agrupado -> las ventas que originaron esa fila.
    Private Sub VerDetalleVentaInforme()
        Dim g As DataGridView
        If Not grillas.ContainsKey("Informes") Then Return
        g = grillas("Informes")
        If g.CurrentRow Is Nothing Then Return

        ' Informe plano (Ventas/Items): si trae VentaId, un doble clic ve esa venta.
        If g.Columns.Contains("VentaId") AndAlso g.CurrentRow.Cells("VentaId").Value IsNot Nothing _
           AndAlso Not IsDBNull(g.CurrentRow.Cells("VentaId").Value) Then
            VerDetalleVenta(Convert.ToInt32(g.CurrentRow.Cells("VentaId").Value))
            Return
        End If

        ' ---- Informe agrupado: según el tipo que está abierto ----
        ' Doble clic -> ventas que originaron la fila. El informe "KilosCompras"
        ' usa la columna "Proveedor" y el informe "TipoServicio" la columna
        ' "Tipo de servicio"; los demás, una columna con el nombre del tipo.
        Select Case _tipoInformeCargado
            Case "Producto", "Rubro", "Proveedor", "Cliente", "Vendedor", _
                 "KilosCompras", "TipoServicio"
                ' The column that holds the group key differs only for "KilosCompras" and
                ' "TipoServicio". If that column is missing, execution falls through to the checks
                ' below.
                Dim colPrim As String = If(_tipoInformeCargado = "KilosCompras", "Proveedor", _
                    If(_tipoInformeCargado = "TipoServicio", "Tipo de servicio", _tipoInformeCargado))
                If g.Columns.Contains(colPrim) Then
                    VerDetalleAgrupadoInforme(_tipoInformeCargado, Convert.ToString(g.CurrentRow.Cells(colPrim).Value))
                    Return
                End If
        End Select

        ' Informe por forma de pago (tipo "FormaPago"). Al hacer doble clic:
        '   - en la fila "Cuenta corriente pagada" -> los pagos de cuentas
        '     corrientes;
        '   - en cualquier otro medio de cobro -> las ventas pagadas con él.
        If g.Columns.Contains("Forma de pago") AndAlso _tipoInformeCargado = "FormaPago" AndAlso _
           String.Equals(Convert.ToString(g.CurrentRow.Cells("Forma de pago").Value), EtiquetaCtaCtePagada, StringComparison.Ordinal) Then
            VerPagosCtaCteInforme()
            Return
        End If
        If g.Columns.Contains("Forma de pago") AndAlso _tipoInformeCargado = "FormaPago" Then
            VerVentasPorFormaPago(Convert.ToString(g.CurrentRow.Cells("Forma de pago").Value))
            Return
        End If

        ' Informe agrupado por día: al hacer doble clic, se listan todas las
        ' ventas de ese día.
        If g.Columns.Contains("Día") AndAlso g.CurrentRow.Cells("Día").Value IsNot Nothing _
           AndAlso Not IsDBNull(g.CurrentRow.Cells("Día").Value) Then
            Try
                Dim dia As Date = Convert.ToDateTime(g.CurrentRow.Cells("Día").Value)
                ' A day runs from 00:00:00 through 23:59:59 of that same date. If the cell does
                ' not convert to a date, nothing is listed and the help message is not shown
                ' either.
                VerVentasDelPeriodo(dia.Date, dia.Date.AddDays(1).AddSeconds(-1), "Ventas del día " & dia.ToString("dd/MM/yyyy"))
            Catch
            End Try
            Return
        End If

        ' Informe agrupado por mes: el mes viene como "yyyy-MM". Al hacer doble
        ' clic, se listan todas las ventas de ese mes.
        If g.Columns.Contains("Mes") AndAlso g.CurrentRow.Cells("Mes").Value IsNot Nothing _
           AndAlso Not IsDBNull(g.CurrentRow.Cells("Mes").Value) Then
            Dim mes As String = Convert.ToString(g.CurrentRow.Cells("Mes").Value).Trim()
            Dim partesMes() As String = mes.Split("-"c)
            Dim anioMes As Integer
            Dim nMes As Integer
            ' A value without a dash, with non-numeric parts or with a month outside 1..12 skips
            ' the listing and ends at the help message.
            If partesMes.Length >= 2 AndAlso Integer.TryParse(partesMes(0), anioMes) _
               AndAlso Integer.TryParse(partesMes(1), nMes) AndAlso nMes >= 1 AndAlso nMes <= 12 Then
                Dim primerDia As New Date(anioMes, nMes, 1)
                ' For month 3, the range runs from day 1 at 00:00:00 to the last second of day 31.
                VerVentasDelPeriodo(primerDia, primerDia.AddMonths(1).AddSeconds(-1), "Ventas de " & mes)
                Return
            End If
        End If

        MessageBox.Show("Doble clic en una venta (informe ""Ventas"" o ""Items""), o en una fila " & _
                   "de cualquier informe agrupado para ver sus movimientos.", _
                   "Detalle", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Returns only " AND ..." fragments to append after an existing WHERE clause, or "" when no
    ''' filter is set. Each fragment adds its parameters to params, so the same list must go to the
    ''' command that runs this SQL.
    ''' </summary>
    Private Function WhereVentasInforme(ByVal params As List(Of SQLiteParameter)) As String
        Dim w As String = ""
        If chkInformeFecha.Checked Then
            w &= " AND v.Fecha BETWEEN @Desde AND @Hasta"
            params.Add(BaseDatos.Param("@Desde", dtpInformeDesde.Value.Date))
            ' The end date is inclusive up to its last second, because v.Fecha also holds a time
            ' of day.
            params.Add(BaseDatos.Param("@Hasta", dtpInformeHasta.Value.Date.AddDays(1).AddSeconds(-1)))
        End If
        ' A Nothing or DBNull selection means "all", and no filter is added for it.
        If cboInformeCliente.SelectedValue IsNot Nothing _
           AndAlso Not cboInformeCliente.SelectedValue Is DBNull.Value Then
            w &= " AND v.ClienteId=@ClienteId"
            params.Add(BaseDatos.Param("@ClienteId", Convert.ToInt32(cboInformeCliente.SelectedValue)))
        End If
        If cboInformeSucursal.SelectedValue IsNot Nothing _
           AndAlso Not cboInformeSucursal.SelectedValue Is DBNull.Value Then
            w &= " AND v.SucursalId=@SucursalId"
            params.Add(BaseDatos.Param("@SucursalId", Convert.ToInt32(cboInformeSucursal.SelectedValue)))
        End If
        If cboInformePrecio.SelectedValue IsNot Nothing _
           AndAlso Not cboInformePrecio.SelectedValue Is DBNull.Value Then
            w &= " AND v.FormaPago=@FormaPago"
            params.Add(BaseDatos.Param("@FormaPago", Convert.ToString(cboInformePrecio.SelectedValue)))
        End If
        Dim prod As String = If(txtInformeProducto Is Nothing, "", txtInformeProducto.Text.Trim())
        If prod <> "" Then
            w &= " AND EXISTS (SELECT 1 FROM DetalleVentas dp WHERE dp.VentaId=v.Id AND dp.Descripcion LIKE @Prod)"
            ' The text is matched anywhere in any line description of the sale.
            params.Add(BaseDatos.Param("@Prod", "%" & prod & "%"))
        End If
        If TipoServicioInforme() <> "" Then
            w &= " AND EXISTS (SELECT 1 FROM DetalleVentas ds INNER JOIN Servicios ss ON ss.Id=ds.ServicioId " & _
                 "WHERE ds.VentaId=v.Id AND ss.Tipo=@TipoServ)"
            params.Add(BaseDatos.Param("@TipoServ", TipoServicioInforme()))
        End If
        Return w
    End Function

    Private Function TipoServicioInforme() As String
        If cboInformeTipoServ Is Nothing OrElse cboInformeTipoServ.SelectedValue Is Nothing _
           OrElse IsDBNull(cboInformeTipoServ.SelectedValue) Then Return ""
        ' A DataRowView means the combo is returning its whole item instead of a value, so it is
        ' treated as no filter.
        If TypeOf cboInformeTipoServ.SelectedValue Is DataRowView Then Return ""
        Return Convert.ToString(cboInformeTipoServ.SelectedValue).Trim()
    End Function
End Class
