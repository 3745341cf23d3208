' Imports a supplier's price list from an .xlsx file: it unzips the workbook itself, turns each
' sheet into rows of cell values, and lets the user pick supplier, default rubro, sheet and column
' mapping. Previsualizar turns the chosen sheet's rows into ItemImportacion objects and shows them
' in an editable grid bound to the vista table. It uses the column mapping when description and
' cost columns are set, and otherwise one of several fixed layouts detected from the sheet. Each
' item is matched against the supplier's existing products to mark it for update or creation.
' AplicarClick then walks the grid rows, creating or updating products and categories and adding
' stock to the first active branch. State is shared through hojas, vista, filaEncabezadoMapeo,
' cargandoArchivo and pasoImportacion, so a file must be loaded and previewed before applying.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Public Class frmImportarListaProveedor

    ''' <summary>
    ''' One detected list row, carried from the layout readers through formula, rubro and
    ''' existing-product completion into a row of vista. EsModeloProveedor marks items read by
    ''' mapping or from the model layout, whose cost is kept as read and skips the supplier formula.
    ''' ProductoId 0 means no matching product was found.
    ''' </summary>
    Private Class ItemImportacion
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property Raza As String
        Public Property Peso As Decimal
        Public Property Rubro As String
        Public Property Unidad As String
        Public Property Costo As Decimal
        Public Property PrecioVenta As Decimal
        Public Property SumarStock As Integer
        Public Property Estado As String
        Public Property ProductoId As Integer
        Public Property Observacion As String
        Public Property EsModeloProveedor As Boolean
    End Class

    ''' <summary>
    ''' Sheet name to rows, each row a list of cell values where index 0 is column A. Every row of a
    ''' sheet is padded to the same width by LeerSheet, and blank sheet rows are not present.
    ''' </summary>
    Private hojas As Dictionary(Of String, List(Of List(Of Object)))
    ''' <summary>
    ''' Grid data source built by Previsualizar; AplicarClick reads the user's edits back from it by
    ''' column name.
    ''' </summary>
    Private vista As DataTable
    ''' <summary>
    ''' Index into the selected sheet's row list, not a sheet row number; -1 when no header row was
    ''' found. With a complete mapping, rows up to and including this index are skipped as header.
    ''' </summary>
    Private filaEncabezadoMapeo As Integer = -1
    ''' <summary>
    ''' True while a file is being loaded, so that sheet and mapping combo events do not start
    ''' previews before the mapping is ready.
    ''' </summary>
    Private cargandoArchivo As Boolean = False
    ''' <summary>
    ''' Label of the current step, added to error messages by MensajeErrorImportacion; an empty
    ''' value means no step is in progress.
    ''' </summary>
    Private pasoImportacion As String = ""
    ''' <summary>
    ''' Next numeric code to try for new products, reseeded from the database on each apply.
    ''' </summary>
    Private _proximoCodigo As Integer = 1

    ''' <summary>
    ''' Any failure while building controls or loading suppliers and rubros is rethrown with the
    ''' step that was running, so the caller sees where opening failed.
    ''' </summary>
    Public Sub New()
        Try
            pasoImportacion = "Inicializando formulario"
            Text = "Importar lista de proveedor"
            ShowIcon = False
            ClientSize = New Size(1120, 640)
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            BackColor = Color.FromArgb(248, 250, 252)
            Font = New Font("Segoe UI", 9.0F)

            pasoImportacion = "Construyendo controles"
            Construir()
            pasoImportacion = "Cargando proveedores"
            CargarProveedores()
            pasoImportacion = "Cargando rubros"
            CargarRubros()
            pasoImportacion = ""
        Catch ex As Exception
            Throw New InvalidOperationException(MensajeErrorImportacion("No se pudo abrir el importador", ex), ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the whole layout in code: the top grid of labels and combos, the mapping strip, the
    ''' preview grid, and the bottom bars. Controls added later dock first, so the header is added
    ''' last to sit on top and the grid is added first to take the remaining space.
    ''' </summary>
    Private Sub Construir()
        Dim header As New Panel With {.Dock = DockStyle.Top, .Height = 58, .BackColor = Color.FromArgb(8, 37, 67), .Padding = New Padding(18, 8, 18, 8)}
        header.Controls.Add(New Label With {.Text = "Importar lista de proveedor", .Dock = DockStyle.Fill, .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 16.0F, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft})

        Dim panelSuperior As New TableLayoutPanel With {.Dock = DockStyle.Top, .Height = 280, .ColumnCount = 4, .RowCount = 6, .Padding = New Padding(18, 14, 18, 8), .BackColor = Color.FromArgb(248, 250, 252)}
        panelSuperior.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        panelSuperior.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        panelSuperior.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 96))
        panelSuperior.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 140))
        panelSuperior.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        panelSuperior.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        panelSuperior.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        panelSuperior.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        panelSuperior.RowStyles.Add(New RowStyle(SizeType.Absolute, 74))
        panelSuperior.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))

        cboProveedor = New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        cboRubro = New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        txtArchivo = New TextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
        cboHoja = New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        ' All mapping combos share one style; cboMapCodigo gets no visible slot below, but
        ' CargarMapeoColumnas still auto-selects its column.
        cboMapCodigo = CrearComboMapeo()
        cboMapDescripcion = CrearComboMapeo()
        cboMapRaza = CrearComboMapeo()
        cboMapPeso = CrearComboMapeo()
        cboMapRubro = CrearComboMapeo()
        cboMapCosto = CrearComboMapeo()
        cboMapStock = CrearComboMapeo()

        Dim btnArchivo As New Button With {.Text = "Archivo...", .Dock = DockStyle.Fill}
        Dim btnPrevisualizar As New Button With {.Text = "Previsualizar", .Dock = DockStyle.Fill, .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        Dim btnModelo As New Button With {.Text = "Bajar modelo", .Dock = DockStyle.Fill, .BackColor = Color.FromArgb(88, 145, 70), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnArchivo.Click, AddressOf BuscarArchivoClick
        AddHandler btnPrevisualizar.Click, AddressOf PrevisualizarClick
        AddHandler btnModelo.Click, AddressOf DescargarModeloClick
        AddHandler cboMapCodigo.SelectedIndexChanged, AddressOf MapeoManualCambiado
        AddHandler cboMapDescripcion.SelectedIndexChanged, AddressOf MapeoManualCambiado
        AddHandler cboMapRaza.SelectedIndexChanged, AddressOf MapeoManualCambiado
        AddHandler cboMapPeso.SelectedIndexChanged, AddressOf MapeoManualCambiado
        AddHandler cboMapRubro.SelectedIndexChanged, AddressOf MapeoManualCambiado
        AddHandler cboMapCosto.SelectedIndexChanged, AddressOf MapeoManualCambiado
        AddHandler cboMapStock.SelectedIndexChanged, AddressOf MapeoManualCambiado
        ' Changing sheet rebuilds the mapping from that sheet's header and previews again, except
        ' while BuscarArchivoClick is filling the sheet list.
        AddHandler cboHoja.SelectedIndexChanged, Sub()
                                                     If Not cargandoArchivo AndAlso cboHoja IsNot Nothing AndAlso cboHoja.SelectedItem IsNot Nothing AndAlso hojas IsNot Nothing Then
                                                         CargarMapeoColumnas()
                                                         Previsualizar()
                                                     End If
                                                 End Sub

        panelSuperior.Controls.Add(Etiqueta("Proveedor"), 0, 0)
        panelSuperior.Controls.Add(cboProveedor, 1, 0)
        panelSuperior.Controls.Add(btnModelo, 2, 0)
        panelSuperior.SetColumnSpan(btnModelo, 2)
        panelSuperior.Controls.Add(Etiqueta("Rubro"), 0, 1)
        panelSuperior.Controls.Add(cboRubro, 1, 1)
        panelSuperior.SetColumnSpan(cboRubro, 3)
        panelSuperior.Controls.Add(Etiqueta("Archivo"), 0, 2)
        panelSuperior.Controls.Add(txtArchivo, 1, 2)
        panelSuperior.Controls.Add(btnArchivo, 2, 2)
        panelSuperior.Controls.Add(btnPrevisualizar, 3, 2)
        panelSuperior.Controls.Add(Etiqueta("Hoja"), 0, 3)
        panelSuperior.Controls.Add(cboHoja, 1, 3)
        panelSuperior.SetColumnSpan(cboHoja, 3)
        panelSuperior.Controls.Add(Etiqueta("Campos"), 0, 4)
        ' Six equal columns, each with a title label above its combo.
        Dim mapeoPanel As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 6, .RowCount = 2, .Padding = New Padding(0), .Margin = New Padding(0)}
        For i As Integer = 0 To 5
            mapeoPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 16.66F))
        Next
        mapeoPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        mapeoPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        AgregarMapeoVisible(mapeoPanel, 0, "Producto", cboMapDescripcion)
        AgregarMapeoVisible(mapeoPanel, 1, "Raza", cboMapRaza)
        AgregarMapeoVisible(mapeoPanel, 2, "Peso", cboMapPeso)
        AgregarMapeoVisible(mapeoPanel, 3, "Rubro", cboMapRubro)
        AgregarMapeoVisible(mapeoPanel, 4, "Costo s/IVA", cboMapCosto)
        AgregarMapeoVisible(mapeoPanel, 5, "Stock", cboMapStock)
        panelSuperior.Controls.Add(mapeoPanel, 1, 4)
        panelSuperior.SetColumnSpan(mapeoPanel, 3)
        panelSuperior.Controls.Add(New Label With {.Text = "Ajustá los campos si el archivo del proveedor viene con otros nombres. Después tocá Previsualizar.", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(80, 95, 110)}, 1, 5)
        ' The hint label was added with its own position, so it is fetched back from that cell to
        ' span the remaining three columns.
        panelSuperior.SetColumnSpan(panelSuperior.GetControlFromPosition(1, 5), 3)

        grilla = New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = Color.White,
            .BorderStyle = BorderStyle.None
        }

        Dim panelBotones As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 58, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(18, 10, 18, 10), .BackColor = Color.FromArgb(245, 248, 250)}
        btnAplicar = New Button With {.Text = "Aplicar lista", .Width = 128, .Height = 34, .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Enabled = False}
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Width = 118, .Height = 34, .FlatStyle = FlatStyle.Flat}
        AddHandler btnAplicar.Click, AddressOf AplicarClick
        ' Setting DialogResult on a modal form closes it, so Close needs no extra handler.
        AddHandler btnCerrar.Click, Sub() DialogResult = DialogResult.Cancel
        panelBotones.Controls.Add(btnAplicar)
        panelBotones.Controls.Add(btnCerrar)
        lblResumen = New Label With {.Dock = DockStyle.Bottom, .Height = 28, .Padding = New Padding(18, 4, 18, 4), .ForeColor = Color.FromArgb(20, 45, 75), .BackColor = Color.White}
        Dim stockAllPanel As New Panel With {.Dock = DockStyle.Bottom, .Height = 42, .BackColor = Color.White, .Padding = New Padding(18, 6, 18, 6)}
        Dim stockAllLabel As New Label With {.Text = "Stock para todos:", .AutoSize = True, .Location = New Point(18, 13), .ForeColor = Color.FromArgb(20, 45, 75)}
        ' The range caps the stock value at 1,000,000, which keeps the later conversion to Integer
        ' in range.
        numStockTodos = New NumericUpDown With {.Location = New Point(140, 9), .Width = 90, .Minimum = 0, .Maximum = 1000000, .Value = 0}
        Dim btnStockTodos As New Button With {.Text = "Aplicar a todos", .Location = New Point(244, 8), .Width = 140, .Height = 28, .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
        AddHandler btnStockTodos.Click, AddressOf AplicarStockTodos
        stockAllPanel.Controls.Add(stockAllLabel)
        stockAllPanel.Controls.Add(numStockTodos)
        stockAllPanel.Controls.Add(btnStockTodos)

        Controls.Add(grilla)
        Controls.Add(stockAllPanel)
        Controls.Add(lblResumen)
        Controls.Add(panelBotones)
        Controls.Add(panelSuperior)
        Controls.Add(header)
    End Sub

    ''' <summary>
    ''' Overwrites SumarStock on every preview row, checked or not; the grid is refreshed because
    ''' the rows were changed behind its binding.
    ''' </summary>
    Private Sub AplicarStockTodos(sender As Object, e As EventArgs)
        If vista Is Nothing OrElse vista.Rows.Count = 0 Then
            MessageBox.Show("Primero previsualizá la lista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim valor As Integer = Convert.ToInt32(numStockTodos.Value)
        For Each row As DataRow In vista.Rows
            row("SumarStock") = valor
        Next
        If grilla IsNot Nothing Then grilla.Refresh()
    End Sub

    Private Function Etiqueta(titulo As String) As Label
        Return New Label With {.Text = titulo, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(20, 45, 75)}
    End Function

    ''' <summary>
    ''' A right margin keeps adjacent mapping combos from touching.
    ''' </summary>
    Private Function CrearComboMapeo() As ComboBox
        Return New ComboBox With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList, .Margin = New Padding(0, 0, 8, 0)}
    End Function

    ''' <summary>
    ''' Places the title in row 0 and the combo in row 1 of the given column.
    ''' </summary>
    Private Sub AgregarMapeoVisible(panel As TableLayoutPanel, columna As Integer, titulo As String, combo As ComboBox)
        panel.Controls.Add(New Label With {
            .Text = titulo,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(20, 45, 75),
            .Margin = New Padding(0, 0, 8, 0)
        }, columna, 0)
        panel.Controls.Add(combo, columna, 1)
    End Sub

    ''' <summary>
    ''' Preview only runs once a file is loaded and a sheet chosen, and not while the mapping is
    ''' being rebuilt during a file load.
    ''' </summary>
    Private Sub MapeoManualCambiado(sender As Object, e As EventArgs)
        If cargandoArchivo OrElse hojas Is Nothing OrElse cboHoja Is Nothing OrElse cboHoja.SelectedItem Is Nothing Then Return
        Previsualizar()
    End Sub

    ''' <summary>
    ''' Writes the template workbook; a failure is shown as a message and nothing else changes.
    ''' </summary>
    Private Sub DescargarModeloClick(sender As Object, e As EventArgs)
        Using dlg As New SaveFileDialog()
            dlg.Title = "Bajar modelo de lista de proveedor"
            dlg.Filter = "Excel (*.xlsx)|*.xlsx"
            dlg.FileName = "Modelo_lista_proveedor.xlsx"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                CrearModeloXlsx(dlg.FileName)
                MessageBox.Show("Modelo generado correctamente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show("No se pudo generar el modelo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Only active suppliers, bound by Id; the columns are created when missing so the binding
    ''' works even on an empty result.
    ''' </summary>
    Private Sub CargarProveedores()
        Dim dt = BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Proveedores WHERE Activo=1 ORDER BY Nombre")
        If dt Is Nothing Then dt = New DataTable()
        If Not dt.Columns.Contains("Id") Then dt.Columns.Add("Id", GetType(Integer))
        If Not dt.Columns.Contains("Texto") Then dt.Columns.Add("Texto", GetType(String))
        cboProveedor.DataSource = dt
        cboProveedor.ValueMember = "Id"
        cboProveedor.DisplayMember = "Texto"
    End Sub

    ''' <summary>
    ''' A blank first row with a DBNull Id is inserted so the default selection means "no default
    ''' rubro"; RubroSeleccionadoTexto returns "" for it.
    ''' </summary>
    Private Sub CargarRubros()
        Dim dt = BaseDatos.ObtenerTabla("SELECT Id, Nombre AS Texto FROM Categorias WHERE Activa=1 ORDER BY Nombre")
        If dt Is Nothing Then dt = New DataTable()
        If Not dt.Columns.Contains("Id") Then dt.Columns.Add("Id", GetType(Integer))
        If Not dt.Columns.Contains("Texto") Then dt.Columns.Add("Texto", GetType(String))
        Dim vacio As DataRow = dt.NewRow()
        vacio("Id") = DBNull.Value
        vacio("Texto") = ""
        dt.Rows.InsertAt(vacio, 0)
        cboRubro.DataSource = dt
        cboRubro.ValueMember = "Id"
        cboRubro.DisplayMember = "Texto"
    End Sub

    ''' <summary>
    ''' Reads the workbook, fills the sheet list, builds the mapping and previews once.
    ''' cargandoArchivo stays true until the mapping is built, so selecting sheet 0 and binding the
    ''' mapping combos do not fire previews of their own.
    ''' </summary>
    Private Sub BuscarArchivoClick(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Title = "Seleccionar lista del proveedor"
            dlg.Filter = "Excel (*.xlsx)|*.xlsx"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                pasoImportacion = "Leyendo archivo Excel"
                cargandoArchivo = True
                txtArchivo.Text = dlg.FileName
                hojas = LeerXlsx(dlg.FileName)
                pasoImportacion = "Cargando hojas del Excel"
                cboHoja.Items.Clear()
                If hojas IsNot Nothing Then
                    For Each hoja As String In hojas.Keys
                        cboHoja.Items.Add(hoja)
                    Next
                End If
                ' A workbook with no readable sheets stops here; the Finally block still clears
                ' the load flag and step.
                If cboHoja.Items.Count > 0 Then
                    cboHoja.SelectedIndex = 0
                Else
                    MessageBox.Show("El archivo no tiene hojas legibles.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                pasoImportacion = "Detectando columnas"
                CargarMapeoColumnas()
                cargandoArchivo = False
                pasoImportacion = "Previsualizando archivo"
                Previsualizar()
            Catch ex As Exception
                cargandoArchivo = False
                MessageBox.Show(MensajeErrorImportacion("No se pudo leer el archivo", ex), Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                cargandoArchivo = False
                pasoImportacion = ""
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Without a chosen file the button acts as the file picker, which previews by itself.
    ''' </summary>
    Private Sub PrevisualizarClick(sender As Object, e As EventArgs)
        If txtArchivo.Text.Trim = "" Then
            BuscarArchivoClick(sender, e)
            Return
        End If
        Previsualizar()
    End Sub

    ''' <summary>
    ''' Builds the column list from the detected header row and gives each mapping combo its own
    ''' copy with a guessed selection. Row -1 with empty text is the "no column" choice; other
    ''' entries read as letter and title, e.g. "C - Costo".
    ''' </summary>
    Private Sub CargarMapeoColumnas()
        ' Keeps a step label set by the caller and only supplies one when none is set.
        pasoImportacion = If(pasoImportacion = "", "Detectando columnas", pasoImportacion)
        Dim rows = FilasHojaSeleccionada()
        If rows Is Nothing Then Return

        filaEncabezadoMapeo = DetectarFilaEncabezado(rows)
        Dim dt As New DataTable()
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Texto", GetType(String))
        ' Option -1 lets a field stay unmapped; IndiceMapeo then returns -1 and Celda returns
        ' Nothing for it.
        dt.Rows.Add(-1, "")

        If filaEncabezadoMapeo >= 0 Then
            Dim rowEncabezado = rows(filaEncabezadoMapeo)
            For i As Integer = 0 To rowEncabezado.Count - 1
                Dim titulo As String = Texto(Celda(rowEncabezado, i), "")
                If titulo = "" Then titulo = "Columna " & LetraColumna(i)
                dt.Rows.Add(i, LetraColumna(i) & " - " & titulo)
            Next
        End If

        ' Each combo gets its own table copy because combos bound to the same table share one
        ' binding position on the form and would all show the same selection.
        AsignarOpcionesMapeo(cboMapCodigo, dt.Copy(), "codigo|cod|sku|barra")
        AsignarOpcionesMapeo(cboMapDescripcion, dt.Copy(), "descripcion|producto|articulo|nombre")
        AsignarOpcionesMapeo(cboMapRaza, dt.Copy(), "raza|breed")
        AsignarOpcionesMapeo(cboMapPeso, dt.Copy(), "peso|kg|kilos|presentacion|presentación")
        AsignarOpcionesMapeo(cboMapRubro, dt.Copy(), "rubro|categoria")
        AsignarOpcionesMapeo(cboMapCosto, dt.Copy(), "costo sin iva|costo s/iva|lista s/iva|lista sin iva|costo bien|costo|precio costo")
        AsignarOpcionesMapeo(cboMapStock, dt.Copy(), "stock|cantidad|existencia|unidades")
    End Sub

    ''' <summary>
    ''' Scores each of the first 30 rows by header keywords and returns the best row that has at
    ''' least two non-blank cells and both a description and a cost keyword. Ties keep the earlier
    ''' row. Example: "Código", "Descripción", "Costo s/IVA" give 2 + 4 + 4 = 10.
    ''' </summary>
    Private Function DetectarFilaEncabezado(rows As List(Of List(Of Object))) As Integer
        If rows Is Nothing Then Return -1

        Dim mejorFila As Integer = -1
        Dim mejorPuntaje As Integer = 0

        For i As Integer = 0 To Math.Min(rows.Count, 30) - 1
            Dim encabezados As New List(Of String)
            For Each valor As Object In rows(i)
                Dim h As String = MinusculaSegura(valor)
                If h <> "" Then encabezados.Add(h)
            Next

            Dim tieneDescripcion As Boolean = False
            Dim tieneCosto As Boolean = False
            Dim puntaje As Integer = 0
            ' One header can score in several groups; "precio costo" earns 4 for cost and 1 for
            ' price.
            For Each h As String In encabezados
                If h.Contains("codigo") OrElse h = "cod" OrElse h.Contains("sku") OrElse h.Contains("barra") Then
                    puntaje += 2
                End If
                If h.Contains("descripcion") OrElse h.Contains("producto") OrElse h.Contains("articulo") OrElse h.Contains("nombre") Then
                    tieneDescripcion = True
                    puntaje += 4
                End If
                If h.Contains("raza") OrElse h.Contains("breed") Then
                    puntaje += 2
                End If
                If h.Contains("peso") OrElse h = "kg" OrElse h.Contains("kilos") OrElse h.Contains("presentacion") Then
                    puntaje += 2
                End If
                If h.Contains("costo") OrElse h.Contains("s/iva") OrElse h.Contains("sin iva") OrElse h.Contains("lista") Then
                    tieneCosto = True
                    puntaje += 4
                End If
                If h.Contains("rubro") OrElse h.Contains("categoria") Then
                    puntaje += 2
                End If
                If h.Contains("stock") OrElse h.Contains("cantidad") OrElse h.Contains("existencia") OrElse h.Contains("unidades") Then
                    puntaje += 2
                End If
                If h.Contains("venta") OrElse h.Contains("precio") Then
                    puntaje += 1
                End If
            Next

            If encabezados.Count >= 2 AndAlso tieneDescripcion AndAlso tieneCosto AndAlso puntaje > mejorPuntaje Then
                mejorFila = i
                mejorPuntaje = puntaje
            End If
        Next

        ' With no keyword row, the first of the first 20 rows with two non-empty cells is used as
        ' the header; -1 when there is none.
        If mejorFila >= 0 Then Return mejorFila

        For i As Integer = 0 To Math.Min(rows.Count, 20) - 1
            Dim textos As Integer = 0
            For Each c As Object In rows(i)
                If Texto(c, "") <> "" Then textos += 1
            Next
            If textos >= 2 Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Binds the options and preselects the first matching column, or -1 when nothing matches.
    ''' </summary>
    Private Sub AsignarOpcionesMapeo(combo As ComboBox, datos As DataTable, patrones As String)
        If combo Is Nothing OrElse datos Is Nothing Then Return
        combo.DataSource = datos
        combo.ValueMember = "Id"
        combo.DisplayMember = "Texto"
        combo.SelectedValue = IndicePorPatrones(datos, patrones)
    End Sub

    ''' <summary>
    ''' Columns are tried in sheet order and each is checked against every pattern, so the leftmost
    ''' matching column wins whatever the pattern order. The match runs on the whole option text
    ''' including its letter prefix, after lowercasing and removing accents on both sides.
    ''' </summary>
    Private Function IndicePorPatrones(datos As DataTable, patrones As String) As Integer
        If datos Is Nothing OrElse patrones Is Nothing Then Return -1
        Dim partes = patrones.Split("|"c)
        For Each row As DataRow In datos.Rows
            Dim indice As Integer = Convert.ToInt32(row("Id"))
            If indice < 0 Then Continue For
            Dim textoFila As String = MinusculaSegura(row("Texto"))
            For Each parte As String In partes
                Dim patron As String = MinusculaSegura(parte)
                If patron <> "" AndAlso textoFila.Contains(patron) Then Return indice
            Next
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Lowercases and strips acute accents from the five vowels so keyword checks ignore them:
    ''' "Descripción" becomes "descripcion". Null and blank values give "".
    ''' </summary>
    Private Function MinusculaSegura(valor As Object) As String
        Dim s As String = Texto(valor, "")
        If s Is Nothing Then Return ""
        Return s.ToLowerInvariant().Replace("á", "a").Replace("é", "e").Replace("í", "i").Replace("ó", "o").Replace("ú", "u")
    End Function

    ''' <summary>
    ''' Converts a 0-based index to spreadsheet letters. Example: 26 gives n = 27, then n - 1 = 26,
    ''' 26 mod 26 = 0 is "A", n = 1; then n - 1 = 0 gives "A", so "AA". Index 0 gives "A".
    ''' </summary>
    Private Function LetraColumna(indice As Integer) As String
        Dim n As Integer = indice + 1
        Dim result As String = ""
        While n > 0
            n -= 1
            result = ChrW(65 + (n Mod 26)) & result
            n = n \ 26
        End While
        Return result
    End Function

    ''' <summary>
    ''' Rebuilds vista from the selected sheet for the selected supplier and rebinds the grid. The
    ''' apply button is disabled first and only enabled when rows were produced, so an early return
    ''' or an error leaves nothing to apply.
    ''' </summary>
    Private Sub Previsualizar()
        Try
            pasoImportacion = If(pasoImportacion = "", "Previsualizando archivo", pasoImportacion)
            If btnAplicar IsNot Nothing Then btnAplicar.Enabled = False
            Dim rows = FilasHojaSeleccionada()
            If rows Is Nothing Then Return

            Dim proveedorId As Integer = ProveedorSeleccionado()
            If proveedorId <= 0 Then
                MessageBox.Show("Seleccioná un proveedor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' A new table on each run drops any edits made to the previous preview.
            vista = CrearTablaVista()
            Dim items = DetectarItems(rows, proveedorId)
            Dim formula = FormulaProveedor(proveedorId)
            Dim rubro = RubroSeleccionadoTexto()
            For Each item As ItemImportacion In items
                If item Is Nothing Then Continue For
                ' In VB a Nothing Rubro also equals "", so layouts that never set the rubro still
                ' get the default chosen in the form.
                If item.Rubro = "" Then item.Rubro = rubro
                ' Weight only counts for rubros starting with "alimento"; other items show no
                ' weight.
                If Not EsRubroAlimentos(item.Rubro) Then item.Peso = 0
                If Not item.EsModeloProveedor Then AplicarFormulaProveedor(item, formula)
                ' Values must follow the column order of CrearTablaVista; every row starts checked
                ' for import.
                vista.Rows.Add(True, item.Descripcion, item.Raza, item.Peso, item.Rubro, item.Costo, item.PrecioVenta, item.SumarStock, item.Unidad, item.Estado, item.ProductoId, item.Observacion)
            Next

            If grilla IsNot Nothing Then
                grilla.DataSource = vista
                If grilla.Columns.Contains("ProductoId") Then grilla.Columns("ProductoId").Visible = False
                If grilla.Columns.Contains("Importar") Then grilla.Columns("Importar").Width = 64
                FormatearGrilla()
            End If

            ' Existing rows are those with a ProductoId, as set by CompletarProductoExistente.
            If btnAplicar IsNot Nothing Then btnAplicar.Enabled = vista.Rows.Count > 0

            Dim existentes As Integer = 0
            For Each r As DataRow In vista.Rows
                If Convert.ToInt32(r("ProductoId")) > 0 Then existentes += 1
            Next
            If lblResumen IsNot Nothing Then lblResumen.Text = $"{vista.Rows.Count} productos detectados. {existentes} existentes, {vista.Rows.Count - existentes} nuevos. {ResumenColumnasDetectadas()}"
        Catch ex As Exception
            If btnAplicar IsNot Nothing Then btnAplicar.Enabled = False
            MessageBox.Show(MensajeErrorImportacion("No se pudo previsualizar el archivo", ex), Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            pasoImportacion = ""
        End Try
    End Sub

    ''' <summary>
    ''' Returns the rows of the sheet selected in cboHoja, or Nothing when no file is loaded, no
    ''' sheet is selected or the name is unknown.
    ''' </summary>
    Private Function FilasHojaSeleccionada() As List(Of List(Of Object))
        If hojas Is Nothing OrElse cboHoja Is Nothing OrElse cboHoja.SelectedItem Is Nothing Then Return Nothing

        Dim hoja = Convert.ToString(cboHoja.SelectedItem, CultureInfo.InvariantCulture)
        If hoja = "" OrElse Not hojas.ContainsKey(hoja) Then Return Nothing

        Return hojas(hoja)
    End Function

    ''' <summary>
    ''' Joins the title, the current step, the exception message and its stack trace into one text
    ''' for a message box or a wrapping exception.
    ''' </summary>
    Private Function MensajeErrorImportacion(titulo As String, ex As Exception) As String
        Dim mensaje As String = If(ex Is Nothing, "", ex.Message)
        Dim detalle As String = If(ex Is Nothing, "", ex.StackTrace)
        Dim paso As String = If(pasoImportacion = "", "", vbCrLf & "Paso: " & pasoImportacion)
        Return titulo & "." & paso & vbCrLf & vbCrLf & mensaje & If(detalle = "", "", vbCrLf & vbCrLf & detalle)
    End Function

    ''' <summary>
    ''' Column set and order of the preview; Previsualizar adds rows positionally and AplicarClick
    ''' reads them by name.
    ''' </summary>
    Private Function CrearTablaVista() As DataTable
        Dim tabla As New DataTable()
        tabla.Columns.Add("Importar", GetType(Boolean))
        tabla.Columns.Add("Descripcion", GetType(String))
        tabla.Columns.Add("Raza", GetType(String))
        tabla.Columns.Add("Peso", GetType(Decimal))
        tabla.Columns.Add("Rubro", GetType(String))
        tabla.Columns.Add("Costo", GetType(Decimal))
        tabla.Columns.Add("PrecioVenta", GetType(Decimal))
        tabla.Columns.Add("SumarStock", GetType(Integer))
        tabla.Columns.Add("Unidad", GetType(String))
        tabla.Columns.Add("Estado", GetType(String))
        tabla.Columns.Add("ProductoId", GetType(Integer))
        tabla.Columns.Add("Observacion", GetType(String))
        Return tabla
    End Function

    ''' <summary>
    ''' Called on every preview; PrecioVenta stays hidden but is still read when applying.
    ''' </summary>
    Private Sub FormatearGrilla()
        If grilla Is Nothing Then Return
        If grilla.Columns.Contains("Costo") Then grilla.Columns("Costo").DefaultCellStyle.Format = "N2"
        ' Removing before adding keeps exactly one CellFormatting subscription however many
        ' previews run.
        RemoveHandler grilla.CellFormatting, AddressOf GrillaCellFormatting
        AddHandler grilla.CellFormatting, AddressOf GrillaCellFormatting
        If grilla.Columns.Contains("Costo") Then grilla.Columns("Costo").HeaderText = "Costo sin IVA"
        If grilla.Columns.Contains("PrecioVenta") Then grilla.Columns("PrecioVenta").DefaultCellStyle.Format = "N2"
        If grilla.Columns.Contains("PrecioVenta") Then grilla.Columns("PrecioVenta").Visible = False
        If grilla.Columns.Contains("SumarStock") Then grilla.Columns("SumarStock").HeaderText = "Sumar stock"
        If grilla.Columns.Contains("Descripcion") Then grilla.Columns("Descripcion").FillWeight = 210
        If grilla.Columns.Contains("Descripcion") Then grilla.Columns("Descripcion").HeaderText = "Descripcion producto"
        If grilla.Columns.Contains("Raza") Then grilla.Columns("Raza").FillWeight = 90
        If grilla.Columns.Contains("Observacion") Then grilla.Columns("Observacion").FillWeight = 160
    End Sub

    ''' <summary>
    ''' Shows the Peso column as grams or kilos through FormatearPeso; the stored Decimal stays
    ''' unchanged.
    ''' </summary>
    Private Sub GrillaCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If grilla Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        If grilla.Columns(e.ColumnIndex).Name <> "Peso" Then Return
        e.Value = FormatearPeso(Numero(e.Value))
        e.FormattingApplied = True
    End Sub

    ''' <summary>
    ''' First scans the whole sheet to set layout flags, then reads each row with one reader chosen
    ''' by priority: complete mapping, model layout, Royal, cost/sale, generic. A row becomes an
    ''' item only with a description and a positive cost, after which a code is filled in when
    ''' missing and the existing product is looked up.
    ''' </summary>
    Private Function DetectarItems(rows As List(Of List(Of Object)), proveedorId As Integer) As List(Of ItemImportacion)
        Dim items As New List(Of ItemImportacion)
        If rows Is Nothing Then Return items

        Dim ultimoNombre As String = ""
        Dim enFormatoRoyal As Boolean = False
        Dim enFormatoPipetas As Boolean = False
        Dim enFormatoModeloProveedor As Boolean = False
        ' A single matching row anywhere in the sheet switches the whole sheet to that layout.
        For Each row As List(Of Object) In rows
            If Texto(Celda(row, 3), "").IndexOf("veterinaria", StringComparison.OrdinalIgnoreCase) >= 0 OrElse Texto(Celda(row, 7), "").IndexOf("precio de venta", StringComparison.OrdinalIgnoreCase) >= 0 Then enFormatoRoyal = True
            If Texto(Celda(row, 1), "").Equals("COSTO", StringComparison.OrdinalIgnoreCase) AndAlso Texto(Celda(row, 2), "").Equals("VENTA", StringComparison.OrdinalIgnoreCase) Then enFormatoPipetas = True
            If EsEncabezadoModelo(row) Then enFormatoModeloProveedor = True
        Next

        ' The auto-selected mapping usually makes this true when a header row was recognized, so
        ' mapping takes precedence over the fixed layouts, including for the downloadable
        ' template.
        Dim tieneMapeoManual As Boolean = MapeoCompleto()
        Dim filaActual As Integer = -1
        For Each row As List(Of Object) In rows
            filaActual += 1
            Dim item As ItemImportacion = Nothing
            If tieneMapeoManual Then
                ' Skips the header row and anything above it, which only applies when mapping.
                If filaActual <= filaEncabezadoMapeo Then Continue For
                item = DetectarMapeado(row, proveedorId)
            ElseIf enFormatoModeloProveedor Then
                item = DetectarModeloProveedor(row, proveedorId)
            ElseIf enFormatoRoyal Then
                item = DetectarRoyal(row, proveedorId, ultimoNombre)
            ElseIf enFormatoPipetas Then
                item = DetectarPipetas(row, proveedorId)
            Else
                item = DetectarGenerico(row, proveedorId)
            End If

            If item IsNot Nothing AndAlso item.Costo > 0 AndAlso item.Descripcion <> "" Then
                AsignarCodigoSiFalta(item, proveedorId)
                CompletarProductoExistente(item, proveedorId)
                items.Add(item)
            End If
        Next

        Return items
    End Function

    ''' <summary>
    ''' Mapping counts as usable only when both the description and cost columns are set.
    ''' </summary>
    Private Function MapeoCompleto() As Boolean
        Return IndiceMapeo(cboMapDescripcion) >= 0 AndAlso IndiceMapeo(cboMapCosto) >= 0
    End Function

    ''' <summary>
    ''' Example result: "Columnas identificadas: Descripcion=B, Costo sin IVA=F." Unmapped fields
    ''' are left out.
    ''' </summary>
    Private Function ResumenColumnasDetectadas() As String
        If Not MapeoCompleto() Then Return "No se reconocieron encabezados completos; se uso deteccion por formato."
        Dim partes As New List(Of String)
        AgregarColumnaDetectada(partes, "Codigo", IndiceMapeo(cboMapCodigo))
        AgregarColumnaDetectada(partes, "Descripcion", IndiceMapeo(cboMapDescripcion))
        AgregarColumnaDetectada(partes, "Raza", IndiceMapeo(cboMapRaza))
        AgregarColumnaDetectada(partes, "Peso", IndiceMapeo(cboMapPeso))
        AgregarColumnaDetectada(partes, "Rubro", IndiceMapeo(cboMapRubro))
        AgregarColumnaDetectada(partes, "Costo sin IVA", IndiceMapeo(cboMapCosto))
        AgregarColumnaDetectada(partes, "Stock", IndiceMapeo(cboMapStock))
        Return "Columnas identificadas: " & String.Join(", ", partes.ToArray()) & "."
    End Function

    Private Sub AgregarColumnaDetectada(partes As List(Of String), nombre As String, indice As Integer)
        If indice < 0 Then Return
        partes.Add(nombre & "=" & LetraColumna(indice))
    End Sub

    ''' <summary>
    ''' Returns the mapped 0-based column or -1. SelectedValue can be the raw Id or a DataRowView
    ''' depending on binding state, so both are handled.
    ''' </summary>
    Private Function IndiceMapeo(combo As ComboBox) As Integer
        If combo Is Nothing OrElse combo.SelectedValue Is Nothing OrElse combo.SelectedValue Is DBNull.Value Then Return -1
        Dim value = combo.SelectedValue
        ' When the value is a whole row view, its Id field is read instead.
        Dim rowView = TryCast(value, DataRowView)
        If rowView IsNot Nothing Then value = rowView("Id")
        If value Is Nothing OrElse value Is DBNull.Value Then Return -1
        Dim parsed As Integer
        If Integer.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), parsed) Then
            Return parsed
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Reads one row through the mapped columns; unmapped fields come out as "" or 0.
    ''' </summary>
    Private Function DetectarMapeado(row As List(Of Object), proveedorId As Integer) As ItemImportacion
        Dim codigo As String = Texto(Celda(row, IndiceMapeo(cboMapCodigo)), "")
        Dim producto As String = Texto(Celda(row, IndiceMapeo(cboMapDescripcion)), "")
        Dim raza As String = Texto(Celda(row, IndiceMapeo(cboMapRaza)), "")
        Dim peso As Decimal = Numero(Celda(row, IndiceMapeo(cboMapPeso)))
        Dim rubro As String = Texto(Celda(row, IndiceMapeo(cboMapRubro)), "")
        Dim costo As Decimal = Numero(Celda(row, IndiceMapeo(cboMapCosto)))
        Dim stock As Integer = Entero(Celda(row, IndiceMapeo(cboMapStock)))

        ' A row with only a code column filled uses that code as the product name and later gets
        ' an automatic code.
        If producto = "" Then
            producto = codigo
            codigo = ""
        End If
        If producto = "" OrElse costo <= 0 Then Return Nothing

        If codigo = "" Then codigo = CodigoAutomatico(proveedorId, producto)
        Return New ItemImportacion With {
            .Codigo = codigo,
            .Descripcion = producto,
            .Raza = raza,
            .Peso = peso,
            .Rubro = rubro,
            .Unidad = "Unidad",
            .Costo = costo,
            .PrecioVenta = 0,
            .SumarStock = stock,
            .EsModeloProveedor = True,
            .Observacion = "Detectado por mapeo"
        }
    End Function

    ''' <summary>
    ''' Recognizes the template header: A exactly "Codigo" and B containing "Descripcion", followed
    ''' either by Raza, Peso, Rubro and a Costo column, or by Peso, Rubro and a Costo column.
    ''' </summary>
    Private Function EsEncabezadoModelo(row As List(Of Object)) As Boolean
        If Not (Texto(Celda(row, 0), "").Equals("Codigo", StringComparison.OrdinalIgnoreCase) AndAlso Texto(Celda(row, 1), "").IndexOf("Descripcion", StringComparison.OrdinalIgnoreCase) >= 0) Then Return False
        ' The Raza variant shifts the remaining fields one column to the right.
        If Texto(Celda(row, 2), "").Equals("Raza", StringComparison.OrdinalIgnoreCase) Then
            Return Texto(Celda(row, 3), "").Equals("Peso", StringComparison.OrdinalIgnoreCase) AndAlso Texto(Celda(row, 4), "").Equals("Rubro", StringComparison.OrdinalIgnoreCase) AndAlso Texto(Celda(row, 5), "").IndexOf("Costo", StringComparison.OrdinalIgnoreCase) >= 0
        End If
        Return Texto(Celda(row, 2), "").Equals("Peso", StringComparison.OrdinalIgnoreCase) AndAlso Texto(Celda(row, 3), "").Equals("Rubro", StringComparison.OrdinalIgnoreCase) AndAlso Texto(Celda(row, 4), "").IndexOf("Costo", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Reads a template data row, deciding per row whether the Raza column is present.
    ''' </summary>
    Private Function DetectarModeloProveedor(row As List(Of Object), proveedorId As Integer) As ItemImportacion
        If EsEncabezadoModelo(row) Then Return Nothing
        ' The Raza layout is assumed when E holds no positive number and F does. Example:
        ' "PROV-001", "Alimento", "Todas", "15", "Alimentos", "1000" has E as text and F = 1000,
        ' so cost comes from F; without Raza, E would hold the cost.
        Dim usaColumnaRaza As Boolean = Numero(Celda(row, 4)) <= 0 AndAlso Numero(Celda(row, 5)) > 0
        Dim iRaza = If(usaColumnaRaza, 2, -1)
        Dim iPeso = If(usaColumnaRaza, 3, 2)
        Dim iRubro = If(usaColumnaRaza, 4, 3)
        Dim iCosto = If(usaColumnaRaza, 5, 4)
        Dim iStock = If(usaColumnaRaza, 6, 5)
        Dim codigo As String = Texto(Celda(row, 0), "")
        Dim producto As String = Texto(Celda(row, 1), "")
        Dim raza As String = Texto(Celda(row, iRaza), "")
        Dim peso As Decimal = Numero(Celda(row, iPeso))
        Dim rubro As String = Texto(Celda(row, iRubro), "")
        Dim costo As Decimal = Numero(Celda(row, iCosto))
        Dim stock As Integer = Entero(Celda(row, iStock))
        If producto = "" Then
            producto = codigo
            codigo = ""
        End If
        If producto = "" OrElse costo <= 0 Then Return Nothing
        If codigo = "" Then codigo = CodigoAutomatico(proveedorId, producto)
        Return New ItemImportacion With {
            .Codigo = codigo,
            .Descripcion = producto,
            .Raza = raza,
            .Peso = peso,
            .Rubro = rubro,
            .Unidad = "Unidad",
            .Costo = costo,
            .PrecioVenta = 0,
            .SumarStock = stock,
            .EsModeloProveedor = True,
            .Observacion = "Detectado modelo proveedor"
        }
    End Function

    ''' <summary>
    ''' Reads the Royal layout: A code, B description, C unit text that also yields the weight, D
    ''' cost, H sale price. ultimoNombre carries a group name across rows.
    ''' </summary>
    Private Function DetectarRoyal(row As List(Of Object), proveedorId As Integer, ByRef ultimoNombre As String) As ItemImportacion
        Dim codigoOtro As String = Texto(Celda(row, 0), "")
        Dim descripcion As String = Texto(Celda(row, 1), "")
        Dim unidadRaw As String = Texto(Celda(row, 2), "")
        Dim peso As Decimal = Numero(Celda(row, 2))
        ' A unit written in grams is turned into kilos: "500 gr" gives 500, then 0.5. "15 kg" does
        ' not match and stays 15.
        If Regex.IsMatch(unidadRaw, "\d\s*(?:g|gr|grs|gramos)\b", RegexOptions.IgnoreCase) Then peso /= 1000D
        Dim costo As Decimal = Numero(Celda(row, 3))
        Dim venta As Decimal = Numero(Celda(row, 7))
        ' A named row without code or cost is a group heading; it is remembered for the unnamed
        ' rows that follow.
        If codigoOtro = "" AndAlso descripcion <> "" AndAlso costo <= 0 Then
            ultimoNombre = descripcion
            Return Nothing
        End If
        If costo <= 0 Then Return Nothing
        ' A priced row with no code, no name and no earlier heading cannot be named and is
        ' skipped.
        If codigoOtro = "" AndAlso descripcion = "" AndAlso ultimoNombre = "" Then Return Nothing
        If descripcion <> "" Then ultimoNombre = descripcion
        Dim producto As String = If(descripcion <> "", descripcion, ultimoNombre)
        ' The unit text is appended so variants under one heading get distinct names, e.g.
        ' "Alimento X 15 kg".
        If unidadRaw <> "" Then producto = producto & " " & unidadRaw
        Return New ItemImportacion With {
            .Codigo = codigoOtro,
            .Descripcion = producto.Trim(),
            .Peso = peso,
            .Unidad = If(unidadRaw = "", "Unidad", unidadRaw),
            .Costo = costo,
            .PrecioVenta = venta,
            .Observacion = "Detectado formato Royal"
        }
    End Function

    ''' <summary>
    ''' Only fills an empty code; the note is appended to any existing Observacion with " | "
    ''' between them.
    ''' </summary>
    Private Sub AsignarCodigoSiFalta(item As ItemImportacion, proveedorId As Integer)
        If item Is Nothing OrElse item.Codigo <> "" Then Return
        item.Codigo = CodigoAutomatico(proveedorId, item.Descripcion)
        If item.Observacion <> "" Then item.Observacion &= " | "
        item.Observacion &= "Codigo automatico"
    End Sub

    ''' <summary>
    ''' Cost/sale layout: A product, B cost, C sale. The "COSTO"/"VENTA" header row parses to cost 0
    ''' and is skipped.
    ''' </summary>
    Private Function DetectarPipetas(row As List(Of Object), proveedorId As Integer) As ItemImportacion
        Dim producto As String = Texto(Celda(row, 0), "")
        Dim costo As Decimal = Numero(Celda(row, 1))
        Dim venta As Decimal = Numero(Celda(row, 2))
        ' This layout never carries a code, so every item gets an automatic one.
        If producto = "" OrElse costo <= 0 Then Return Nothing
        Return New ItemImportacion With {
            .Codigo = CodigoAutomatico(proveedorId, producto),
            .Descripcion = producto,
            .Peso = 0,
            .Unidad = "Unidad",
            .Costo = costo,
            .PrecioVenta = venta,
            .Observacion = "Detectado formato costo/venta"
        }
    End Function

    ''' <summary>
    ''' Fallback reader that tries several column shapes. When A and B are filled, B yields a
    ''' positive number and C is positive, B is the weight and A the product. When C is not a
    ''' positive number, C is the rubro and cost and sale move to D and E. Stock is not read here.
    ''' </summary>
    Private Function DetectarGenerico(row As List(Of Object), proveedorId As Integer) As ItemImportacion
        Dim col0 As String = Texto(Celda(row, 0), "")
        Dim col1 As String = Texto(Celda(row, 1), "")
        Dim rubroGenerico As String = ""
        Dim col2Numero As Decimal = Numero(Celda(row, 2))
        Dim col3Numero As Decimal = Numero(Celda(row, 3))

        Dim pesoGenerico As Decimal = 0D
        Dim stockGenerico As Integer = 0

        ' Example: "Alimento X", "15", "1200", "1500" gives weight 15, product "Alimento X", cost
        ' 1200, sale 1500, and an automatic code.
        If col0 <> "" AndAlso col1 <> "" AndAlso Numero(Celda(row, 1)) > 0 AndAlso col2Numero > 0 Then
            pesoGenerico = Numero(Celda(row, 1))
            col1 = col0
            col0 = ""
        End If
        If col2Numero <= 0 Then
            rubroGenerico = Texto(Celda(row, 2), "")
            col2Numero = Numero(Celda(row, 3))
            col3Numero = Numero(Celda(row, 4))
        End If
        ' With only column A filled, A is the product name.
        If col1 = "" Then
            col1 = col0
            col0 = ""
        End If
        If col1 = "" OrElse col2Numero <= 0 Then Return Nothing

        Dim codigo As String = col0
        Dim producto As String = col1
        Dim costo As Decimal = col2Numero
        Dim venta As Decimal = col3Numero
        If codigo = "" Then codigo = CodigoAutomatico(proveedorId, producto)
        Return New ItemImportacion With {
            .Codigo = codigo,
            .Descripcion = producto,
            .Peso = pesoGenerico,
            .Rubro = rubroGenerico,
            .Unidad = "Unidad",
            .Costo = costo,
            .PrecioVenta = venta,
            .SumarStock = stockGenerico,
            .Observacion = "Detectado formato genérico"
        }
    End Function

    ''' <summary>
    ''' Only this supplier's products are matched, and a code match is preferred over a description match. The description is built
    ''' with DescripcionConRaza exactly as AplicarClick saves it, so re-importing the same list
    ''' finds the same product.
    ''' </summary>
    Private Sub CompletarProductoExistente(item As ItemImportacion, proveedorId As Integer)
        If item Is Nothing Then Return
        Dim descripcionBuscada As String = DescripcionConRaza(item.Descripcion, item.Raza)
        Dim dt = BaseDatos.ObtenerTabla(
            "SELECT TOP 1 Id FROM Productos " &
            "WHERE ProveedorId=@ProveedorId AND (Codigo=@Codigo OR Descripcion=@Descripcion) " &
            "ORDER BY CASE WHEN Codigo=@Codigo THEN 0 ELSE 1 END",
            BaseDatos.Param("@Codigo", item.Codigo),
            BaseDatos.Param("@ProveedorId", proveedorId),
            BaseDatos.Param("@Descripcion", descripcionBuscada)
        )
        ' ProductoId 0 with Estado "Crear" is what both the preview summary and AplicarClick treat
        ' as a new product.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            item.ProductoId = Convert.ToInt32(dt.Rows(0)("Id"))
            item.Estado = "Actualizar"
        Else
            item.ProductoId = 0
            item.Estado = "Crear"
        End If
    End Sub

    ''' <summary>
    ''' Appends the raza unless the description already contains it, ignoring case. Example:
    ''' "Alimento perro" with "Mini" gives "Alimento perro - Mini"; "Alimento perro mini" stays as
    ''' is.
    ''' </summary>
    Private Function DescripcionConRaza(descripcion As String, raza As String) As String
        descripcion = Texto(descripcion, "")
        raza = Texto(raza, "")
        If raza = "" Then Return descripcion
        If descripcion.IndexOf(raza, StringComparison.OrdinalIgnoreCase) >= 0 Then Return descripcion
        Return (descripcion & " - " & raza).Trim()
    End Function

    ''' <summary>
    ''' Writes each checked row of vista as an update or a new product for the selected supplier,
    ''' then reports the counts and closes with OK. Unchecked rows and rows without a description or
    ''' positive cost count as omitted.
    ''' </summary>
    Private Sub AplicarClick(sender As Object, e As EventArgs)
        If vista Is Nothing OrElse vista.Rows.Count = 0 Then Return
        Dim proveedorId = ProveedorSeleccionado()
        If proveedorId <= 0 Then Return

        Dim creados As Integer = 0
        Dim actualizados As Integer = 0
        Dim omitidos As Integer = 0
        ' New products get numeric codes starting after the highest numeric code already stored.
        _proximoCodigo = SiguienteCodigoNumericoBase()
        Try
            ' Rows are written one at a time with separate calls; when one throws, rows already
            ' handled are not undone here and the form stays open.
            For Each row As DataRow In vista.Rows
                If Not Convert.ToBoolean(row("Importar")) Then
                    omitidos += 1
                    Continue For
                End If
                Dim descripcion As String = Texto(row("Descripcion"), "")
                Dim raza As String = Texto(row("Raza"), "")
                Dim peso As Decimal = Numero(row("Peso"))
                Dim rubro As String = Texto(row("Rubro"), "")
                Dim costo As Decimal = Numero(row("Costo"))
                Dim venta As Decimal = Numero(row("PrecioVenta"))
                Dim sumarStock As Integer = Entero(row("SumarStock"))
                Dim unidad As String = Texto(row("Unidad"), "")
                If descripcion = "" OrElse costo <= 0 Then
                    omitidos += 1
                    Continue For
                End If
                ' The saved description includes the raza the same way the lookup in
                ' CompletarProductoExistente builds it.
                descripcion = DescripcionConRaza(descripcion, raza)
                If unidad = "" Then unidad = "Unidad"
                ' The rubro may have been edited in the grid, so the weight rule is applied again.
                If Not EsRubroAlimentos(rubro) Then peso = 0
                Dim productoId As Integer = Convert.ToInt32(row("ProductoId"))
                If productoId > 0 Then
                    ActualizarProducto(productoId, proveedorId, descripcion, peso, rubro, costo, venta, sumarStock, unidad)
                    actualizados += 1
                Else
                    CrearProducto(proveedorId, descripcion, peso, rubro, costo, venta, sumarStock, unidad)
                    creados += 1
                End If
            Next
            MessageBox.Show($"Lista aplicada.{vbCrLf}Actualizados: {actualizados}{vbCrLf}Creados: {creados}{vbCrLf}Omitidos: {omitidos}", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MessageBox.Show("No se pudo aplicar la lista: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites description, weight, category, supplier, cost and unit. The cash price is changed
    ''' only when the list brings a positive sale price. An empty rubro gives a DBNull category,
    ''' clearing it.
    ''' </summary>
    Private Sub ActualizarProducto(id As Integer, proveedorId As Integer, descripcion As String, peso As Decimal, rubro As String, costo As Decimal, precioVenta As Decimal, sumarStock As Integer, unidad As String)
        Dim categoriaId = ObtenerOCrearRubro(rubro)
        Dim sql As String = "UPDATE Productos SET Descripcion=@Descripcion, Peso=@Peso, CategoriaId=@CategoriaId, ProveedorId=@ProveedorId, Costo=@Costo, Unidad=@Unidad"
        Dim parametros As New List(Of System.Data.SQLite.SQLiteParameter) From {
            BaseDatos.Param("@Id", id),
            BaseDatos.Param("@Descripcion", descripcion),
            BaseDatos.Param("@Peso", peso),
            BaseDatos.Param("@CategoriaId", categoriaId),
            BaseDatos.Param("@ProveedorId", proveedorId),
            BaseDatos.Param("@Costo", costo),
            BaseDatos.Param("@Unidad", unidad)
        }
        If precioVenta > 0 Then
            sql &= ", PrecioEfectivo=@PrecioEfectivo"
            parametros.Add(BaseDatos.Param("@PrecioEfectivo", precioVenta))
        End If
        sql &= " WHERE Id=@Id"
        BaseDatos.EjecutarSQLArray(sql, parametros.ToArray())
        ' Stock from the list is added to the existing stock, not replacing it.
        SumarStockSucursal(id, sumarStock)
    End Sub

    ''' <summary>
    ''' Inserts the product with a fresh numeric code, no card or wholesale price, zero stock and
    ''' default minimum 5 and critical 2, then adds the list stock through SumarStockSucursal so the
    ''' branch row is created as well.
    ''' </summary>
    Private Sub CrearProducto(proveedorId As Integer, descripcion As String, peso As Decimal, rubro As String, costo As Decimal, precioVenta As Decimal, sumarStock As Integer, unidad As String)
        Dim codigo As String = ProximoCodigoAutonumerico()
        Dim categoriaId = ObtenerOCrearRubro(rubro)
        BaseDatos.EjecutarSQL("INSERT INTO Productos (Codigo,Descripcion,Peso,CategoriaId,ProveedorId,PrecioEfectivo,PrecioTarjeta,PrecioMayorista,Costo,StockActual,StockMinimo,StockCritico,Unidad,Activo) VALUES (@Codigo,@Descripcion,@Peso,@CategoriaId,@ProveedorId,@PrecioEfectivo,0,0,@Costo,@StockActual,5,2,@Unidad,1)",
            BaseDatos.Param("@Codigo", codigo),
            BaseDatos.Param("@Descripcion", descripcion),
            BaseDatos.Param("@Peso", peso),
            BaseDatos.Param("@CategoriaId", categoriaId),
            BaseDatos.Param("@ProveedorId", proveedorId),
            BaseDatos.Param("@PrecioEfectivo", If(precioVenta > 0, precioVenta, 0D)),
            BaseDatos.Param("@Costo", costo),
            BaseDatos.Param("@StockActual", 0),
            BaseDatos.Param("@Unidad", unidad))
        ' The new Id is looked up by the code just used, taking the highest Id if several match.
        Dim productoId = BaseDatos.ObtenerValor("SELECT Id FROM Productos WHERE Codigo=@Codigo ORDER BY Id DESC LIMIT 1", BaseDatos.Param("@Codigo", codigo))
        If productoId IsNot Nothing Then SumarStockSucursal(Convert.ToInt32(productoId), sumarStock)
    End Sub

    ''' <summary>
    ''' Adds the quantity to the lowest-Id active branch and recomputes the product total from all
    ''' branch rows. A zero quantity does nothing; a negative one subtracts. Example: branch rows 4
    ''' and 6, adding 3 to the first gives 7 and a total of 13.
    ''' </summary>
    Private Sub SumarStockSucursal(productoId As Integer, cantidad As Integer)
        If productoId <= 0 OrElse cantidad = 0 Then Return
        Dim sucursalId = BaseDatos.ObtenerValor("SELECT Id FROM Sucursales WHERE Activa=1 ORDER BY Id LIMIT 1")
        ' With no active branch, the product's own stock is changed directly.
        If sucursalId Is Nothing OrElse sucursalId Is DBNull.Value Then
            BaseDatos.EjecutarSQL("UPDATE Productos SET StockActual=StockActual+@Cantidad WHERE Id=@ProductoId", BaseDatos.Param("@Cantidad", cantidad), BaseDatos.Param("@ProductoId", productoId))
            Return
        End If
        Dim sid As Integer = Convert.ToInt32(sucursalId)
        ' Creates the branch row at 0 with the product's minimum and critical levels when it does
        ' not exist yet, so the update below always has a row to change.
        BaseDatos.EjecutarSQL("INSERT OR IGNORE INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico) SELECT Id,@SucursalId,0,StockMinimo,StockCritico FROM Productos WHERE Id=@ProductoId", BaseDatos.Param("@ProductoId", productoId), BaseDatos.Param("@SucursalId", sid))
        BaseDatos.EjecutarSQL("UPDATE ProductoStockSucursal SET StockActual=StockActual+@Cantidad, FechaActualizacion=CURRENT_TIMESTAMP WHERE ProductoId=@ProductoId AND SucursalId=@SucursalId", BaseDatos.Param("@Cantidad", cantidad), BaseDatos.Param("@ProductoId", productoId), BaseDatos.Param("@SucursalId", sid))
        ' Keeps the current total when the product has no branch rows.
        BaseDatos.EjecutarSQL("UPDATE Productos SET StockActual=IFNULL((SELECT SUM(StockActual) FROM ProductoStockSucursal WHERE ProductoId=@ProductoId), StockActual) WHERE Id=@ProductoId", BaseDatos.Param("@ProductoId", productoId))
    End Sub

    ''' <summary>
    ''' Returns the category Id for the rubro name, creating an active category when none has that
    ''' exact name; an empty rubro returns DBNull so the product has no category.
    ''' </summary>
    Private Function ObtenerOCrearRubro(rubro As String) As Object
        rubro = Texto(rubro, "")
        If rubro = "" Then Return DBNull.Value
        Dim existente = BaseDatos.ObtenerValor("SELECT TOP 1 Id FROM Categorias WHERE Nombre=@Nombre", BaseDatos.Param("@Nombre", rubro))
        If existente IsNot Nothing Then Return Convert.ToInt32(existente)
        BaseDatos.EjecutarSQL("INSERT INTO Categorias (Nombre, Descripcion, Activa) VALUES (@Nombre, '', 1)", BaseDatos.Param("@Nombre", rubro))
        Return Convert.ToInt32(BaseDatos.ObtenerValor("SELECT TOP 1 Id FROM Categorias WHERE Nombre=@Nombre ORDER BY Id DESC", BaseDatos.Param("@Nombre", rubro)))
    End Function

    ''' <summary>
    ''' Scans every product code and returns the largest purely numeric one plus one; codes like
    ''' "P7-AB-02081" are ignored. Example: "12", "A5", "40" give 41. A failed read gives 1.
    ''' </summary>
    Private Function SiguienteCodigoNumericoBase() As Integer
        Dim maximo As Integer = 0
        Try
            Dim dt = BaseDatos.ObtenerTabla("SELECT Codigo FROM Productos")
            For Each row As DataRow In dt.Rows
                Dim valor As Integer
                If Integer.TryParse(Convert.ToString(row("Codigo")).Trim, valor) AndAlso valor > maximo Then maximo = valor
            Next
        Catch
        End Try
        Return maximo + 1
    End Function

    ''' <summary>
    ''' Returns the next counter value not used as a code and advances the counter past it, so later
    ''' products in the same apply never reuse it.
    ''' </summary>
    Private Function ProximoCodigoAutonumerico() As String
        Dim codigo As String = _proximoCodigo.ToString(CultureInfo.InvariantCulture)
        While BaseDatos.ObtenerValor("SELECT TOP 1 Id FROM Productos WHERE Codigo=@Codigo", BaseDatos.Param("@Codigo", codigo)) IsNot Nothing
            _proximoCodigo += 1
            codigo = _proximoCodigo.ToString(CultureInfo.InvariantCulture)
        End While
        _proximoCodigo += 1
        Return codigo
    End Function

    Private Function AsegurarCodigoDisponible(codigo As String) As String
        Dim codigoBase As String = If(codigo.Length > 44, codigo.Substring(0, 44), codigo)
        Dim final As String = codigoBase
        Dim sufijo As Integer = 2
        While BaseDatos.ObtenerValor("SELECT TOP 1 Id FROM Productos WHERE Codigo=@Codigo", BaseDatos.Param("@Codigo", final)) IsNot Nothing
            Dim codigoSufijo As String = "-" & sufijo.ToString(CultureInfo.InvariantCulture)
            final = codigoBase
            If final.Length + codigoSufijo.Length > 50 Then
                final = final.Substring(0, 50 - codigoSufijo.Length)
            End If
            final &= codigoSufijo
            sufijo += 1
        End While
        Return final
    End Function

    ''' <summary>
    ''' Reads the supplier's cost formula; an empty result means no formula is applied.
    ''' </summary>
    Private Function FormulaProveedor(proveedorId As Integer) As String
        Return Texto(BaseDatos.ObtenerValor("SELECT Formula FROM Proveedores WHERE Id=@Id", BaseDatos.Param("@Id", proveedorId)), "")
    End Function

    ''' <summary>
    ''' Replaces the cost with the formula result when the calculation succeeds; otherwise the cost
    ''' stays as read and the reason is noted in Observacion.
    ''' </summary>
    Private Sub AplicarFormulaProveedor(item As ItemImportacion, formula As String)
        If item Is Nothing OrElse formula = "" OrElse item.Costo <= 0 Then Return
        Dim costoCalculado As Decimal
        Dim mensaje As String = ""
        If Not CalculadoraFormulaProveedor.TryCalcularCostoPorFormula(formula, item.Costo, costoCalculado, mensaje) Then
            If item.Observacion <> "" Then item.Observacion &= " | "
            item.Observacion &= "Formula no aplicada: " & mensaje
            Return
        End If
        item.Costo = costoCalculado
        If item.Observacion <> "" Then item.Observacion &= " | "
        item.Observacion &= "Formula aplicada"
    End Sub

    ''' <summary>
    ''' Returns 0 when no supplier is selected; callers treat values of 0 or less as no supplier.
    ''' </summary>
    Private Function ProveedorSeleccionado() As Integer
        If cboProveedor Is Nothing OrElse cboProveedor.SelectedValue Is Nothing OrElse cboProveedor.SelectedValue Is DBNull.Value Then Return 0
        Return Convert.ToInt32(cboProveedor.SelectedValue)
    End Function

    ''' <summary>
    ''' Returns the selected rubro's name, or "" for the blank first option.
    ''' </summary>
    Private Function RubroSeleccionadoTexto() As String
        If cboRubro Is Nothing OrElse cboRubro.SelectedValue Is Nothing OrElse cboRubro.SelectedValue Is DBNull.Value Then Return ""
        Dim rowView = TryCast(cboRubro.SelectedItem, DataRowView)
        If rowView Is Nothing Then Return ""
        Return Texto(rowView("Texto"), "")
    End Function

    ''' <summary>
    ''' Matches any rubro starting with "alimento" after lowercasing and accent removal, e.g.
    ''' "Alimentos" or "Alimento gato".
    ''' </summary>
    Private Function EsRubroAlimentos(rubro As String) As Boolean
        Return MinusculaSegura(rubro).StartsWith("alimento")
    End Function

    ''' <summary>
    ''' Weights under 1 kg show as grams and others as kilos in es-AR format: 0.5 gives "500 GR",
    ''' 1.25 gives "1,25 KG", and 0 or less gives "".
    ''' </summary>
    Private Function FormatearPeso(peso As Decimal) As String
        If peso <= 0 Then Return ""
        If peso < 1 Then Return (Math.Round(peso * 1000D, 0)).ToString("N0", CultureInfo.GetCultureInfo("es-AR")) & " GR"
        Return peso.ToString("0.###", CultureInfo.GetCultureInfo("es-AR")) & " KG"
    End Function

    ''' <summary>
    ''' Builds "P{supplier}-{letters and digits, at most 24}-{5-digit hash}" from the description.
    ''' Example with supplier 7 and "ab": the letters are "AB"; the hash is 65, then 65 * 31 + 66 =
    ''' 2081, giving "P7-AB-02081". The same description always yields the same code.
    ''' </summary>
    Private Function CodigoAutomatico(proveedorId As Integer, descripcion As String) As String
        Dim idProducto = Regex.Replace(descripcion.ToUpperInvariant(), "[^A-Z0-9]+", "")
        If idProducto = "" Then idProducto = "PRODUCTO"
        If idProducto.Length > 24 Then idProducto = idProducto.Substring(0, 24)
        Dim hash As Integer = 0
        ' Taking the remainder after each step keeps the hash below 100000, so hash * 31 plus a
        ' character never overflows Integer.
        For Each ch As Char In descripcion.ToUpperInvariant()
            hash = (hash * 31 + AscW(ch)) Mod 100000
        Next
        Return $"P{proveedorId}-{idProducto}-{hash:00000}"
    End Function

    ''' <summary>
    ''' Returns the trimmed text of a value, or the default for Nothing, DBNull or blank text.
    ''' </summary>
    Private Function Texto(valor As Object, Optional predeterminado As String = "") As String
        If predeterminado Is Nothing Then predeterminado = ""
        If valor Is Nothing OrElse valor Is DBNull.Value Then Return predeterminado
        Dim s = Convert.ToString(valor, CultureInfo.InvariantCulture)?.Trim
        If s Is Nothing Then Return predeterminado
        If s = "" Then Return predeterminado
        Return s
    End Function

    ''' <summary>
    ''' Converts a cell to Decimal, returning 0 when nothing can be read. Typed numbers convert
    ''' directly. Text loses "$" and spaces, then is parsed as es-AR, then as invariant, then by its
    ''' first number. Example: "$ 1.234,50" becomes "1.234,50", read as 1234.50; "-" gives 0.
    ''' </summary>
    Private Function Numero(valor As Object) As Decimal
        If valor Is Nothing OrElse valor Is DBNull.Value Then Return 0D
        If TypeOf valor Is Decimal OrElse TypeOf valor Is Double OrElse TypeOf valor Is Single OrElse TypeOf valor Is Integer OrElse TypeOf valor Is Long Then
            Return Convert.ToDecimal(valor, CultureInfo.InvariantCulture)
        End If
        Dim s = Convert.ToString(valor)?.Trim
        If s Is Nothing OrElse s = "" OrElse s = "-" Then Return 0D
        s = s.Replace("$", "").Replace(" ", "")
        Dim parsed As Decimal
        If Decimal.TryParse(s, NumberStyles.Any, CultureInfo.GetCultureInfo("es-AR"), parsed) Then Return parsed
        If Decimal.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, parsed) Then Return parsed
        ' The last attempt reads the first number inside mixed text, e.g. 15 from "15kg".
        Dim match = Regex.Match(s, "\d+(?:[.,]\d+)?")
        If match.Success Then
            If Decimal.TryParse(match.Value, NumberStyles.Any, CultureInfo.GetCultureInfo("es-AR"), parsed) Then Return parsed
            If Decimal.TryParse(match.Value, NumberStyles.Any, CultureInfo.InvariantCulture, parsed) Then Return parsed
        End If
        Return 0D
    End Function

    ''' <summary>
    ''' Truncates toward zero and clamps to the Integer range: 3.9 gives 3 and -2.7 gives -2.
    ''' </summary>
    Private Function Entero(valor As Object) As Integer
        Dim n = Numero(valor)
        If n > Integer.MaxValue Then Return Integer.MaxValue
        If n < Integer.MinValue Then Return Integer.MinValue
        Return CInt(Math.Truncate(n))
    End Function

    ''' <summary>
    ''' An out-of-range or negative index gives Nothing, which is how unmapped columns and short
    ''' rows read as empty.
    ''' </summary>
    Private Function Celda(row As List(Of Object), index As Integer) As Object
        If row Is Nothing OrElse index < 0 OrElse index >= row.Count Then Return Nothing
        Return row(index)
    End Function

    ''' <summary>
    ''' Reads every worksheet into rows of values: shared strings first, then workbook
    ''' relationships, then sheet names mapped to part paths. Sheets whose part is missing are left
    ''' out.
    ''' </summary>
    Private Function LeerXlsx(path As String) As Dictionary(Of String, List(Of List(Of Object)))
        Dim resultado As New Dictionary(Of String, List(Of List(Of Object)))
        ' The share flags let the file be opened while another program has it open; its bytes are
        ' copied to memory before unzipping.
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            Using ms As New MemoryStream()
                fs.CopyTo(ms)
                ms.Position = 0
                Using zip As New ZipArchive(ms, ZipArchiveMode.Read)
                    Dim sharedStrings = LeerSharedStrings(zip)
                    Dim rels = LeerWorkbookRels(zip)
                    Dim sheets = LeerSheets(zip, rels)
                    For Each kvp As KeyValuePair(Of String, String) In sheets
                        Dim entry = zip.GetEntry(kvp.Value)
                        If entry IsNot Nothing Then resultado(kvp.Key) = LeerSheet(entry, sharedStrings)
                    Next
                End Using
            End Using
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Each shared string is the concatenation of all its text runs, so rich-text cells read as
    ''' plain text. Cells refer to these by position.
    ''' </summary>
    Private Function LeerSharedStrings(zip As ZipArchive) As List(Of String)
        Dim strings As New List(Of String)
        Dim entry = zip.GetEntry("xl/sharedStrings.xml")
        If entry Is Nothing Then Return strings
        Dim doc = CargarXml(entry)
        If doc Is Nothing OrElse doc.Root Is Nothing Then Return strings
        Dim ns As XNamespace = doc.Root.Name.Namespace
        For Each si As XElement In doc.Descendants(ns + "si")
            Dim textoCompartido As New StringBuilder()
            For Each t As XElement In si.Descendants(ns + "t")
                textoCompartido.Append(t.Value)
            Next
            strings.Add(textoCompartido.ToString())
        Next
        Return strings
    End Function

    ''' <summary>
    ''' Maps relationship Ids to zip paths. Relative targets are under "xl/", e.g.
    ''' "worksheets/sheet1.xml" becomes "xl/worksheets/sheet1.xml"; a leading "/" marks a path from
    ''' the package root.
    ''' </summary>
    Private Function LeerWorkbookRels(zip As ZipArchive) As Dictionary(Of String, String)
        Dim rels As New Dictionary(Of String, String)
        Dim entry = zip.GetEntry("xl/_rels/workbook.xml.rels")
        If entry Is Nothing Then Return rels
        Dim doc = CargarXml(entry)
        If doc Is Nothing OrElse doc.Root Is Nothing Then Return rels
        Dim ns As XNamespace = doc.Root.Name.Namespace
        For Each rel As XElement In doc.Descendants(ns + "Relationship")
            Dim id = CStr(rel.Attribute("Id"))
            Dim target = CStr(rel.Attribute("Target"))
            If id = "" OrElse target = "" Then Continue For
            If target.StartsWith("/") Then
                target = target.TrimStart("/"c)
            Else
                target = "xl/" & target
            End If
            rels(id) = target.Replace("\", "/")
        Next
        Return rels
    End Function

    ''' <summary>
    ''' Maps each sheet name to its part path through the r:id relationship attribute; sheets
    ''' without a name or a known relationship are skipped.
    ''' </summary>
    Private Function LeerSheets(zip As ZipArchive, rels As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Dim sheets As New Dictionary(Of String, String)
        Dim entry = zip.GetEntry("xl/workbook.xml")
        If entry Is Nothing Then Return sheets
        Dim doc = CargarXml(entry)
        If doc Is Nothing OrElse doc.Root Is Nothing Then Return sheets
        Dim ns As XNamespace = doc.Root.Name.Namespace
        Dim rNs As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        For Each sheet As XElement In doc.Descendants(ns + "sheet")
            Dim nombreHoja = CStr(sheet.Attribute("name"))
            Dim rid = CStr(sheet.Attribute(rNs + "id"))
            If nombreHoja = "" OrElse rid = "" OrElse Not rels.ContainsKey(rid) Then Continue For
            sheets(nombreHoja) = rels(rid)
        Next
        Return sheets
    End Function

    ''' <summary>
    ''' Collects cells by row and 1-based column from their references, then emits rows in ascending
    ''' row order, each padded to the widest column found. Rows with no cells are not emitted, so
    ''' list positions can differ from sheet row numbers.
    ''' </summary>
    Private Function LeerSheet(entry As ZipArchiveEntry, sharedStrings As List(Of String)) As List(Of List(Of Object))
        Dim doc = CargarXml(entry)
        If doc Is Nothing OrElse doc.Root Is Nothing Then Return New List(Of List(Of Object))()
        Dim ns = doc.Root.Name.Namespace
        ' A sorted dictionary keeps rows in sheet order even if cells appear out of order in the
        ' XML.
        Dim byRowCol As New SortedDictionary(Of Integer, Dictionary(Of Integer, Object))()
        Dim maxCol As Integer = 0
        For Each c As XElement In doc.Descendants(ns + "c")
            Dim ref = CStr(c.Attribute("r"))
            If ref = "" Then Continue For
            Dim r = FilaDesdeReferencia(ref)
            Dim colIndex = ColumnaDesdeReferencia(ref)
            If r <= 0 OrElse colIndex <= 0 Then Continue For
            If Not byRowCol.ContainsKey(r) Then byRowCol(r) = New Dictionary(Of Integer, Object)()
            byRowCol(r)(colIndex) = ValorCelda(c, ns, sharedStrings)
            If colIndex > maxCol Then maxCol = colIndex
        Next
        Dim resultado As New List(Of List(Of Object))()
        For Each rowPair As KeyValuePair(Of Integer, Dictionary(Of Integer, Object)) In byRowCol
            Dim row As New List(Of Object)()
            For colIndex As Integer = 1 To maxCol
                row.Add(If(rowPair.Value.ContainsKey(colIndex), rowPair.Value(colIndex), Nothing))
            Next
            resultado.Add(row)
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Returns inline text, a shared string, a Decimal for any value that parses as an invariant
    ''' number, or otherwise the raw text. A shared index out of range yields "".
    ''' </summary>
    Private Function ValorCelda(c As XElement, ns As XNamespace, sharedStrings As List(Of String)) As Object
        If c Is Nothing Then Return Nothing
        If sharedStrings Is Nothing Then sharedStrings = New List(Of String)()
        Dim tipo = CStr(c.Attribute("t"))
        If tipo = "inlineStr" Then
            Dim textoCelda As New StringBuilder()
            For Each t As XElement In c.Descendants(ns + "t")
                textoCelda.Append(t.Value)
            Next
            Return textoCelda.ToString()
        End If
        Dim v = c.Element(ns + "v")
        If v Is Nothing Then Return Nothing
        If tipo = "s" Then
            Dim index As Integer
            If Integer.TryParse(v.Value, index) AndAlso index >= 0 AndAlso index < sharedStrings.Count Then Return sharedStrings(index)
            Return ""
        End If
        Dim d As Decimal
        ' Numbers, and any other stored value that parses as a number, come back as Decimal, so
        ' Numero converts them directly.
        If Decimal.TryParse(v.Value, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return d
        Return v.Value
    End Function

    ''' <summary>
    ''' Returns Nothing when the part cannot be opened or parsed, and callers then treat that part
    ''' as empty.
    ''' </summary>
    Private Function CargarXml(entry As ZipArchiveEntry) As XDocument
        If entry Is Nothing Then Return Nothing
        Try
            ' DTD processing is prohibited and no resolver is set, so documents that declare a DTD
            ' fail to load and return Nothing.
            Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing}
            Using s As Stream = entry.Open()
                Using reader As XmlReader = XmlReader.Create(s, settings)
                    Return XDocument.Load(reader)
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns the leading letters of a reference into a 1-based column: "AB12" gives 1 for A, then 1
    ''' * 26 + 2 = 28.
    ''' </summary>
    Private Function ColumnaDesdeReferencia(ref As String) As Integer
        If ref Is Nothing Then Return 0
        Dim n As Integer = 0
        For Each ch As Char In ref
            If Not Char.IsLetter(ch) Then Exit For
            n = n * 26 + (AscW(Char.ToUpperInvariant(ch)) - AscW("A"c) + 1)
        Next
        Return n
    End Function

    ''' <summary>
    ''' Collects every digit of the reference: "AB12" gives 12; a reference without digits gives 0,
    ''' which LeerSheet skips.
    ''' </summary>
    Private Function FilaDesdeReferencia(ref As String) As Integer
        If ref Is Nothing Then Return 0
        Dim sb As New StringBuilder()
        For Each ch As Char In ref
            If Char.IsDigit(ch) Then sb.Append(ch)
        Next
        Dim value As Integer
        If Integer.TryParse(sb.ToString(), value) Then Return value
        Return 0
    End Function

    ''' <summary>
    ''' Writes the template with one "Modelo" sheet. Its headers match the Raza variant of
    ''' EsEncabezadoModelo and also contain the keywords that the header detection and column
    ''' mapping look for.
    ''' </summary>
    Private Sub CrearModeloXlsx(path As String)
        If IO.File.Exists(path) Then IO.File.Delete(path)
        Dim encabezados As New List(Of String)(New String() {"Codigo", "Descripcion producto", "Raza", "Peso", "Rubro", "Costo sin IVA", "Stock"})
        Dim filas As New List(Of Object())()
        filas.Add(New Object() {"PROV-001", "Alimento perro adulto", "Todas las razas", "15", "Alimentos", "1000", "10"})
        ExcelXlsx.Guardar(path, "Modelo", encabezados, filas)
    End Sub

    Private Function CrearSheetModeloXml() As String
        Dim sb As New StringBuilder()
        sb.Append("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        sb.Append("<worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>")
        AgregarFilaModelo(sb, 1, New String() {"Codigo", "Descripcion producto", "Raza", "Peso", "Rubro", "Costo sin IVA", "Stock"})
        AgregarFilaModelo(sb, 2, New String() {"PROV-001", "Alimento perro adulto", "Todas las razas", "15", "Alimentos", "1000", "10"})
        sb.Append("</sheetData></worksheet>")
        Return sb.ToString()
    End Function

    Private Sub AgregarFilaModelo(sb As StringBuilder, fila As Integer, valores() As String)
        sb.Append("<row r=""" & fila.ToString(CultureInfo.InvariantCulture) & """>")
        For i As Integer = 0 To valores.Length - 1
            Dim referencia As String = ChrW(Asc("A"c) + i) & fila.ToString(CultureInfo.InvariantCulture)
            sb.Append("<c r=""" & referencia & """ t=""inlineStr""><is><t>")
            sb.Append(XmlTexto(valores(i)))
            sb.Append("</t></is></c>")
        Next
        sb.Append("</row>")
    End Sub

    ''' <summary>
    ''' Adds a zip entry holding the text encoded as UTF-8 without a byte order mark.
    ''' </summary>
    Friend Shared Sub AgregarZip(zip As ZipArchive, nombre As String, contenido As String)
        Dim entry = zip.CreateEntry(nombre, CompressionLevel.Optimal)
        Using writer As New StreamWriter(entry.Open(), New UTF8Encoding(False))
            writer.Write(contenido)
        End Using
    End Sub

    ''' <summary>
    ''' Escapes the five XML special characters, replacing "&amp;" first so the entities added later
    ''' are not escaped again: "A&amp;B&lt;1" becomes "A&amp;amp;B&amp;lt;1". Nothing gives "".
    ''' </summary>
    Friend Shared Function XmlTexto(contenido As String) As String
        If contenido Is Nothing Then Return ""
        Return contenido.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
    End Function

End Class
