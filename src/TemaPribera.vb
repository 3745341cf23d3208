''' <summary>
''' Restyles Windows Forms buttons and DataGridView grids lazily. Per-control theme state lives in a
''' ConditionalWeakTable keyed by control, so a control is classified only the first time it has no
''' entry, and its entry disappears with it. AplicarTemaA (a whole control tree) and AlPintarControl
''' (one window handle) both route buttons to AplicarBoton. AplicarBoton classifies a button by its
''' normalised text and design-time colours, restyles it, then hooks PintarBoton and the two
''' colour-change handlers. The Aplicando flag must wrap the theme's own colour changes so those
''' handlers can tell them apart from changes made by a screen. EstiloBtnBarra and EstiloChip style
''' buttons by hand and register them as explicit, and IconoBarra draws the 16x16 icons both paths
''' share.
''' </summary>
Public Module TemaPribera

    ' Tema visual de la aplicación (Windows Forms).
    '
    ' Define la paleta, el trato de los botones y los iconos de las barras de
    ' acciones desde un único lugar. Un filtro de mensajes (IniciarTema) detecta
    ' cada botón la primera vez que se dibuja. Lo clasifica por su TEXTO y por
    ' los colores que traía de la pantalla de diseño. Después le da la forma
    ' nueva (plana, esquinas suaves) y, si corresponde, el color de su acción
    ' y un icono propio.
    ' Las grillas reciben encabezados oscuros y una selección suave.
    ' Un botón con región, imagen de fondo, FlatStyle.System o Tag "sin-tema",
    ' o uno marcado con SinTema(), no se toca.

    ' ========================================================================
    '  LA PALETA
    ' ========================================================================

    Private Const FlagsTextoBtnBarra As TextFormatFlags =
        TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or
        TextFormatFlags.NoPadding

    ' Acento de la app: el azul de la marca.
    Private ReadOnly ColorMarca As Color = Color.FromArgb(21, 101, 192)
    ' Verde de confirmación.
    Private ReadOnly ColorVerde As Color = Color.FromArgb(0, 150, 100)
    ' Rojo de acción destructiva.
    Private ReadOnly ColorRojo As Color = Color.FromArgb(185, 28, 28)
    ' Ámbar de advertencia.
    Private ReadOnly ColorAmbar As Color = Color.FromArgb(217, 119, 6)
    ' Gris oscuro de los textos.
    Private ReadOnly ColorOscuro As Color = Color.FromArgb(30, 41, 59)
    ' Gris medio.
    Private ReadOnly ColorGris As Color = Color.FromArgb(100, 116, 139)
    ' El borde neutro suave de los botones.
    Private ReadOnly ColorBordeSuave As Color = Color.FromArgb(203, 213, 225)

    ' Estado del tema por control (sin impedir que el control se libere).
    Private ReadOnly _estados As New Runtime.CompilerServices.ConditionalWeakTable(Of Control, EstadoTema)()

    ' ShowFocusCues es una propiedad protegida de Control, por eso se lee por
    ' reflexión; si no se puede leer se asume que se muestra el foco.
    Private ReadOnly _piFoco As Reflection.PropertyInfo =
        GetType(Control).GetProperty("ShowFocusCues", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)

    ''' <summary>
    ''' Set by the first IniciarTema call; later calls return before a second message filter is
    ''' added.
    ''' </summary>
    Private _iniciado As Boolean

#Region "Tema normalizado"

    ' Activa el pintado automático (se llama una vez al arrancar).
    Public Sub IniciarTema()
        If _iniciado Then Exit Sub
        _iniciado = True
        ' A message filter sees messages before they are dispatched by the application's message
        ' loop, so from here on every window pumped by that loop can reach AlPintarControl through
        ' the filter.
        Application.AddMessageFilter(New FiltroTemaPribera())
    End Sub

    ' Excluye un control de la modernización automática.
    Public Sub SinTema(ByVal c As Control)
        If c Is Nothing Then Exit Sub

        Dim e As EstadoTema = Nothing
        ' An existing entry is reused so flags set earlier survive. Because AplicarBoton
        ' classifies only controls that have no entry, marking a button before it is first painted
        ' means it is never restyled.
        If Not _estados.TryGetValue(c, e) Then
            e = New EstadoTema()
            _estados.Add(c, e)
        End If
        ' If the button was already classified and hooked, this stops AlCambiarFondoBoton from
        ' reacting, but the colours already applied and the Paint handler stay.
        e.Excluido = True
    End Sub

    ' Marca un botón estilado a mano: el tema automático no lo recolorea.
    Private Sub RegistrarExplicito(ByVal btn As Button)
        Dim est As EstadoTema = Nothing
        ' Creating the entry here means AplicarBoton later finds it and skips classification,
        ' which keeps the colours set by EstiloBtnBarra or EstiloChip.
        If Not _estados.TryGetValue(btn, est) Then
            est = New EstadoTema()
            _estados.Add(btn, est)
        End If
        est.Explicito = True
        ' Excluido is cleared so a hand-styled button counts as explicit even if SinTema marked it
        ' before. If the automatic theme had already hooked the button, AlCambiarFondoBoton now
        ' returns early because Explicito is set.
        est.Excluido = False
    End Sub

#End Region

    ' ========================================================================
    '  APLICACIÓN DEL TEMA
    ' ========================================================================

#Region "Aplicar el tema a las pantallas"

    ' Aplica el tema a un control y a todos sus hijos.
    Public Sub AplicarTemaA(ByVal raiz As Control)
        If raiz Is Nothing Then Exit Sub

        ' Each recursive call has its own Try. A failure while styling one control therefore skips
        ' only that control's descendants, and the caller's loop continues with its siblings.
        Try
            Dim btn = TryCast(raiz, Button)
            If btn IsNot Nothing Then AplicarBoton(btn)

            Dim g = TryCast(raiz, DataGridView)
            If g IsNot Nothing Then AplicarGrilla(g)

            ' Children of every control are visited, including those of buttons and grids; only
            ' Button and DataGridView instances are changed.
            For Each hijo As Control In raiz.Controls
                AplicarTemaA(hijo)
            Next
        Catch
            ' Pintar nunca puede romper el funcionamiento de las pantallas.
        End Try
    End Sub

    ' Lo llama el filtro de mensajes con el Handle del control que se va a
    ' dibujar: desde el Handle se llega al Button o al DataGridView.
    Friend Sub AlPintarControl(ByVal hwnd As IntPtr)
        Try
            ' Control.FromHandle returns Nothing for a window that is not a WinForms control of
            ' this process, which ends the call.
            Dim c As Control = Control.FromHandle(hwnd)
            If c Is Nothing Then Exit Sub

            Dim btn = TryCast(c, Button)
            If btn IsNot Nothing Then
                AplicarBoton(btn)
                Exit Sub
            End If

            Dim g = TryCast(c, DataGridView)
            If g IsNot Nothing Then AplicarGrilla(g)
        Catch
        End Try
    End Sub

    ' Da el trato a un botón una única vez: la primera vez lo clasifica, le
    ' aplica el estilo y engancha su pintado propio.
    Private Sub AplicarBoton(ByVal btn As Button)
        Dim est As EstadoTema = Nothing

        ' The whole body runs only while the button has no entry. After that, AplicarBoton is a
        ' single table lookup, which matters because the same button can reach it again and again
        ' through AlPintarControl.
        If Not _estados.TryGetValue(btn, est) Then
            est = New EstadoTema()
            _estados.Add(btn, est)

            ' Botones con dibujo propio o marcados "sin-tema" quedan como están.
            If btn.Region IsNot Nothing OrElse
               btn.BackgroundImage IsNot Nothing OrElse
               btn.FlatStyle = FlatStyle.System OrElse
               String.Equals(TryCast(btn.Tag, String), "sin-tema", StringComparison.OrdinalIgnoreCase) Then
                ' The entry is added before this exit, so an excluded button is not examined
                ' again. It gets no handlers, and AlCambiarFondoBoton would ignore it anyway.
                est.Excluido = True
                Exit Sub
            End If

            ' Finally resets the flag even if classification throws. In that case the handlers
            ' below are not attached, and because the entry already exists, later calls do not
            ' retry the button.
            est.Aplicando = True
            Try
                ClasificarYAplicar(btn, est)
            Finally
                est.Aplicando = False
            End Try

            ' The handlers are attached only after classification, so the colour changes made by
            ' ClasificarYAplicar never reach AlCambiarFondoBoton or AlCambiarTextoBoton.
            AddHandler btn.Paint, AddressOf PintarBoton
            AddHandler btn.BackColorChanged, AddressOf AlCambiarFondoBoton
            AddHandler btn.ForeColorChanged, AddressOf AlCambiarTextoBoton
            ' Forces a repaint through PintarBoton now that it is attached.
            btn.Invalidate()
        End If
    End Sub

    ' Clasifica el botón por su texto y sus colores de diseño y le aplica el
    ' trato y el color que corresponden.
    Private Sub ClasificarYAplicar(ByVal btn As Button, ByVal est As EstadoTema)
        ' entorno is the first opaque ancestor colour. It is used to detect buttons that blend
        ' into their container.
        Dim entorno As Color = FondoPadre(btn)
        Dim fondo As Color
        ' Only an opaque, explicitly set back colour counts. A transparent colour or the
        ' visual-style default is treated as white. Mono keeps UseVisualStyleBackColor True after
        ' BackColor is set, so a colour other than the default also counts.
        If (Not btn.UseVisualStyleBackColor OrElse btn.BackColor <> SystemColors.Control) AndAlso btn.BackColor.A >= 255 Then
            fondo = btn.BackColor
        Else
            fondo = Color.White
        End If

        ' Every keyword test below uses the normalised text. For example, "+ Nuevo  cliente"
        ' becomes "nuevo cliente": lower case, the leading "+" and space dropped, and the double
        ' space collapsed.
        Dim texto As String = TextoNormalizado(btn.Text)
        ' Fondo claro: botón clásico.
        Dim esClasico As Boolean = Luminancia(fondo) >= 0.86F
        ' Fondo de color con letra clara.
        Dim esDeColor As Boolean = Not esClasico AndAlso Luminancia(btn.ForeColor) >= 0.8F
        ' Un botón plano sin borde.
        Dim sinBordeBase As Boolean = (btn.FlatStyle = FlatStyle.Flat) AndAlso btn.FlatAppearance.BorderSize = 0
        ' Un botón que se confunde con su entorno conserva su color.
        Dim sinCambioColor As Boolean = Parecido(fondo, entorno) AndAlso
            (Not esClasico OrElse sinBordeBase)

        ' Guarda lo que traía de la pantalla de diseño.
        est.ForeOriginal = btn.ForeColor
        ' The flags above are computed from the design colours before anything changes. A
        ' ColorMarca background gives Luminancia about 0.34, so the button is not classic, and
        ' white text (1.0, at least 0.8) makes it esDeColor. ForeOriginal and ImagenOriginal are
        ' saved so AlCambiarFondoBoton can restore them.
        est.ImagenOriginal = btn.Image

        ' La forma nueva: plana.
        btn.FlatStyle = FlatStyle.Flat
        ' UseVisualStyleBackColor has to be False, or the BackColor assigned below would give way
        ' to the visual-style look.
        btn.UseVisualStyleBackColor = False

        ' Only a button still on the default cursor gets the hand cursor; a cursor chosen at
        ' design time is kept.
        If btn.Cursor Is Cursors.Default Then btn.Cursor = Cursors.Hand

        Dim colorIcono As Color
        If sinCambioColor Then
            ' A blending button keeps its own background. A coloured one with more than two
            ' characters of text gets a border 28% lighter toward white. Short labels such as "ok"
            ' and classic flat borderless buttons stay without a border.
            btn.BackColor = fondo
            If Not esClasico AndAlso texto.Length > 2 Then
                btn.FlatAppearance.BorderSize = 1
                btn.FlatAppearance.BorderColor = MezclarColor(fondo, Color.White, 0.28F)
            Else
                btn.FlatAppearance.BorderSize = 0
            End If
            ' In this branch the icon follows the existing text colour and Normalizado stays
            ' False, so a later BackColor change only repaints.
            colorIcono = btn.ForeColor
        ElseIf EsPeligro(texto) AndAlso (esDeColor OrElse esClasico) Then
            ' Acción destructiva: blanco con letra roja.
            est.Normalizado = esDeColor
            ' Normalizado is set only when a coloured button is whitened. AlCambiarFondoBoton can
            ' then restore its original text colour if a screen later sets the background. A
            ' classic button turned red is not undone that way.
            btn.BackColor = Color.White
            btn.ForeColor = ColorRojo
            btn.FlatAppearance.BorderSize = 1
            btn.FlatAppearance.BorderColor = Color.FromArgb(240, 199, 199)
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(254, 242, 242)
            btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(254, 226, 226)
            colorIcono = ColorRojo
        ElseIf esDeColor AndAlso EsSecundario(texto) AndAlso Not EsAccionPrincipal(btn) Then
            ' Acción secundaria pintada de color: pasa a blanco, el icono
            ' conserva el color de la acción.
            est.Normalizado = True
            ' The icon colour is taken from the palette tone of the old background before
            ' BackColor turns white, so the icon keeps the action colour. Default-action buttons
            ' (OK or Yes result, or the form's AcceptButton) never reach this branch and stay
            ' coloured.
            colorIcono = NormalizarColor(fondo)
            btn.BackColor = Color.White
            btn.ForeColor = ColorOscuro
            btn.FlatAppearance.BorderSize = 1
            ' Empty border and hover colours make PintarBoton derive them from the white
            ' background: a ColorBordeSuave border, and a 6% shift toward ColorOscuro on hover.
            btn.FlatAppearance.BorderColor = Color.Empty
            btn.FlatAppearance.MouseOverBackColor = Color.Empty
            btn.FlatAppearance.MouseDownBackColor = Color.Empty
        ElseIf esDeColor Then
            ' Botón de color: se lleva al tono de la paleta.
            Dim colorTono As Color = NormalizarColor(fondo)
            ' BackColor is reassigned only when the palette tone differs, so a button already in a
            ' palette colour keeps its design hover and pressed colours. For example, (0,150,100)
            ' has hue 160, saturation 1 and brightness about 0.29, so it maps to ColorVerde, which
            ' is the same colour.
            If colorTono.ToArgb() <> fondo.ToArgb() Then
                btn.BackColor = colorTono
                btn.FlatAppearance.MouseOverBackColor = Color.Empty
                btn.FlatAppearance.MouseDownBackColor = Color.Empty
            End If
            ' With BorderSize 1 and an empty BorderColor, PintarBoton draws the border as the fill
            ' darkened 12% toward black.
            btn.FlatAppearance.BorderSize = 1
            btn.FlatAppearance.BorderColor = Color.Empty
            colorIcono = btn.ForeColor
        ElseIf esClasico Then
            ' Botón clásico claro: fondo blanco, letra oscura.
            btn.BackColor = If(Luminancia(fondo) >= 0.93F, Color.White, fondo)
            ' Above, near-white backgrounds (luminance at least 0.93) snap to pure white, while
            ' light tints between 0.86 and 0.93 are kept. EsTextoNegro is true for dark
            ' unsaturated text such as pure black (luminance 0, saturation 0), which is replaced
            ' by ColorOscuro; coloured text is left as it is.
            If EsTextoNegro(btn.ForeColor) Then
                btn.ForeColor = ColorOscuro
            End If
            If sinBordeBase Then
                btn.FlatAppearance.BorderSize = 0
            Else
                btn.FlatAppearance.BorderSize = 1
            End If
            ' A grey such as (64,64,64), with saturation 0 and Luminancia about 0.25, gives
            ' ColorMarca. ColorOscuro itself has saturation about 0.33 and luminance about 0.16,
            ' so it counts as EsColorido and the icon keeps the text colour.
            colorIcono = If(EsColorido(btn.ForeColor) OrElse Luminancia(btn.ForeColor) > 0.3F, btn.ForeColor, ColorMarca)
        Else
            ' Reached only when the button is neither classic nor esDeColor, for example a
            ' mid-grey background with dark text; its colours stay as designed.
            colorIcono = btn.ForeColor
        End If

        ' El icono del botón.
        If btn.Image Is Nothing Then
            ' Only buttons without a design image get an automatic icon. A button that has one
            ' gets it retinted only when the branch above set Normalizado.
            AgregarIconoAuto(btn, est, texto, colorIcono)
        ElseIf est.Normalizado Then
            ' La imagen que ya traía se tiñe con el color de la acción.
            est.ImagenTema = TenirImagen(btn.Image, colorIcono)
            ' The tinted copy is kept in ImagenTema so AlCambiarFondoBoton can check by reference
            ' whether the button still shows it before restoring ImagenOriginal.
            btn.Image = est.ImagenTema
        End If
    End Sub

    ' Si la pantalla cambia el fondo del botón por programa, se deshace la
    ' normalización para que mande el color puesto por la pantalla.
    Private Sub AlCambiarFondoBoton(ByVal sender As Object, ByVal e As EventArgs)
        Dim btn = TryCast(sender, Button)
        Dim est As EstadoTema = Nothing
        If btn Is Nothing OrElse Not _estados.TryGetValue(btn, est) Then Exit Sub
        ' This check is why every colour change made by the theme itself is wrapped in Aplicando:
        ' without it, the theme's own assignments would trigger the undo below.
        If est.Aplicando OrElse est.Explicito OrElse est.Excluido Then Exit Sub

        ' The undo happens only while the theme's whitening is in effect and the screen has not
        ' set the text colour itself. Once AppCambioTexto is set, the screen's text colour wins
        ' and Normalizado stays True.
        If est.Normalizado AndAlso Not est.AppCambioTexto Then
            est.Aplicando = True
            Try
                ' This assignment raises ForeColorChanged, but AlCambiarTextoBoton skips it
                ' because Aplicando is True, so the restore does not mark AppCambioTexto.
                btn.ForeColor = est.ForeOriginal
                If est.IconoAgregado Then
                    ' An automatically added icon is dropped entirely, and PrefijoOculto is
                    ' cleared so TextoAMostrar shows the full text with its leading symbol again.
                    btn.Image = Nothing
                    est.PrefijoOculto = False
                ElseIf est.ImagenTema IsNot Nothing AndAlso btn.Image Is est.ImagenTema Then
                    btn.Image = est.ImagenOriginal
                End If
                btn.FlatAppearance.MouseOverBackColor = Color.Empty
                btn.FlatAppearance.MouseDownBackColor = Color.Empty
                btn.FlatAppearance.BorderColor = Color.Empty
            Finally
                est.Aplicando = False
            End Try
            ' Cleared only after the restore, so later background changes go straight to the
            ' repaint.
            est.Normalizado = False
        End If
        ' Runs for every change that is not ignored, including those that undo nothing, so the new
        ' BackColor is drawn by PintarBoton.
        btn.Invalidate()
    End Sub

    ' Anota que la pantalla cambió el color del texto por programa.
    Private Sub AlCambiarTextoBoton(ByVal sender As Object, ByVal e As EventArgs)
        Dim btn = TryCast(sender, Button)
        Dim est As EstadoTema = Nothing
        ' Any ForeColor change outside Aplicando is taken as set by the screen. The flag stays set
        ' from then on and blocks the undo in AlCambiarFondoBoton for that button.
        If btn IsNot Nothing AndAlso _estados.TryGetValue(btn, est) AndAlso Not est.Aplicando Then
            est.AppCambioTexto = True
        End If
    End Sub

    ' Agrega un icono a un botón sin imagen según su texto o el símbolo con el
    ' que empieza, siempre que el botón tenga lugar para el icono.
    Private Sub AgregarIconoAuto(ByVal btn As Button, ByVal est As EstadoTema,
                                  ByVal texto As String, ByVal cIcono As Color)
        ' AutoSize buttons would grow with an added image, so they are skipped, as are buttons
        ' shorter than 24 or taller than 46 px.
        If btn.AutoSize OrElse btn.Height < 24 OrElse btn.Height > 46 Then Exit Sub

        Dim prefijo As String = If(btn.Text, "").Trim()
        ' prefijo is the raw trimmed text, used to inspect the first character. The normalised
        ' text must have at least two characters, so single-letter or symbol-only captions get no
        ' icon.
        If prefijo = "" OrElse texto.Length < 2 Then Exit Sub

        Dim clave As String = ""
        Dim prefijado As Boolean = False

        ' Text that starts with a known symbol uses the symbol table: "+ Agregar" gives "nuevo"
        ' and is marked prefijado, so the "+" is hidden when painted. An unknown symbol falls back
        ' to the wording, while text starting with a digit gets no icon.
        If Not Char.IsLetter(prefijo.Chars(0)) Then
            clave = ClavePrefijo(prefijo)
            If clave <> "" Then
                prefijado = True
            ElseIf Not Char.IsDigit(prefijo.Chars(0)) Then
                clave = ClaveIconoAuto(texto)
            End If
        Else
            clave = ClaveIconoAuto(texto)
        End If
        ' Without a key the button and its state are left unchanged.
        If clave = "" Then Exit Sub

        ' Solo si el texto más el icono entran en el ancho del botón.
        Dim anchoTexto As Integer = TextRenderer.MeasureText(If(prefijado, QuitarPrefijo(btn.Text), btn.Text), btn.Font,
            New Size(Integer.MaxValue, Integer.MaxValue), FlagsTextoBtnBarra).Width

        ' Width budget: 16 (the icon width) plus 7 (the gap PintarBoton leaves between icon and
        ' text) plus 22. With a prefix, the text is measured without the symbol, since that is
        ' what will be painted. For example, 80 px of text needs a button at least 125 px wide.
        Dim anchoExtra As Integer = 16 + 7 + 22
        If anchoTexto + anchoExtra > btn.Width Then Exit Sub
        ' IconoBarra returns Nothing for a key it cannot draw, and then the button keeps no image.
        Dim img As Image = IconoBarra(clave, Nothing, cIcono)
        If img Is Nothing Then Exit Sub

        btn.Image = img
        ' ImageBeforeText sends PintarBoton down its icon-left layout.
        btn.TextImageRelation = TextImageRelation.ImageBeforeText
        est.IconoAgregado = True
        ' The button's Text is not modified. PrefijoOculto only tells TextoAMostrar to drop the
        ' leading symbols at paint time.
        est.PrefijoOculto = prefijado
    End Sub

    ' Icono según el símbolo con el que empieza el texto del botón.
    Private Function ClavePrefijo(ByVal t As String) As String
        ' Both the ASCII and the fullwidth plus sign map to "nuevo". The emoji prefixes are tested
        ' as strings because each takes two UTF-16 chars, which a single Chars(0) check would not
        ' match.
        If t.StartsWith("+") OrElse t.StartsWith("＋") Then Return "nuevo"
        If t.StartsWith("↩") Then Return "devolucion"
        If t.StartsWith("%") Then Return "porcentaje"
        If t.StartsWith("👤") Then Return "persona"
        If t.StartsWith("🔄") Then Return "actualizar"
        If t.StartsWith("🛒") Then Return "carrito"
        If t.StartsWith("📥") Then Return "importar"
        Return ""
    End Function

    ' Quita los símbolos iniciales del texto (el icono ya los representa).
    Friend Function QuitarPrefijo(ByVal texto As String) As String
        Dim t As String = If(texto, "")
        Dim i = 0
        ' Skips every leading char that is neither a letter nor a digit. "(" and "¿" stop the
        ' scan, so captions that open with them keep them.
        Do While i < t.Length AndAlso
                 ((Not Char.IsLetterOrDigit(t.Chars(i))) AndAlso
                 (t.Chars(i) <> "("c) AndAlso (t.Chars(i) <> "¿"c))
            i = i + 1
        Loop
        ' The input comes back unchanged when nothing was skipped or when it is all symbols, so a
        ' symbol-only caption is never blanked. For example, "+ Nuevo" gives "Nuevo", while "🔄"
        ' stays "🔄".
        If i = 0 OrElse i >= t.Length Then Return t
        Return t.Substring(i)
    End Function

    ''' <summary>
    ''' The text PintarBoton actually draws. The prefix is removed only while the button still shows
    ''' an image and its state says the prefix is hidden, so clearing the image brings the symbol
    ''' back.
    ''' </summary>
    Private Function TextoAMostrar(ByVal btn As Button) As String
        Dim est As EstadoTema = Nothing
        If btn.Image IsNot Nothing AndAlso
           _estados.TryGetValue(btn, est) AndAlso est.PrefijoOculto Then
            Return QuitarPrefijo(btn.Text)
        End If
        Return btn.Text
    End Function

    ' Clave del icono según el texto normalizado del botón.
    Private Function ClaveIconoAuto(ByVal texto As String) As String
        ' The action-bar table is consulted first so both paths share keys. "buscarproducto" is
        ' excluded here, so such captions fall through to the "buscar" prefix rule below.
        Dim claveAccion As String = ClaveAccionBarra(texto)
        If claveAccion <> "" AndAlso claveAccion <> "buscarproducto" Then
            Return claveAccion
        End If

        ' Any caption starting with "guardar", such as "guardar cambios", gets the save icon
        ' before the exact matches are tried.
        If texto.StartsWith("guardar") Then Return "guardar"

        ' Exact matches on the whole normalised text; variants not listed fall through to the
        ' prefix rules.
        Select Case texto
            Case "aceptar", "elegir", "confirmar", "aplicar", "aplicar a todos"
                Return "aceptar"
            Case "hecho", "entregado", "seleccionar", "ingresar"
                Return "aceptar"

            Case "cancelar", "cerrar", "salir"
                Return "cerrar"

            Case "calcular"
                Return "recalcular"

            Case "enviar", "abrir chat"
                Return "enviar"

            Case "modificar"
                Return "editar"

            Case "copiar"
                Return "copiar"

            Case "saldar todo", "pago en 2 medios"
                Return "pago"

            Case "anular pago"
                Return "anular"

            Case "solicitar cae"
                Return "comprobante"

            Case "ver último número", "previsualizar"
                Return "ver"

            Case "sin cliente (consumidor final)"
                Return "persona"

            Case "sin logo", "sin foto"
                Return "limpiar"

            Case "archivo...", "archivo…", "bajar modelo"
                Return "importar"

            Case "actualizar precios"
                Return "recalcular"

            Case "mover stock"
                Return "mover"

            Case "dar de baja fraccionado"
                Return "eliminar"

            ' Normalisation strips the leading "¿", so the ClaveAccionBarra entry "¿qué estoy
            ' viendo?" never matches here, and this form is needed.
            Case "qué estoy viendo?"
                Return "ayuda"
        End Select

        ' Prefix rules run in order and the first match wins: "quitar fila" gives "eliminar".
        ' "nueva " and "nuevo " need the trailing space, and a bare "nuevo" is already handled by
        ' ClaveAccionBarra.
        If texto.StartsWith("registrar") Then Return "aceptar"
        If texto.StartsWith("probar") Then Return "probar"
        If texto.StartsWith("fraccionar") Then Return "balanza"
        If texto.StartsWith("devolver") OrElse texto.StartsWith("devolución") Then Return "devolucion"
        If texto.StartsWith("imprimir") Then Return "imprimir"
        If texto.StartsWith("eliminar") OrElse texto.StartsWith("quitar") Then Return "eliminar"
        If texto.StartsWith("buscar") Then Return "buscar"
        If texto.StartsWith("agregar") OrElse texto.StartsWith("nueva ") OrElse texto.StartsWith("nuevo ") Then Return "nuevo"
        If texto.StartsWith("cargar foto") OrElse texto.StartsWith("cargar imagen") Then Return "imagen"

        Return ""
    End Function

    ' Texto del botón en minúsculas, en una línea, sin símbolos iniciales y
    ' sin espacios dobles.
    Private Function TextoNormalizado(ByVal texto As String) As String
        ' CR and LF become spaces before trimming, so multi-line captions compare as one line.
        ' ToLowerInvariant keeps accented letters, so "Devolución" becomes "devolución" and still
        ' matches.
        Dim t As String = If(texto, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim().ToLowerInvariant()
        Dim i = 0
        ' Leading symbols, emoji and "¿" are dropped. The rest is trimmed again, and double spaces
        ' are collapsed repeatedly until none remain.
        Do While i < t.Length AndAlso Not Char.IsLetterOrDigit(t.Chars(i))
            i = i + 1
        Loop
        t = t.Substring(i).Trim()
        Do While t.Contains("  ")
            t = t.Replace("  ", " ")
        Loop
        Return t
    End Function

    ' Acciones destructivas.
    Private Function EsPeligro(ByVal texto As String) As Boolean
        ' Prefix tests on the normalised text, so "eliminar seleccionados" and "anular pago" count
        ' as destructive too.
        Return texto.StartsWith("eliminar") OrElse texto.StartsWith("borrar") OrElse
               texto.StartsWith("anular") OrElse texto.StartsWith("quitar") OrElse
               texto.StartsWith("dar de baja")
    End Function

    ' Acciones secundarias.
    Private Function EsSecundario(ByVal texto As String) As Boolean
        ' Exact captions count as secondary. So do browse-style captions that end in "..." or "…"
        ' and start with buscar, archivo or examinar, such as "examinar...".
        Select Case texto
            Case "cancelar", "cerrar", "salir", "volver", "imprimir",
                 "imprimir sección", "excel", "limpiar", "bajar modelo",
                 "probar conexión", "ver último número", "sin logo", "sin foto"
                Return True
        End Select
        Return (texto.EndsWith("...") OrElse texto.EndsWith("…")) AndAlso
               (texto.StartsWith("buscar") OrElse texto.StartsWith("archivo") OrElse
                texto.StartsWith("examinar"))
    End Function

    Private Function EsAccionPrincipal(ByVal btn As Button) As Boolean
        ' A button that closes the dialog with OK or Yes, or is the form's AcceptButton, counts as
        ' the main action even if its text looks secondary. For a button not yet on a form,
        ' FindForm returns Nothing and only DialogResult decides.
        If btn.DialogResult = DialogResult.OK OrElse btn.DialogResult = DialogResult.Yes Then Return True
        Dim f = btn.FindForm()
        Return f IsNot Nothing AndAlso f.AcceptButton Is btn
    End Function

    ' Lleva un color al tono más cercano de la paleta.
    Private Function NormalizarColor(ByVal c As Color) As Color
        ' Hue is in degrees from 0 to 360; saturation and brightness are HSL values from 0 to 1.
        Dim tono As Single = c.GetHue()
        Dim sat As Single = c.GetSaturation()
        Dim brillo As Single = c.GetBrightness()

        ' Grises y colores muy oscuros.
        If sat < 0.18F OrElse brillo < 0.2F Then
            ' Low saturation or low brightness maps to a neutral. (50,50,50) has brightness about
            ' 0.196, so it gives ColorOscuro; (128,128,128) has saturation 0 and brightness about
            ' 0.5, so it gives ColorGris.
            Return If(brillo < 0.35F, ColorOscuro, ColorGris)
        End If
        ' Hue bands: red wraps around 0 (340 or more, or below 15), then amber below 65, green
        ' below 172 and the brand blue below 255. ColorMarca has hue about 212, so it maps to
        ' itself.
        If tono >= 340.0F OrElse tono < 15.0F Then Return ColorRojo
        If tono < 65.0F Then Return ColorAmbar
        If tono < 172.0F Then Return ColorVerde
        If tono < 255.0F Then Return ColorMarca

        ' Violetas y rosados quedan como están.
        Return c
    End Function

    Private Function Luminancia(ByVal c As Color) As Single
        ' A weighted sum with green counting most, divided by 255, so results run from 0 for black
        ' to 1 for white. The brand blue gives about 0.34 and white gives 1.0.
        Return (0.299F * c.R + 0.587F * c.G + 0.114F * c.B) / 255.0F
    End Function

    Private Function Parecido(ByVal a As Color, ByVal b As Color) As Boolean
        ' Sum of the absolute channel differences, with alpha ignored. (240,240,240) against
        ' (245,245,245) differs by 15 and counts as similar; a difference of 7 in every channel
        ' (21) does not.
        Return Math.Abs(CInt(a.R) - CInt(b.R)) + Math.Abs(CInt(a.G) - CInt(b.G)) + Math.Abs(CInt(a.B) - CInt(b.B)) <= 18
    End Function

    Private Function EsColorido(ByVal c As Color) As Boolean
        Dim brillo = Luminancia(c)
        ' Saturated and neither near-black nor near-white. ColorRojo qualifies (saturation about
        ' 0.74, luminance about 0.29); pure black and white do not.
        Return c.GetSaturation() >= 0.3F AndAlso brillo > 0.08F AndAlso brillo < 0.85F
    End Function

    Private Function EsTextoNegro(ByVal c As Color) As Boolean
        Return Not EsColorido(c) AndAlso Luminancia(c) < 0.2F
    End Function

    ' Primer color de fondo opaco entre los contenedores del control.
    Private Function FondoPadre(ByVal c As Control) As Color
        Dim padre = c.Parent
        Do While padre IsNot Nothing
            ' Transparent and semi-transparent ancestors are skipped. With no opaque ancestor, for
            ' example before the button has a parent, SystemColors.Control is returned.
            ' PintarBoton clears to this colour so the area outside the rounded corners matches
            ' the container.
            If padre.BackColor.A = 255 Then Return padre.BackColor
            padre = padre.Parent
        Loop
        Return SystemColors.Control
    End Function

    ' Indica si el botón debe mostrar el indicador de foco.
    Private Function MostrarFoco(ByVal btn As Button) As Boolean
        Try
            ' The protected property is read by reflection on each paint. A Nothing PropertyInfo
            ' or any failure while reading falls back to showing the focus ring.
            If _piFoco IsNot Nothing Then Return CBool(_piFoco.GetValue(btn, Nothing))
        Catch
        End Try
        Return True
    End Function

    ' Tiñe una imagen de un color, conservando su transparencia.
    Private Function TenirImagen(ByVal img As Image, ByVal c As Color) As Image
        ' The matrix zeroes the first three rows, passes alpha through the fourth and puts the
        ' target RGB in the translation row. Every pixel becomes colour c with its original alpha,
        ' so a half-transparent black pixel turns into half-transparent c. The result is a new
        ' bitmap, and the input image is left untouched.
        Dim r As New Bitmap(img.Width, img.Height)
        Using g = Graphics.FromImage(r)
            Dim cm As New Imaging.ColorMatrix(New Single()() {
                New Single(4) {}, New Single(4) {}, New Single(4) {},
                New Single() {0, 0, 0, 1, 0},
                New Single() {c.R / 255.0F, c.G / 255.0F, c.B / 255.0F, 0, 1}
            })
            Using ia As New Imaging.ImageAttributes()
                ia.SetColorMatrix(cm)
                g.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height),
                            0, 0, img.Width, img.Height, GraphicsUnit.Pixel, ia)
            End Using
        End Using
        Return r
    End Function

    ' Dibuja el botón completo: fondo redondeado, borde, foco, icono y texto.
    Public Sub PintarBoton(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim btn = TryCast(sender, Button)
        If btn Is Nothing Then Exit Sub
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' Clearing to the container colour first paints what shows outside the rounded corners.
        g.Clear(FondoPadre(btn))

        ' Hover and pressed come from the live mouse position and buttons at paint time. Requiring
        ' Capture means "pressed" shows only while this button holds the mouse capture with the
        ' left button down.
        Dim encima = btn.Enabled AndAlso btn.ClientRectangle.Contains(btn.PointToClient(Control.MousePosition))
        Dim pulsado = encima AndAlso btn.Capture AndAlso (Control.MouseButtons And MouseButtons.Left) = MouseButtons.Left

        Dim fondo = btn.BackColor
        Dim tinta = btn.ForeColor
        ' clasico is recomputed from the current BackColor, so a screen that changes BackColor
        ' later also changes the border, hover and disabled styling.
        Dim clasico = Luminancia(fondo) >= 0.86F
        Dim bordeColor As Color = Color.Empty
        ' An empty BorderColor means it is derived: ColorBordeSuave on light backgrounds,
        ' otherwise the fill darkened 12% toward black.
        If btn.FlatAppearance.BorderSize > 0 Then
            bordeColor = If(btn.FlatAppearance.BorderColor.IsEmpty,
                            If(clasico, ColorBordeSuave, MezclarColor(fondo, Color.Black, 0.12F)),
                            btn.FlatAppearance.BorderColor)
        End If
        ' Disabled wins over hover and pressed. A coloured disabled button is washed 45% toward
        ' white, and its border takes the same colour as the fill.
        If Not btn.Enabled Then
            If clasico Then
                fondo = Color.FromArgb(241, 245, 249)
                tinta = Color.FromArgb(148, 163, 184)
                If Not bordeColor.IsEmpty Then bordeColor = Color.FromArgb(226, 232, 240)
            Else
                fondo = MezclarColor(fondo, Color.White, 0.45F)
                If Not bordeColor.IsEmpty Then bordeColor = fondo
            End If
        ElseIf pulsado Then
            ' An explicit FlatAppearance pressed or hover colour wins; an empty one is derived.
            ' For example, a white classic button pressed becomes white mixed 12% toward
            ' ColorOscuro, which is (228,229,231).
            fondo = If(btn.FlatAppearance.MouseDownBackColor.IsEmpty,
                       MezclarColor(fondo, If(clasico, ColorOscuro, Color.Black), 0.12F),
                       btn.FlatAppearance.MouseDownBackColor)
        ElseIf encima Then
            fondo = If(btn.FlatAppearance.MouseOverBackColor.IsEmpty,
                       If(clasico, MezclarColor(fondo, ColorOscuro, 0.06F), MezclarColor(fondo, Color.White, 0.14F)),
                       btn.FlatAppearance.MouseOverBackColor)
        End If

        ' The radius is 8 for buttons at least 44 px tall and 6 otherwise, capped at half the
        ' shorter side minus one. A 10 px tall button therefore gets radius 4.
        Dim radio As Single = Math.Min(If(btn.Height >= 44, 8.0F, 6.0F), Math.Min(btn.Width, btn.Height) / 2.0F - 1.0F)

        ' The path is inset half a pixel so the 1 px pen is centred on pixels. It spans Width-1 by
        ' Height-1 so the right and bottom edges stay inside the client area.
        Using pathFondo = RutaRedondeada(New RectangleF(0.5F, 0.5F, btn.Width - 1.0F, btn.Height - 1.0F), radio)
            Using br As New SolidBrush(fondo)
                g.FillPath(br, pathFondo)
            End Using
            If Not bordeColor.IsEmpty Then
                Using p As New Pen(bordeColor, 1.0F)
                    g.DrawPath(p, pathFondo)
                End Using
            End If
        End Using

        ' El anillo de foco.
        If btn.Focused AndAlso btn.Enabled AndAlso MostrarFoco(btn) AndAlso btn.Width > 12 AndAlso btn.Height > 12 Then
            ' The focus ring is inset 2.5 px, with a radius two less than the outer one but never
            ' below 1. It is drawn in translucent white on coloured buttons.
            Using pathFoco = RutaRedondeada(New RectangleF(2.5F, 2.5F, btn.Width - 5.0F, btn.Height - 5.0F), Math.Max(1.0F, radio - 2.0F))
                Using p As New Pen(If(clasico, Color.FromArgb(96, 165, 250), Color.FromArgb(210, 255, 255, 255)), 1.5F)
                    g.DrawPath(p, pathFoco)
                End Using
            End Using
        End If

        ' El área de contenido.
        Dim ti = Math.Max(btn.Padding.Left, 6)
        Dim td = Math.Max(btn.Padding.Right, 6)
        ' Left and right padding are at least 6 px. rt is the content box, with width and height
        ' clamped to at least 1 so measuring and drawing never get an empty rectangle.
        Dim rt As New Rectangle(ti, btn.Padding.Top, Math.Max(1, btn.Width - ti - td), Math.Max(1, btn.Height - btn.Padding.Top - btn.Padding.Bottom))
        ' With UseMnemonic, "&" marks the access key but the underline is hidden; otherwise "&" is
        ' drawn literally.
        Dim flagsMnemonico = If(btn.UseMnemonic, TextFormatFlags.HidePrefix, TextFormatFlags.NoPrefix)
        Dim texto = TextoAMostrar(btn)
        ' Only a line feed makes the text multi-line, word-wrapped and centred by measuring it;
        ' otherwise it is a single line with an ellipsis when it does not fit.
        Dim multilinea = texto.IndexOf(Chr(10)) >= 0
        Dim fl As TextFormatFlags = flagsMnemonico Or TextFormatFlags.NoPadding Or TextFormatFlags.EndEllipsis Or
                      If(multilinea, TextFormatFlags.WordBreak, TextFormatFlags.SingleLine)
        Dim alineacionH = TextFormatFlags.HorizontalCenter
        ' Only the horizontal part of TextAlign is used; the vertical part is ignored.
        Select Case btn.TextAlign
            Case ContentAlignment.TopLeft, ContentAlignment.MiddleLeft, ContentAlignment.BottomLeft
                alineacionH = TextFormatFlags.Default
            Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                alineacionH = TextFormatFlags.Right
        End Select

        Dim img = btn.Image
        Dim hayTexto = Not String.IsNullOrEmpty(texto)
        If img Is Nothing Then
            DibujarTextoBoton(g, texto, btn.Font, rt, tinta, fondo, fl Or alineacionH, multilinea)
            Exit Sub
        End If

        Dim iconoArriba = btn.TextImageRelation = TextImageRelation.ImageAboveText
        If Not hayTexto Then
            Dim x = rt.Left + (rt.Width - img.Width) \ 2
            ' The vertical position uses the full button height, not rt, so top and bottom padding
            ' do not shift the image here or in the icon-left layout.
            DibujarImagenBoton(g, btn, img, x, (btn.Height - img.Height) \ 2, fondo)
            Exit Sub
        End If

        ' Icon and text are stacked as one block, centred vertically, with 4 px between them.
        ' Every other TextImageRelation, including TextBeforeImage, uses the icon-left layout
        ' below.
        If iconoArriba Then
            ' The text is measured at the content width, so the real height of a wrapped caption
            ' is known before the block is centred.
            Dim sz = TextRenderer.MeasureText(g, texto, btn.Font, New Size(rt.Width, Integer.MaxValue), fl)
            Dim lt = img.Height + 4 + sz.Height
            Dim ty = rt.Top + Math.Max(0, (rt.Height - lt) \ 2)
            DibujarImagenBoton(g, btn, img, rt.Left + (rt.Width - img.Width) \ 2, ty, fondo)
            DibujarTextoBoton(g, texto, btn.Font, New Rectangle(rt.Left, ty + img.Height + 4, rt.Width, Math.Max(1, rt.Bottom - (ty + img.Height + 4))), tinta, fondo, fl Or TextFormatFlags.HorizontalCenter, True)
            Exit Sub
        End If

        ' Icono a la izquierda del texto.
        Dim gap = 7
        ' disp is the room left for text after the icon and the gap. The measured width is capped
        ' to it so the block never exceeds the content box.
        Dim disp = Math.Max(1, rt.Width - img.Width - gap)
        Dim anchoT = Math.Min(disp, TextRenderer.MeasureText(g, texto, btn.Font, New Size(disp, Integer.MaxValue), fl).Width)
        Dim anchoBloque = img.Width + gap + anchoT
        Dim x0 = rt.Left
        ' For example, a 120 px content box with a 16 px icon and 50 px of text gives a 73 px
        ' block, centred at x0 = left + 23.
        If alineacionH = TextFormatFlags.HorizontalCenter Then x0 = rt.Left + Math.Max(0, (rt.Width - anchoBloque) \ 2)
        If alineacionH = TextFormatFlags.Right Then x0 = Math.Max(rt.Left, rt.Right - anchoBloque)
        DibujarImagenBoton(g, btn, img, x0, (btn.Height - img.Height) \ 2, fondo)
        ' The text rectangle starts after the icon and the gap and runs 2 px past the content
        ' edge. Left-aligned flags are used because the block itself is already positioned.
        Dim rr = New Rectangle(x0 + img.Width + gap, rt.Top, Math.Max(1, rt.Right - (x0 + img.Width + gap) + 2), rt.Height)
        DibujarTextoBoton(g, texto, btn.Font, rr, tinta, fondo, fl Or TextFormatFlags.Default, multilinea)
    End Sub

    Private Sub DibujarTextoBoton(ByVal g As Graphics, ByVal texto As String, ByVal fuente As Font, ByVal r As Rectangle, ByVal c As Color, ByVal fondo As Color, ByVal flags As TextFormatFlags, ByVal multilinea As Boolean)
        If Not String.IsNullOrEmpty(texto) Then
            If multilinea Then
                ' Multi-line text is measured at the box width and placed so the wrapped block is
                ' vertically centred, with its height limited to the box. Single lines use
                ' VerticalCenter instead. Passing fondo as the back colour paints the text onto
                ' the current state's fill.
                Dim sz = TextRenderer.MeasureText(g, texto, fuente, New Size(r.Width, Integer.MaxValue), flags)
                Dim ty = r.Top + Math.Max(0, (r.Height - sz.Height) \ 2)
                TextRenderer.DrawText(g, texto, fuente, New Rectangle(r.Left, ty, r.Width, Math.Min(r.Height, sz.Height + 2)), c, fondo, flags)
            Else
                TextRenderer.DrawText(g, texto, fuente, r, c, fondo, flags Or TextFormatFlags.VerticalCenter)
            End If
        End If
    End Sub

    Private Sub DibujarImagenBoton(ByVal g As Graphics, ByVal btn As Button, ByVal img As Image, ByVal x As Integer, ByVal y As Integer, ByVal fondo As Color)
        ' A disabled button draws a greyed copy through ControlPaint, given the current fill as
        ' the background.
        If btn.Enabled Then
            g.DrawImage(img, x, y, img.Width, img.Height)
        Else
            ControlPaint.DrawImageDisabled(g, img, x, y, fondo)
        End If
    End Sub

    ' Estilo de las grillas que conservan el aspecto por defecto.
    Private Sub AplicarGrilla(ByVal g As DataGridView)
        Dim est As EstadoTema = Nothing
        ' The entry is added before any styling, so each grid is handled once. Only grids still
        ' using visual-style headers are restyled; a grid that turned them off is left alone and,
        ' having an entry, is not looked at again.
        If Not _estados.TryGetValue(g, est) Then
            _estados.Add(g, New EstadoTema())
            If g.EnableHeadersVisualStyles Then
                ' Turning visual-style headers off is what lets the header cell style colours
                ' below take effect.
                g.EnableHeadersVisualStyles = False

                ' Each property is replaced only while it still holds the Windows default, so
                ' choices made at design time survive.
                If g.BackgroundColor = SystemColors.AppWorkspace Then g.BackgroundColor = Color.White
                g.GridColor = Color.FromArgb(226, 232, 240)
                g.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.None
                g.ColumnHeadersDefaultCellStyle.BackColor = ColorOscuro
                g.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
                g.ColumnHeadersDefaultCellStyle.SelectionBackColor = ColorOscuro
                g.ColumnHeadersDefaultCellStyle.SelectionForeColor = Color.White
                g.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
                ' Header height is raised only when it is not auto-sized: a 25 px header becomes
                ' 30, and a 40 px one stays 40.
                If g.ColumnHeadersHeightSizeMode <> DataGridViewColumnHeadersHeightSizeMode.AutoSize Then
                    g.ColumnHeadersHeight = Math.Max(g.ColumnHeadersHeight, 30)
                End If
                ' IsEmpty is the unset state of a cell style colour, so an alternating colour
                ' chosen by the screen is kept.
                If g.AlternatingRowsDefaultCellStyle.BackColor.IsEmpty Then
                    g.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(248, 250, 252)
                End If
                ' The selection text colour is set together with the background and only in the
                ' same case, so a custom selection is left whole.
                If g.DefaultCellStyle.SelectionBackColor = SystemColors.Highlight Then
                    g.DefaultCellStyle.SelectionBackColor = Color.FromArgb(219, 234, 254)
                    g.DefaultCellStyle.SelectionForeColor = Color.FromArgb(15, 23, 42)
                End If
            End If
        End If
    End Sub

#End Region

    ' ========================================================================
    '  ESTILO DE BOTONES DE LA BARRA DE ACCIONES
    ' ========================================================================

#Region "Estilo de los botones de la barra de acciones"

    ' Convierte un botón en botón de barra de acciones: las acciones "nuevo" y
    ' "buscar" van rellenas con el color base, las destructivas en rojo y el
    ' resto en blanco con borde suave.
    Public Sub EstiloBtnBarra(ByVal btn As Button, ByVal icono As String,
                              ByVal colorBase As Color, Optional ByVal relleno As Boolean = True)
        ' The action key comes from the raw text and decides both the colour group and the icon.
        ' The icono argument is only a fallback key, used when the action has no drawing.
        Dim accion As String = ClaveAccionBarra(btn.Text)
        Dim relevante As Boolean = (accion = "nuevo" OrElse accion = "buscar")
        Dim peligroso As Boolean = (accion = "eliminar" OrElse accion = "eliminarsel" OrElse accion = "anular")

        ' El tema automático no debe tocar este botón.
        RegistrarExplicito(btn)

        btn.FlatStyle = FlatStyle.Flat
        btn.UseVisualStyleBackColor = False
        btn.Font = New Font("Segoe UI Semibold", 9.0F)
        btn.Cursor = Cursors.Hand
        btn.AutoSize = False
        ' Margin and Padding feed the size computed below, so changing them changes the button
        ' width.
        btn.Margin = New Padding(0, 7, 6, 7)
        btn.Padding = New Padding(11, 0, 13, 0)
        btn.FlatAppearance.BorderSize = 1

        ' Colores del botón y del icono.
        Dim colorIcono As Color
        If relevante Then
            btn.BackColor = colorBase
            btn.ForeColor = Color.White
            btn.FlatAppearance.BorderColor = colorBase
            ' Hover is the base colour 14% lighter and pressed is 12% darker. For ColorMarca that
            ' gives hover (54,123,201) and pressed (18,89,169).
            btn.FlatAppearance.MouseOverBackColor = MezclarColor(colorBase, Color.White, 0.14F)
            btn.FlatAppearance.MouseDownBackColor = MezclarColor(colorBase, Color.Black, 0.12F)
            colorIcono = Color.White
        ElseIf peligroso Then
            btn.BackColor = Color.White
            btn.ForeColor = ColorRojo
            btn.FlatAppearance.BorderColor = Color.FromArgb(240, 199, 199)
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(254, 242, 242)
            btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(254, 226, 226)
            colorIcono = ColorRojo
        Else
            btn.BackColor = Color.White
            btn.ForeColor = ColorOscuro
            btn.FlatAppearance.BorderColor = ColorBordeSuave
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(241, 245, 249)
            btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(226, 232, 240)
            ' Excel has its own icon colour; every other neutral action gets the brand blue icon.
            colorIcono = If(accion = "excel", Color.FromArgb(33, 115, 70), ColorMarca)
        End If

        ' El icono a la izquierda del texto.
        btn.Image = IconoBarra(accion, icono, colorIcono)
        ' MiddleLeft makes PintarBoton start the icon-and-text block at the left padding instead
        ' of centring it.
        btn.ImageAlign = ContentAlignment.MiddleLeft
        btn.TextAlign = ContentAlignment.MiddleLeft
        btn.TextImageRelation = TextImageRelation.ImageBeforeText

        Dim textoW = TextRenderer.MeasureText(btn.Text, btn.Font,
            New Size(Integer.MaxValue, Integer.MaxValue), FlagsTextoBtnBarra).Width
        ' Width is the left padding, plus 23 when there is an image, plus the text width, plus the
        ' right padding; height is fixed at 32. Text 60 px wide with an icon gives 11 + 23 + 60 +
        ' 13 = 107.
        btn.Size = New Size(btn.Padding.Left + If(btn.Image IsNot Nothing, 23, 0) + textoW + btn.Padding.Right, 32)

        ' Removing before adding keeps exactly one Paint handler when the style is applied again
        ' to the same button.
        RemoveHandler btn.Paint, AddressOf PintarBoton
        AddHandler btn.Paint, AddressOf PintarBoton
    End Sub

    ' Convierte un botón en chip de filtro, sin icono, con el alto indicado.
    Public Sub EstiloChip(ByVal btn As Button, ByVal alto As Integer)
        ' El tema automático no debe tocar este botón.
        RegistrarExplicito(btn)

        btn.FlatStyle = FlatStyle.Flat
        btn.UseVisualStyleBackColor = False
        btn.Font = New Font("Segoe UI", 8.75F)
        btn.Cursor = Cursors.Hand
        btn.AutoSize = False
        ' Chips carry no image, so PintarBoton takes its text-only path.
        btn.Image = Nothing
        btn.TextAlign = ContentAlignment.MiddleCenter
        btn.Padding = New Padding(12, 0, 12, 0)
        btn.FlatAppearance.BorderSize = 1

        Dim textoW = TextRenderer.MeasureText(btn.Text, btn.Font,
            New Size(Integer.MaxValue, Integer.MaxValue), FlagsTextoBtnBarra).Width
        ' Width is the text width plus 24 px of horizontal padding; the height comes from the
        ' caller.
        btn.Size = New Size(textoW + btn.Padding.Horizontal, alto)

        ' Starts in the unselected look.
        MarcarChip(btn, False)

        RemoveHandler btn.Paint, AddressOf PintarBoton
        AddHandler btn.Paint, AddressOf PintarBoton
    End Sub

    ' Pinta un chip como seleccionado o no seleccionado.
    Public Sub MarcarChip(ByVal btn As Button, ByVal seleccionado As Boolean)
        ' Only the colours change; the size and font set by EstiloChip stay, so a chip can be
        ' toggled any number of times.
        If seleccionado Then
            btn.BackColor = Color.FromArgb(219, 234, 254)
            btn.ForeColor = ColorMarca
            btn.FlatAppearance.BorderColor = Color.FromArgb(96, 165, 250)
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(207, 226, 252)
            btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(191, 219, 254)
        Else
            btn.BackColor = Color.White
            btn.ForeColor = ColorOscuro
            btn.FlatAppearance.BorderColor = ColorBordeSuave
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(241, 245, 249)
            btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(226, 232, 240)
        End If
        btn.Invalidate()
    End Sub

    ' Ordena los botones de una barra de acciones por grupos y pone un
    ' separador fino entre grupo y grupo.
    Public Sub OrdenarBarraAcciones(ByVal flow As FlowLayoutPanel)
        ' Each entry holds the group, a composite order key and the control.
        Dim botones As New List(Of Tuple(Of Integer, Integer, Control))
        Dim i = 0

        ' Children whose text matches no action fall into group 3, and so do separator panels
        ' added by an earlier call, whose text is empty.
        For Each ctl As Control In flow.Controls
            Dim grupo = 3 ' Acciones propias de cada pantalla.
            Dim subOrden As Integer = 0
            Select Case ClaveAccionBarra(ctl.Text)
                Case "actualizar" : grupo = 0
                Case "ver" : grupo = 1 : subOrden = 0
                Case "nuevo" : grupo = 1 : subOrden = 1
                Case "editar" : grupo = 1 : subOrden = 2
                Case "eliminar" : grupo = 1 : subOrden = 3
                Case "marcartodos" : grupo = 2 : subOrden = 0
                Case "eliminarsel" : grupo = 2 : subOrden = 1
                Case "excel" : grupo = 4 : subOrden = 0
                Case "imprimir" : grupo = 4 : subOrden = 1
            End Select
            ' Sort key: the group first, then subOrden*1000 plus the original index. Known actions
            ' in a group are ordered by subOrden, and the rest keep their original order while the
            ' bar has fewer than 1000 controls. "Editar" at index 0 and "Nuevo" at index 3 give
            ' 2000 and 1003, so Nuevo comes first.
            botones.Add(Tuple.Create(grupo, subOrden * 1000 + i, ctl))
            i = i + 1
        Next

        ' With fewer than two controls nothing is reordered and no separator is added.
        If botones.Count < 2 Then Exit Sub

        botones.Sort(Function(a, b)
                         If a.Item1 <> b.Item1 Then Return a.Item1.CompareTo(b.Item1)
                         Return a.Item2.CompareTo(b.Item2)
                     End Function)

        flow.SuspendLayout()
        ' Clear takes the controls out of the panel without disposing them. They are re-added in
        ' sorted order inside SuspendLayout, so the panel lays out once at ResumeLayout.
        flow.Controls.Clear()
        Dim prev = -1
        For Each t As Tuple(Of Integer, Integer, Control) In botones
            ' A thin separator panel goes between consecutive groups, never before the first one.
            If prev >= 0 AndAlso t.Item1 <> prev Then
                flow.Controls.Add(New Panel() With {.Width = 1, .Height = 22,
                    .BackColor = ColorBordeSuave, .Margin = New Padding(6, 12, 12, 12)})
            End If
            flow.Controls.Add(t.Item3)
            prev = t.Item1
        Next
        flow.ResumeLayout()
    End Sub

    ' Devuelve la clave de acción (y de icono) según el texto del botón.
    Public Function ClaveAccionBarra(ByVal texto As String) As String
        ' Exact match on the trimmed lower-case text. Leading symbols are not stripped here, which
        ' is why entries such as "¿qué estoy viendo?" and "% por rubro / proveedor" include them.
        ' Several captions share one key, for example "cliente" and "clientes" both give
        ' "persona".
        Dim t As String = If(texto, "").Trim().ToLowerInvariant()
        Select Case t
            Case "actualizar" : Return "actualizar"
            Case "nuevo" : Return "nuevo"
            Case "editar" : Return "editar"
            Case "ver", "ver detalle" : Return "ver"
            Case "eliminar" : Return "eliminar"
            Case "eliminar sel.", "eliminar seleccionados" : Return "eliminarsel"
            Case "marcar todos" : Return "marcartodos"
            Case "histórico", "historico" : Return "historico"
            Case "recalcular precios" : Return "recalcular"

            Case "excel" : Return "excel"
            Case "imprimir" : Return "imprimir"

            Case "mascotas" : Return "mascotas"
            Case "cliente", "clientes" : Return "persona"
            Case "grupos" : Return "grupos"
            Case "permisos" : Return "permisos"

            Case "aplicar lista" : Return "etiqueta"
            Case "importar lista" : Return "importar"
            Case "forma de pago" : Return "pago"
            Case "comp. s/ arca" : Return "comprobante"
            Case "anular" : Return "anular"

            Case "buscar" : Return "buscar"
            Case "buscar producto…", "buscar producto..." : Return "buscarproducto"
            Case "limpiar" : Return "limpiar"

            Case "por forma de pago" : Return "pago"
            Case "por rubro" : Return "etiqueta"
            Case "por proveedor" : Return "camion"
            Case "por tipo de servicio" : Return "servicio"
            Case "por día", "por dia" : Return "calendario"
            Case "ranking de productos" : Return "ranking"
            Case "kilos comprados x proveedor" : Return "balanza"
            Case "% por rubro / proveedor" : Return "etiqueta"

            Case "¿qué estoy viendo?" : Return "ayuda"
        End Select
        Return ""
    End Function

    ' Mezcla dos colores en la proporción indicada (0 = c1, 1 = c2).
    Public Function MezclarColor(ByVal c1 As Color, ByVal c2 As Color,
                                 ByVal proporcion As Single) As Color
        ' The proportion is clamped to 0–1 and alpha is dropped, so the result is always opaque.
        ' White and black at 0.5 give (128,128,128).
        Dim f As Single = Math.Max(0.0F, Math.Min(1.0F, proporcion))
        Return Color.FromArgb(CInt(c1.R + (CInt(c2.R) - CInt(c1.R)) * f),
                              CInt(c1.G + (CInt(c2.G) - CInt(c1.G)) * f),
                              CInt(c1.B + (CInt(c2.B) - CInt(c1.B)) * f))
    End Function

    ' Rectángulo con esquinas redondeadas.
    Public Function RutaRedondeada(ByVal r As RectangleF,
                                   ByVal radio As Single) As Drawing2D.GraphicsPath
        Dim gp As New Drawing2D.GraphicsPath()
        ' The corner diameter is twice the radius but never more than the shorter side, so too
        ' large a radius gives fully rounded ends. A zero or negative radius gives a plain
        ' rectangle.
        Dim d As Single = Math.Min(radio * 2.0F, Math.Min(r.Width, r.Height))
        If d <= 0 Then
            gp.AddRectangle(r)
            Return gp
        End If
        ' The arcs run clockwise from the top-left corner (180°) through top-right, bottom-right
        ' and bottom-left. GraphicsPath joins consecutive arcs with straight lines, and
        ' CloseFigure adds the last edge.
        gp.AddArc(r.X, r.Y, d, d, 180, 90)
        gp.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        gp.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        gp.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        gp.CloseFigure()
        Return gp
    End Function

    ' Dibuja la punta de flecha de un arco en el ángulo indicado.
    Private Sub FlechaEnArco(ByVal g As Graphics, ByVal br As Brush,
                             ByVal cx As Single, ByVal cy As Single,
                             ByVal radio As Single, ByVal anguloGrados As Single,
                             ByVal horario As Boolean, ByVal tamanio As Single)
        ' The point on the circle is found at the given angle; GDI+ angles grow clockwise because
        ' y points down. t is the unit tangent, reversed for counter-clockwise, and n is its
        ' normal. The tip goes tamanio ahead along t, and the two base corners sit 0.35·tamanio
        ' behind and 0.85·tamanio to each side.
        Dim a As Double = anguloGrados * Math.PI / 180.0
        Dim px As Single = CSng(cx + radio * Math.Cos(a))
        Dim py As Single = CSng(cy + radio * Math.Sin(a))
        Dim s As Single = If(horario, 1.0F, -1.0F)
        Dim tx As Single = CSng(-Math.Sin(a)) * s
        Dim ty As Single = CSng(Math.Cos(a)) * s
        Dim nx As Single = -ty
        Dim ny As Single = tx
        Dim punta As New PointF(px + tx * tamanio, py + ty * tamanio)
        Dim a1 As New PointF(px - tx * tamanio * 0.35F + nx * tamanio * 0.85F,
                             py - ty * tamanio * 0.35F + ny * tamanio * 0.85F)
        Dim a2 As New PointF(px - tx * tamanio * 0.35F - nx * tamanio * 0.85F,
                             py - ty * tamanio * 0.35F - ny * tamanio * 0.85F)
        g.FillPolygon(br, {punta, a1, a2})
    End Sub

    ' Dibuja un icono de 16x16 del color indicado según la clave de acción.
    ' Devuelve Nothing si la clave no tiene icono.
    Public Function IconoBarra(ByVal clave As String, ByVal iconoAlternativo As String,
                               ByVal cIcono As Color) As Image
        ' Each call makes a new 16x16 bitmap owned by the caller; callers here assign it to
        ' Button.Image.
        Dim r As New Bitmap(16, 16)
        Dim ok = True
        Using g = Graphics.FromImage(r)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            g.Clear(Color.Transparent)

            ' One 1.5 px round-capped pen and one brush in the icon colour serve most shapes; some
            ' keys create a thicker pen for bolder strokes.
            Using p As New Pen(cIcono, 1.5F), b As New SolidBrush(cIcono)
                p.StartCap = Drawing2D.LineCap.Round
                p.EndCap = Drawing2D.LineCap.Round
                p.LineJoin = Drawing2D.LineJoin.Round

                ' Every key returned by ClaveAccionBarra, ClavePrefijo and ClaveIconoAuto has a
                ' drawing here; "buscar" and "buscarproducto" share one.
                Select Case clave

                    Case "actualizar"
                        g.DrawArc(p, 3.0F, 3.0F, 10.0F, 10.0F, 20.0F, 280.0F)
                        ' The arc starts at 20° and sweeps 280°, ending at 300°, where the
                        ' clockwise arrow head is placed.
                        FlechaEnArco(g, b, 8.0F, 8.0F, 5.0F, 300.0F, True, 2.6F)

                    Case "nuevo"
                        Using p2 As New Pen(cIcono, 2.0F)
                            p2.StartCap = Drawing2D.LineCap.Round
                            p2.EndCap = Drawing2D.LineCap.Round
                            g.DrawLine(p2, 8.0F, 3.0F, 8.0F, 13.0F)
                            g.DrawLine(p2, 3.0F, 8.0F, 13.0F, 8.0F)
                        End Using

                    Case "editar"
                        g.DrawPolygon(p, {New PointF(2.5F, 13.5F), New PointF(3.2F, 10.6F),
                            New PointF(10.6F, 3.2F), New PointF(12.8F, 5.4F),
                            New PointF(5.4F, 12.8F)})
                        g.DrawLine(p, 9.2F, 4.6F, 11.4F, 6.8F)

                    Case "ver"
                        g.DrawEllipse(p, 1.5F, 4.0F, 13.0F, 8.0F)
                        g.FillEllipse(b, 5.8F, 5.8F, 4.4F, 4.4F)

                    Case "eliminar"
                        g.DrawLine(p, 2.5F, 4.5F, 13.5F, 4.5F)
                        g.DrawLines(p, {New PointF(6.0F, 4.5F), New PointF(6.0F, 2.5F),
                            New PointF(10.0F, 2.5F), New PointF(10.0F, 4.5F)})
                        g.DrawLines(p, {New PointF(4.0F, 4.5F), New PointF(4.8F, 13.5F),
                            New PointF(11.2F, 13.5F), New PointF(12.0F, 4.5F)})
                        g.DrawLine(p, 6.8F, 7.2F, 6.8F, 11.0F)
                        g.DrawLine(p, 9.2F, 7.2F, 9.2F, 11.0F)

                    Case "eliminarsel"
                        Using r1 = RutaRedondeada(New RectangleF(2.5F, 2.5F, 11.0F, 11.0F), 2.0F)
                            g.DrawPath(p, r1)
                        End Using
                        g.DrawLine(p, 5.6F, 5.6F, 10.4F, 10.4F)
                        g.DrawLine(p, 10.4F, 5.6F, 5.6F, 10.4F)

                    Case "marcartodos"
                        Using r1 = RutaRedondeada(New RectangleF(2.5F, 2.5F, 11.0F, 11.0F), 2.0F)
                            g.DrawPath(p, r1)
                        End Using
                        g.DrawLines(p, {New PointF(5.2F, 8.2F), New PointF(7.2F, 10.2F),
                            New PointF(10.9F, 6.0F)})

                    Case "historico"
                        g.DrawArc(p, 2.5F, 3.0F, 11.0F, 11.0F, 200.0F, 290.0F)
                        ' The arrow sits at the arc's start (200°) and points counter-clockwise,
                        ' back along the arc.
                        FlechaEnArco(g, b, 8.0F, 8.5F, 5.5F, 200.0F, False, 2.6F)
                        g.DrawLines(p, {New PointF(8.0F, 5.6F), New PointF(8.0F, 8.7F),
                            New PointF(10.3F, 10.0F)})

                    Case "recalcular"
                        Using r1 = RutaRedondeada(New RectangleF(3.0F, 1.5F, 10.0F, 13.0F), 1.8F)
                            g.DrawPath(p, r1)
                        End Using
                        g.FillRectangle(b, 5.2F, 3.6F, 5.6F, 2.4F)
                        For fil = 0 To 2
                            For col = 0 To 2
                                g.FillRectangle(b, 5.2F + col * 2.2F, 7.4F + fil * 2.2F, 1.4F, 1.4F)
                            Next
                        Next

                    Case "excel"
                        Using r1 = RutaRedondeada(New RectangleF(2.0F, 2.5F, 12.0F, 11.0F), 1.6F)
                            g.DrawPath(p, r1)
                        End Using
                        Using pf As New Pen(cIcono, 1.2F)
                            g.DrawLine(pf, 2.0F, 6.2F, 14.0F, 6.2F)
                            g.DrawLine(pf, 2.0F, 9.8F, 14.0F, 9.8F)
                            g.DrawLine(pf, 6.5F, 2.5F, 6.5F, 13.5F)
                        End Using

                    Case "imprimir"
                        g.DrawLines(p, {New PointF(4.5F, 6.0F), New PointF(4.5F, 2.0F),
                            New PointF(11.5F, 2.0F), New PointF(11.5F, 6.0F)})
                        Using r1 = RutaRedondeada(New RectangleF(1.5F, 6.0F, 13.0F, 6.5F), 1.6F)
                            g.DrawPath(p, r1)
                        End Using
                        ' Se borra la parte del cuerpo donde sale la hoja.
                        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                        ' SourceCopy makes the transparent fill replace pixels instead of blending
                        ' over them (which would change nothing), cutting the body open where the
                        ' sheet is drawn. SourceOver is restored before the sheet's outline is
                        ' drawn.
                        Using b0 As New SolidBrush(Color.Transparent)
                            g.FillRectangle(b0, 3.8F, 9.0F, 8.4F, 7.0F)
                        End Using
                        g.CompositingMode = Drawing2D.CompositingMode.SourceOver
                        g.DrawRectangle(p, 4.5F, 9.5F, 7.0F, 5.0F)
                        g.FillEllipse(b, 11.6F, 7.6F, 1.6F, 1.6F)

                    Case "mascotas"
                        ' Huella.
                        g.FillEllipse(b, 4.8F, 8.4F, 6.4F, 5.6F)
                        g.FillEllipse(b, 2.0F, 5.4F, 2.8F, 3.4F)
                        g.FillEllipse(b, 5.0F, 2.4F, 2.8F, 3.4F)
                        g.FillEllipse(b, 8.2F, 2.4F, 2.8F, 3.4F)
                        g.FillEllipse(b, 11.2F, 5.4F, 2.8F, 3.4F)

                    Case "persona"
                        g.DrawEllipse(p, 5.5F, 2.0F, 5.0F, 5.0F)
                        g.DrawArc(p, 2.5F, 9.0F, 11.0F, 10.0F, 180.0F, 180.0F)

                    Case "grupos"
                        g.DrawEllipse(p, 2.4F, 3.0F, 4.2F, 4.2F)
                        g.DrawEllipse(p, 9.4F, 3.0F, 4.2F, 4.2F)
                        g.DrawArc(p, 1.0F, 9.0F, 7.2F, 9.0F, 180.0F, 180.0F)
                        g.DrawArc(p, 7.8F, 9.0F, 7.2F, 9.0F, 180.0F, 180.0F)

                    Case "permisos"
                        g.DrawEllipse(p, 1.8F, 5.0F, 6.0F, 6.0F)
                        g.DrawLine(p, 7.8F, 8.0F, 14.0F, 8.0F)
                        g.DrawLine(p, 11.4F, 8.0F, 11.4F, 10.6F)
                        g.DrawLine(p, 14.0F, 8.0F, 14.0F, 10.0F)

                    Case "etiqueta"
                        g.DrawPolygon(p, {New PointF(2.5F, 2.5F), New PointF(8.2F, 2.5F),
                            New PointF(13.5F, 7.8F), New PointF(7.8F, 13.5F),
                            New PointF(2.5F, 8.2F)})
                        g.FillEllipse(b, 4.5F, 4.5F, 2.2F, 2.2F)

                    Case "importar"
                        g.DrawLine(p, 8.0F, 2.5F, 8.0F, 10.0F)
                        g.DrawLines(p, {New PointF(5.0F, 7.2F), New PointF(8.0F, 10.2F),
                            New PointF(11.0F, 7.2F)})
                        g.DrawLines(p, {New PointF(2.5F, 10.0F), New PointF(2.5F, 13.5F),
                            New PointF(13.5F, 13.5F), New PointF(13.5F, 10.0F)})

                    Case "pago"
                        Using r1 = RutaRedondeada(New RectangleF(1.5F, 3.5F, 13.0F, 9.0F), 1.6F)
                            g.DrawPath(p, r1)
                        End Using
                        g.FillRectangle(b, 1.5F, 6.0F, 13.0F, 1.8F)
                        g.DrawLine(p, 4.0F, 10.2F, 7.0F, 10.2F)

                    Case "comprobante"
                        g.DrawPolygon(p, {New PointF(3.5F, 1.5F), New PointF(10.0F, 1.5F),
                            New PointF(12.5F, 4.0F), New PointF(12.5F, 14.5F),
                            New PointF(3.5F, 14.5F)})
                        g.DrawLine(p, 5.8F, 7.0F, 10.2F, 7.0F)
                        g.DrawLine(p, 5.8F, 9.5F, 10.2F, 9.5F)
                        g.DrawLine(p, 5.8F, 12.0F, 8.5F, 12.0F)

                    Case "anular"
                        g.DrawEllipse(p, 2.5F, 2.5F, 11.0F, 11.0F)
                        g.DrawLine(p, 4.4F, 11.6F, 11.6F, 4.4F)

                    Case "buscar", "buscarproducto"
                        g.DrawEllipse(p, 2.5F, 2.5F, 8.0F, 8.0F)
                        Using p2 As New Pen(cIcono, 2.0F)
                            p2.StartCap = Drawing2D.LineCap.Round
                            p2.EndCap = Drawing2D.LineCap.Round
                            g.DrawLine(p2, 9.8F, 9.8F, 13.4F, 13.4F)
                        End Using

                    Case "limpiar"
                        ' Goma de borrar con la punta rellena.
                        Dim p0 As New PointF(1.8F, 10.2F)
                        Dim pA As New PointF(8.2F, 3.8F)
                        Dim pC As New PointF(12.4F, 8.0F)
                        Dim p3 As New PointF(6.0F, 14.4F)
                        ' c1 and c2 lie 45% of the way along the two long sides, so the filled
                        ' quad covers the lower-left part of the outline.
                        Dim c1 As New PointF(p0.X + (pA.X - p0.X) * 0.45F,
                        p0.Y + (pA.Y - p0.Y) * 0.45F)
                        Dim c2 As New PointF(p3.X + (pC.X - p3.X) * 0.45F,
                        p3.Y + (pC.Y - p3.Y) * 0.45F)
                        g.FillPolygon(b, {p0, c1, c2, p3})
                        g.DrawPolygon(p, {p0, pA, pC, p3})
                        g.DrawLine(p, 8.0F, 14.4F, 14.2F, 14.4F)

                    Case "camion"
                        g.DrawRectangle(p, 1.5F, 4.0F, 8.0F, 6.5F)
                        g.DrawLines(p, {New PointF(9.5F, 6.5F), New PointF(12.3F, 6.5F),
                            New PointF(14.5F, 9.0F), New PointF(14.5F, 10.5F),
                            New PointF(9.5F, 10.5F)})
                        g.FillEllipse(b, 3.0F, 10.6F, 3.2F, 3.2F)
                        g.FillEllipse(b, 10.4F, 10.6F, 3.2F, 3.2F)

                    Case "calendario"
                        Using r1 = RutaRedondeada(New RectangleF(2.0F, 3.0F, 12.0F, 11.0F), 1.6F)
                            g.DrawPath(p, r1)
                        End Using
                        g.FillRectangle(b, 2.0F, 3.0F, 12.0F, 3.0F)
                        g.DrawLine(p, 5.0F, 1.5F, 5.0F, 4.0F)
                        g.DrawLine(p, 11.0F, 1.5F, 11.0F, 4.0F)
                        For fil = 0 To 1
                            For col = 0 To 2
                                g.FillRectangle(b, 4.4F + col * 2.6F, 8.2F + fil * 2.6F,
                                    1.8F, 1.8F)
                            Next
                        Next

                    Case "ranking"
                        g.FillRectangle(b, 2.2F, 9.0F, 3.0F, 5.0F)
                        g.FillRectangle(b, 6.5F, 5.5F, 3.0F, 8.5F)
                        g.FillRectangle(b, 10.8F, 2.5F, 3.0F, 11.5F)

                    Case "balanza"
                        g.DrawArc(p, 5.0F, 1.8F, 6.0F, 6.5F, 180.0F, 180.0F)
                        g.DrawPolygon(p, {New PointF(4.0F, 6.0F),
                            New PointF(12.0F, 6.0F), New PointF(14.0F, 14.0F),
                            New PointF(2.0F, 14.0F)})

                    Case "guardar"
                        ' Disquete.
                        Using r1 = RutaRedondeada(New RectangleF(2.5F, 2.5F, 11.0F, 11.0F), 1.8F)
                            g.DrawPath(p, r1)
                        End Using
                        g.DrawRectangle(p, 5.0F, 2.5F, 6.0F, 3.5F)
                        g.FillRectangle(b, 5.0F, 9.0F, 6.0F, 4.5F)

                    Case "aceptar"
                        Using p2 As New Pen(cIcono, 2.0F)
                            p2.StartCap = Drawing2D.LineCap.Round
                            p2.EndCap = Drawing2D.LineCap.Round
                            p2.LineJoin = Drawing2D.LineJoin.Round
                            g.DrawLines(p2, {New PointF(3.2F, 8.6F), New PointF(6.6F, 11.8F),
                                New PointF(12.8F, 4.6F)})
                        End Using

                    Case "cerrar"
                        Using p2 As New Pen(cIcono, 1.8F)
                            p2.StartCap = Drawing2D.LineCap.Round
                            p2.EndCap = Drawing2D.LineCap.Round
                            g.DrawLine(p2, 4.0F, 4.0F, 12.0F, 12.0F)
                            g.DrawLine(p2, 12.0F, 4.0F, 4.0F, 12.0F)
                        End Using

                    Case "imagen"
                        Using r1 = RutaRedondeada(New RectangleF(1.8F, 2.8F, 12.4F, 10.4F), 1.6F)
                            g.DrawPath(p, r1)
                        End Using
                        g.DrawLines(p, {New PointF(3.5F, 11.5F), New PointF(7.0F, 7.8F),
                            New PointF(9.4F, 10.2F), New PointF(10.8F, 8.8F),
                            New PointF(12.6F, 10.8F)})
                        g.FillEllipse(b, 9.6F, 4.6F, 2.4F, 2.4F)

                    Case "enviar"
                        g.DrawPolygon(p, {New PointF(2.0F, 7.6F), New PointF(14.0F, 2.4F),
                            New PointF(10.2F, 14.0F), New PointF(7.8F, 9.4F)})
                        g.DrawLine(p, 7.8F, 9.4F, 14.0F, 2.4F)

                    Case "servicio"
                        ' Cruz.
                        g.DrawPolygon(p, {New PointF(5.5F, 1.5F), New PointF(10.5F, 1.5F),
                            New PointF(10.5F, 5.5F), New PointF(14.5F, 5.5F),
                            New PointF(14.5F, 10.5F), New PointF(10.5F, 10.5F),
                            New PointF(10.5F, 14.5F), New PointF(5.5F, 14.5F),
                            New PointF(5.5F, 10.5F), New PointF(1.5F, 10.5F),
                            New PointF(1.5F, 5.5F), New PointF(5.5F, 5.5F)})

                    Case "ayuda"
                        g.DrawEllipse(p, 1.8F, 1.8F, 12.4F, 12.4F)
                        g.DrawArc(p, 5.8F, 4.2F, 4.4F, 4.0F, 180.0F, 250.0F)
                        g.DrawLine(p, 8.0F, 8.4F, 8.0F, 9.6F)
                        g.FillEllipse(b, 7.1F, 10.9F, 1.8F, 1.8F)

                    Case "porcentaje"
                        g.DrawLine(p, 12.5F, 3.0F, 3.5F, 13.0F)
                        g.DrawEllipse(p, 2.5F, 2.5F, 3.6F, 3.6F)
                        g.DrawEllipse(p, 9.9F, 9.9F, 3.6F, 3.6F)

                    Case "carrito"
                        g.DrawLines(p, {New PointF(1.5F, 2.5F), New PointF(3.6F, 2.5F),
                            New PointF(5.4F, 10.2F), New PointF(12.6F, 10.2F),
                            New PointF(14.2F, 5.0F), New PointF(4.4F, 5.0F)})
                        g.FillEllipse(b, 4.8F, 11.6F, 2.6F, 2.6F)
                        g.FillEllipse(b, 10.8F, 11.6F, 2.6F, 2.6F)

                    Case "devolucion"
                        g.DrawLines(p, {New PointF(5.5F, 2.8F), New PointF(2.5F, 5.8F),
                            New PointF(5.5F, 8.8F)})
                        g.DrawLine(p, 2.8F, 5.8F, 10.0F, 5.8F)
                        g.DrawArc(p, 6.0F, 5.8F, 8.0F, 7.6F, 270.0F, 180.0F)
                        g.DrawLine(p, 10.0F, 13.4F, 5.5F, 13.4F)

                    Case "mover"
                        g.DrawLine(p, 2.5F, 5.0F, 13.0F, 5.0F)
                        g.DrawLines(p, {New PointF(10.5F, 2.5F), New PointF(13.0F, 5.0F),
                            New PointF(10.5F, 7.5F)})
                        g.DrawLine(p, 13.5F, 11.0F, 3.0F, 11.0F)
                        g.DrawLines(p, {New PointF(5.5F, 8.5F), New PointF(3.0F, 11.0F),
                            New PointF(5.5F, 13.5F)})

                    Case "copiar"
                        Using r1 = RutaRedondeada(New RectangleF(5.5F, 5.0F, 8.5F, 9.5F), 1.6F)
                            g.DrawPath(p, r1)
                        End Using
                        g.DrawLines(p, {New PointF(3.0F, 11.0F), New PointF(2.0F, 11.0F),
                            New PointF(2.0F, 1.8F), New PointF(10.0F, 1.8F),
                            New PointF(10.0F, 3.0F)})

                    Case "probar"
                        g.DrawEllipse(p, 1.8F, 1.8F, 12.4F, 12.4F)
                        g.FillPolygon(b, {New PointF(6.4F, 5.0F), New PointF(11.2F, 8.0F),
                            New PointF(6.4F, 11.0F)})

                    Case Else
                        ' An unknown or empty key marks failure; the bitmap has still been created
                        ' and is disposed below.
                        ok = False
                End Select
            End Using
        End Using

        ' An unknown or empty key disposes the bitmap and tries the alternative key, if any;
        ' otherwise it returns Nothing.
        If Not ok Then
            r.Dispose()
            ' The alternative is tried only when it differs from the failed key. The nested call
            ' gets Nothing as its own alternative, so the recursion is at most one level deep.
            If Not String.IsNullOrEmpty(iconoAlternativo) AndAlso iconoAlternativo <> clave Then
                Return IconoBarra(iconoAlternativo, Nothing, cIcono)
            End If
            Return Nothing
        End If
        Return r
    End Function

#End Region

End Module
