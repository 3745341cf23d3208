' Builds the one-line totals text shown under the reports, filters the main form's grids by search
' text and active state, and shows a read-only explanation dialog. ActualizarResumenInformes reads
' the report DataTable and picks the aggregation by report type. RefiltrarGrilla rebuilds a grid's
' RowFilter from its search box and state combo, then refreshes that grid's count label and, for
' the sales grid, the KPI cards. The grids, search boxes, combos, labels and entity names are
' looked up by the same grid name in the form's dictionaries, so a grid is only filtered on the
' parts it has registered.
Imports System.Windows.Forms
Imports System.IO '  Para crear y leer archivos
Imports System.Data.SQLite
Imports System.Data.Common
Imports System.Collections.Generic

Partial Public Class frmPrincipal
    Inherits Form

    ''' <summary>
    ''' Writes the summary into lblInformeTotales from the rows of dt, choosing columns by tipo.
    ''' Each branch indexes its columns directly, so a table missing one (for example "Costo" in
    ''' "Ventas") throws, and the Catch at the end shows only the row count.
    ''' </summary>
    Private Sub ActualizarResumenInformes(dt As DataTable, tipo As String)
        ' An empty or missing table shows a greyed message and skips all sums; otherwise the text
        ' colour goes back to the dark tone.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            lblInformeTotales.Text = "  Sin resultados para los filtros seleccionados"
            lblInformeTotales.ForeColor = Color.FromArgb(148, 163, 184)
            Return
        End If
        lblInformeTotales.ForeColor = Color.FromArgb(30, 41, 59)
        Try
            Select Case tipo
                Case "Ventas"
                    ' Calcula y escribe el resumen
                    ' dentro de ActualizarResumenInformes("Ventas")
                    Dim cVentas As Integer = 0, cNotas As Integer = 0
                    Dim sumVentas As Decimal = 0, sumNotas As Decimal = 0, sumCosto As Decimal = 0

                    ' A row counts as a credit note if its Estado is "Devolución" (any case) or
                    ' its Total is negative; a table without Estado relies on the sign alone.
                    ' Example: totals 100, 50 and -30 (Devolución) with costs summing 80 give 2
                    ' ventas for 150, 1 nota for -30, neto 120 and margin 40.
                    Dim tieneColEstado As Boolean = dt.Columns.Contains("Estado")
                    For Each row As DataRow In dt.Rows
                        Dim tot As Decimal = If(IsDBNull(row("Total")), 0D, Convert.ToDecimal(row("Total")))
                        If (tieneColEstado AndAlso String.Equals(Convert.ToString(row("Estado")), "Devolución", StringComparison.OrdinalIgnoreCase)) _
           OrElse tot < 0 Then
                            cNotas += 1 : sumNotas += tot
                        Else
                            cVentas += 1 : sumVentas += tot
                        End If
                        ' Cost is summed over every row, credit notes included.
                        If Not IsDBNull(row("Costo")) Then sumCosto += Convert.ToDecimal(row("Costo"))
                    Next

                    Dim totalNeto As Decimal = sumVentas + sumNotas  ' sumNotas es negativo

                    ' The long layout with separate sold, credit-note and net figures appears only
                    ' when at least one note was counted.
                    If cNotas > 0 Then
                        lblInformeTotales.Text =
        $"  {cVentas} ventas  ·  {cNotas} nota(s) de crédito     |     " &
        $"Vendido: ${sumVentas:N2}     |     " &
        $"Notas de crédito: -${Math.Abs(sumNotas):N2}     |     " &
        $"Total neto: ${totalNeto:N2}     |     " &
        $"Costo: ${sumCosto:N2}     |     " &
        $"Margen bruto: ${(totalNeto - sumCosto):N2}"
                    Else
                        lblInformeTotales.Text =
        $"  {cVentas} ventas     |     " &
        $"Total: ${totalNeto:N2}     |     " &
        $"Costo: ${sumCosto:N2}     |     " &
        $"Margen bruto: ${(totalNeto - sumCosto):N2}"
                    End If
                ' Here each row is one product, so the row count is the product count and totals
                ' come from the "Total vendido" and "Margen" columns.
                Case "Producto"
                    Dim cantProductos As Integer = dt.Rows.Count
                    Dim sumTotal As Decimal = 0
                    Dim sumMargen As Decimal = 0
                    For Each row As DataRow In dt.Rows
                        If Not IsDBNull(row("Total vendido")) Then sumTotal += Convert.ToDecimal(row("Total vendido"))
                        If Not IsDBNull(row("Margen")) Then sumMargen += Convert.ToDecimal(row("Margen"))
                    Next
                    lblInformeTotales.Text = $"  {cantProductos} productos     |     Total vendido: ${sumTotal:N2}     |     Margen bruto: ${sumMargen:N2}"
                ' These three grouped reports share one layout and differ only in the plural noun,
                ' which falls back to "rubros" for "Rubro".
                Case "Rubro", "Proveedor", "TipoServicio"
                    Dim numFilas As Integer = dt.Rows.Count
                    Dim sumTotal As Decimal = 0
                    Dim sumMargen As Decimal = 0
                    For Each row As DataRow In dt.Rows
                        If Not IsDBNull(row("Total vendido")) Then sumTotal += Convert.ToDecimal(row("Total vendido"))
                        If Not IsDBNull(row("Margen")) Then sumMargen += Convert.ToDecimal(row("Margen"))
                    Next
                    Dim plural As String = If(tipo = "Proveedor", "proveedores", If(tipo = "TipoServicio", "tipos de servicio", "rubros"))
                    lblInformeTotales.Text = $"  {numFilas} {plural}     |     Total vendido: ${sumTotal:N2}     |     Margen bruto: ${sumMargen:N2}"
                Case "Cliente"
                    Dim numFilas As Integer = dt.Rows.Count
                    Dim sumTotal As Decimal = 0
                    For Each row As DataRow In dt.Rows
                        If Not IsDBNull(row("Total comprado")) Then sumTotal += Convert.ToDecimal(row("Total comprado"))
                    Next
                    lblInformeTotales.Text = $"  {numFilas} clientes     |     Total comprado: ${sumTotal:N2}"
                ' Totals and margin are read only if the column exists, so a grouping without
                ' "Margen" shows a margin of 0 instead of failing.
                Case "FormaPago", "Vendedor", "Dia", "Mes"
                    Dim numEntradas As Integer = dt.Rows.Count
                    Dim sumTotal As Decimal = 0
                    Dim sumMargen As Decimal = 0
                    For Each row As DataRow In dt.Rows
                        If dt.Columns.Contains("Total") AndAlso Not IsDBNull(row("Total")) Then
                            sumTotal += Convert.ToDecimal(row("Total"))
                        End If
                        If dt.Columns.Contains("Margen") AndAlso Not IsDBNull(row("Margen")) Then
                            sumMargen += Convert.ToDecimal(row("Margen"))
                        End If
                    Next
                    Dim etiquetaPlural As String = "registros"
                    Select Case tipo
                        Case "FormaPago" : etiquetaPlural = "formas de pago"
                        Case "Vendedor" : etiquetaPlural = "vendedores"
                        Case "Dia" : etiquetaPlural = "días"
                        Case "Mes" : etiquetaPlural = "meses"
                    End Select
                    Dim sumNotas As Decimal = 0
                    ' Credit notes are summed from their own column. "Vendido" is shown as Total
                    ' minus the notes and "Total neto" as Total itself. Example: Total 500 with
                    ' notes summing -50 shows Vendido 550, notes -$50 and neto 500.
                    If dt.Columns.Contains("N. crédito") Then
                        For Each r As DataRow In dt.Rows
                            If Not IsDBNull(r("N. crédito")) Then sumNotas += Convert.ToDecimal(r("N. crédito"))
                        Next
                    End If
                    If sumNotas <> 0 Then
                        ' When a "Gastos" column exists, its column sum from DataTable.Compute is
                        ' shown and subtracted from Total.
                        lblInformeTotales.Text = $"  {numEntradas} {etiquetaPlural}     |     Vendido: ${(sumTotal - sumNotas):N2}     |     Notas de crédito: -${Math.Abs(sumNotas):N2}     |     Total neto: ${sumTotal:N2}" _
                             & If(dt.Columns.Contains("Gastos"), "     |     Gastos: -$" & Convert.ToDecimal(dt.Compute("SUM(Gastos)", "")).ToString("N2") & "     |     TOTAL − GASTOS: $" & (sumTotal - Convert.ToDecimal(dt.Compute("SUM(Gastos)", ""))).ToString("N2"), "") _
                             & $"     |     Margen bruto: ${sumMargen:N2}"
                    Else
                        lblInformeTotales.Text = $"  {numEntradas} {etiquetaPlural}     |     Total: ${sumTotal:N2}" _
                           & If(dt.Columns.Contains("Gastos"), "     |     Gastos: -$" & Convert.ToDecimal(dt.Compute("SUM(Gastos)", "")).ToString("N2") & "     |     TOTAL − GASTOS: $" & (sumTotal - Convert.ToDecimal(dt.Compute("SUM(Gastos)", ""))).ToString("N2"), "") _
                           & $"     |     Margen bruto: ${sumMargen:N2}"
                    End If

                ' Any other tipo is treated as a line-item report: rows are lines, and distinct
                ' VentaId values count the sales.
                Case Else

                    Dim numLineas As Integer = dt.Rows.Count

                    ' VentaId values are stored as boxed objects, so equal ids of the same type
                    ' collapse into one entry.
                    Dim ventasUnicas As New HashSet(Of Object)
                    Dim sumItems As Decimal = 0
                    For Each row As DataRow In dt.Rows
                        ventasUnicas.Add(row("VentaId"))
                        ' Line totals come from "Total línea" when present, else from "Subtotal".
                        Dim colTotalItems As String = If(dt.Columns.Contains("Total línea"), "Total línea", "Subtotal")
                        If Not IsDBNull(row(colTotalItems)) Then sumItems += Convert.ToDecimal(row(colTotalItems))
                    Next
                    lblInformeTotales.Text = $"  {numLineas} lineas  /  {ventasUnicas.Count} ventas     |     Total items: ${sumItems:N2}"
            End Select
        Catch
            ' Any failure in the branches above leaves at least the record count visible.
            lblInformeTotales.Text = $"  {dt.Rows.Count} registros"
        End Try
    End Sub
    ''' <summary>
    ''' Delegates to RefiltrarGrilla, which reads the search text from the grid's own search box.
    ''' </summary>
    Private Sub FiltrarGrillaTexto(nombre As String, texto As String)
        RefiltrarGrilla(nombre)
    End Sub
    ''' <summary>
    ''' Returns True for exactly the 13 entity names listed and False for any other name.
    ''' </summary>
    Private Function EntidadTieneEstado(entidad As String) As Boolean
        Select Case entidad
            Case "Clientes", "Mascotas", "Categorias", "Proveedores", "Sucursales", "ListasPrecios", "Acuerdos",
                 "FormasPago", "Servicios", "TiposServicio", "Usuarios", "Roles", "Productos"
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Picks the grid's state column, with "Activo" taking precedence over "Activa". An empty
    ''' result tells the caller to skip the state filter.
    ''' </summary>
    Private Function ColumnaEstadoDe(tabla As DataTable) As String
        If tabla.Columns.Contains("Activo") Then Return "Activo"
        If tabla.Columns.Contains("Activa") Then Return "Activa"
        Return ""
    End Function

    ''' <summary>
    ''' Rebuilds the grid's whole RowFilter on each call, so previous text or state conditions never
    ''' accumulate. Grids not registered in grillas, or bound to something other than a DataTable or
    ''' DataView, are left untouched.
    ''' </summary>
    Private Sub RefiltrarGrilla(nombre As String)
        If Not grillas.ContainsKey(nombre) Then Exit Sub
        Dim grilla = grillas(nombre)

        ' Obtener el DataTable actualmente cargado
        Dim dt As DataTable = Nothing
        If TypeOf grilla.DataSource Is DataTable Then
            dt = CType(grilla.DataSource, DataTable)
        ElseIf TypeOf grilla.DataSource Is DataView Then
            dt = CType(grilla.DataSource, DataView).Table
        End If
        If dt Is Nothing Then Exit Sub

        Dim condiciones As New List(Of String)

        ' Texto de búsqueda
        If txtBuscarGrilla.ContainsKey(nombre) Then
            ' The text comes from BuscadorPalabras.TextoBusqueda and is trimmed; an empty result
            ' adds no text condition.
            Dim texto As String = BuscadorPalabras.TextoBusqueda(txtBuscarGrilla(nombre)).Trim()
            ' Tables with a "Descripcion producto" column are searched only in that column,
            ' "Proveedor" and "Codigo". Other tables are searched in every string column except
            ' those BuscadorPalabras marks as state columns.
            Dim tieneDescProducto As Boolean = dt.Columns.Contains("Descripcion producto")
            If texto <> "" Then
                Dim condTexto As New List(Of String)
                For Each col As DataColumn In dt.Columns
                    If col.DataType Is GetType(String) AndAlso
                       Not BuscadorPalabras.EsColumnaDeEstado(col.ColumnName) Then
                        If tieneDescProducto AndAlso
                           (col.ColumnName = "Descripcion producto" OrElse col.ColumnName = "Proveedor" OrElse col.ColumnName = "Codigo") Then
                            condTexto.Add(BuscadorPalabras.FiltroLike(col.ColumnName, texto))
                        ElseIf Not tieneDescProducto Then
                            condTexto.Add(BuscadorPalabras.FiltroLike(col.ColumnName, texto))
                        End If
                    End If
                Next
                If condTexto.Count > 0 Then
                    ' Column matches are ORed inside parentheses so that they combine correctly
                    ' with the AND of the state condition.
                    condiciones.Add("(" & String.Join(" OR ", condTexto) & ")")
                End If
            End If
            ' Product tables are reordered on every refilter, even with empty text, with active
            ' rows first and then by description.
            If tieneDescProducto Then
                OrdenarPorComienzo(grilla, dt, "Descripcion producto", texto, "[Activo] DESC, [Descripcion producto] ASC")
            End If
        End If

        ' Filtro de estado: solo si la grilla tiene esa columna y el combo está fijado a
        ' "Activos"/"Inactivos". En "Todos" no se filtra.
        If cboEstadoGrilla.ContainsKey(nombre) Then
            Dim colEstado As String = ColumnaEstadoDe(dt)
            Dim idxEstado As Integer = cboEstadoGrilla(nombre).SelectedIndex
            ' The literal matches the column type: 'Sí'/'No' for text, true/false for Boolean, and
            ' 1/0 for anything else.
            If colEstado <> "" AndAlso (idxEstado = 0 OrElse idxEstado = 1) Then
                Dim tipoCol As Type = dt.Columns(colEstado).DataType
                Dim valorActivo As String
                If tipoCol Is GetType(String) Then
                    valorActivo = If(idxEstado = 0, "'Sí'", "'No'")
                ElseIf tipoCol Is GetType(Boolean) Then
                    valorActivo = If(idxEstado = 0, "true", "false")
                Else
                    valorActivo = If(idxEstado = 0, "1", "0")
                End If
                condiciones.Add("[" & colEstado & "] = " & valorActivo)
            End If
        End If

        Try
            ' With no conditions the joined string is empty, which clears the filter. An
            ' expression the DataView rejects is swallowed so the grid stays usable.
            dt.DefaultView.RowFilter = String.Join(" AND ", condiciones)
        Catch
        End Try

        ' Actualizar etiqueta de conteo
        If lblConteoProductos.ContainsKey(nombre) Then
            Try
                ' The count comes from the filtered DefaultView, so it reflects the rows now
                ' visible. It says "proveedor(es)" for the Proveedores grid and "producto(s)" for
                ' any other.
                Dim n As Integer = dt.DefaultView.Count
                Dim esProveedores As Boolean = entidades.ContainsKey(nombre) AndAlso entidades(nombre) = "Proveedores"
                lblConteoProductos(nombre).Text = "  " & n.ToString("N0") & If(esProveedores, If(n = 1, " proveedor", " proveedores"), If(n = 1, " producto", " productos"))
            Catch
            End Try
        End If

        ' Si es la grilla de Ventas, actualizar las tarjetas de resumen con el conteo filtrado
        If entidades.ContainsKey(nombre) AndAlso entidades(nombre) = "Ventas" Then
            ' The table is passed whole; its DefaultView now carries the filter just applied.
            ActualizarKpisVentas(dt)
        End If
    End Sub
    ' -----------------------------------------------------------------------------------------
    ' Explicación_Modal
    ' -----------------------------------------------------------------------------------------
    ' Muestra un modal de sólo lectura con el texto explicativo. Se arma una sola vez con un
    ' RichTextBox y secciones de títulos en negrita seguidas de los renglones con viñeta.
    Private Sub MostrarExplicacion(tituloVentana As String, titulo As String, secciones As List(Of KeyValuePair(Of String, List(Of String))))

        ' These fonts belong to this method and are disposed only after the dialog has closed and
        ' taken its controls with it.
        Dim fBase As New Font("Segoe UI", 10.5F)
        Dim txt As New RichTextBox() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .BorderStyle = BorderStyle.None,
            .BackColor = Color.White,
            .Font = fBase,
            .DetectUrls = False
        }

        Dim fTitulo As New Font("Segoe UI Semibold", 15, FontStyle.Bold)
        Dim fSeccion As New Font("Segoe UI Semibold", 11.5F, FontStyle.Bold)
        Dim fCuerpo As New Font("Segoe UI", 10.5F)

        ' Moves the caret to the end with an empty selection so the font and colour apply only to
        ' the text being appended.
        Dim add = Sub(texto As String, fuente As Font, color As Color)
                      txt.SelectionStart = txt.TextLength
                      txt.SelectionLength = 0
                      txt.SelectionFont = fuente
                      txt.SelectionColor = color
                      txt.AppendText(texto)
                  End Sub

        ' The title comes first, then each section key as a blue bold heading followed by its
        ' lines as bulleted body text.
        add(titulo & vbLf, fTitulo, Color.FromArgb(8, 37, 67))
        For Each sec As KeyValuePair(Of String, List(Of String)) In secciones
            add(vbLf & sec.Key & vbLf, fSeccion, Color.FromArgb(0, 105, 160))
            For Each renglon In sec.Value
                add("   •  " & renglon & vbLf, fCuerpo, Color.FromArgb(30, 41, 59))
            Next
        Next
        ' Resets the caret to the start so the dialog opens scrolled to the top.
        txt.SelectionStart = 0
        txt.SelectionLength = 0

        Using modal As New Form With {
            .Text = tituloVentana,
            .ShowIcon = False,
            .StartPosition = FormStartPosition.CenterParent,
            .Size = New Size(760, 600),
            .MinimizeBox = False,
            .BackColor = Color.White
        }
            Dim panelContenido As New Panel With {
                .Dock = DockStyle.Fill,
                .Padding = New Padding(22, 16, 16, 8),
                .BackColor = Color.White
            }
            ' The Fill panel is added before the bottom bar, so the bar is docked first and the
            ' text takes the remaining space.
            panelContenido.Controls.Add(txt)
            Dim panelBotones As New FlowLayoutPanel With {
                .Dock = DockStyle.Bottom,
                .Height = 50,
                .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(10, 8, 10, 8),
                .BackColor = Color.FromArgb(241, 245, 249)
            }
            ' In the right-to-left flow the first button added, Cerrar, ends up rightmost.
            Dim btnCerrar As New Button With {.Text = "Cerrar", .Width = 100, .Height = 32, .FlatStyle = FlatStyle.Flat}
            Dim btnCopiar As New Button With {.Text = "Copiar", .Width = 100, .Height = 32, .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(0, 120, 190), .ForeColor = Color.White}
            btnCopiar.FlatAppearance.BorderSize = 0
            AddHandler btnCerrar.Click, AddressOf modal.Close
            ' Copies a plain-text version with CRLF breaks and "-" bullets, built from the same
            ' title and sections, not the formatted RTF.
            AddHandler btnCopiar.Click, Sub()
                                            Clipboard.SetText(titulo & vbCrLf & vbCrLf &
                                                    String.Join(vbCrLf & vbCrLf, secciones.Select(
                                                        Function(s) s.Key & vbCrLf &
                                                                   String.Join(vbCrLf, s.Value.Select(Function(r) "   " & "-" & " " & r)))))
                                        End Sub
            panelBotones.Controls.Add(btnCerrar)
            panelBotones.Controls.Add(btnCopiar)

            modal.Controls.Add(panelContenido)
            modal.Controls.Add(panelBotones)
            ' Escape closes the dialog through the Cerrar button.
            modal.CancelButton = btnCerrar

            ' Modal to this form; the Using block disposes the dialog and its controls when it
            ' closes.
            modal.ShowDialog(Me)
        End Using
        fBase.Dispose()
        fTitulo.Dispose()
        fSeccion.Dispose()
        fCuerpo.Dispose()
    End Sub

End Class
