' Shows one sale as a printable invoice or internal voucher on a scrollable white page, and prints
' that page as a single sheet. The constructor picks the mode, and Construir builds either the
' page filled from the database or a fixed blank page. Every field read goes through the *Fila
' helpers, which return a default when a row or column is absent. facturaPanel holds the built
' page, and printing redraws it into a bitmap through PintarControl, because the printer needs
' child controls painted too.
Imports System.Drawing.Printing
Imports System.IO
Imports JalnoLin

Public Class frmFacturaVenta
    Inherits Form

    ''' <summary>
    ''' Id of the sale; every query filters on it, and it is also the voucher number in internal
    ''' mode and part of the print job name.
    ''' </summary>
    Private ReadOnly _ventaId As Integer
    ''' <summary>
    ''' When True, Construir builds the blank page without reading the database at all.
    ''' </summary>
    Private ReadOnly _forzarVacia As Boolean
    ''' <summary>
    ''' Internal mode: the letter is always X, the number is the sale id, and the ARCA block is
    ''' replaced by a plain "Comprobante" block.
    ''' </summary>
    Private ReadOnly _sinArca As Boolean
    ''' <summary>
    ''' Set once by Construir on both the normal and the error path, so ImprimirPagina can size its
    ''' bitmap from it.
    ''' </summary>
    Private facturaPanel As Panel

    ''' <summary>
    ''' The window settings come before Construir, and the ClientSize and MinimumSize set here
    ''' follow the call to Controles.AdaptarPantalla.
    ''' </summary>
    Public Sub New(ventaId As Integer, Optional forzarVacia As Boolean = False, Optional sinArca As Boolean = False)
        _ventaId = ventaId
        _forzarVacia = forzarVacia
        _sinArca = sinArca
        Text = If(_sinArca, "Comprobante interno", "Factura / Comprobante")
        ShowIcon = False
        Controles.AdaptarPantalla(Me)
        ClientSize = New Size(880, 720)
        MinimumSize = New Size(820, 620)
        StartPosition = FormStartPosition.CenterParent
        BackColor = Color.FromArgb(235, 240, 245)
        Font = New Font("Segoe UI", 9.0F)
        Construir()
    End Sub

    Private Sub Construir()
        ' With RightToLeft flow, the first control added sits at the right edge, so Cerrar ends up
        ' rightmost and Imprimir to its left.
        Dim toolbar As New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .Height = 48,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(12, 8, 12, 8),
            .BackColor = Color.FromArgb(245, 248, 250)
        }
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Width = 100, .Height = 30, .FlatStyle = FlatStyle.Flat}
        Dim btnImprimir As New Button With {.Text = "Imprimir", .Width = 110, .Height = 30, .BackColor = Color.FromArgb(8, 37, 67), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnCerrar.Click, Sub() Close()
        AddHandler btnImprimir.Click, AddressOf ImprimirClick
        toolbar.Controls.Add(btnCerrar)
        toolbar.Controls.Add(btnImprimir)

        Dim scroll As New Panel With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .Padding = New Padding(24),
            .BackColor = Color.FromArgb(235, 240, 245)
        }

        ' Any exception while reading or formatting sale data (a failed query, or a value
        ' Convert.ToDecimal cannot read) lands here. The user sees the message and stack trace,
        ' and then gets the blank page instead of a half-built one.
        Try
            facturaPanel = If(_forzarVacia, CrearFacturaVacia(), CrearFacturaPanel())
        Catch ex As Exception
            MessageBox.Show("No se pudo armar la vista de factura:" & vbCrLf & vbCrLf & ex.Message & vbCrLf & vbCrLf & ex.StackTrace, "Factura", MessageBoxButtons.OK, MessageBoxIcon.Error)
            facturaPanel = CrearFacturaVacia()
        End Try
        ' The Fill panel is added before the Top toolbar, so the toolbar is docked first and the
        ' scroll area takes only the remaining space below it.
        scroll.Controls.Add(facturaPanel)
        Controls.Add(scroll)
        Controls.Add(toolbar)
    End Sub

    ''' <summary>
    ''' Runs four independent queries; any of them may come back empty, leaving venta, cfg or
    ''' factura as Nothing, and the helpers then fill in defaults. Fixed coordinates assume a
    ''' 790-wide page; only the block under the detail table moves, by the amount the rows overflow.
    ''' </summary>
    Private Function CrearFacturaPanel() As Panel
        Dim panel As New Panel With {
            .Location = New Point(24, 24),
            .Size = New Size(790, 1040),
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle
        }

        ' Client name falls back to the manual name, then to "Consumidor final". In SQL Server a
        ' NULL Apellido or Nombre makes the concatenation NULL, so a half-filled client also falls
        ' through to ClienteManual.
        Dim ventas = BaseDatos.ObtenerTabla("SELECT TOP 1 v.*, COALESCE(c.Apellido + ', ' + c.Nombre, v.ClienteManual, 'Consumidor final') AS Cliente, c.DNI, c.Domicilio, c.Telefono, m.Nombre AS Mascota FROM Ventas v LEFT JOIN Clientes c ON c.Id=v.ClienteId LEFT JOIN Mascotas m ON m.Id=v.MascotaId WHERE v.Id=@Id", BaseDatos.Param("@Id", _ventaId))
        Dim venta As DataRow = Nothing
        If ventas.Rows.Count > 0 Then venta = ventas.Rows(0)

        ' Only the lowest-Id company row is used; with none, the heading shows the fallback name
        ' and empty CUIT and contact fields.
        Dim cfgTabla = BaseDatos.ObtenerTabla("SELECT TOP 1 * FROM ConfiguracionEmpresa ORDER BY Id")
        Dim cfg As DataRow = Nothing
        If cfgTabla.Rows.Count > 0 Then cfg = cfgTabla.Rows(0)

        ' With several requests for the same sale, the most recent FechaSolicitud wins; with none,
        ' the ARCA fields all show their defaults.
        Dim facturaTabla = BaseDatos.ObtenerTabla("SELECT TOP 1 * FROM FacturasAfip WHERE VentaId=@Id ORDER BY FechaSolicitud DESC", BaseDatos.Param("@Id", _ventaId))
        Dim factura As DataRow = Nothing
        If facturaTabla.Rows.Count > 0 Then factura = facturaTabla.Rows(0)

        Dim detalleTabla = BaseDatos.ObtenerTabla("SELECT Descripcion, Cantidad, PrecioUnitario, Subtotal FROM DetalleVentas WHERE VentaId=@Id ORDER BY Id", BaseDatos.Param("@Id", _ventaId))

        Dim pctLogo As New PictureBox With {
            .Location = New Point(28, 28),
            .Size = New Size(130, 90),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.White
        }
        ' A missing or undecodable logo just leaves the picture box empty.
        Dim logoImagen = ImagenDesdeBytes(BytesFila(cfg, "Logo"))
        If logoImagen IsNot Nothing Then pctLogo.Image = logoImagen
        panel.Controls.Add(pctLogo)

        panel.Controls.Add(LabelTexto(ValorFila(cfg, "RazonSocial", "JalnoLin"), 172, 28, 335, 28, 15.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto(ValorFila(cfg, "NombreFantasia", ""), 172, 58, 335, 22, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("CUIT: " & ValorFila(cfg, "Cuit", ""), 172, 82, 335, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Condición IVA: " & ValorFila(cfg, "CondicionIva", ""), 172, 102, 335, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))

        ' Outside internal mode, the type code from the latest ARCA row picks both the heading
        ' text and the boxed letter; no row or an unknown code gives "Comprobante" and X.
        Dim tipo As String = If(_sinArca, "Comprobante interno", TipoComprobanteTexto(ValorFila(factura, "TipoComprobante", "")))
        Dim letra As String = If(_sinArca, "X", LetraComprobante(ValorFila(factura, "TipoComprobante", "")))
        panel.Controls.Add(LabelCaja(letra, 526, 26, 58, 58, 24.0F, FontStyle.Bold, ContentAlignment.MiddleCenter))
        panel.Controls.Add(LabelTexto(tipo, 596, 32, 160, 22, 10.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        ' The sales point prefers the ARCA row, then the company configuration, then "-".
        panel.Controls.Add(LabelTexto("Punto venta: " & ValorFila(factura, "PuntoVenta", ValorFila(cfg, "PuntoVenta", "-")), 596, 60, 160, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Nro.: " & If(_sinArca, _ventaId.ToString(), ValorFila(factura, "NumeroComprobante", "-")), 596, 80, 160, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Fecha: " & FechaFila(venta, "Fecha", DateTime.Now.ToString("dd/MM/yyyy")), 596, 100, 160, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))

        panel.Controls.Add(Line(28, 136, 734))

        panel.Controls.Add(LabelTexto("Domicilio: " & ValorFila(cfg, "Domicilio", ""), 28, 148, 360, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Teléfono: " & ValorFila(cfg, "Telefono", ""), 28, 170, 220, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Email: " & ValorFila(cfg, "Email", ""), 270, 170, 360, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))

        panel.Controls.Add(LabelSeccion("Cliente", 28, 210, 734))
        panel.Controls.Add(LabelTexto("Nombre: " & ValorFila(venta, "Cliente", "Consumidor final"), 42, 248, 360, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("DNI/CUIT: " & ValorFila(venta, "DNI", "-"), 42, 270, 230, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Domicilio: " & ValorFila(venta, "Domicilio", "-"), 300, 270, 360, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Teléfono: " & ValorFila(venta, "Telefono", "-"), 42, 292, 230, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Mascota: " & ValorFila(venta, "Mascota", "-"), 300, 292, 360, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))

        panel.Controls.Add(LabelSeccion("Detalle", 28, 334, 734))
        CrearEncabezadoDetalle(panel, 42, 374)
        ' The header starts at 374 and is 28 tall, so the first row goes at 406. Rows are 28
        ' apart: twelve rows end at 742, just above the sections at 760. Each further row moves
        ' everything below the detail down by 28 and makes the panel taller by the same amount.
        Dim y As Integer = 406
        ' With no detail lines, one synthetic row shows the sale subtotal as both price and
        ' subtotal, with quantity 1; if the sale row is also missing, it shows zeros.
        If detalleTabla.Rows.Count = 0 Then
            CrearFilaDetalle(panel, y, "Venta", 1D, DecimalFila(venta, "Subtotal"), DecimalFila(venta, "Subtotal"))
            y += 28
        Else
            For Each det As DataRow In detalleTabla.Rows
                CrearFilaDetalle(panel, y, ValorFila(det, "Descripcion", ""), DecimalFila(det, "Cantidad"), DecimalFila(det, "PrecioUnitario"), DecimalFila(det, "Subtotal"))
                y += 28
            Next
        End If
        ' Example: 14 detail rows put y at 406 + 14×28 = 798, so the shift is 798 − 742 = 56. With
        ' 12 or fewer rows the shift is 0 and nothing moves.
        Dim desplazamiento As Integer = Math.Max(0, y - 742)
        ' Recorded after the detail rows, so the loop at the end moves only the controls added
        ' from here on: totals, the ARCA or internal block, remarks and footer.
        Dim primerControlPie As Integer = panel.Controls.Count

        panel.Controls.Add(LabelSeccion("Totales", 500, 760, 220))
        panel.Controls.Add(LabelTexto("Subtotal", 520, 804, 90, 22, 10.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("$ " & DecimalFila(venta, "Subtotal").ToString("N2"), 620, 804, 120, 22, 10.0F, FontStyle.Regular, ContentAlignment.MiddleRight))
        panel.Controls.Add(LabelTexto("Descuento", 520, 832, 90, 22, 10.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("$ " & DecimalFila(venta, "Descuento").ToString("N2"), 620, 832, 120, 22, 10.0F, FontStyle.Regular, ContentAlignment.MiddleRight))
        panel.Controls.Add(LabelTexto("IVA", 520, 860, 90, 22, 10.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("$ " & DecimalFila(venta, "Impuesto").ToString("N2"), 620, 860, 120, 22, 10.0F, FontStyle.Regular, ContentAlignment.MiddleRight))
        panel.Controls.Add(LabelTexto("IIBB", 520, 888, 90, 22, 10.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("$ " & DecimalFila(venta, "IIBB").ToString("N2"), 620, 888, 120, 22, 10.0F, FontStyle.Regular, ContentAlignment.MiddleRight))
        panel.Controls.Add(LabelTexto("TOTAL", 520, 922, 90, 28, 13.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("$ " & DecimalFila(venta, "Total").ToString("N2"), 620, 922, 120, 28, 13.0F, FontStyle.Bold, ContentAlignment.MiddleRight))

        ' Both branches start their section at the same point (28, 760), to the left of the totals
        ' section.
        If Not _sinArca Then
            panel.Controls.Add(LabelSeccion("ARCA", 28, 760, 430))
            panel.Controls.Add(LabelTexto("CAE: " & ValorFila(factura, "Cae", "-"), 42, 804, 360, 22, 10.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
            panel.Controls.Add(LabelTexto("Vencimiento CAE: " & ValorFila(factura, "VencimientoCae", "-"), 42, 832, 360, 22, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
            panel.Controls.Add(LabelTexto("Estado: " & ValorFila(factura, "Estado", "Sin datos ARCA"), 42, 860, 360, 22, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
            ' The match is case-insensitive; with no ARCA row, Estado is empty and the
            ' cancellation lines are never added.
            If String.Equals(ValorFila(factura, "Estado", ""), "Anulada", StringComparison.OrdinalIgnoreCase) Then
                panel.Controls.Add(LabelTexto("FACTURA ANULADA", 42, 884, 230, 24, 12.0F, FontStyle.Bold, ContentAlignment.MiddleLeft, Color.FromArgb(180, 45, 45)))
                panel.Controls.Add(LabelTexto("Fecha: " & FechaFila(factura, "FechaAnulacion", "-"), 278, 884, 160, 22, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft, Color.FromArgb(180, 45, 45)))
                panel.Controls.Add(LabelTexto("Motivo: " & ValorFila(factura, "MotivoAnulacion", ""), 42, 910, 420, 40, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft, Color.FromArgb(130, 35, 35)))
            End If
        Else
            panel.Controls.Add(LabelSeccion("Comprobante", 28, 760, 430))
            panel.Controls.Add(LabelTexto("Comprobante interno sin ARCA.", 42, 804, 360, 22, 10.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
            panel.Controls.Add(LabelTexto("Venta: " & _ventaId.ToString(), 42, 832, 360, 22, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        End If

        ' The cancelled block (Motivo at 910, 40 tall) and the TOTAL row (922, 28 tall) both reach
        ' down to 950, so the remarks go at 954.
        panel.Controls.Add(LabelTexto("Observaciones: " & ValorFila(venta, "Observaciones", ""), 42, 954, 680, 36, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Documento generado desde JalnoLin.", 28, 994, 734, 20, 8.0F, FontStyle.Italic, ContentAlignment.MiddleCenter))
        ' Every footer control is shifted by the same amount, so their relative layout is kept.
        For i As Integer = primerControlPie To panel.Controls.Count - 1
            panel.Controls(i).Top += desplazamiento
        Next
        ' Growing the panel keeps the shifted footer inside it. The scroll panel can then reach
        ' it, and ImprimirPagina sizes its bitmap from this height.
        panel.Height += desplazamiento
        Return panel
    End Function

    ''' <summary>
    ''' Uses the same coordinates as the filled page for the shared parts, but with hard-coded
    ''' placeholder text and no database access, so it also serves as the fallback when
    ''' CrearFacturaPanel throws. It has no Subtotal or Descuento rows, and TOTAL sits higher, at
    ''' 896.
    ''' </summary>
    Private Function CrearFacturaVacia() As Panel
        Dim panel As New Panel With {
            .Location = New Point(24, 24),
            .Size = New Size(790, 1040),
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle
        }

        panel.Controls.Add(LabelTexto("JalnoLin", 28, 28, 350, 34, 17.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelCaja("X", 526, 26, 58, 58, 24.0F, FontStyle.Bold, ContentAlignment.MiddleCenter))
        panel.Controls.Add(LabelTexto("Comprobante", 596, 32, 160, 22, 10.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Punto venta: -", 596, 60, 160, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Nro.: -", 596, 80, 160, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Fecha: " & DateTime.Now.ToString("dd/MM/yyyy"), 596, 100, 160, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))

        panel.Controls.Add(LabelSeccion("Cliente", 28, 210, 734))
        panel.Controls.Add(LabelTexto("Nombre: Consumidor final", 42, 248, 360, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("DNI/CUIT: -", 42, 270, 230, 20, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))

        panel.Controls.Add(LabelSeccion("Detalle", 28, 334, 734))
        CrearEncabezadoDetalle(panel, 42, 374)
        CrearFilaDetalle(panel, 406, "Venta", 1D, 0D, 0D)

        panel.Controls.Add(LabelSeccion("ARCA", 28, 760, 430))
        panel.Controls.Add(LabelTexto("CAE: -", 42, 804, 360, 22, 10.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Vencimiento CAE: -", 42, 832, 360, 22, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("Estado: Sin datos ARCA", 42, 860, 360, 22, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))

        panel.Controls.Add(LabelSeccion("Totales", 500, 760, 220))
        panel.Controls.Add(LabelTexto("IVA", 520, 832, 90, 22, 10.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("$ 0,00", 620, 832, 120, 22, 10.0F, FontStyle.Regular, ContentAlignment.MiddleRight))
        panel.Controls.Add(LabelTexto("IIBB", 520, 860, 90, 22, 10.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("$ 0,00", 620, 860, 120, 22, 10.0F, FontStyle.Regular, ContentAlignment.MiddleRight))
        panel.Controls.Add(LabelTexto("TOTAL", 520, 896, 90, 28, 13.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelTexto("$ 0,00", 620, 896, 120, 28, 13.0F, FontStyle.Bold, ContentAlignment.MiddleRight))

        panel.Controls.Add(LabelTexto("Documento generado desde JalnoLin.", 28, 994, 734, 20, 8.0F, FontStyle.Italic, ContentAlignment.MiddleCenter))
        Return panel
    End Function

    ''' <summary>
    ''' Column widths 390, 80, 120 and 130 add up to 720, and CrearFilaDetalle uses the same
    ''' offsets, so header and rows line up.
    ''' </summary>
    Private Sub CrearEncabezadoDetalle(panel As Panel, x As Integer, y As Integer)
        panel.Controls.Add(LabelCaja("Descripción", x, y, 390, 28, 9.0F, FontStyle.Bold, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelCaja("Cant.", x + 390, y, 80, 28, 9.0F, FontStyle.Bold, ContentAlignment.MiddleCenter))
        panel.Controls.Add(LabelCaja("Precio", x + 470, y, 120, 28, 9.0F, FontStyle.Bold, ContentAlignment.MiddleRight))
        panel.Controls.Add(LabelCaja("Subtotal", x + 590, y, 130, 28, 9.0F, FontStyle.Bold, ContentAlignment.MiddleRight))
    End Sub

    ''' <summary>
    ''' The left edge is fixed at 42, matching the x the callers pass to CrearEncabezadoDetalle.
    ''' Amounts are formatted with N2 in the current culture.
    ''' </summary>
    Private Sub CrearFilaDetalle(panel As Panel, y As Integer, desc As String, cant As Decimal, precio As Decimal, subtotal As Decimal)
        Dim x As Integer = 42
        panel.Controls.Add(LabelCaja(desc, x, y, 390, 28, 9.0F, FontStyle.Regular, ContentAlignment.MiddleLeft))
        panel.Controls.Add(LabelCaja(cant.ToString("N2"), x + 390, y, 80, 28, 9.0F, FontStyle.Regular, ContentAlignment.MiddleCenter))
        panel.Controls.Add(LabelCaja("$ " & precio.ToString("N2"), x + 470, y, 120, 28, 9.0F, FontStyle.Regular, ContentAlignment.MiddleRight))
        panel.Controls.Add(LabelCaja("$ " & subtotal.ToString("N2"), x + 590, y, 130, 28, 9.0F, FontStyle.Regular, ContentAlignment.MiddleRight))
    End Sub

    ''' <summary>
    ''' Leaving foreColor out gives Color.Empty, which compares equal to Nothing and selects the
    ''' default dark text; only the cancellation lines pass a red.
    ''' </summary>
    Private Function LabelTexto(texto As String, x As Integer, y As Integer, w As Integer, h As Integer, Optional size As Single = 9.0F, Optional style As FontStyle = FontStyle.Regular, Optional align As ContentAlignment = ContentAlignment.MiddleLeft, Optional foreColor As Color = Nothing) As Label
        Return New Label With {
            .Text = texto,
            .Location = New Point(x, y),
            .Size = New Size(w, h),
            .Font = New Font("Segoe UI", size, style),
            .ForeColor = If(foreColor = Nothing, Color.FromArgb(20, 35, 45), foreColor),
            .TextAlign = align,
            .AutoEllipsis = True
        }
    End Function

    ''' <summary>
    ''' The same as LabelTexto but with a one-pixel border and 4-pixel side padding, used for the
    ''' boxed letter and the detail table cells.
    ''' </summary>
    Private Function LabelCaja(texto As String, x As Integer, y As Integer, w As Integer, h As Integer, Optional size As Single = 9.0F, Optional style As FontStyle = FontStyle.Regular, Optional align As ContentAlignment = ContentAlignment.MiddleLeft) As Label
        Return New Label With {
            .Text = texto,
            .Location = New Point(x, y),
            .Size = New Size(w, h),
            .Font = New Font("Segoe UI", size, style),
            .ForeColor = Color.FromArgb(20, 35, 45),
            .TextAlign = align,
            .BorderStyle = BorderStyle.FixedSingle,
            .Padding = New Padding(4, 0, 4, 0),
            .AutoEllipsis = True
        }
    End Function

    ''' <summary>
    ''' The bar is always 28 tall; the first row under each bar is placed with that height in mind,
    ''' such as 760 + 28 leaving room before 804.
    ''' </summary>
    Private Function LabelSeccion(texto As String, x As Integer, y As Integer, w As Integer) As Label
        Return New Label With {
            .Text = "  " & texto,
            .Location = New Point(x, y),
            .Size = New Size(w, 28),
            .BackColor = Color.FromArgb(8, 37, 67),
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft
        }
    End Function

    ''' <summary>
    ''' A borderless 1-pixel-tall label whose back colour draws a horizontal rule.
    ''' </summary>
    Private Function Line(x As Integer, y As Integer, w As Integer) As Label
        Return New Label With {
            .Location = New Point(x, y),
            .Size = New Size(w, 1),
            .BackColor = Color.FromArgb(190, 200, 210)
        }
    End Function

    ''' <summary>
    ''' A new PrintDocument is created on each click, and it is disposed when the click handler
    ''' ends; Print runs the page event before returning. Cancelling the dialog prints nothing.
    ''' </summary>
    Private Sub ImprimirClick(sender As Object, e As EventArgs)
        Using doc As New PrintDocument()
            doc.DocumentName = "Factura venta " & _ventaId.ToString()
            AddHandler doc.PrintPage, AddressOf ImprimirPagina
            Using dlg As New PrintDialog()
                dlg.Document = doc
                dlg.UseEXDialog = True
                If dlg.ShowDialog(Me) = DialogResult.OK Then doc.Print()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Every sale is printed on one page: a tall panel is shrunk further instead of being split
    ''' across sheets.
    ''' </summary>
    Private Sub ImprimirPagina(sender As Object, e As PrintPageEventArgs)
        Using imagen As New Bitmap(facturaPanel.Width, facturaPanel.Height)
            Using gi = Graphics.FromImage(imagen)
                ' PintarControl first moves to the panel's own Location (24, 24); this opposite
                ' shift puts the panel's corner at the bitmap origin.
                gi.TranslateTransform(-facturaPanel.Left, -facturaPanel.Top)
                PintarControl(gi, facturaPanel)
            End Using
            ' The smaller of the two ratios keeps the aspect ratio. Example: margin bounds of
            ' 650×900 with a 790×1040 panel give 0.823 and 0.865, so the scale is 0.823 and the
            ' image is drawn at 650×856.
            Dim escala As Double = Math.Min(CDbl(e.MarginBounds.Width) / CDbl(imagen.Width), CDbl(e.MarginBounds.Height) / CDbl(imagen.Height))
            Dim w As Integer = CInt(imagen.Width * escala)
            Dim h As Integer = CInt(imagen.Height * escala)
            e.Graphics.DrawImage(imagen, e.MarginBounds.Left, e.MarginBounds.Top, w, h)
        End Using
        e.HasMorePages = False
    End Sub

    ''' <summary>
    ''' Paints c, its border and then its children into g at c's position. Mono's DrawToBitmap
    ''' paints only the control itself, without children, which printed a blank page.
    ''' </summary>
    Private Sub PintarControl(g As Graphics, c As Control)
        ' Save and Restore undo this control's translation and clip, so the next sibling is drawn
        ' relative to the parent again.
        Dim estado = g.Save()
        g.TranslateTransform(c.Left, c.Top)
        ' Clipping to the control's bounds keeps ellipsized or overflowing text from spilling into
        ' neighbouring cells.
        g.IntersectClip(New Rectangle(0, 0, c.Width, c.Height))
        Dim pe As New PaintEventArgs(g, New Rectangle(0, 0, c.Width, c.Height))
        InvokePaintBackground(c, pe)
        InvokePaint(c, pe)
        ' Only bordered labels and panels get a border here. Width − 1 and Height − 1 keep the
        ' right and bottom edges inside the clip rectangle.
        If (TypeOf c Is Label AndAlso DirectCast(c, Label).BorderStyle <> BorderStyle.None) OrElse (TypeOf c Is Panel AndAlso DirectCast(c, Panel).BorderStyle <> BorderStyle.None) Then
            g.DrawRectangle(Pens.Black, 0, 0, c.Width - 1, c.Height - 1)
        End If
        ' Controls(0) is the front-most, so the children are painted from the last one.
        For i = c.Controls.Count - 1 To 0 Step -1
            PintarControl(g, c.Controls(i))
        Next
        g.Restore(estado)
    End Sub

    ''' <summary>
    ''' Must use the same codes as LetraComprobante, so the heading text and the boxed letter agree;
    ''' any other value falls back to the generic form.
    ''' </summary>
    Private Function TipoComprobanteTexto(valor As String) As String
        Select Case valor
            Case "1" : Return "Factura A"
            Case "6" : Return "Factura B"
            Case "11" : Return "Factura C"
            Case Else : Return "Comprobante"
        End Select
    End Function

    Private Function LetraComprobante(valor As String) As String
        Select Case valor
            Case "1" : Return "A"
            Case "6" : Return "B"
            Case "11" : Return "C"
            Case Else : Return "X"
        End Select
    End Function

    ''' <summary>
    ''' A missing row, detached row or absent column returns the default without touching the row;
    ''' every other case is handed to Controles.ValorTexto with the same default.
    ''' </summary>
    Private Function ValorFila(row As DataRow, columna As String, Optional valorPorDefecto As String = "") As String
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(columna) Then
            Return valorPorDefecto
        End If
        Return Controles.ValorTexto(row(columna), valorPorDefecto)
    End Function

    Private Function DecimalFila(row As DataRow, columna As String) As Decimal
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(columna) OrElse row(columna) Is DBNull.Value Then
            Return 0D
        End If
        ' A non-numeric value throws here, and the exception reaches the Catch in Construir, which
        ' swaps in the blank page.
        Return Convert.ToDecimal(row(columna))
    End Function

    ''' <summary>
    ''' Dates always come out as dd/MM/yyyy, the same format as the default that callers pass for
    ''' today.
    ''' </summary>
    Private Function FechaFila(row As DataRow, columna As String, valorPorDefecto As String) As String
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(columna) OrElse row(columna) Is DBNull.Value Then
            Return valorPorDefecto
        End If
        Return Convert.ToDateTime(row(columna)).ToString("dd/MM/yyyy")
    End Function

    Private Function BytesFila(row As DataRow, columna As String) As Byte()
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(columna) OrElse row(columna) Is DBNull.Value Then
            Return Nothing
        End If
        ' A column holding anything other than a byte array makes this cast throw, which also ends
        ' in the blank-page fallback.
        Return CType(row(columna), Byte())
    End Function

    ''' <summary>
    ''' Empty or null input returns Nothing without trying to decode it.
    ''' </summary>
    Private Function ImagenDesdeBytes(bytes() As Byte) As Image
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return Nothing
        Try
            Using ms As New MemoryStream(bytes)
                Using tmp As Image = Image.FromStream(ms)
                    ' An image read with Image.FromStream needs its stream kept open; copying it
                    ' into a new Bitmap lets both the stream and the temporary image be disposed
                    ' here.
                    Return New Bitmap(tmp)
                End Using
            End Using
        Catch
            ' Bytes that do not decode as an image give Nothing, so a bad logo never stops the
            ' invoice from being built.
            Return Nothing
        End Try
    End Function
End Class
