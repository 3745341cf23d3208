Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions

Partial Public Class frmPrincipal
    Inherits Form

#Region "Informes KPIs"

    ' Franja de totales del informe: pinta el resumen (Contador | Cant. | Total | ...)
    ' en una línea de bloques, truncada con "..." cuando no entra. Si no caben todos los
    ' bloques se reduce la fuente y, en último caso, se muestran los que entren.
    Private Sub PintarResumenInforme(sender As Object, e As PaintEventArgs)
        Dim h As Control = CType(sender, Control)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.Clear(h.BackColor)
        ' Hairline superior sutil.
        Using pLinea As New Pen(Color.FromArgb(226, 232, 240))
            g.DrawLine(pLinea, 0, 0, h.Width, 0)
        End Using
        ' An unbounded size keeps MeasureText from wrapping.
        Dim medida As New Size(Integer.MaxValue, Integer.MaxValue)
        ' Measuring and drawing share these flags so measured widths match the drawn text.
        Const formatoMedida = TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding
        Dim izq As Integer = h.Padding.Left   ' extremo izquierdo del resumen
        Dim der As Integer = h.Width - h.Padding.Right   ' límite derecho
        Dim alto As Integer = h.Height

        ' Píldora del contador anclada a la derecha. Se calcula primero porque reserva
        ' espacio al resumen de la izquierda.
        Dim titContador As String = If(lblInformeContador.Text, "").Trim()
        If titContador <> "" Then
            Dim colorCont As Color = Color.FromArgb(241, 245, 249)
            Using fCont As New Font("Segoe UI Semibold", 8.5!)
                Dim tCont As Size = TextRenderer.MeasureText(titContador, fCont, medida, formatoMedida)
                ' The pill is the text width plus 22 px, 11 px each side, and 24 px tall, centered
                ' vertically. A radius of 12 is half that height, so the ends are fully round. For
                ' example, with a 40 px text and der at 500, the pill starts at 438 and is 62 px
                ' wide.
                Dim rCont As New Rectangle(der - tCont.Width - 22, (alto - 24) \ 2, tCont.Width + 22, 24)
                Using trCont As GraphicsPath = TemaPribera.RutaRedondeada(New RectangleF(rCont.X, rCont.Y, rCont.Width, rCont.Height), 12)
                    Using brCont As New SolidBrush(colorCont)
                        g.FillPath(brCont, trCont)
                    End Using
                End Using
                TextRenderer.DrawText(g, titContador, fCont, rCont, Color.FromArgb(71, 85, 105), colorCont, TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
                ' The summary's right limit moves to 16 px left of the pill, so the two never
                ' touch.
                der = rCont.X - 16
            End Using
        End If
        ' With under 40 px left, only the pill is drawn and the summary is skipped entirely.
        If der - izq < 40 Then Exit Sub

        ' Resumen "Ítems: 6 | Cant: 44 | Total: 768 | ...": cada valor con el color que le
        ' corresponde según su concepto.
        Dim r As New Rectangle(izq, 0, der - izq, alto)
        Dim texto As String = Regex.Replace(If(lblInformeTotales.Text, ""), "\s{2,}", " ").Trim()
        Dim pares As New List(Of String)
        ' Empty segments are dropped, so "a||b" yields two entries.
        For Each pc As String In texto.Split("|"c)
            If pc.Trim() <> "" Then pares.Add(pc.Trim())
        Next
        ' With zero or one segment, the collapsed text is drawn as a single truncated line.
        If pares.Count <= 1 Then
            ' No hay desglose: resumen compacto tal cual, truncado.
            Using fp As New Font("Segoe UI Semibold", 9.5!)
                TextRenderer.DrawText(g, texto, fp, r, lblInformeTotales.ForeColor, h.BackColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
            End Using
            Exit Sub
        End If

        ' Línea de bloques: título en mayúsculas arriba y valor a color debajo, separados
        ' por un gridline de 1 px.
        Dim vals As New List(Of String)
        Dim titulos As New List(Of String)
        Dim pintColor As New List(Of Color)
        ' Index 0 is the counter, which is drawn alone without a title/value split. Blocks start
        ' at 1.
        For k As Integer = 1 To pares.Count - 1
            Dim segmento As String = pares(k)
            ' With no colon, or a colon at position 0, the title is empty and the whole segment
            ' becomes the value.
            Dim dp As Integer = segmento.IndexOf(":"c)
            Dim titulo As String = If(dp > 0, segmento.Substring(0, dp).Trim(), "")
            Dim val As String = If(dp > 0, segmento.Substring(dp + 1).Trim(), segmento)
            titulos.Add(titulo.ToUpperInvariant())   ' los títulos van en mayúsculas
            vals.Add(val)
            pintColor.Add(ColorImporteResumen(titulo, val))
        Next

        ' Tres niveles de tamaño: se usa el primero en el que todo el resumen cabe en el
        ' ancho disponible; en el último nivel se pintan los bloques que entren.
        Dim tamanos As Single() = {11.0F, 10.0F, 9.0F}
        Dim tamanosTitulo As Single() = {7.5F, 7.25F, 7.0F}
        ' These values are the air on each side of every gridline, one per size level.
        Dim aireBloques As Integer() = {18, 13, 9}
        For niv As Integer = 0 To 2
            ' The counter font is one point smaller than the value font at every level.
            Using fContador As New Font("Segoe UI Semibold", tamanos(niv) - 1.0F)   ' contador: fuente-1
                Using fV As New Font("Segoe UI Semibold", tamanos(niv))   ' valor a todo color
                    Using fTitulo As New Font("Segoe UI", tamanosTitulo(niv))   ' título del bloque (gris)
                        Dim aire As Integer = aireBloques(niv)
                        ' Ancho del contador (primer ítem)
                        Dim wContador As Integer = TextRenderer.MeasureText(pares(0), fContador, medida, formatoMedida).Width
                        Dim anchosValor As New List(Of Integer)
                        ' For example, at level 0 (18 px of air), a 60 px counter and cells of 50
                        ' and 70 give 60 + (37 + 50) + (37 + 70) = 254 px.
                        Dim anchoTotal As Integer = wContador
                        For j As Integer = 0 To vals.Count - 1
                            Dim wCelda As Integer = Math.Max(TextRenderer.MeasureText(vals(j), fV, medida, formatoMedida).Width, TextRenderer.MeasureText(titulos(j), fTitulo, medida, formatoMedida).Width)
                            anchosValor.Add(wCelda)
                            ' aire a ambos lados (2·aire) + 1 px del gridline
                            anchoTotal += 2 * aire + 1 + wCelda
                        Next
                        ' The last level draws whether or not everything fits. The check inside
                        ' the loop then cuts off the blocks that overflow.
                        If anchoTotal <= r.Width OrElse niv = 2 Then
                            Dim altoVal As Integer = TextRenderer.MeasureText("0", fV, medida, formatoMedida).Height
                            Dim altoT As Integer = TextRenderer.MeasureText("0", fTitulo, medida, formatoMedida).Height
                            ' Bloque centrado verticalmente: título y valor apilados
                            Dim yT As Integer = ((alto - (altoT + 2 + altoVal)) \ 2)
                            Dim yV As Integer = yT + altoT + 2
                            Dim x As Integer = r.Left
                            ' 1er bloque = contador, centrado en vertical
                            TextRenderer.DrawText(g, pares(0), fContador, New Rectangle(x, 0, Math.Max(1, Math.Min(wContador, r.Right - x)), alto), lblInformeTotales.ForeColor, h.BackColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPadding)
                            x += wContador
                            Using pGrid As New Pen(Color.FromArgb(226, 232, 240))
                                For j As Integer = 0 To vals.Count - 1
                                    ' Exit Sub ends the whole paint, so once one block lacks room
                                    ' for its two margins plus 20 px, that block and every later
                                    ' one are dropped. No partial line follows.
                                    If x + aire * 2 + 20 >= r.Right Then Exit Sub
                                    x += aire   ' aire al borde derecho del anterior
                                    g.DrawLine(pGrid, x, (alto - 26) \ 2, x, (alto + 26) \ 2)
                                    x += 1 + aire   ' + 1 px del gridline + aire al borde izquierdo
                                    Dim w As Integer = Math.Min(anchosValor(j), r.Right - x)
                                    TextRenderer.DrawText(g, titulos(j), fTitulo, New Rectangle(x, yT, w, altoT), Color.FromArgb(100, 116, 139), h.BackColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
                                    TextRenderer.DrawText(g, vals(j), fV, New Rectangle(x, yV, w, altoVal), pintColor(j), h.BackColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
                                    ' The advance uses the full measured width even when w was
                                    ' clamped for drawing.
                                    x += anchosValor(j)
                                Next
                            End Using
                            Exit Sub
                        End If
                    End Using
                End Using
            End Using
        Next

    End Sub

    ' Color del valor del resumen según el título de su concepto.
    Private Shared Function ColorImporteResumen(titulo As String, valor As String) As Color
        Dim t As String = If(titulo, "").ToLowerInvariant()
        Dim v As String = If(valor, "").Replace(" ", "")
        ' Spaces are removed first, so "$ -5" counts as negative. Only a leading "-" or "$-" is
        ' detected.
        Dim esNegativo As Boolean = v.StartsWith("-") OrElse v.Contains("$-")
        ' The first match wins, so order matters. "nota" is always red whatever the sign, and a
        ' title containing both "costo" and "total" gets amber.
        If t.Contains("nota") Then Return Color.FromArgb(185, 28, 28)
        If t.Contains("margen") OrElse t.Contains("ganancia") Then Return If(esNegativo, Color.FromArgb(185, 28, 28), Color.FromArgb(22, 130, 71))
        If t.Contains("costo") Then Return Color.FromArgb(180, 83, 9)   ' ámbar, nunca rojo
        ' Only titles that begin with "total" match here.
        If t.StartsWith("total") Then Return Color.FromArgb(15, 23, 42)
        Return Color.FromArgb(30, 41, 59)
    End Function

    ' Título de un KPI = el primer label hermano del label del valor.
    Private Shared Function TituloDeKpi(lblValor As Label) As String
        If lblValor Is Nothing OrElse lblValor.Parent Is Nothing Then Return ""
        ' This returns the first Label in Controls order other than the value. The card builders
        ' add the value first and the title second, so only the title qualifies. With no other
        ' label, the result is empty.
        For Each c As Control In lblValor.Parent.Controls
            If c IsNot lblValor AndAlso TypeOf c Is Label Then Return c.Text
        Next
        Return ""
    End Function

    ' Franja compacta de indicadores: título y valor apilados por ítem, separados por
    ' hairlines verticales.
    Private Sub PintarFranjaKpisInforme(sender As Object, e As PaintEventArgs)
        Dim h As Control = CType(sender, Control)
        Dim g As Graphics = e.Graphics
        g.Clear(h.BackColor)
        Dim colLinea As Color = Color.FromArgb(226, 232, 240)
        Using pLinea As New Pen(colLinea)
            ' Hairline inferior a todo lo ancho.
            g.DrawLine(pLinea, 0, h.Height - 1, h.Width, h.Height - 1)
        End Using
        Dim medida As New Size(Integer.MaxValue, Integer.MaxValue)
        ' Order matters: index 3 is the one colored by sign below, and only the first two show
        ' when nVis is 2.
        Dim lblsKpi As Label() = {lblKpiVentas, lblKpiTotal, lblKpiCosto, lblKpiGanancia}
        Dim x As Integer = 22   ' margen inicial

        Using fT As New Font("Segoe UI Semibold", 7.5!)
            Using fV As New Font("Segoe UI", 13.0!, FontStyle.Bold)
                Using pLin As New Pen(colLinea)
                    Dim altoT As Integer = TextRenderer.MeasureText("A", fT, medida, TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding).Height
                    Dim altoV As Integer = TextRenderer.MeasureText("0", fV, medida, TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding).Height
                    ' Bloque centrado: título arriba, valor debajo. Si los costos no van en el
                    ' resumen de arriba sólo se muestran los dos primeros indicadores.
                    Dim yT As Integer = Math.Max(2, (h.Height - (altoT + 3 + altoV)) \ 2)
                    Dim yV As Integer = yT + altoT + 3
                    Dim nVis As Integer = If(CostosEnResumenArriba(), lblsKpi.Length, 2)
                    For k As Integer = 0 To nVis - 1
                        Dim lblValor As Label = lblsKpi(k)
                        Dim titulo As String = TituloDeKpi(lblValor).ToUpperInvariant()
                        Dim valor As String = If(lblValor.Text, "")
                        Dim w As Integer = Math.Max(TextRenderer.MeasureText(titulo, fT, medida, TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding).Width, TextRenderer.MeasureText(valor, fV, medida, TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding).Width)
                        ' Each item is followed by 24 px, then the separator, then another 24 px.
                        ' For example, an item at 22 that is 80 px wide puts the line at 126 and
                        ' the next item at 150.
                        If k > 0 Then
                            g.DrawLine(pLin, x, 10, x, h.Height - 10)
                            x += 24
                        End If
                        ' Ganancia en verde; en rojo si es negativa
                        Dim colVal As Color = Color.FromArgb(15, 23, 42)
                        ' This is reached only when all four items are visible. Any "-" anywhere
                        ' in the text turns it red.
                        If k = 3 Then colVal = If(valor.Contains("-"), Color.FromArgb(185, 28, 28), Color.FromArgb(22, 128, 61))
                        TextRenderer.DrawText(g, titulo, fT, New Point(x, yT), Color.FromArgb(100, 116, 139), TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
                        TextRenderer.DrawText(g, valor, fV, New Point(x, yV), colVal, TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)
                        x += w + 24
                    Next
                End Using
            End Using
        End Using
    End Sub

    ' Variante compacta de la tarjeta KPI: título a la izquierda y valor a la derecha,
    ' en una sola línea.
    Private Function CrearTarjetaKpiCompacta(titulo As String, lblValor As Label, acento As Color) As Control
        Dim cardInterior As Panel
        cardInterior = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White,
.Margin = New Padding(4, 1, 4, 1), .Padding = New Padding(12, 0, 8, 0)}
        ' The handler captures this panel and acento for its whole lifetime.
        AddHandler cardInterior.Paint, Sub(s As Object, pe As PaintEventArgs) PintarCardConAcento(cardInterior, pe, acento)
        Dim lblTitulo As New Label With {.Text = titulo, .Dock = DockStyle.Left, .AutoSize = True,
.Font = New Font("Segoe UI Semibold", 7.5!, FontStyle.Bold), .ForeColor = Color.FromArgb(100, 116, 139),
.Padding = New Padding(0, 0, 8, 0), .TextAlign = ContentAlignment.MiddleLeft, .BackColor = Color.Transparent}
        ' The caller's label is restyled in place, and any Dock, Font or colors it had are
        ' overwritten.
        lblValor.Dock = DockStyle.Fill
        lblValor.Font = New Font("Segoe UI", 12.5!, FontStyle.Bold)
        lblValor.ForeColor = Color.FromArgb(15, 23, 42)
        lblValor.TextAlign = ContentAlignment.MiddleRight
        lblValor.AutoEllipsis = True
        lblValor.BackColor = Color.Transparent
        lblValor.Margin = New Padding(0)
        ' The fill label is added before the docked title. WinForms docks controls in reverse
        ' order, so the title takes its edge first and the value fills what remains.
        cardInterior.Controls.Add(lblValor)
        cardInterior.Controls.Add(lblTitulo)
        Return cardInterior
    End Function

    ' Tarjeta tipo dashboard: card blanca con acento de color, título gris arriba y valor
    ' en negrita debajo.
    Private Function CrearTarjetaKpi(titulo As String, lblValor As Label, acento As Color) As Control
        Dim cardInterior As Panel
        cardInterior = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White,
.Margin = New Padding(5, 2, 5, 2), .Padding = New Padding(14, 7, 10, 7)}
        AddHandler cardInterior.Paint, Sub(s As Object, pe As PaintEventArgs) PintarCardConAcento(cardInterior, pe, acento)
        Dim lblTitulo As New Label With {.Text = titulo, .Dock = DockStyle.Top, .Height = 18,
.Font = New Font("Segoe UI Semibold", 8.0!, FontStyle.Bold), .ForeColor = Color.FromArgb(100, 116, 139),
.TextAlign = ContentAlignment.MiddleLeft, .BackColor = Color.Transparent}
        lblValor.Dock = DockStyle.Fill
        lblValor.Font = New Font("Segoe UI", 17.0!, FontStyle.Bold)
        lblValor.ForeColor = Color.FromArgb(15, 23, 42)
        lblValor.TextAlign = ContentAlignment.TopLeft
        lblValor.AutoEllipsis = True
        lblValor.BackColor = Color.Transparent
        lblValor.Margin = New Padding(0)
        cardInterior.Controls.Add(lblValor)
        cardInterior.Controls.Add(lblTitulo)
        Return cardInterior
    End Function

    ' Borde gris de 1 px y barra de acento de 4 px a la izquierda de una tarjeta KPI.
    Private Sub PintarCardConAcento(card As Control, e As PaintEventArgs, acento As Color)
        Using pBorde As New Pen(Color.FromArgb(226, 232, 240))
            e.Graphics.DrawRectangle(pBorde, 0, 0, card.Width - 1, card.Height - 1)
        End Using
        Using brAcento As New SolidBrush(acento)
            e.Graphics.FillRectangle(brAcento, 0, 0, 4, card.Height)
        End Using
    End Sub

#End Region

#Region "Rejillas de transacciones e informes"

    ' Colorea por signo los importes de margen, diferencia, ganancia, neto y efectivo:
    ' rojo si es negativo, verde si no.
    Private Sub InformesCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim grid = CType(sender, DataGridView)
        ' A negative ColumnIndex is the row header. Null and DBNull cells keep the default color.
        If e.ColumnIndex < 0 OrElse e.Value Is Nothing OrElse IsDBNull(e.Value) Then Exit Sub
        Dim name = grid.Columns(e.ColumnIndex).Name
        If name = "Margen" OrElse name = "Margen %" OrElse name = "Diferencia" OrElse name = "Ganancia línea" OrElse name = "Neto" OrElse name = "Efectivo" Then
            Dim num As Decimal
            ' This parses the raw cell value with the current culture. Anything that fails keeps
            ' the default color, and zero counts as green.
            If Decimal.TryParse(Convert.ToString(e.Value), num) Then
                Dim colorSigno = If(num < 0, Color.FromArgb(220, 38, 38), Color.FromArgb(22, 130, 71))
                e.CellStyle.ForeColor = colorSigno
                e.CellStyle.SelectionForeColor = colorSigno   ' el color se mantiene al resaltar la fila
            End If
        End If
    End Sub

#End Region

End Class
