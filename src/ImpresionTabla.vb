' Prints or previews the rows currently visible in a DataGridView as a table that runs across
' several pages. The shared Imprimir builds an options dialog in code. It copies the chosen
' columns' cell texts and optional totals into a new instance through CargarDatos, then hands a
' PrintDocument to a preview or print dialog. The instance holds all print state between PrintPage
' calls. BeginPrint runs Reiniciar, so each print run starts at row zero and page one. The first
' page computes column widths and fonts through CalcularAnchos, and DibujarPagina draws rows until
' the footer zone, setting HasMorePages to continue.
Option Strict Off

Imports System.Data.SQLite
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms

''' <summary>
''' Imprime la tabla que se está viendo en pantalla (grilla "vista").
''' Toma las columnas, el orden y los filtros visibles de un DataGridView y genera
''' un reporte directo, con varios registros por página.
''' 
''' - El usuario elige qué columnas llevar, el título y la orientación.
''' - Las columnas numéricas se alinean a la derecha; las que llevan montos
'''   reciben una fila de TOTALES al pie.
''' - Reutilizable: cualquier pantalla con un DataGridView puede usarlo.
''' </summary>
Public NotInheritable Class ImpresionTabla

    ''' <summary>
    ''' Private constructor: instances are created only inside Imprimir, so outside code reaches the
    ''' feature through the shared entry point alone.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Punto de entrada público: muestra la ventana de opciones y luego imprime.</summary>
    ''' <param name="owner">Formulario padre (para centrar diálogos).</param>
    ''' <param name="grilla">Grilla VISTA con los datos (filtros, orden y columnas ya aplicados).</param>
    ''' <param name="titulo">Título sugerido para el reporte.</param>
    ''' <param name="subtitulo">Línea opcional (ej. filtros activos, cantidad de registros).</param>
    ''' <param name="totalesPorDefecto">Sugerir la fila de totales (sobreescribible por el usuario).</param>
    Public Shared Sub Imprimir(owner As IWin32Window, grilla As DataGridView, titulo As String, Optional subtitulo As String = "", Optional totalesPorDefecto As Boolean = True)
        If grilla Is Nothing OrElse grilla.Rows.Count = 0 Then
            MessageBox.Show("No hay datos para imprimir.", "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Columnas visibles, tal cual están en la grilla (sin imágenes).
        ' Se excluyen además las columnas tilde de control que empiezan con "_".
        Dim visibles As New List(Of DataGridViewColumn)
        ' Image columns are never printed, and check-box columns are dropped only when their Name
        ' starts with "_". Other check-box columns print as "Sí"/"No" through TextoCelda.
        For Each c As DataGridViewColumn In grilla.Columns
            If c.Visible AndAlso Not TypeOf c Is DataGridViewImageColumn AndAlso
                    Not (TypeOf c Is DataGridViewCheckBoxColumn AndAlso c.Name.StartsWith("_")) Then
                visibles.Add(c)
            End If
        Next
        ' Sorting by DisplayIndex makes the printed order match what the user sees after dragging
        ' columns, not the order of the Columns collection.
        visibles.Sort(Function(a, b) a.DisplayIndex.CompareTo(b.DisplayIndex))
        ' Returns without a message when every column was filtered out.
        If visibles.Count = 0 Then Return

        ' ---- Ventana de opciones (título, columnas, orientación, totales) ----
        Dim txtTitulo As TextBox = Nothing
        Dim chkCols As CheckedListBox = Nothing
        Dim cboOrientacion As ComboBox = Nothing
        Dim chkTotales As CheckBox = Nothing
        Dim resp As DialogResult

        Dim dlg As New Form()
        dlg.Text = "Imprimir"
        dlg.ShowIcon = False
        dlg.FormBorderStyle = FormBorderStyle.FixedDialog
        dlg.StartPosition = FormStartPosition.CenterParent
        dlg.MaximizeBox = False
        dlg.MinimizeBox = False
        dlg.ClientSize = New Size(470, 470)
        dlg.BackColor = Color.White
        dlg.Font = New Font("Segoe UI", 9.5!)
        Try
            Dim cGris As Color = Color.FromArgb(100, 116, 139)

            Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 44, .BackColor = Color.FromArgb(8, 37, 67)}
            header.Controls.Add(New Label With {.Text = "  Imprimir", .Dock = DockStyle.Fill, .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 12.0!, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft})
            dlg.Controls.Add(New Label With {.Text = "Título:", .Location = New Point(16, 58), .AutoSize = True, .ForeColor = cGris})
            txtTitulo = New TextBox With {.Location = New Point(16, 80), .Width = 438, .Text = titulo}
            dlg.Controls.Add(txtTitulo)
            dlg.Controls.Add(New Label With {.Text = "Columnas a imprimir:", .Location = New Point(16, 114), .AutoSize = True, .ForeColor = cGris})
            chkCols = New CheckedListBox With {.Location = New Point(16, 136), .Size = New Size(438, 184), .CheckOnClick = True, .IntegralHeight = False}
            For Each c As DataGridViewColumn In visibles
                ' Items go in the same order as visibles, all checked. The selection loop below
                ' relies on item i matching visibles(i).
                chkCols.Items.Add(If(String.IsNullOrEmpty(c.HeaderText), c.Name, c.HeaderText), True)
            Next
            dlg.Controls.Add(chkCols)
            dlg.Controls.Add(New Label With {.Text = "Orientación:", .Location = New Point(16, 334), .AutoSize = True, .ForeColor = cGris})
            cboOrientacion = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(110, 330), .Width = 160}
            ' The index meanings (0 automatic, 1 portrait, 2 landscape) are what the Select Case
            ' on SelectedIndex further down depends on.
            cboOrientacion.Items.AddRange(New Object() {"Automática", "Vertical", "Horizontal"})
            cboOrientacion.SelectedIndex = 0
            dlg.Controls.Add(cboOrientacion)
            chkTotales = New CheckBox With {.Text = "Agregar fila de totales", .Location = New Point(16, 366), .AutoSize = True, .Checked = totalesPorDefecto}
            dlg.Controls.Add(chkTotales)

            Dim footer As New Panel With {.Dock = DockStyle.Bottom, .Height = 56, .BackColor = Color.FromArgb(245, 248, 250)}
            ' Preview and Print return different DialogResult codes (Yes and OK), which is how the
            ' code later tells the two actions apart.
            Dim btnPrev As New Button With {.Text = "Vista previa", .DialogResult = DialogResult.Yes, .Size = New Size(130, 34), .Location = New Point(16, 11), .BackColor = Color.FromArgb(0, 120, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 9.5!)}
            btnPrev.FlatAppearance.BorderSize = 0
            Dim btnImp As New Button With {.Text = "Imprimir", .DialogResult = DialogResult.OK, .Size = New Size(130, 34), .Location = New Point(204, 11), .BackColor = Color.FromArgb(34, 150, 90), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 9.5!)}
            btnImp.FlatAppearance.BorderSize = 0
            Dim btnCancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Size = New Size(110, 34), .Location = New Point(344, 11), .BackColor = Color.White, .ForeColor = cGris, .FlatStyle = FlatStyle.Flat}
            btnCancelar.FlatAppearance.BorderColor = Color.FromArgb(210, 218, 228)
            footer.Controls.Add(btnPrev)
            footer.Controls.Add(btnImp)
            footer.Controls.Add(btnCancelar)
            dlg.Controls.Add(footer)
            dlg.Controls.Add(header)
            ' Enter opens the preview rather than sending straight to the printer.
            dlg.AcceptButton = btnPrev
            dlg.CancelButton = btnCancelar

            resp = dlg.ShowDialog(owner)
        Finally
            If dlg IsNot Nothing Then dlg.Dispose()
        End Try

        ' Closing the window or pressing Cancel/Escape gives Cancel, which ends here with nothing
        ' printed.
        If resp <> DialogResult.Yes AndAlso resp <> DialogResult.OK Then Return

        ' Columnas seleccionadas (respetando el orden actual de la grilla).
        Dim cols As New List(Of DataGridViewColumn)
        ' The checked state is read by index, so visibles and the list items must stay aligned.
        ' Unchecked columns are skipped while display order is kept.
        For i = 0 To visibles.Count - 1
            If chkCols.GetItemChecked(i) Then cols.Add(visibles(i))
        Next
        If cols.Count = 0 Then
            MessageBox.Show("Elegí al menos una columna para imprimir.", "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim imp As New ImpresionTabla()
        imp._titulo = txtTitulo.Text.Trim()
        ' Handles a caller passing Nothing explicitly, which overrides the optional default.
        imp._subtitulo = If(subtitulo, "")
        imp._empresa = NombreEmpresa()
        ' CargarDatos must run before ConvieneHorizontal and before any page is drawn, since both
        ' read the collected _cols and _filas.
        imp.CargarDatos(grilla, cols, chkTotales.Checked)

        Using doc As New PrintDocument()
            doc.DocumentName = "PRIBERA - " & imp._titulo
            ' Margins are in hundredths of an inch, so 45 is just under half an inch on every
            ' side.
            doc.DefaultPageSettings.Margins = New Margins(45, 45, 45, 45)

            ' Orientación
            Select Case cboOrientacion.SelectedIndex
                Case 1
                    doc.DefaultPageSettings.Landscape = False
                Case 2
                    doc.DefaultPageSettings.Landscape = True
                Case Else
                    ' Automatic mode measures the already loaded data against a portrait sheet to
                    ' choose the orientation.
                    doc.DefaultPageSettings.Landscape = imp.ConvieneHorizontal(doc)
            End Select

            ' The preview renders every page, and the print may follow. Without this reset, a
            ' second run would start past the last row and keep the widths computed for the
            ' previous Graphics.
            AddHandler doc.BeginPrint, Sub(s, e) imp.Reiniciar()
            AddHandler doc.PrintPage, AddressOf imp.DibujarPagina

            Try
                If resp = DialogResult.Yes Then
                    Using pv As New PrintPreviewDialog() With {.Document = doc, .WindowState = FormWindowState.Maximized, .UseAntiAlias = True, .Text = "Vista previa — " & imp._titulo, .ShowIcon = False}
                        pv.ShowDialog(owner)
                    End Using
                Else
                    Using pd As New PrintDialog() With {.Document = doc, .UseEXDialog = True}
                        ' The document prints only when the printer dialog is confirmed.
                        ' Cancelling it ends the run silently.
                        If pd.ShowDialog(owner) = DialogResult.OK Then doc.Print()
                    End Using
                End If
            Catch ex As Exception
                MessageBox.Show("No se pudo imprimir: " & ex.Message, "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            ' The table fonts are created lazily by CalcularAnchos during drawing, so they are
            ' disposed here, after preview or printing has finished.
            If imp._fuente IsNot Nothing Then imp._fuente.Dispose()
            If imp._fuenteBold IsNot Nothing Then imp._fuenteBold.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Takes the first configuration row by Id. A null, DBNull or blank value, or any exception
    ''' from the query, falls back to the fixed name below.
    ''' </summary>
    Private Shared Function NombreEmpresa() As String
        Try
            Dim v = BaseDatos.ObtenerValor("SELECT NombreFantasia FROM ConfiguracionEmpresa ORDER BY Id LIMIT 1")
            If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToString(v).Trim() <> "" Then Return Convert.ToString(v).Trim()
        Catch
        End Try
        Return "JalnoLin"
    End Function

    ''' <summary>
    ''' Only these seven primitive numeric types count as numeric. A Nothing type, as from a column
    ''' with no ValueType, is treated as text.
    ''' </summary>
    Private Shared Function EsTipoNumerico(t As Type) As Boolean
        If t Is Nothing Then Return False
        Return t Is GetType(Decimal) OrElse t Is GetType(Double) OrElse t Is GetType(Single) OrElse
               t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Short) OrElse t Is GetType(Byte)
    End Function

    ''' <summary>
    ''' Chooses between two decimals ("N2") and whole-number ("N0") formatting for values and
    ''' totals.
    ''' </summary>
    Private Shared Function EsTipoDecimal(t As Type) As Boolean
        Return t Is GetType(Decimal) OrElse t Is GetType(Double) OrElse t Is GetType(Single)
    End Function

    ''' <summary>
    ''' Indica si conviene sumar una columna por su título: no se totalizan códigos, ids,
    ''' porcentajes, precios, promedios, saldos, stock, pesos, fechas ni numeraciones
    ''' (comprobante, N°, año), ni las columnas "Total venta".
    ''' </summary>
    Private Shared Function EsSumable(titulo As String) As Boolean
        ' Matching is on the trimmed, lower-cased title. "Cantidad" ends in "idad", so it survives
        ' the id rule, while "Cliente Id" is rejected. Substring checks mean "Importe en pesos" is
        ' excluded by "peso", and "P. Unitario" by "p. ".
        Dim t = If(titulo, "").Trim().ToLowerInvariant()
        If t = "id" OrElse (t.EndsWith("id") AndAlso Not t.EndsWith("idad")) Then Return False
        For Each exc In {"%", "precio", "prom", "saldo", "stock", "peso", "comprobante", "n°", "año", "codigo", "código", "costo bien", "p. ", "total venta"}
            If t.Contains(exc) Then Return False
        Next
        Return True
    End Function

    ' --- Texto de una celda (aplica formatos numéricos/fecha). ---
    Private Shared Function TextoCelda(v As Object, col As DataGridViewColumn) As String
        ' Null and DBNull print as an empty cell and, in CargarDatos, add nothing to the totals.
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Dim fmt As String = If(col.DefaultCellStyle IsNot Nothing, col.DefaultCellStyle.Format, "")
        ' Booleans are tested before the numeric path, so they never reach the numeric formatting.
        If TypeOf v Is Boolean Then Return If(CBool(v), "Sí", "No")
        If TypeOf v Is Date Then
            Dim dt As Date = CDate(v)
            If Not String.IsNullOrEmpty(fmt) Then Return dt.ToString(fmt)
            ' Without a column format, a date at exactly midnight prints date-only, e.g.
            ' "05/03/2024". Any other time adds "HH:mm".
            Return If(dt.TimeOfDay = TimeSpan.Zero, dt.ToString("dd/MM/yyyy"), dt.ToString("dd/MM/yyyy HH:mm"))
        End If
        If EsTipoNumerico(v.GetType()) Then
            If Not String.IsNullOrEmpty(fmt) Then
                Try
                    ' The column's format is inserted into a composite format string. An invalid
                    ' one throws, is swallowed, and the value falls through to the default
                    ' formatting.
                    Return String.Format("{0:" & fmt & "}", v)
                Catch
                End Try
            End If
            ' The default uses the current culture, e.g. 1234.5 as a Double gives "1,234.50" with
            ' comma grouping and "1.234,50" with dot grouping.
            If EsTipoDecimal(v.GetType()) Then Return Convert.ToDecimal(v).ToString("N2")
            Return Convert.ToInt64(v).ToString("N0")
        End If
        ' Line breaks become spaces because cells are drawn with NoWrap at a fixed row height.
        Return Convert.ToString(v).Replace(vbCr, " ").Replace(vbLf, " ").Trim()
    End Function

    ''' <summary>
    ''' Fills _cols, _filas and, when requested, _totales. It appends to the lists, so it is called
    ''' once per instance.
    ''' </summary>
    Private Sub CargarDatos(grilla As DataGridView, cols As List(Of DataGridViewColumn), conTotales As Boolean)
        ' Per-column accumulators indexed like cols: the running sum and whether any numeric value
        ' was seen at all.
        Dim totNum(cols.Count - 1) As Decimal
        Dim tieneNum(cols.Count - 1) As Boolean

        ' Armar metadatos por columna (banderas numéricas según el tipo de la columna).
        For Each c In cols
            Dim ci As New ColImp()
            ci.Titulo = If(String.IsNullOrEmpty(c.HeaderText), c.Name, c.HeaderText)
            ci.Numerica = EsTipoNumerico(c.ValueType)
            ci.Decimales = EsTipoDecimal(c.ValueType)
            _cols.Add(ci)
        Next

        ' Filas (solo las visibles en la vista filtrada).
        For Each r As DataGridViewRow In grilla.Rows
            ' Hidden rows, such as those removed by a filter, and the new-row placeholder are left
            ' out of both the printout and the totals.
            If r.IsNewRow OrElse Not r.Visible Then Continue For
            Dim textos(cols.Count - 1) As String
            For i = 0 To cols.Count - 1
                ' Cells are read by the grid column's Index, not its DisplayIndex, while i follows
                ' the printed order.
                Dim v = r.Cells(cols(i).Index).Value
                ' Refinar numericidad con el valor real (si las columnas eran object).
                If Not _cols(i).Numerica AndAlso v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso EsTipoNumerico(v.GetType()) Then
                    _cols(i).Numerica = True
                    _cols(i).Decimales = EsTipoDecimal(v.GetType())
                End If
                textos(i) = TextoCelda(v, cols(i))
                ' Every numeric value is summed, whatever the column's flag was at the start.
                ' Whether the sum is shown is decided only after all rows.
                If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso EsTipoNumerico(v.GetType()) Then
                    totNum(i) += Convert.ToDecimal(v) : tieneNum(i) = True
                End If
            Next
            _filas.Add(textos)
        Next

        ' Totales: sólo columnas numéricas que lleven montos (no códigos, % ni números de comprobante).
        If conTotales Then
            Dim tot(cols.Count - 1) As String
            Dim hayTotales As Boolean = False
            For i = 0 To cols.Count - 1
                ' A total needs a numeric column, at least one real numeric value, and a title
                ' that passes EsSumable.
                _cols(i).Sumable = _cols(i).Numerica AndAlso tieneNum(i) AndAlso EsSumable(_cols(i).Titulo)
                If _cols(i).Sumable Then
                    tot(i) = If(_cols(i).Decimales, totNum(i).ToString("N2"), totNum(i).ToString("N0"))
                    hayTotales = True
                Else
                    tot(i) = ""
                End If
            Next
            If hayTotales Then
                ' The first cell carries the "TOTAL" label unless that column has its own sum to
                ' show.
                If Not _cols(0).Sumable Then tot(0) = "TOTAL"
                ' When no column qualifies, _totales stays Nothing, so no totals row is drawn or
                ' counted in the page estimate.
                _totales = tot
            End If
        End If
    End Sub

#Region "Estado de la previa e impresión"

    Private ReadOnly _cols As New List(Of ColImp)
    Private ReadOnly _filas As New List(Of String())
    Private _totales As String() = Nothing
    Private _titulo As String = ""
    Private _subtitulo As String = ""
    Private _empresa As String = ""
    ''' <summary>
    ''' Index of the next row to draw. It survives between PrintPage calls, so each page resumes
    ''' where the previous one stopped.
    ''' </summary>
    Private _fila As Integer = 0
    Private _pagina As Integer = 0
    ''' <summary>
    ''' Set on the first page from an estimate and used by the footer's "Página x de y".
    ''' </summary>
    Private _totalPaginas As Integer = 1
    Private _anchosListos As Boolean = False
    Private _fuente As Font
    Private _fuenteBold As Font

    ''' <summary>
    ''' _totalPaginas is not reset because the first page recalculates it on every run.
    ''' </summary>
    Private Sub Reiniciar()
        _fila = 0 : _pagina = 0 : _anchosListos = False
    End Sub

    Private Class ColImp
        Public Titulo As String = ""
        Public Numerica As Boolean
        Public Sumable As Boolean
        Public Decimales As Boolean
        Public Ancho As Single
    End Class

    ' ---- Anchos de columna (proporcionales al contenido, acotados al ancho de hoja). ----
    Private Sub CalcularAnchos(g As Graphics, anchoHoja As Single)
        Dim n = _cols.Count
        Dim tamFuente = If(n > 12, 7.0!, If(n > 8, 7.5!, 8.5!))
        If _fuente IsNot Nothing Then _fuente.Dispose()
        If _fuenteBold IsNot Nothing Then _fuenteBold.Dispose()
        _fuente = New Font("Segoe UI", tamFuente)
        _fuenteBold = New Font("Segoe UI", tamFuente, FontStyle.Bold)

        Dim total As Single = 0
        For i = 0 To n - 1
            Dim ancho = g.MeasureString(_cols(i).Titulo, _fuenteBold).Width
            Dim cont As Integer = 0
            For Each f In _filas
                ' Only the first 401 rows are measured, which bounds the cost on large tables.
                ' Longer values in later rows are cut with an ellipsis.
                If cont > 400 Then Exit For
                ancho = Math.Max(ancho, g.MeasureString(f(i), _fuente).Width)
                cont += 1
            Next
            If _totales IsNot Nothing Then ancho = Math.Max(ancho, g.MeasureString(_totales(i), _fuenteBold).Width)
            ' The 12 units of padding cover the 4-unit inset on each side used when cells are
            ' drawn.
            ancho += 12
            ' A single text column can claim at most 45% of the sheet before any scaling.
            If Not _cols(i).Numerica Then ancho = Math.Min(ancho, anchoHoja * 0.45!)
            _cols(i).Ancho = ancho
            total += ancho
        Next
        If total <= 0 Then Return
        ' Example: sheet 700, numeric 300, text 600, total 900. Since 300 < 595, f = 400/600 ≈
        ' 0.667 and the text columns shrink to 400. If numeric columns alone took 85% or more,
        ' every column would be scaled by 700/total instead.
        If total > anchoHoja Then
            ' No entra: encoger las columnas textuales (numéricas quedan fijas y legibles).
            Dim numSum As Single = 0, textoSum As Single = 0
            For Each c In _cols
                If c.Numerica Then numSum += c.Ancho Else textoSum += c.Ancho
            Next
            If textoSum > 0 AndAlso numSum < anchoHoja * 0.85! Then
                Dim f As Single = (anchoHoja - numSum) / textoSum
                For Each c In _cols
                    If Not c.Numerica Then c.Ancho *= f
                Next
            Else
                Dim f As Single = anchoHoja / total
                For Each c In _cols : c.Ancho *= f : Next
            End If
        Else
            ' Sobra espacio: ensanchar las textuales para aprovechar la hoja.
            Dim sumaTexto As Single = 0
            For Each c In _cols
                If Not c.Numerica Then sumaTexto += c.Ancho
            Next
            ' The spare width goes to text columns in proportion to their widths. With no text
            ' columns, it is split equally across all columns.
            Dim sobrante = anchoHoja - total
            For Each c In _cols
                If sumaTexto > 0 Then
                    If Not c.Numerica Then c.Ancho += sobrante * (c.Ancho / sumaTexto)
                Else
                    c.Ancho += sobrante / _cols.Count
                End If
            Next
        End If
        _anchosListos = True
    End Sub

    ''' <summary>Estima si conviene la hoja horizontal: el contenido no entra en el ancho de una hoja vertical o hay muchas columnas.</summary>
    Private Function ConvieneHorizontal(doc As PrintDocument) As Boolean
        Try
            Using bmp As New Bitmap(10, 10), g = Graphics.FromImage(bmp)
                g.PageUnit = GraphicsUnit.Display
                Dim ps = doc.DefaultPageSettings
                ' Taking the smaller paper side gives the portrait printable width whatever
                ' orientation is currently set.
                Dim anchoVert = Math.Min(ps.PaperSize.Width, ps.PaperSize.Height) - ps.Margins.Left - ps.Margins.Right
                Dim f = New Font("Segoe UI", 8.5!)
                Dim req As Single = 0
                For i = 0 To _cols.Count - 1
                    Dim w = g.MeasureString(_cols(i).Titulo, f).Width
                    Dim cont As Integer = 0
                    For Each fl In _filas
                        If cont > 200 Then Exit For
                        w = Math.Max(w, g.MeasureString(fl(i), f).Width) : cont += 1
                    Next
                    req += Math.Min(w + 12, If(_cols(i).Numerica, 9999.0!, 260.0!))
                Next
                Return req > anchoVert * 1.05! OrElse _cols.Count > 9
            End Using
        Catch
            Return _cols.Count > 7
        End Try
    End Function

#End Region

#Region "Dibujo de páginas"

    ''' <summary>
    ''' Each call draws one page, continuing from _fila, and sets HasMorePages so the PrintDocument
    ''' calls it again.
    ''' </summary>
    Private Sub DibujarPagina(sender As Object, e As PrintPageEventArgs)
        Dim g = e.Graphics
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
        Dim m = e.MarginBounds
        ' Widths are computed once per run, with this page's Graphics and the margin width, and
        ' reused for the remaining pages.
        If Not _anchosListos Then CalcularAnchos(g, m.Width)

        _pagina += 1
        Dim cAzul As Color = Color.FromArgb(8, 37, 67)
        Dim cGris As Color = Color.FromArgb(100, 116, 139)
        Dim fTitulo As New Font("Segoe UI", 12, FontStyle.Bold)
        Dim fSub As New Font("Segoe UI", 11, FontStyle.Bold)
        Dim fChico As New Font("Segoe UI", 8.5!)
        Dim fPie As New Font("Segoe UI", 7.5!)
        Dim fStr As New StringFormat() With {.Alignment = StringAlignment.Near, .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
        Dim fStrNum As New StringFormat() With {.Alignment = StringAlignment.Far, .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
        Dim brAzul As New SolidBrush(cAzul)
        Dim brGris As New SolidBrush(cGris)

        ' The row height is taken from the table font plus 8 before the unit and scale change
        ' below.
        Dim lineaH = _fuente.GetHeight(g) + 8
        ' Points scaled to 1/100 inch: the same page, but Mono's printer puts text drawn in Display units out of place.
        g.PageUnit = GraphicsUnit.Point : g.ScaleTransform(0.72F, 0.72F)
        Dim y As Single = m.Top

        If _pagina = 1 Then
            g.DrawString(_empresa, fTitulo, brAzul, New RectangleF(m.Left, y, m.Width * 0.65!, 22), fStr)
            g.DrawString("Impreso: " & Date.Now.ToString("dd/MM/yyyy HH:mm"), fChico, brGris, New RectangleF(m.Left, y, m.Width, 22), fStrNum)
            y += 24
            g.DrawString(_titulo, fSub, Brushes.Black, New RectangleF(m.Left, y, m.Width * 0.75!, 20), fStr)
            ' The count shown is of all collected records, not of rows on this page.
            g.DrawString(_filas.Count.ToString("N0") & If(_filas.Count = 1, " registro", " registros"), fChico, brGris, New RectangleF(m.Left, y, m.Width, 20), fStrNum)
            y += 20
            If _subtitulo <> "" Then
                g.DrawString(_subtitulo, fChico, brGris, New RectangleF(m.Left, y, m.Width, 18), fStr)
                y += 18
            End If
        Else
            ' This header (18) plus the rule spacing (8) gives the 26 assumed for later pages in
            ' the page estimate.
            g.DrawString(_titulo & "  (continuación)", fChico, brGris, New RectangleF(m.Left, y, m.Width, 18), fStr)
            y += 18
        End If
        g.FillRectangle(brAzul, m.Left, y + 2, m.Width, 2)
        y += 8

        ' Zona reservada para el pie de página.
        Dim pieAlto As Single = 22
        Dim piePos = m.Bottom - pieAlto

        ' Estimación simple del total de páginas (para "Página x de y").
        If _pagina = 1 Then
            ' Rows that fit are counted after subtracting one line for the column header. Example:
            ' piePos 1000, y 150, lineaH 20 gives floor(830/20) = 41 rows. With 100 rows plus
            ' totals and 45 rows on later pages, 1 + ceil(60/45) = 3 pages.
            Dim filasPag1 = Math.Max(1, CInt(Math.Floor((piePos - y - lineaH) / lineaH)))
            Dim filasOtras = Math.Max(1, CInt(Math.Floor((piePos - (m.Top + 26) - lineaH) / lineaH)))
            Dim totalFilas = _filas.Count + If(_totales IsNot Nothing, 1, 0)
            _totalPaginas = 1
            If totalFilas > filasPag1 Then _totalPaginas += CInt(Math.Ceiling((totalFilas - filasPag1) / filasOtras))
        End If

        ' Encabezado de tabla.
        Dim x As Single = m.Left
        Using brEnc As New SolidBrush(Color.FromArgb(30, 41, 59))
            g.FillRectangle(brEnc, m.Left, y, m.Width, lineaH)
        End Using
        For i = 0 To _cols.Count - 1
            Dim rc As New RectangleF(x + 4, y, _cols(i).Ancho - 8, lineaH)
            g.DrawString(_cols(i).Titulo, _fuenteBold, Brushes.White, rc, If(_cols(i).Numerica, fStrNum, fStr))
            x += _cols(i).Ancho
        Next
        y += lineaH

        Dim brZebra As New SolidBrush(Color.FromArgb(244, 247, 250))
        Dim penLinea As New Pen(Color.FromArgb(226, 232, 240))
        Try

        ' Filas: dibuja mientras quepan.
        While _fila < _filas.Count
            ' When a row no longer fits above the footer zone, the footer is drawn and the page
            ' ends. _fila keeps its value, and the Finally still disposes this page's resources.
            If y + lineaH > piePos Then
                DibujarPie(g, m, fPie, cGris) : e.HasMorePages = True : Return
            End If
            Dim fila = _filas(_fila)
            ' Banding uses the absolute row index, so the stripe pattern continues across page
            ' breaks.
            If (_fila Mod 2) = 1 Then g.FillRectangle(brZebra, m.Left, y, m.Width, lineaH)
            x = m.Left
            For i = 0 To _cols.Count - 1
                Dim rc As New RectangleF(x + 4, y, _cols(i).Ancho - 8, lineaH)
                g.DrawString(fila(i), _fuente, Brushes.Black, rc, If(_cols(i).Numerica, fStrNum, fStr))
                x += _cols(i).Ancho
            Next
            g.DrawLine(penLinea, m.Left, y + lineaH, m.Right, y + lineaH)
            y += lineaH
            _fila += 1
        End While

        ' Fila de totales (cuando entraron todas las filas y queda sitio).
        If _totales IsNot Nothing Then
            ' If the totals row alone does not fit, it moves to a new page. There the While loop
            ' is skipped and only the totals are drawn.
            If y + lineaH > piePos Then
                DibujarPie(g, m, fPie, cGris) : e.HasMorePages = True : Return
            End If
            Using brTot As New SolidBrush(Color.FromArgb(226, 236, 246))
                g.FillRectangle(brTot, m.Left, y, m.Width, lineaH)
            End Using
            Using penTot As New Pen(cAzul, 1.5!)
                g.DrawLine(penTot, m.Left, y, m.Right, y)
            End Using
            x = m.Left
            For i = 0 To _cols.Count - 1
                Dim rc As New RectangleF(x + 4, y, _cols(i).Ancho - 8, lineaH)
                g.DrawString(_totales(i), _fuenteBold, brAzul, rc, If(_cols(i).Numerica, fStrNum, fStr))
                x += _cols(i).Ancho
            Next
            y += lineaH
        End If

        DibujarPie(g, m, fPie, cGris)
        ' Ends the document after the last row, and the totals if any, have been placed.
        e.HasMorePages = False
        Finally
            fTitulo.Dispose() : fSub.Dispose() : fChico.Dispose() : fPie.Dispose()
            fStr.Dispose() : fStrNum.Dispose()
            brAzul.Dispose() : brGris.Dispose() : brZebra.Dispose() : penLinea.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The footer is anchored to the bottom margin, whatever height the table reached on the page.
    ''' </summary>
    Private Sub DibujarPie(g As Graphics, m As Rectangle, fPie As Font, cGris As Color)
        Dim yP = m.Bottom - 16
        Using penPie As New Pen(Color.FromArgb(203, 213, 225))
            g.DrawLine(penPie, m.Left, yP - 3, m.Right, yP - 3)
        End Using
        Dim fL As New StringFormat() With {.Alignment = StringAlignment.Near}
        Dim fR As New StringFormat() With {.Alignment = StringAlignment.Far}
        Dim brPie As New SolidBrush(cGris)
        g.DrawString(_empresa & "  ·  " & _titulo, fPie, brPie, New RectangleF(m.Left, yP, m.Width * 0.7!, 16), fL)
        ' Math.Max keeps the footer from showing a page number above the total when the first-page
        ' estimate came out low.
        g.DrawString("Página " & _pagina & " de " & Math.Max(_pagina, _totalPaginas), fPie, brPie, New RectangleF(m.Left, yP, m.Width, 16), fR)
        fL.Dispose() : fR.Dispose() : brPie.Dispose()
    End Sub

#End Region

End Class
