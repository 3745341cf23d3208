Public Module Controles

    ''' <summary>
    ''' Adapta el formulario al tamaño de la pantalla: si lo que mide se
    ''' sale del monitor en el que está, ese lado se acota; el formulario
    ''' además puede desplazarse por si quedara alguna franja fuera, y se
    ''' mantiene siempre dentro de la parte usable del monitor. Si la
    ''' ventana está maximizada o minimizada no se toca nada.
    ''' </summary>
    Public Sub AdaptarPantalla(ByVal frm As Form)
        If frm Is Nothing Then Return

        Try
            ' Lets content beyond a shrunken client area still be reached by scrolling.
            frm.AutoScroll = True
        Catch

        End Try

        ' Runs once shown, so the monitor used is the one the form actually opened on.
        AddHandler frm.Shown, AddressOf FormShownAdaptar
    End Sub

    Private Sub FormShownAdaptar(ByVal sender As Object, ByVal e As EventArgs)
        Dim frm As Form = TryCast(sender, Form)
        If frm Is Nothing OrElse frm.WindowState <> FormWindowState.Normal Then Return

        Try
            Dim area As Rectangle = Screen.FromControl(frm).WorkingArea

            ' Dimensiones que se pueden usar sin salirse del monitor.
            Dim anchoObjetivo As Integer = Math.Min(frm.Width, area.Width)
            Dim altoObjetivo As Integer = Math.Min(frm.Height, area.Height)

            If anchoObjetivo <> frm.Width OrElse altoObjetivo <> frm.Height Then
                ' El tamaño mínimo no puede impedir la adaptación.
                frm.MinimumSize = New Size(Math.Min(frm.MinimumSize.Width, anchoObjetivo), _
                                           Math.Min(frm.MinimumSize.Height, altoObjetivo))
                frm.Size = New Size(anchoObjetivo, altoObjetivo)
            End If

            ' Se centra dentro de la parte usable del monitor.
            Dim x As Integer = area.Left + Math.Max(0, (area.Width - frm.Width) \ 2)
            Dim y As Integer = area.Top + Math.Max(0, (area.Height - frm.Height) \ 2)
            frm.Location = New Point(x, y)
        Catch
        End Try
    End Sub

    ''' <summary>Lee un valor entero de forma segura: si está vacío o no se
    ''' puede interpretar, devuelve el valor por defecto.</summary>
    Public Function ValorEntero(ByVal valor As Object, Optional ByVal valorPorDefecto As Integer = 0) As Integer
        If valor Is Nothing OrElse IsDBNull(valor) Then Return valorPorDefecto
        Dim resultado As Integer
        ' Parsing uses the current culture. A value such as "12.5" is not an integer and
        ' returns the default.
        If Integer.TryParse(valor.ToString(), resultado) Then
            Return resultado
        End If
        Return valorPorDefecto
    End Function

    ''' <summary>Lee un valor decimal de forma segura: si está vacío o no se
    ''' puede interpretar, devuelve el valor por defecto.</summary>
    Public Function ValorDecimal(ByVal valor As Object, Optional ByVal valorPorDefecto As Double = 0) As Double
        If valor Is Nothing OrElse IsDBNull(valor) Then Return valorPorDefecto
        Dim resultado As Double
        If Double.TryParse(valor.ToString(), resultado) Then
            Return resultado
        End If
        Return valorPorDefecto
    End Function

    ''' <summary>Lee un valor de texto de forma segura: si está vacío,
    ''' devuelve el valor por defecto.</summary>
    Public Function ValorTexto(ByVal valor As Object, Optional ByVal valorPorDefecto As String = "") As String
        If valor Is Nothing OrElse IsDBNull(valor) Then Return valorPorDefecto
        Return valor.ToString()
    End Function

    ''' <summary>Quita los controles del contenedor y libera esos controles y las fuentes
    ''' propias de ellos y de sus hijos.</summary>
    Public Sub VaciarControles(contenedor As Control)
        Dim fuentes As New List(Of Font)()
        ReunirFuentes(contenedor, fuentes)
        Dim anteriores(contenedor.Controls.Count - 1) As Control
        contenedor.Controls.CopyTo(anteriores, 0)
        contenedor.Controls.Clear()
        For Each anterior As Control In anteriores : anterior.Dispose() : Next
        For Each fuente As Font In fuentes : fuente.Dispose() : Next
    End Sub

    Private Sub ReunirFuentes(contenedor As Control, fuentes As List(Of Font))
        For Each hijo As Control In contenedor.Controls
            ' An inherited font is the parent's own instance and is not collected.
            If hijo.Font IsNot contenedor.Font Then fuentes.Add(hijo.Font)
            ReunirFuentes(hijo, fuentes)
        Next
    End Sub

End Module

''' <summary>Autocompletado en línea por palabras para cuadros de búsqueda:
''' al escribir tres letras o más de una palabra, aparece seleccionada la
''' terminación de la palabra conocida más usada, y se acepta escribiendo el
''' espacio. La lista de resultados se filtra con lo que se escribe, sin la
''' parte sugerida.</summary>
Public NotInheritable Class BuscadorPalabras

    ' Los cuadros de búsqueda activos, uno por cuadro.
    Private Shared ReadOnly _activos As New Dictionary(Of TextBox, BuscadorPalabras)

    ' Cuadros que están mostrando su texto de ayuda (gris) en lugar de un texto escrito.
    Private Shared ReadOnly _conAyuda As New HashSet(Of TextBox)

    ' Lo que cuenta como palabra: tres letras o más.
    Private Shared ReadOnly _rxPalabra As New System.Text.RegularExpressions.Regex("\p{L}{3,}")

    Private ReadOnly _tb As TextBox
    Private ReadOnly _alCambiar As Action(Of String)

    ' Palabras que se pueden sugerir, de más usada a menos, cada una escrita
    ' como aparece la primera vez que se vio.
    Private ReadOnly _vocab As New List(Of String)

    Private _escribiendo As Boolean = False
    Private _sugTexto As String = Nothing       ' texto en el que hay una sugerencia activa
    Private _sugInicio As Integer = 0			' adónde empieza la parte sugerida
    Private _ultimo As String = Nothing			' último filtro avisado

    ' Palabras conocidas hasta ahora, y la tabla de la que salieron, para no
    ' volver a explorarla si nada cambió.
    Private _tablaVista As DataTable = Nothing
    Private _filasVistas As Integer = -1
    Private _tablaCambio As Boolean = False

    ''' <summary>Tabla de donde se sacan las palabras que se van sugiriendo,
    ''' tal y como está en este momento. Si es Nothing, solo se usan las
    ''' palabras que se ingresaron a mano.</summary>
    Public Property FuenteTabla As Func(Of DataTable)

    ''' <summary>Columnas de las que se sacan las palabras que se sugieren.
    ''' Si es Nothing, se miran todas las columnas de tipo texto de la tabla,
    ''' dejando de lado las que son de estado (activo/activa, alerta visual,
    ''' etc.).</summary>
    Public Property ColumnasPalabras As String()

    Public Shared Function EsColumnaDeEstado(ByVal nombre As String) As Boolean
        Dim n As String = (If(nombre, "")).ToLowerInvariant()
        Return n = "activo" OrElse n = "activa" OrElse n = "alertavisual"
    End Function

    ''' <summary>Activa el buscador por palabras en un cuadro de búsqueda.
    ''' Devuelve el objeto creado. Cada vez que cambia el filtro se llama a
    ''' alCambiar con el texto que hay que buscar.</summary>
    Public Shared Function Activar(ByVal tb As TextBox, ByVal alCambiar As Action(Of String)) As BuscadorPalabras
        Dim b As New BuscadorPalabras(tb, alCambiar)
        _activos(tb) = b
        Return b
    End Function

    Private Sub New(ByVal tb As TextBox, ByVal alCambiar As Action(Of String))
        _tb = tb
        _alCambiar = alCambiar
        AddHandler tb.TextChanged, AddressOf AlCambiarTexto
        AddHandler tb.KeyPress, AddressOf AlPresionarTecla
        AddHandler tb.KeyUp, Sub(s, e) RevisarSiAcepto()
        AddHandler tb.MouseUp, Sub(s, e) RevisarSiAcepto()
        ' Drops the entry so the shared dictionary does not keep a disposed box.
        AddHandler tb.Disposed, Sub(s, e) _activos.Remove(tb)
    End Sub

    ''' <summary>Da el texto que hay que buscar: sin la parte sugerida si el
    ''' cuadro tiene un buscador por palabras con una sugerencia activa; si no,
    ''' el texto tal cual. Sirve haya o no un buscador por palabras.</summary>
    Public Shared Function TextoBusqueda(ByVal tb As TextBox) As String
        If tb Is Nothing OrElse _conAyuda.Contains(tb) Then Return ""
        Dim b As BuscadorPalabras = Nothing
        If _activos.TryGetValue(tb, b) AndAlso b.SugerenciaActiva Then
            ' The cut is within bounds because SugerenciaActiva has confirmed the text is the
            ' one the suggestion was made on.
            Return tb.Text.Substring(0, b._sugInicio)
        End If
        Return tb.Text
    End Function

    ''' <summary>Carga el baúl de palabras a partir de unos textos; cada
    ''' palabra cuenta una vez por texto. Las más usadas van primero.</summary>
    Public Sub CargarPalabras(ByVal textos As IEnumerable(Of String))
        _vocab.Clear()
        Dim cuenta As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim orden As New List(Of String)()

        If textos IsNot Nothing Then
            For Each t As String In textos
                If Not String.IsNullOrEmpty(t) Then
                    ' A word repeated within one text counts once for that text.
                    Dim yaContadas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each m As System.Text.RegularExpressions.Match In _rxPalabra.Matches(t)
                        If yaContadas.Add(m.Value) Then
                            Dim n As Integer
                            If cuenta.TryGetValue(m.Value, n) Then
                                cuenta(m.Value) = n + 1
                            Else
                                cuenta(m.Value) = 1
                                orden.Add(m.Value)
                            End If
                        End If
                    Next
                End If
            Next
        End If

        ' Order is most texts first, then shorter words, then alphabetical ignoring case.
        ' Example: "perro" in 5 rows comes before "perra" in 3.
        _vocab.AddRange(orden.OrderByDescending(Function(k) cuenta(k)) _
                             .ThenBy(Function(k) k.Length) _
                             .ThenBy(Function(k) k, StringComparer.OrdinalIgnoreCase))
    End Sub

    Private Sub AsegurarVocabulario()
        If FuenteTabla Is Nothing Then Return

        Dim t As DataTable = Nothing
        Try
            ' A failing source leaves the current word list as it was.
            t = FuenteTabla.Invoke()
        Catch
        End Try
        If t Is Nothing Then Return

        ' Si es la misma tabla de siempre y no hubo movimientos, el baúl
        ' de palabras sigue valiendo.
        If t Is _tablaVista AndAlso t.Rows.Count = _filasVistas AndAlso Not _tablaCambio Then Return
        If t IsNot _tablaVista Then
            If _tablaVista IsNot Nothing Then
                RemoveHandler _tablaVista.RowChanged, AddressOf AlCambiarFila
                RemoveHandler _tablaVista.RowDeleted, AddressOf AlCambiarFila
            End If
            AddHandler t.RowChanged, AddressOf AlCambiarFila
            AddHandler t.RowDeleted, AddressOf AlCambiarFila
        End If
        _tablaVista = t
        _filasVistas = t.Rows.Count
        _tablaCambio = False

        ' Se eligen las columnas útiles.
        Dim cols As New List(Of DataColumn)()
        For Each c As DataColumn In t.Columns
            If c.DataType Is GetType(String) AndAlso Not EsColumnaDeEstado(c.ColumnName) Then
                ' Listed names must match exactly, case included. Status columns are excluded
                ' even when listed.
                If ColumnasPalabras Is Nothing OrElse ColumnasPalabras.Contains(c.ColumnName) Then
                    cols.Add(c)
                End If
            End If
        Next

        ' Del texto de cada fila que no fue borrada, se sacan las palabras.
        Dim filas As New List(Of String)(t.Rows.Count)
        Dim buf As New System.Text.StringBuilder()
        For Each r As DataRow In t.Rows
            ' Deleted rows are skipped; reading values from a deleted row throws.
            If r.RowState <> DataRowState.Deleted Then
                buf.Clear()
                For Each c As DataColumn In cols
                    Dim v As Object = r(c)
                    If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                        ' The trailing space keeps words from adjacent columns from joining
                        ' into one match.
                        buf.Append(CStr(v)).Append(" "c)
                    End If
                Next
                filas.Add(buf.ToString())
            End If
        Next
        CargarPalabras(filas)
    End Sub

    Private Sub AlCambiarFila(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        _tablaCambio = True
    End Sub

    Private Function SugerenciaActiva() As Boolean
        ' A suggestion counts only while the text is unchanged and the selection covers
        ' exactly the suggested tail to the end. Any caret or selection move ends it.
        Return _sugTexto IsNot Nothing AndAlso _tb.SelectionLength > 0 AndAlso
               String.Equals(_tb.Text, _sugTexto, StringComparison.Ordinal) AndAlso
               _tb.SelectionStart = _sugInicio AndAlso _tb.SelectionStart + _tb.SelectionLength = _tb.TextLength
    End Function

    Private Sub Avisar()
        Dim b As String = TextoBusqueda(_tb)
        _ultimo = b
        If _alCambiar IsNot Nothing Then _alCambiar(b)
    End Sub

    Private Sub AlCambiarTexto(ByVal sender As Object, ByVal e As EventArgs)
        If _escribiendo Then Return
        ' Un cambio hecho a mano deja sin efecto la sugerencia.
        _sugTexto = Nothing
        Avisar()
    End Sub

    ' Si la sugerencia ya no está activa (se movió el cursor o la selección),
    ' deja de contar como tal y se avisa si cambió el filtro.
    Private Sub RevisarSiAcepto()
        If _sugTexto Is Nothing Then Return
        If SugerenciaActiva() Then Return
        _sugTexto = Nothing
        ' When a suggestion lapses, the tail becomes part of the filter. Example: "gato perr"
        ' turns into "gato perro". Notifies only if that differs from the last filter sent.
        If Not String.Equals(_tb.Text, _ultimo, StringComparison.Ordinal) Then Avisar()
    End Sub

    Private Sub AlPresionarTecla(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        If _tb.ReadOnly Then Return

        ' El espacio sobre una sugerencia activa la acepta. Una letra escrita
        ' al final del texto completa la palabra en curso (de tres letras o
        ' más) con la primera candidata del baúl, y lo que falta queda
        ' seleccionado.
        If e.KeyChar = " "c AndAlso SugerenciaActiva() Then
            ' The space is not marked handled. After the selection collapses to the end, the
            ' box adds the space there, and the resulting TextChanged reports the full text as
            ' the filter.
            _sugTexto = Nothing
            _tb.SelectionStart = _tb.TextLength
            _tb.SelectionLength = 0
            Return
        End If
        ' Only letters typed with the caret or selection reaching the end of the text trigger
        ' completion. Typing in the middle would lose the text after the caret.
        If Not Char.IsLetter(e.KeyChar) OrElse _
           _tb.SelectionStart + _tb.SelectionLength <> _tb.TextLength Then Return

        ' Builds the text as it will be after this key. Example: "gato perr" gives inicio 5
        ' and prefijo "perr". With "perro" in the list, the box shows "gato perro" with
        ' position 9, length 1 selected.
        Dim probar As String = _tb.Text.Substring(0, _tb.SelectionStart) & e.KeyChar
        Dim inicio As Integer = probar.LastIndexOf(" "c) + 1
        Dim prefijo As String = probar.Substring(inicio)
        If prefijo.Length < 3 OrElse Not prefijo.All(Function(c) Char.IsLetter(c)) Then Return

        AsegurarVocabulario()
        Dim w As String = _vocab.FirstOrDefault(Function(x) x.Length > prefijo.Length AndAlso _
                                                            x.StartsWith(prefijo, StringComparison.OrdinalIgnoreCase))
        If w Is Nothing Then Return

        ' The typed letter is already part of probar, so the key is marked handled; otherwise
        ' the box would insert it a second time over the new text.
        e.Handled = True
        ' Setting Text raises TextChanged. The flag makes AlCambiarTexto ignore that change so
        ' it does not drop the suggestion being built. Finally clears the flag even if setting
        ' the text throws.
        _escribiendo = True
        Try
            ' The typed prefix is replaced by the list word, so the result takes that word's
            ' casing, not what was typed.
            _tb.Text = probar.Substring(0, inicio) & w
            _tb.SelectionStart = inicio + prefijo.Length
            _tb.SelectionLength = w.Length - prefijo.Length
        Finally
            _escribiendo = False
        End Try
        ' Recorded only after the text and selection are set, because SugerenciaActiva
        ' compares against this exact text and start. Avisar then sends the text without the
        ' suggested tail.
        _sugTexto = _tb.Text
        _sugInicio = inicio + prefijo.Length
        Avisar()
    End Sub

    ''' <summary>Si lo que se escribe aparece en el texto al principio de
    ''' alguna palabra, sin distinguir mayúsculas.</summary>
    Public Shared Function EmpiezaPalabra(ByVal texto As String, ByVal f As String) As Boolean
        If String.IsNullOrEmpty(texto) OrElse String.IsNullOrEmpty(f) Then Return False
        Dim i As Integer = texto.IndexOf(f, StringComparison.OrdinalIgnoreCase)
        Do While i >= 0
            ' A match counts at the start or after a non-letter, non-digit. Otherwise the
            ' search resumes one position later, so later occurrences are still checked.
            If i = 0 OrElse Not Char.IsLetterOrDigit(texto(i - 1)) Then Return True
            i = texto.IndexOf(f, i + 1, StringComparison.OrdinalIgnoreCase)
        Loop
        Return False
    End Function

    ''' <summary>Orden de un resultado para el filtro, de mejor a peor: 0 si el
    ''' texto empieza con el filtro, 1 si lo hace alguna palabra, 2 si lo
    ''' contiene y 3 si no.</summary>
    Public Shared Function MejorScore(ByVal texto As String, ByVal f As String) As Integer
        If String.IsNullOrEmpty(texto) OrElse String.IsNullOrEmpty(f) Then Return 3
        If texto.StartsWith(f, StringComparison.OrdinalIgnoreCase) Then Return 0
        If EmpiezaPalabra(texto, f) Then Return 1
        If texto.IndexOf(f, StringComparison.OrdinalIgnoreCase) >= 0 Then Return 2
        Return 3
    End Function

    ''' <summary>Texto de ayuda en gris mientras el cuadro está vacío: se borra
    ''' al entrar y vuelve al salir si quedó vacío. Mientras se ve,
    ''' TextoBusqueda devuelve "".</summary>
    Public Shared Sub InstalarPlaceholder(ByVal tb As TextBox, ByVal texto As String)
        Dim mostrar As Action = Sub()
                                    _conAyuda.Add(tb)
                                    tb.ForeColor = Color.Gray
                                    tb.Text = texto
                                End Sub
        AddHandler tb.Enter, Sub(s, e)
                                 If _conAyuda.Remove(tb) Then
                                     tb.Text = ""
                                     tb.ForeColor = SystemColors.WindowText
                                 End If
                             End Sub
        AddHandler tb.Leave, Sub(s, e)
                                 If tb.Text = "" Then mostrar()
                             End Sub
        AddHandler tb.Disposed, Sub(s, e) _conAyuda.Remove(tb)
        If tb.Text = "" OrElse tb.Text = texto Then mostrar()
    End Sub

    ''' <summary>Si el filtro coincide con el texto: con tres letras o más,
    ''' en cualquier parte; con menos, al principio de una palabra.</summary>
    Public Shared Function Coincide(ByVal texto As String, ByVal f As String) As Boolean
        If String.IsNullOrEmpty(texto) OrElse String.IsNullOrEmpty(f) Then Return False
        If f.Length >= 3 Then Return texto.IndexOf(f, StringComparison.OrdinalIgnoreCase) >= 0
        Return EmpiezaPalabra(texto, f)
    End Function

    ''' <summary>Condición LIKE para filtrar una tabla con el mismo criterio
    ''' que Coincide. Se quitan los comodines y se duplican las comillas.</summary>
    Public Shared Function FiltroLike(ByVal columna As String, ByVal f As String) As String
        Dim t As String = (If(f, "")).Trim().Replace("[", "").Replace("]", "").Replace("*", "").Replace("%", "")
        ' An always-true condition, so an empty filter shows every row.
        If t = "" Then Return "1=1"
        t = t.Replace("'", "''")
        Dim c As String = "[" & columna & "]"
        ' Length is measured with the doubled quotes undone, so the three-character rule
        ' matches Coincide. Example: "o'n" becomes "o''n", four characters escaped but three
        ' real.
        If t.Replace("''", "'").Length >= 3 Then
            Return c & " LIKE '%" & t & "%'"
        End If
        ' A short filter matches at the start of the value or after a space, hyphen,
        ' parenthesis, slash or dot.
        Return "(" & c & " LIKE '" & t & "%' OR " & c & " LIKE '% " & t & "%' OR " & _
               c & " LIKE '%-" & t & "%' OR " & c & " LIKE '%(" & t & "%' OR " & _
               c & " LIKE '%/" & t & "%' OR " & c & " LIKE '%." & t & "%')"
    End Function

End Class
