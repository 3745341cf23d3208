' Prints one sale invoice as a PrintPage handler that may be called several times for one print
' job. Each call queries the sale, the company configuration, the latest fiscal request and the
' detail lines for comprobanteVentaId, then redraws the header, client and fiscal blocks on the
' page. Detail rows are drawn starting from comprobanteFilaSiguiente, which carries the position
' from one page to the next. HasMorePages asks for another page while rows remain or while the
' totals block would not fit. Totals and observations are drawn only on the final page, and the
' footer line on every page.
Imports System.Drawing.Printing

Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    ' The first detail line of the next invoice page; each page repeats the header.
    ' ImprimirFacturaSeleccionada starts every print at 0, also after one that was cancelled.
    Private comprobanteFilaSiguiente As Integer

    ''' <summary>
    ''' Every page reruns all four queries, so each page shows the data as it is when that page is
    ''' drawn.
    ''' </summary>
    Private Sub ImprimirFacturaVenta(sender As Object, e As PrintPageEventArgs)
        Dim ventaTabla = BaseDatos.ObtenerTabla("SELECT TOP 1 v.*, COALESCE(c.Apellido + ', ' + c.Nombre, v.ClienteManual, 'Consumidor final') AS Cliente, c.DNI, c.Domicilio, c.Telefono, m.Nombre AS Mascota, u.Nombre AS Usuario, s.Nombre AS Sucursal FROM Ventas v LEFT JOIN Clientes c ON c.Id=v.ClienteId LEFT JOIN Mascotas m ON m.Id=v.MascotaId LEFT JOIN Usuarios u ON u.Id=v.UsuarioId LEFT JOIN Sucursales s ON s.Id=v.SucursalId WHERE v.Id=@Id", BaseDatos.Param("@Id", comprobanteVentaId))
        ' With no sale row the handler returns with HasMorePages left false, so printing stops
        ' after this page and nothing is drawn on it.
        If ventaTabla.Rows.Count = 0 Then Return
        Dim venta = ventaTabla.Rows(0)
        Dim configTabla = BaseDatos.ObtenerTabla("SELECT TOP 1 * FROM ConfiguracionEmpresa ORDER BY Id")
        Dim empresa As DataRow = Nothing
        ' empresa stays Nothing when there is no configuration row, and every later read of it
        ' goes through ValorFila with a default.
        If configTabla.Rows.Count > 0 Then empresa = configTabla.Rows(0)
        ' Only the fiscal request with the latest FechaSolicitud is used, even if the sale has
        ' several.
        Dim afipTabla = BaseDatos.ObtenerTabla("SELECT TOP 1 * FROM FacturasAfip WHERE VentaId=@Id ORDER BY FechaSolicitud DESC", BaseDatos.Param("@Id", comprobanteVentaId))
        Dim detalle = BaseDatos.ObtenerTabla("SELECT Descripcion, Cantidad, PrecioUnitario, Subtotal FROM DetalleVentas WHERE VentaId=@Id ORDER BY Id", BaseDatos.Param("@Id", comprobanteVentaId))
        Dim g = e.Graphics, area = e.MarginBounds, x = area.Left, y = area.Top, w = area.Width
        ' Points scaled to 1/100 inch, and the fonts scaled back: Mono's printer puts text drawn
        ' in Display units out of place. Mono hands the next page the same Graphics, so its scale
        ' is reset first.
        g.PageUnit = GraphicsUnit.Point : g.ResetTransform() : g.ScaleTransform(0.72F, 0.72F)
        Dim azul = Color.FromArgb(8, 37, 67)
        ' Sizes are divided by 0.72 to cancel the page scale, so each font prints at its nominal
        ' size: 9 / 0.72 = 12.5, and 12.5 × 0.72 = 9 points.
        Dim fTitulo As New Font("Segoe UI Semibold", 16 / 0.72F, FontStyle.Bold)
        Dim fTexto As New Font("Segoe UI", 9 / 0.72F)
        Dim fChico As New Font("Segoe UI Semibold", 9 / 0.72F, FontStyle.Bold)
        Dim fBody As New Font("Segoe UI", 9 / 0.72F)
        Dim fTotal As New Font("Segoe UI Semibold", 13 / 0.72F, FontStyle.Bold)
        Dim ln As New Pen(Color.FromArgb(190, 200, 210))
        Dim brush As New SolidBrush(azul)

        g.DrawRectangle(ln, x, y, w, 104)
        g.FillRectangle(brush, x, y, w, 34)
        g.DrawString("COMPROBANTE / FACTURA", fChico, Brushes.White, x + 12, y + 9)
        g.DrawString("Venta N° " & comprobanteVentaId.ToString(), fChico, Brushes.White, x + w - 130, y + 9)
        y += 46

        Dim razon = ValorFila(empresa, "RazonSocial", "JalnoLin")
        Dim fantasia = ValorFila(empresa, "NombreFantasia", "")
        Dim cuit = ValorFila(empresa, "Cuit", "")
        Dim domicilio = ValorFila(empresa, "Domicilio", "")
        Dim telefono = ValorFila(empresa, "Telefono", "")
        Dim emailEmpresa = ValorFila(empresa, "Email", "")
        g.DrawString(razon, fTitulo, Brushes.Black, x + 12, y)
        g.DrawString(fantasia, fTexto, Brushes.Black, x + 12, y + 26)
        g.DrawString("CUIT: " & cuit, fTexto, Brushes.Black, x + 12, y + 44)
        g.DrawString("Domicilio: " & domicilio, fTexto, Brushes.Black, x + 260, y + 8)
        g.DrawString("Tel: " & telefono, fTexto, Brushes.Black, x + 260, y + 28)
        g.DrawString("Email: " & emailEmpresa, fTexto, Brushes.Black, x + 260, y + 48)
        ' y is set from area.Top rather than accumulated, which puts the client box 14 units below
        ' the 104-high header box.
        y = area.Top + 118

        g.DrawRectangle(ln, x, y, w, 78)
        g.DrawString("Cliente", fChico, Brushes.Black, x + 12, y + 10)
        g.DrawString(ValorFila(venta, "Cliente", "Consumidor final"), fBody, Brushes.Black, x + 12, y + 30)
        g.DrawString("DNI/CUIT: " & ValorFila(venta, "DNI", ""), fBody, Brushes.Black, x + 12, y + 50)
        g.DrawString("Fecha: " & FechaFila(venta, "Fecha"), fBody, Brushes.Black, x + 330, y + 10)
        g.DrawString("Forma de pago: " & ValorFila(venta, "FormaPago", ""), fBody, Brushes.Black, x + 330, y + 30)
        g.DrawString("Mascota: " & ValorFila(venta, "Mascota", ""), fBody, Brushes.Black, x + 330, y + 50)
        y += 92

        If afipTabla.Rows.Count > 0 Then
            ' The state is compared to "Anulada" ignoring case. An annulled record gets a 90-high
            ' box instead of 58 to fit the reason line, and y then advances by the box height plus
            ' 14 (104 or 72).
            Dim a = afipTabla.Rows(0), anulada = String.Equals(ValorFila(a, "Estado", ""), "Anulada", StringComparison.OrdinalIgnoreCase)
            g.DrawRectangle(ln, x, y, w, If(anulada, 90, 58))
            g.DrawString("Datos ARCA", fChico, Brushes.Black, x + 12, y + 8)
            g.DrawString("Comprobante: " & ValorFila(a, "PuntoVenta", "") & "-" & ValorFila(a, "NumeroComprobante", ""), fBody, Brushes.Black, x + 12, y + 30)
            g.DrawString("Tipo: " & ValorFila(a, "TipoComprobante", ""), fBody, Brushes.Black, x + 230, y + 30)
            g.DrawString("CAE: " & ValorFila(a, "Cae", ""), fBody, Brushes.Black, x + 340, y + 30)
            g.DrawString("Vto. CAE: " & ValorFila(a, "VencimientoCae", ""), fBody, Brushes.Black, x + 560, y + 30)
            If anulada Then
                g.DrawString("FACTURA ANULADA", fChico, Brushes.Firebrick, x + 12, y + 56)
                g.DrawString("Motivo: " & ValorFila(a, "MotivoAnulacion", ""), fBody, Brushes.Firebrick, x + 180, y + 56)
                y += 104
            Else
                y += 72
            End If
        End If

        ' The subtotal column takes whatever width is left, so the four columns always add up to
        ' w. For w = 650: colD = 338, colC = 91, colP = CInt(110.5) = 110 (rounded to even), and
        ' colS = 111.
        Dim colD = CInt(w * 0.52), colC = CInt(w * 0.14), colP = CInt(w * 0.17), colS = w - colD - colC - colP
        Using fondo As New SolidBrush(Color.FromArgb(230, 238, 245))
            g.FillRectangle(fondo, x, y, w, 26)
        End Using
        DibujarCelda(g, "Descripción", fChico, x, y, colD, 26, ln)
        DibujarCelda(g, "Cant.", fChico, x + colD, y, colC, 26, ln)
        DibujarCelda(g, "Precio", fChico, x + colD + colC, y, colP, 26, ln)
        DibujarCelda(g, "Subtotal", fChico, x + colD + colC + colP, y, colS, 26, ln)
        y += 26
        If detalle.Rows.Count = 0 Then
            ' With no detail lines, one "Venta" row is drawn with quantity 1 and the sale subtotal
            ' as both price and subtotal.
            DibujarFilaFactura(g, "Venta", 1, DecimalFila(venta, "Subtotal"), DecimalFila(venta, "Subtotal"), x, y, colD, colC, colP, colS, ln, fBody)
            y += 25
        Else
            ' Lines stop where the next one would reach the footer.
            While comprobanteFilaSiguiente < detalle.Rows.Count AndAlso y + 25 <= area.Bottom - 24
                Dim d = detalle.Rows(comprobanteFilaSiguiente)
                DibujarFilaFactura(g, ValorFila(d, "Descripcion", ""), DecimalFila(d, "Cantidad"), DecimalFila(d, "PrecioUnitario"), DecimalFila(d, "Subtotal"), x, y, colD, colC, colP, colS, ln, fBody)
                y += 25 : comprobanteFilaSiguiente += 1
            End While
        End If
        ' Lines left over, or totals that would not fit above the footer, go to the next page.
        e.HasMorePages = comprobanteFilaSiguiente < detalle.Rows.Count OrElse y + 124 > area.Bottom - 24
        If Not e.HasMorePages Then
            y += 16
            ' Labels start 260 units left of the right edge, and their amounts are drawn 120 units
            ' further right.
            Dim right = x + w - 260
            g.DrawString("Subtotal:", fChico, Brushes.Black, right, y)
            g.DrawString("$ " & DecimalFila(venta, "Subtotal").ToString("N2"), fBody, Brushes.Black, right + 120, y)
            y += 24
            g.DrawString("Descuento:", fChico, Brushes.Black, right, y)
            g.DrawString("$ " & DecimalFila(venta, "Descuento").ToString("N2"), fBody, Brushes.Black, right + 120, y)
            y += 30
            g.DrawString("TOTAL:", fTotal, brush, right, y)
            g.DrawString("$ " & DecimalFila(venta, "Total").ToString("N2"), fTotal, brush, right + 120, y)
            y += 54

            Dim obs = ValorFila(venta, "Observaciones", "")
            ' The observations line is drawn only when the sale has non-empty Observaciones.
            If obs <> "" Then
                g.DrawString("Observaciones: " & obs, fBody, Brushes.Black, x, y)
            End If
        End If

        ' The footer is drawn at the fixed position that the row and totals checks keep clear.
        g.DrawString("Documento generado desde JalnoLin.", fTexto, Brushes.Gray, x, area.Bottom - 24)
        ' The fonts, pen and brush are created anew on every page, so they are disposed at the end
        ' of every call.
        fTitulo.Dispose() : fTexto.Dispose() : fChico.Dispose() : fBody.Dispose() : fTotal.Dispose()
        ln.Dispose() : brush.Dispose()
    End Sub

End Class
