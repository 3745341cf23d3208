' Builds the cards that show one reminder inside a calendar day, runs their edit, done and cancel
' actions against the Recordatorios table, filters an agenda tab's grid by free text, and exports
' a grid to an xlsx file. Each card button passes the tab name and the reminder id to one action,
' which updates or edits the row, reloads that day and then closes the day form if one was given.
' The search and export code share the grillas dictionary, keyed by tab name, and the search also
' switches between the grid and the panelCalendarioAgenda panel of the same tab. Export takes the
' visible columns and visible rows and hands headers and values to ExcelXlsx.Guardar. The Csv
' helpers format cell text as quoted, semicolon-separated fields.
Imports System.Data.SQLite
Imports System.IO
Imports System.Text
Imports JalnoLin.AccesoDatosSqlite
Imports JalnoLin.Modelos
Imports JalnoLin.JalnoLin.ControlesPersonalizados

Partial Public Class frmPrincipal
    Inherits Form

    ''' <summary>
    ''' Expects a row with Id, Estado, Tipo, Mensaje, Cliente, Mascota, Canal and FechaProgramada
    ''' columns. Null text fields become empty, except Cliente, which becomes "Sin cliente". Id is
    ''' converted without a null check, so a null Id throws. frmDia may be Nothing when the card is
    ''' not inside a day form.
    ''' </summary>
    Private Function CrearTarjetaRecordatorioDia(row As DataRow, nombre As String, frmDia As Form) As Control
        Dim idR = Convert.ToInt32(row("Id"))
        Dim estado = If(Not IsDBNull(row("Estado")), Convert.ToString(row("Estado")), "")
        Dim tipo = If(Not IsDBNull(row("Tipo")), Convert.ToString(row("Tipo")), "")
        Dim mensaje = If(Not IsDBNull(row("Mensaje")), Convert.ToString(row("Mensaje")), "")
        Dim cliente = If(Not IsDBNull(row("Cliente")), Convert.ToString(row("Cliente")), "Sin cliente")
        Dim mascota = If(Not IsDBNull(row("Mascota")), Convert.ToString(row("Mascota")), "")
        Dim canal = If(Not IsDBNull(row("Canal")), Convert.ToString(row("Canal")), "")

        ' The same state color paints both the left bar and the header label, so the state reads
        ' at a glance from either.
        Dim colorEstado = ColorRecordatorio(estado)
        Dim fechaProg As DateTime = DateTime.MinValue
        If Not IsDBNull(row("FechaProgramada")) Then
            ' If the text cannot be parsed, TryParse leaves fechaProg at DateTime.MinValue.
            DateTime.TryParse(Convert.ToString(row("FechaProgramada")), fechaProg)
        End If

        Dim card As New Panel() With {
            .Dock = DockStyle.Top, .Height = 108,
            .Margin = New Padding(0, 0, 0, 5),
            .BackColor = Color.White
        }

        Dim barra As Panel = New Panel() With {.Dock = DockStyle.Left, .Width = 4}
        barra.BackColor = colorEstado

        ' Five rows: header 20 px, client 18, pet or channel 16, message taking the rest, buttons
        ' 26. With the 108 px card and 4 + 2 px vertical padding, the message row gets about 108 -
        ' 6 - 80 = 22 px.
        Dim body As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5}
        body.BackColor = Color.Transparent
        body.Padding = New Padding(7, 4, 4, 2)
        With body
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 20))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 18))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 16))
            .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
            .RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        End With

        body.Controls.Add(New Label() With {.Text = tipo & "  ·  " & estado, .Dock = DockStyle.Fill, .Font = New Font("Segoe UI Semibold", 8.5F, FontStyle.Bold), .ForeColor = colorEstado, .AutoEllipsis = True, .BackColor = Color.Transparent}, 0, 0)
        body.Controls.Add(New Label() With {.Text = cliente, .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 8.0F), .ForeColor = Color.FromArgb(30, 41, 59), .AutoEllipsis = True, .BackColor = Color.Transparent}, 0, 1)
        ' Shows the pet, falling back to the channel when the pet is empty; if both are empty the
        ' line is blank.
        body.Controls.Add(New Label() With {.Text = If(mascota.Length > 0, mascota, canal), .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 7.5F), .ForeColor = Color.FromArgb(100, 115, 135), .AutoEllipsis = True, .BackColor = Color.Transparent}, 0, 2)
        body.Controls.Add(New Label() With {.Text = mensaje, .Dock = DockStyle.Fill, .Font = New Font("Segoe UI", 7.5F), .ForeColor = Color.FromArgb(120, 130, 145), .AutoEllipsis = True, .BackColor = Color.Transparent}, 0, 3)

        Dim pieTabla As TableLayoutPanel = New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1}
        pieTabla.BackColor = Color.Transparent
        pieTabla.Margin = New Padding(0)
        With pieTabla
            ' The shares add up to 100 (33.34 + 33.33 + 33.33), so the three buttons split the
            ' footer width evenly.
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.34F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
            .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        End With

        Dim btnEditar As New Button() With {
            .Text = "Editar", .Dock = DockStyle.Fill,
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 7.5F),
            .Margin = New Padding(0, 0, 2, 0)
        }
        btnEditar.FlatAppearance.BorderColor = Color.FromArgb(200, 210, 220)
        ' Each handler captures this reminder's id. The action redraws the day, and a day form,
        ' when there is one, is closed after it.
        AddHandler btnEditar.Click, Sub()
                                        Dim form As Form = frmDia
                                        EditarRecordatorioAgenda(nombre, idR)
                                        If form IsNot Nothing Then form.Close()
                                    End Sub

        Dim btnHecho As New Button() With {
            .Text = "Hecho", .Dock = DockStyle.Fill,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(232, 245, 233), .ForeColor = Color.FromArgb(30, 110, 60),
            .Font = New Font("Segoe UI", 7.5F), .Margin = New Padding(2, 0, 2, 0)
        }
        btnHecho.FlatAppearance.BorderColor = Color.FromArgb(160, 200, 170)
        AddHandler btnHecho.Click, Sub()
                                       Dim form As Form = frmDia
                                       MarcarRecordatorioHecho(nombre, idR)
                                       If form IsNot Nothing Then form.Close()
                                   End Sub

        Dim btnCancelar As New Button() With {
            .Text = "Cancelar", .Dock = DockStyle.Fill,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(255, 240, 240), .ForeColor = Color.FromArgb(140, 50, 50),
            .Font = New Font("Segoe UI", 7.5F), .Margin = New Padding(0)
        }
        btnCancelar.FlatAppearance.BorderColor = Color.FromArgb(220, 180, 180)
        AddHandler btnCancelar.Click, Sub()
                                          Dim form As Form = frmDia
                                          CancelarRecordatorio(nombre, idR)
                                          If form IsNot Nothing Then form.Close()
                                      End Sub

        pieTabla.Controls.Add(btnEditar, 0, 0)
        pieTabla.Controls.Add(btnHecho, 1, 0)
        pieTabla.Controls.Add(btnCancelar, 2, 0)

        body.Controls.Add(pieTabla, 0, 4)

        ' The Fill body is added before the Left bar, so the bar docks first and the body fills
        ' the remaining width. In the other order the body would cover the bar.
        card.Controls.Add(body)
        card.Controls.Add(barra)

        Return card
    End Function

    Private Sub EditarRecordatorioAgenda(nombre As String, idR As Integer)
        ' The day is read before the dialog, which can also delete the reminder.
        Dim fechaDia = FechaRecordatorio(idR)
        EditarRecordatorio(idR)
        RecargarDiaRecordatorios(nombre, fechaDia)
    End Sub

    ' "Enviado" is the only done state of a reminder (green in the calendar).
    Private Sub MarcarRecordatorioHecho(nombre As String, idR As Integer)
        ' Unlike cancelling, marking as done asks for no confirmation. The date is read after the
        ' update, and only Estado changes, so the same day is reloaded.
        BaseDatos.EjecutarSQL("UPDATE Recordatorios SET Estado='Enviado' WHERE Id=@Id", BaseDatos.Param("@Id", idR))
        RecargarDiaRecordatorios(nombre, FechaRecordatorio(idR))
    End Sub

    Private Sub CancelarRecordatorio(nombre As String, idR As Integer)
        ' Any answer other than Yes returns with the reminder unchanged and nothing reloaded.
        If MessageBox.Show("¿Confirmás cancelar este recordatorio?", "Recordatorios", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        BaseDatos.EjecutarSQL("UPDATE Recordatorios SET Estado='Cancelado' WHERE Id=@Id", BaseDatos.Param("@Id", idR))
        RecargarDiaRecordatorios(nombre, FechaRecordatorio(idR))
    End Sub

    ''' <summary>
    ''' An empty or blank text clears the filter and shows the calendar instead of the grid. When
    ''' campo names a column of the table, only that column is searched. Otherwise the search covers
    ''' the known text columns that exist. Unknown tab names are ignored.
    ''' </summary>
    Private Sub BuscarHistorialAgenda(nombre As String, texto As String, Optional campo As String = "")
        If Not grillas.ContainsKey(nombre) Then Exit Sub
        Dim grilla = grillas(nombre)
        Dim textoBusq As String = texto.Trim()
        Dim tieneCalendario = panelCalendarioAgenda.ContainsKey(nombre)

        ' A DataTable source is rebound to its DefaultView so RowFilter can apply. For any other
        ' source dv stays Nothing.
        Dim dv As DataView = TryCast(grilla.DataSource, DataView)
        If dv Is Nothing Then
            Dim dt As DataTable = TryCast(grilla.DataSource, DataTable)
            If dt IsNot Nothing Then
                dv = dt.DefaultView
                grilla.DataSource = dv
            End If
        End If

        If textoBusq = "" Then
            If dv IsNot Nothing Then dv.RowFilter = ""
            If tieneCalendario Then panelCalendarioAgenda(nombre).Visible = True
            grilla.Visible = False
            Return
        End If

        ' With search text but no filterable source, the method returns before hiding the
        ' calendar.
        If dv Is Nothing Then Exit Sub

        If tieneCalendario Then panelCalendarioAgenda(nombre).Visible = False
        grilla.Visible = True
        ' While the grid is shown, its row is the turno Editar acts on (VerDetalleGenerico).
        turnoSeleccionadoId = 0

        ' Escapes the text for a RowFilter LIKE pattern: [, ], * and % are wrapped in brackets so
        ' they match literally, and a single quote is doubled. For example "50%" becomes "50[%]"
        ' and "O'Neil" becomes "O''Neil".
        Dim sbEsc As New StringBuilder()
        For Each ch As Char In textoBusq
            If ch = "["c OrElse ch = "]"c OrElse ch = "*"c OrElse ch = "%"c Then
                sbEsc.Append("["c).Append(ch).Append("]"c)
            ElseIf ch = "'"c Then
                sbEsc.Append("''")
            Else
                sbEsc.Append(ch)
            End If
        Next
        Dim textoEsc As String = sbEsc.ToString()
        Dim partes As New List(Of String)
        If campo.Length > 0 AndAlso dv.Table.Columns.Contains(campo) Then
            ' For campo "Cliente" and text "ana" this gives [Cliente] LIKE '%ana%', a substring
            ' match.
            partes.Add(String.Format("[{0}] LIKE '%{1}%'", campo, textoEsc))
        Else
            ' A row passes if any present column matches, since the parts are joined with OR.
            Dim columnasTexto = {"Cliente", "Mascota", "Servicio", "Especie", "Estado", "Tipo", "Responsable", "Telefono", "WhatsApp", "Sucursal"}
            For Each col In columnasTexto
                If dv.Table.Columns.Contains(col) Then
                    partes.Add(String.Format("[{0}] LIKE '%{1}%'", col, textoEsc))
                End If
            Next
        End If

        ' If none of the columns exist, the filter stays empty and all rows show. The tab keeps its
        ' caption: SeleccionarTab, CargarTodo and CargarTabSiPendiente find it by that name.
        dv.RowFilter = If(partes.Count > 0, String.Join(" OR ", partes), "")
    End Sub

    ''' <summary>
    ''' Everything is reloaded only when the importer closes with OK. Any exception while showing it
    ''' is reported with its message and stack trace.
    ''' </summary>
    Private Sub ImportarListaProveedor()
        Try
            Using form As New frmImportarListaProveedor
                If form.ShowDialog(Me) = DialogResult.OK Then
                    CargarTodo()
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show(
                "No se pudo abrir el importador de lista de proveedor." & vbCrLf & vbCrLf &
                ex.Message & vbCrLf & vbCrLf & ex.StackTrace,
                "Importar lista de proveedor",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ExportarGrilla(nombreTab As String)
        If grillas.ContainsKey(nombreTab) Then ExportarDataGridView(grillas(nombreTab), nombreTab)
    End Sub

    ''' <summary>
    ''' A Nothing grid or one with no rows shows a notice and no save dialog.
    ''' </summary>
    Private Sub ExportarDataGridView(grilla As DataGridView, nombreTab As String)
        If grilla Is Nothing OrElse grilla.Rows.Count = 0 Then
            MessageBox.Show("No hay datos para exportar.", nombreTab, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Using dlg As New SaveFileDialog()
            dlg.Title = "Exportar a Excel"
            dlg.Filter = "Excel (*.xlsx)|*.xlsx"
            ' The suggested name is the sanitized tab name plus a yyyyMMdd_HHmm stamp. For
            ' example, "Stock / Lote" becomes "Stock___Lote_" followed by the stamp and ".xlsx".
            dlg.FileName = NombreArchivoSeguro(nombreTab) & "_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & ".xlsx"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            Dim columnas = ColumnasVisiblesOrdenadas(grilla)
            Dim encabezados As New List(Of String)
            For Each c In columnas
                encabezados.Add(c.HeaderText)
            Next
            Dim filas As New List(Of Object())
            For Each row As DataGridViewRow In grilla.Rows
                ' Skips the new-row placeholder and any row the user cannot see, so only displayed
                ' rows are exported.
                If row.IsNewRow OrElse Not row.Visible Then Continue For
                Dim vals(columnas.Count - 1) As Object
                For i = 0 To columnas.Count - 1
                    Dim v = row.Cells(columnas(i).Name).Value
                    ' Empty cells in numeric columns are written as decimal 0 so those columns
                    ' have no gaps. Empty cells in other columns keep their null value.
                    If (v Is Nothing OrElse IsDBNull(v)) AndAlso EsColumnaNumerica(columnas(i)) Then v = 0D
                    vals(i) = v
                Next
                filas.Add(vals)
            Next

            ' A failed save, such as a file still open in Excel, shows a warning and returns
            ' before the success message.
            Try
                ExcelXlsx.Guardar(dlg.FileName, nombreTab, encabezados, filas)
            Catch ex As Exception
                MessageBox.Show("No se pudo guardar el archivo. Si está abierto en Excel, cerralo y probá de nuevo." + vbCrLf + vbCrLf + ex.Message, nombreTab, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End Try
        End Using
        MessageBox.Show("Planilla exportada correctamente.", nombreTab, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Quotes a field and doubles its inner quotes, so He said "hi" becomes "He said ""hi""".
    ''' Nothing becomes "".
    ''' </summary>
    Private Function Csv(valor As String) As String
        If valor Is Nothing Then valor = ""
        valor = valor.Replace("""", """""")
        Return """" & valor & """"
    End Function

    ''' <summary>
    ''' Dates are shown as dd/MM/yyyy HH:mm and Decimal, Double and Single values with two decimals,
    ''' e.g. 3.456 gives 3.46 with the current culture's separator. Null and DBNull give "".
    ''' </summary>
    Private Function ValorCeldaExcel(valor As Object) As String
        If valor Is Nothing OrElse valor Is DBNull.Value Then Return ""
        If TypeOf valor Is DateTime Then Return DirectCast(valor, DateTime).ToString("dd/MM/yyyy HH:mm")
        If TypeOf valor Is Decimal OrElse TypeOf valor Is Double OrElse TypeOf valor Is Single Then
            Return Convert.ToDecimal(valor).ToString("0.00")
        End If
        Return Convert.ToString(valor)
    End Function

    ''' <summary>
    ''' Replaces each character that Windows forbids in file names, and each space, with an
    ''' underscore.
    ''' </summary>
    Private Function NombreArchivoSeguro(texto As String) As String
        Dim salida = texto
        For Each c In Path.GetInvalidFileNameChars()
            salida = salida.Replace(c, "_"c)
        Next
        Return salida.Replace(" ", "_").Replace("/", "_")
    End Function

    ''' <summary>
    ''' Headers are quoted like values and separated by semicolons.
    ''' </summary>
    Private Function CsvEncabezados(columnas As List(Of DataGridViewColumn)) As String
        Dim p As New List(Of String)
        For Each c In columnas
            p.Add(Csv(c.HeaderText))
        Next
        Return String.Join(";", p.ToArray())
    End Function

    Private Function CsvFila(row As DataGridViewRow, columnas As List(Of DataGridViewColumn)) As String
        Dim p As New List(Of String)
        For Each c In columnas
            Dim valor = row.Cells(c.Name).Value
            Dim texto = ValorCeldaExcel(valor)
            ' An empty numeric cell is written as "0.00", matching the zero used in the xlsx
            ' export.
            If texto = "" AndAlso EsColumnaNumerica(c) Then texto = "0.00"
            p.Add(Csv(texto))
        Next
        Return String.Join(";", p.ToArray())
    End Function

    ''' <summary>
    ''' Integer types count as numeric too. A column with no ValueType counts as not numeric.
    ''' </summary>
    Private Function EsColumnaNumerica(columna As DataGridViewColumn) As Boolean
        Dim tipo = columna.ValueType
        If tipo Is Nothing Then Return False
        Return tipo Is GetType(Decimal) OrElse
               tipo Is GetType(Double) OrElse
               tipo Is GetType(Single) OrElse
               tipo Is GetType(Integer) OrElse
               tipo Is GetType(Long) OrElse
               tipo Is GetType(Short)
    End Function

End Class
