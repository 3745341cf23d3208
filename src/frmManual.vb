' Builds a read-only help window with a dark header, a bar holding a section combo and a print
' button, and a RichTextBox that is refilled with styled text whenever the combo selection
' changes. Choosing an entry runs CambiarSeccion, which empties the box through Limpiar and then
' calls one Seccion method. Each Seccion method writes its content only through the small
' formatting helpers T1, T2, T3, P, Li, LiN, Nota, Consejo, BR and Linea. Each helper that styles
' text appends at the end, styles only the range it appended, and then restores the body font and
' cTexto at the caret, so the helpers can be called in any order. The print button sends the box's
' plain text to the printer one page at a time, and printIndex carries the position from one
' PrintPage event to the next.
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms

Partial Public Class frmManual

    ''' <summary>
    ''' Character offset into txtManual.Text of the next character to print. ImprimirManual sets it
    ''' to 0 before each job and ImprimirPagina advances it by the number of characters each page
    ''' draws, so it is the only state carried from one printed page to the next.
    ''' </summary>
    Private printIndex  As Integer = 0

    ''' <summary>
    ''' Accent color shared by the header's right-hand label, T1 titles, the bullet prefix of Li,
    ''' the number prefix of LiN and the check-mark prefix of Consejo.
    ''' </summary>
    Private ReadOnly cVerde As Color = Color.FromArgb(29, 158, 117)
    ''' <summary>
    ''' Read only by T2, for subtitles.
    ''' </summary>
    Private ReadOnly cAzul  As Color = Color.FromArgb(20, 80, 140)
    ''' <summary>
    ''' Read only by Consejo, for the italic body of a tip.
    ''' </summary>
    Private ReadOnly cGris  As Color = Color.FromArgb(80, 90, 100)
    ''' <summary>
    ''' Body text color. It is the RichTextBox ForeColor, and each styling helper sets it again at
    ''' the collapsed caret after coloring its own range, so the next plain P paragraph is written
    ''' in this color.
    ''' </summary>
    Private ReadOnly cTexto As Color = Color.FromArgb(25, 35, 45)
    ''' <summary>
    ''' Read only by Nota, which colors its whole appended block with it, line breaks included.
    ''' </summary>
    Private ReadOnly cNota  As Color = Color.FromArgb(180, 100, 0)

    Public Sub New()
        Me.Text = "Manual de uso — JalnoLin"
        Me.ShowIcon = False
        ' ClientSize is the area inside the window borders, while MinimumSize limits the whole
        ' window. The minimum keeps the combo, which spans x 16 to 396, and the print button,
        ' which spans x 408 to 542, inside the bar when the user shrinks the form.
        Me.ClientSize = New Size(980, 700)
        Me.MinimumSize = New Size(860, 560)
        ' CenterParent positions the form over its owner when it is shown with one.
        Me.StartPosition = FormStartPosition.CenterParent
        ' Child controls that do not set a font of their own inherit this one. The labels, combo,
        ' button and text box created in Construir each set an explicit font.
        Me.Font = New Font("Segoe UI", 9.5F)
        Me.BackColor = Color.White

        ' Construir must run before the selection below. It creates cboSeccion and txtManual,
        ' fills the combo items and attaches the SelectedIndexChanged handler that the next line
        ' depends on.
        Construir()
        ' The combo starts with no selection, so setting index 0 is a real change that raises
        ' SelectedIndexChanged. CambiarSeccion then loads section 1, and the window never opens
        ' with an empty box.
        cboSeccion.SelectedIndex = 0
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  CONSTRUCCIÓN DE LA UI
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub Construir()
        ' ── Encabezado ──────────────────────────────────────────────────
        Dim topBar As New Panel() With {
            .Dock = DockStyle.Top, .Height = 62,
            .BackColor = Color.FromArgb(13, 17, 23),
            .Padding = New Padding(20, 10, 20, 10)
        }
        ' A two-column table fills topBar inside its 20-pixel side padding. The title label
        ' stretches in the first column and the right-hand label sits right-aligned in a fixed
        ' second column.
        Dim tblHeader As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1,
            .BackColor = Color.Transparent
        }
        ' Column 0 takes all the width left after the 160-pixel absolute column 1. At the initial
        ' client width of 980 with 20 pixels of padding on each side, the title column gets 980 -
        ' 40 - 160 = 780 pixels.
        tblHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100)) : tblHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 160))
        ' Controls.Add with a column and row index places the label in cell (0, 0). Both labels
        ' dock to fill their cells, so TextAlign alone decides where the text sits inside each
        ' cell.
        tblHeader.Controls.Add(New Label() With {
            .Text = "Manual de uso — JalnoLin",
            .Dock = DockStyle.Fill,
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 15, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft
        }, 0, 0)
        ' Cell (1, 0). Right alignment pushes the text against the panel's right padding, whatever
        ' width the first column gets.
        tblHeader.Controls.Add(New Label() With {
            .Text = "v1.1.1",
            .Dock = DockStyle.Fill,
            .ForeColor = cVerde,
            .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleRight
        }, 1, 0)
        ' Only the table is added to topBar, so the table's Fill docking inside the padded panel
        ' decides the header layout.
        topBar.Controls.Add(tblHeader)

        ' ── Barra de selección de sección ───────────────────────────────
        Dim selBar As New Panel() With {
            .Dock   = DockStyle.Top, .Height = 50,
            .BackColor = Color.FromArgb(245, 248, 250),
            .Padding = New Padding(16, 8, 16, 8)
        }
        ' DropDownList prevents typing, so once a selection exists SelectedIndex always names one
        ' of the listed items. The fixed Location places the combo inside selBar. selBar's Padding
        ' only affects docked or anchored layout, so it does not move children placed this way.
        cboSeccion = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Location = New Point(16, 10), .Size = New Size(380, 28),
            .Font = New Font("Segoe UI", 9.5F)
        }
        ' The order of these items must match the Select Case in CambiarSeccion. Index 0 is the
        ' first entry and index 15 the last, and each index calls one Seccion method. Adding,
        ' removing or reordering an entry here needs the same change there, or a choice loads
        ' another section's text. The leading numbers in the strings are display text only and are
        ' never parsed.
        cboSeccion.Items.AddRange(New Object() {
            "1 · Primeros pasos y navegación",
            "2 · Agenda y turnos",
            "3 · Clientes",
            "4 · Mascotas",
            "5 · Productos y stock",
            "6 · Servicios",
            "7 · Ventas",
            "8 · Listas de precios",
            "9 · Recordatorios",
            "10 · Proveedores y pedidos",
            "11 · Rubros, especies y razas",
            "12 · Informes y exportación",
            "13 · Usuarios y roles",
            "14 · Mi empresa y logo",
            "15 · ARCA — Facturación electrónica",
            "16 · Backup y mantenimiento"
        })

        ' btnPrint starts at x 408, which leaves a 12-pixel gap after the combo's right edge at 16
        ' + 380 = 396. Its height of 30 at y 9 fits inside the 50-pixel bar.
        Dim btnPrint As New Button() With {
            .Text = "Imprimir sección",
            .Location = New Point(408, 9), .Size = New Size(134, 30),
            .BackColor = Color.FromArgb(13, 17, 23),
            .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat,
            .Font = New Font("Segoe UI", 9)
        }
        ' Flat buttons take their border color from FlatAppearance rather than from BackColor, so
        ' the border is set here separately.
        btnPrint.FlatAppearance.BorderColor = Color.FromArgb(30, 39, 51)

        ' Both handlers are attached inside Construir, before the constructor sets SelectedIndex,
        ' so that first assignment already reaches CambiarSeccion. btnPrint is only a local
        ' variable. The Controls collection and the handler keep it alive.
        AddHandler cboSeccion.SelectedIndexChanged, AddressOf CambiarSeccion
        AddHandler btnPrint.Click, AddressOf ImprimirManual
        ' Both controls go into selBar, which docks below topBar. The combo and the button
        ' therefore keep their fixed positions relative to that bar when the form is resized.
        selBar.Controls.Add(cboSeccion) : selBar.Controls.Add(btnPrint)

        ' ── RichTextBox principal ────────────────────────────────────────
        txtManual = New RichTextBox() With {
            .Dock            = DockStyle.Fill,
            .ReadOnly        = True,
            .BorderStyle     = BorderStyle.None,
            .BackColor       = Color.White,
            .ForeColor       = cTexto,
            .Font            = New Font("Segoe UI", 10),
            .ScrollBars      = RichTextBoxScrollBars.Vertical,
            .DetectUrls      = True,
            .Padding         = New Padding(4)
        }
        ' Sets an indent at the empty box's caret. The constructor loads the first section right
        ' after Construir returns, and Limpiar sets the indent to 20 at that point, so this value
        ' is replaced before the window is shown.
        txtManual.SelectionIndent = 16

        ' The order of adding matters. WinForms lays out docked controls starting from the last
        ' one added, so topBar claims the top edge first, selBar docks beneath it, and the Fill
        ' text box gets whatever remains. If txtManual were added last, it would fill the whole
        ' client area and the two bars would be laid over it.
        Me.Controls.Add(txtManual)
        Me.Controls.Add(selBar)
        Me.Controls.Add(topBar)
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  HELPERS — formateo de texto
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub Limpiar()
        ' Clear removes all text and its formatting. The indents are set right after, at the empty
        ' caret, so the paragraphs the following Seccion method appends carry them and sit 20
        ' pixels in from both edges.
        txtManual.Clear()
        txtManual.SelectionIndent   = 20
        txtManual.SelectionRightIndent = 20
    End Sub

    ' Título de sección principal
    Private Sub T1(texto As String)
        ' p records where the title will start. The title is appended with two line breaks, but
        ' only texto.Length characters from p are selected, so the line breaks keep the body
        ' style. For example, with 120 characters already in the box and a 30-character title,
        ' characters 120 to 149 get the 17-point bold font and cVerde.
        Dim p As Integer = txtManual.TextLength
        txtManual.AppendText(texto & vbNewLine & vbNewLine)
        txtManual.Select(p, texto.Length)
        txtManual.SelectionFont  = New Font("Segoe UI", 17, FontStyle.Bold)
        txtManual.SelectionColor = cVerde
        ' Collapsing the selection to the end and setting the font and color there defines the
        ' style of the next inserted text. Without this reset, the paragraph appended after a
        ' title would also be large, bold and cVerde.
        txtManual.Select(txtManual.TextLength, 0)
        txtManual.SelectionFont  = New Font("Segoe UI", 10)
        txtManual.SelectionColor = cTexto
    End Sub

    ' Subtítulo
    Private Sub T2(texto As String)
        ' Follows the same append, select, style and reset steps as T1, but appends one line break
        ' instead of two and ends with a call to Linea.
        Dim p As Integer = txtManual.TextLength
        txtManual.AppendText(texto & vbNewLine)
        txtManual.Select(p, texto.Length)
        txtManual.SelectionFont  = New Font("Segoe UI Semibold", 12, FontStyle.Bold)
        txtManual.SelectionColor = cAzul
        txtManual.Select(txtManual.TextLength, 0)
        txtManual.SelectionFont  = New Font("Segoe UI", 10)
        txtManual.SelectionColor = cTexto
        ' Linea runs after the style reset, so every subtitle is followed by a colored rule and a
        ' blank line, while the text after the rule is back in the body style.
        Linea()
    End Sub

    ' Tercer nivel
    Private Sub T3(texto As String)
        ' Third-level heading with one line break and no rule. The heading color equals the reset
        ' color, so only the font changes between the heading and the body that follows.
        Dim p As Integer = txtManual.TextLength
        txtManual.AppendText(texto & vbNewLine)
        txtManual.Select(p, texto.Length)
        txtManual.SelectionFont  = New Font("Segoe UI Semibold", 10.5, FontStyle.Bold)
        txtManual.SelectionColor = cTexto
        txtManual.Select(txtManual.TextLength, 0)
        txtManual.SelectionFont  = New Font("Segoe UI", 10)
        txtManual.SelectionColor = cTexto
    End Sub

    ' Párrafo normal
    Private Sub P(texto As String)
        ' Plain paragraph that applies no style of its own. It takes whatever font and color the
        ' caret holds, which each styling helper leaves at the body style. Callers may embed
        ' vbNewLine inside texto, as section 1 and the price example do, and the two trailing
        ' breaks leave a blank line after it.
        txtManual.AppendText(texto & vbNewLine & vbNewLine)
    End Sub

    ' Ítem de lista con punto
    Private Sub Li(texto As String)
        ' The prefix is two spaces, the bullet and two spaces. Selecting 4 characters from p
        ' colors the two leading spaces, the bullet and one space in cVerde, while the item text
        ' stays cTexto. Only the color is touched, so the font comes from the caret as it does in
        ' P.
        Dim p As Integer = txtManual.TextLength
        txtManual.AppendText("  •  " & texto & vbNewLine)
        txtManual.Select(p, 4)
        txtManual.SelectionColor = cVerde
        txtManual.Select(txtManual.TextLength, 0)
        txtManual.SelectionColor = cTexto
    End Sub

    ' Ítem numerado
    Private Sub LiN(n As Integer, texto As String)
        Dim p As Integer = txtManual.TextLength
        ' num holds the number, a period and two spaces, and the colored range is the two leading
        ' spaces plus num. For n = 3, num is "3.  " (4 characters) and the bold cVerde range is 6
        ' characters long. For n = 10, num has 5 characters and the range is 7, so two-digit
        ' numbers stay fully highlighted.
        Dim num As String = n.ToString() & ".  "
        txtManual.AppendText("  " & num & texto & vbNewLine)
        txtManual.Select(p, 2 + num.Length)
        txtManual.SelectionFont  = New Font("Segoe UI", 10, FontStyle.Bold)
        txtManual.SelectionColor = cVerde
        ' Both the font and the color are restored, because the prefix changed both. Otherwise the
        ' next line would start in bold cVerde.
        txtManual.Select(txtManual.TextLength, 0)
        txtManual.SelectionFont  = New Font("Segoe UI", 10)
        txtManual.SelectionColor = cTexto
    End Sub

    ' Nota
    Private Sub Nota(texto As String)
        ' Unlike the other helpers, the selected length is taken after appending, as TextLength -
        ' p. The warning sign, the text and both trailing line breaks therefore all become italic
        ' cNota before the caret is reset.
        Dim p As Integer = txtManual.TextLength
        txtManual.AppendText("  ⚠  " & texto & vbNewLine & vbNewLine)
        txtManual.Select(p, txtManual.TextLength - p)
        txtManual.SelectionFont  = New Font("Segoe UI", 9.5, FontStyle.Italic)
        txtManual.SelectionColor = cNota
        txtManual.Select(txtManual.TextLength, 0)
        txtManual.SelectionFont  = New Font("Segoe UI", 10)
        txtManual.SelectionColor = cTexto
    End Sub

    ' Consejo
    Private Sub Consejo(texto As String)
        ' Styles two ranges. The first 4 characters (two spaces, the check mark and one space) get
        ' cVerde. Everything from p + 4 to the new end, including the trailing line break, becomes
        ' italic cGris. For example, a tip appended at p = 200 has its italic range start at 204.
        Dim p As Integer = txtManual.TextLength
        txtManual.AppendText("  ✔  " & texto & vbNewLine)
        txtManual.Select(p, 4)
        txtManual.SelectionColor = cVerde
        txtManual.Select(p + 4, txtManual.TextLength - p - 4)
        txtManual.SelectionFont  = New Font("Segoe UI", 9.5, FontStyle.Italic)
        txtManual.SelectionColor = cGris
        ' Resets the caret after the italic range so that a following BR or heading starts from
        ' the body style. Consejo ends with a single line break, which is why callers usually
        ' follow it with BR.
        txtManual.Select(txtManual.TextLength, 0)
        txtManual.SelectionFont  = New Font("Segoe UI", 10)
        txtManual.SelectionColor = cTexto
    End Sub

    ' Línea vacía
    Private Sub BR()
        ' Adds one line break in the caret style. After P or Nota, which already end with a blank
        ' line, it widens the gap before the next heading.
        txtManual.AppendText(vbNewLine)
    End Sub

    ' Separador
    Private Sub Linea()
        ' Appends a rule of 72 box-drawing characters followed by a blank line. Exactly 72
        ' characters are recolored, so the line breaks and the text after them keep cTexto.
        Dim p As Integer = txtManual.TextLength
        txtManual.AppendText(New String("─"c, 72) & vbNewLine & vbNewLine)
        txtManual.Select(p, 72)
        txtManual.SelectionColor = Color.FromArgb(200, 210, 220)
        txtManual.Select(txtManual.TextLength, 0)
        txtManual.SelectionColor = cTexto
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  CARGA DE SECCIONES
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub CambiarSeccion(sender As Object, e As EventArgs)
        ' Limpiar runs first, so each selection replaces the previous section instead of being
        ' appended below it.
        Limpiar()
        ' Indexes 0 to 14 map one-to-one to the first fifteen combo items. Case Else handles index
        ' 15, the last item, and would also take any value outside 0 to 14.
        Select Case cboSeccion.SelectedIndex
            Case 0  : SeccionPrimerosPasos()
            Case 1  : SeccionAgenda()
            Case 2  : SeccionClientes()
            Case 3  : SeccionMascotas()
            Case 4  : SeccionProductos()
            Case 5  : SeccionServicios()
            Case 6  : SeccionVentas()
            Case 7  : SeccionListasPrecios()
            Case 8  : SeccionRecordatorios()
            Case 9  : SeccionProveedores()
            Case 10 : SeccionRubros()
            Case 11 : SeccionInformes()
            Case 12 : SeccionUsuarios()
            Case 13 : SeccionEmpresa()
            Case 14 : SeccionArca()
            Case Else : SeccionBackup()
        End Select
        ' The helpers leave the caret at the end of the text. Moving it to position 0 and
        ' scrolling to it shows each new section from its title rather than from its last line.
        txtManual.Select(0, 0)
        txtManual.ScrollToCaret()
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 1 — PRIMEROS PASOS
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionPrimerosPasos()
        ' Each Seccion method writes one combo entry's text, block by block in reading order,
        ' using only the helpers. The T1 title repeats the combo item text, so the title on screen
        ' matches the current selection.
        T1("1 · Primeros pasos y navegación")
        T2("¿Qué es JalnoLin?")
        P("JalnoLin es un sistema de gestión integral para clínicas veterinarias, pet shops y baños de mascotas. Permite administrar desde un solo lugar: la agenda de turnos, la ficha de clientes y mascotas, el stock de productos, las ventas, los recordatorios, los proveedores y la facturación electrónica ARCA/AFIP." )
        ' One paragraph built with line continuations. Its bullets are literal characters inside
        ' the P text, so unlike Li items they are not colored.
        P("Está disponible en dos versiones:" & vbNewLine & _
          "  • Versión SQL Server (red local): múltiples equipos se conectan a una base de datos centralizada." & vbNewLine & _
          "  • Versión portable SQLite (instalador): base local por equipo, sin necesidad de SQL Server.")
        BR()

        T2("Inicio de sesión")
        P("Al abrir el programa aparece la pantalla de ingreso. Ingresá tu usuario y contraseña y presioná Ingresar o Enter. Si las credenciales son incorrectas, verás un aviso en rojo.")
        ' Consejo ends with a single line break, so the BR after it supplies the blank line before
        ' the next T2 heading.
        Consejo("Si es la primera vez, el usuario por defecto es admin / admin123. Cambiá la contraseña desde el módulo Usuarios una vez que ingreses.")
        BR()

        T2("Pantalla principal — Dashboard")
        P("La pantalla principal tiene tres zonas:")
        ' Under one T2 heading, each T3 opens a group of Li items. T3 adds no rule, so the groups
        ' read as parts of the same block, while each T2 draws a rule.
        T3("Encabezado superior (barra oscura)")
        Li("Logo o badge VX de la empresa a la izquierda.")
        Li("Nombre de la empresa y usuario actual.")
        Li("Cuatro métricas en tiempo real: Turnos hoy, Stock a revisar, Recordatorios pendientes y Ventas del día.")
        Li("Fecha y hora actuales (se actualiza cada 30 segundos).")
        BR()

        T3("Barra de navegación horizontal")
        Li("Inicio — vuelve al dashboard con el resumen del día.")
        Li("Agenda — gestión de turnos y calendario.")
        Li("Clientes — listado y edición de clientes.")
        Li("Mascotas — listado y ficha de mascotas.")
        Li("Productos — stock, fotos y precios.")
        Li("Ventas — historial y nueva venta.")
        Li("Recordatorios — avisos pendientes.")
        BR()

        T3("Menú lateral izquierdo (sidebar)")
        Li("Salir — cierra la aplicación.")
        Li("Actualizar — recarga todas las grillas y métricas.")
        Li("Manual — abre este manual.")
        Li("Licencia — muestra estado y vencimiento de la licencia.")
        Li("Conexión BD — configura la cadena de conexión SQL Server.")
        Li("Mi Empresa — datos fiscales y logo.")
        Li("Backup — crea una copia de seguridad de la base.")
        Li("ARCA — configuración y emisión de comprobantes electrónicos.")
        Li("INFORMES — reportes de ventas por período (solo Administrador).")
        Li("Pedidos, Listas de precios, Sucursales, Proveedores, Rubros, Servicios, Usuarios — módulos secundarios.")
        Li("Razas, Especies — tablas de referencia para mascotas.")
        BR()

        T2("Tab de inicio — Módulos y accesos rápidos")
        P("El tab Inicio muestra un panel de bienvenida con:")
        Li("Banner con el nombre del sistema y descripción.")
        Li("Cards de métricas ampliadas: Turnos hoy, Stock a revisar, Recordatorios y Ventas.")
        Li("Módulos principales: acceso rápido a los 6 módulos más usados con un clic.")
        Li("Accesos rápidos: botones para crear en un clic Nuevo turno, Nuevo cliente, Agregar mascota, Nueva venta, Registrar pago CC y Ver recordatorios.")
        BR()

        T2("Reglas generales de uso")
        Li("Doble clic en una fila de cualquier grilla abre la edición de ese registro.")
        Li("El botón Nuevo abre el formulario en blanco para crear un registro.")
        Li("El botón Editar abre el registro seleccionado.")
        Li("El botón Eliminar desactiva el registro (no lo borra definitivamente para no perder historial).")
        Li("Actualizar (sidebar) recarga todos los datos; usalo después de cargar datos desde otra PC.")
        Li("Antes de cambios masivos como aplicar una lista de precios, hacé un Backup.")
        ' The section ends with a Nota, which brings its own blank line, so no BR follows.
        Nota("El sistema guarda automáticamente al confirmar cada formulario. No hay un botón 'Guardar general'.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 2 — AGENDA Y TURNOS
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionAgenda()
        ' Same structure as section 1. Headings, plain paragraphs and lists are chosen per block,
        ' and nothing in this form reads data or computes the content.
        T1("2 · Agenda y turnos")
        T2("¿Qué es la agenda?")
        P("La agenda permite registrar los turnos de atención para mascotas. Cada turno queda asociado a una mascota (y por ende a su dueño/cliente), tiene fecha, hora, servicio, sucursal, profesional y estado.")
        BR()

        T2("Vista de calendario")
        P("La pantalla Agenda muestra dos vistas:")
        Li("Grilla — lista de todos los turnos con filtros y búsqueda.")
        Li("Calendario mensual — visualización por día con tarjetas de color según estado.")
        P("En el calendario podés navegar entre meses con las flechas. Cada día muestra los turnos agendados. Al hacer clic en un turno del calendario, se selecciona en la grilla.")
        BR()

        T2("Campos del turno")
        T3("Obligatorios")
        Li("Mascota — buscá por nombre o por cliente. El sistema muestra el cliente vinculado automáticamente.")
        Li("Fecha — formato DD/MM/AAAA.")
        Li("Hora inicio — formato HH:MM.")
        ' The list of states is display text only. Neither this form nor its helpers color or
        ' validate appointments.
        Li("Estado — Pendiente, Confirmado, En curso, Atendido, Cancelado, No se presentó.")
        BR()
        T3("Opcionales")
        Li("Hora fin — si se conoce la duración estimada.")
        Li("Servicio — vinculado al catálogo de servicios.")
        Li("Sucursal — si hay múltiples sucursales.")
        Li("Profesional — nombre del veterinario o groomer a cargo.")
        Li("Observaciones — notas adicionales sobre el turno.")
        BR()

        T2("Estados y colores")
        Li("Pendiente — gris. Turno registrado, no confirmado.")
        Li("Confirmado — azul. El cliente confirmó asistencia.")
        Li("En curso — naranja. La mascota está en atención.")
        Li("Atendido — verde. La atención fue completada.")
        Li("Cancelado — rojo. El turno fue cancelado.")
        Li("No se presentó — violeta. El cliente no se presentó.")
        BR()

        T2("Cómo agendar un turno")
        ' Each step passes its number to LiN explicitly and nothing counts them, so inserting a
        ' step means renumbering the later calls by hand.
        LiN(1, "Ir a Agenda desde la barra de navegación.")
        LiN(2, "Clic en Nuevo.")
        LiN(3, "Buscar la mascota (escribí el nombre o el apellido del dueño).")
        LiN(4, "Completar fecha y hora.")
        LiN(5, "Elegir estado inicial (generalmente Pendiente o Confirmado).")
        LiN(6, "Completar campos opcionales.")
        LiN(7, "Clic en Guardar.")
        BR()

        T2("Cambiar el estado de un turno")
        P("Seleccioná el turno en la grilla y hacé clic en Editar. Cambiá el campo Estado y guardá. El color en el calendario se actualiza automáticamente.")
        BR()

        T2("Métricas de agenda")
        P("En el encabezado superior y en el dashboard de inicio se muestra 'Turnos hoy': la cantidad de turnos con estado Pendiente, Confirmado o En curso para la fecha actual.")
        ' Consejo is placed directly after a P, and its own single line break is followed by BR to
        ' keep the spacing used between the other blocks.
        Consejo("Si un turno se repite periódicamente (ej: baño mensual), creá un Recordatorio para avisarte y luego agendá el próximo turno desde ese aviso.")
        BR()

        T2("Búsqueda y filtros en la grilla")
        Li("Usá el campo de búsqueda para filtrar por nombre de mascota, cliente o fecha.")
        Li("Las columnas de la grilla se pueden ordenar haciendo clic en el encabezado.")
        Li("Exportá la agenda del mes a Excel con el botón Excel.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 3 — CLIENTES
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionClientes()
        ' Uses one T3 group for the field list and then T2 blocks with plain paragraphs, so only
        ' the field list is bulleted.
        T1("3 · Clientes")
        T2("¿Qué es un cliente?")
        P("El cliente es el dueño o responsable de las mascotas. Es quien paga las ventas y recibe los recordatorios. Puede tener una o varias mascotas asociadas.")
        BR()

        T2("Campos del cliente")
        T3("Datos principales")
        Li("Apellido y Nombre — se usan en búsquedas, turnos y comprobantes.")
        Li("DNI / CUIT — identificación fiscal, necesaria para facturación ARCA.")
        Li("Teléfono — para contacto telefónico.")
        Li("WhatsApp — número para envío de mensajes (puede diferir del teléfono).")
        Li("Email — para recordatorios por correo.")
        Li("Domicilio — dirección del cliente.")
        Li("Condición IVA — Consumidor final, Responsable inscripto, Monotributista, etc. Necesario para facturación.")
        Li("Observaciones — notas internas sobre el cliente.")
        Li("Activo — activo por defecto. Si se desactiva, no aparece en búsquedas nuevas.")
        BR()

        T2("Cómo crear un cliente")
        LiN(1, "Ir a Clientes desde la barra de navegación.")
        LiN(2, "Clic en Nuevo.")
        LiN(3, "Completar Apellido y Nombre como mínimo.")
        LiN(4, "Completar teléfono, WhatsApp, email y domicilio.")
        LiN(5, "Elegir Condición IVA si usás facturación electrónica.")
        LiN(6, "Clic en Guardar.")
        BR()

        T2("Buscar un cliente")
        P("En la grilla de Clientes usá el campo de búsqueda para filtrar por apellido, nombre, DNI, teléfono o email. La búsqueda es en tiempo real.")
        BR()

        T2("Editar un cliente")
        P("Doble clic en la fila del cliente o seleccionalo y presioná Editar. Modificá los campos necesarios y guardá.")
        BR()

        T2("Eliminar un cliente")
        P("Al eliminar un cliente, el sistema lo marca como inactivo. No se borran sus mascotas, turnos ni historial de ventas. Podés reactivarlo editando el campo Activo.")
        ' A Nota placed in the middle of a section is followed by BR, which adds a further blank
        ' line before the next heading on top of the one Nota already appends.
        Nota("No se puede eliminar un cliente si tiene ventas pendientes de pago o con deuda en cuenta corriente.")
        BR()

        T2("Cuenta corriente")
        P("Si el cliente tiene pagos en cuotas o fiado, el saldo de cuenta corriente se gestiona desde la sección Ventas usando la forma de pago 'Cuenta corriente'.")
        Consejo("Cargá siempre el DNI/CUIT del cliente antes de emitir facturas ARCA. Sin ese dato no se puede generar el comprobante correctamente.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 4 — MASCOTAS
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionMascotas()
        ' Uses two T3 groups under the same T2 heading for identity and health fields. Each group
        ' ends with BR so the next heading starts after a blank line.
        T1("4 · Mascotas")
        T2("¿Qué es una mascota?")
        P("La mascota es el paciente de la clínica o el animal del servicio de baño/peluquería. Siempre conviene vincularla a un cliente (su dueño). La ficha de la mascota almacena toda la información clínica y de servicios relevante para su atención.")
        BR()

        T2("Campos de la mascota")
        T3("Datos de identidad")
        Li("Nombre — nombre con el que se llama a la mascota.")
        Li("Cliente — dueño o responsable (buscalo por apellido).")
        Li("Especie — perro, gato, conejo, etc. (tablas de Especies).")
        Li("Raza — raza específica (tablas de Razas, relacionadas a la especie).")
        Li("Sexo — macho o hembra.")
        Li("Fecha de nacimiento — para calcular la edad automáticamente.")
        Li("Color o pelaje — descripción del color o características del pelaje.")
        BR()

        T3("Datos sanitarios")
        Li("Chip — número de microchip.")
        Li("Castrado — sí/no. Importante para tratamientos y cirugías.")
        Li("Alergias — medicamentos, alimentos o sustancias a las que es alérgico.")
        Li("Medicación habitual — tratamientos o medicamentos que toma de forma crónica.")
        Li("Peso (kg) — útil para calcular dosis de medicamentos.")
        Li("Observaciones — notas adicionales sobre la mascota.")
        Li("Activo — activo por defecto.")
        BR()

        T2("Cómo registrar una mascota")
        LiN(1, "Ir a Mascotas desde la barra de navegación.")
        LiN(2, "Clic en Nuevo.")
        LiN(3, "Escribir el nombre de la mascota.")
        LiN(4, "Seleccionar el cliente dueño (buscá por apellido).")
        LiN(5, "Seleccionar especie y raza.")
        LiN(6, "Completar datos sanitarios relevantes.")
        LiN(7, "Guardar.")
        BR()

        T2("Especies y razas")
        P("Las especies y razas son tablas de referencia. Podés agregar nuevas desde el menú lateral (Especies y Razas). Cuando creás una raza, debés indicar a qué especie pertenece.")
        Consejo("Creá primero la especie, luego la raza vinculada a esa especie. Así al seleccionar especie 'Perro', el combo de razas mostrará solo razas de perros.")
        BR()

        T2("Historial de la mascota")
        P("Cada turno atendido y cada venta vinculada a la mascota queda registrada en el sistema, permitiendo consultar el historial de atenciones.")
        BR()

        T2("Búsqueda de mascotas")
        P("En la grilla de Mascotas buscá por nombre de mascota, nombre del cliente, especie o raza. Doble clic para editar la ficha.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 5 — PRODUCTOS Y STOCK
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionProductos()
        ' Groups the product fields with T3 headings and mixes Consejo tips into the lists. Each
        ' tip breaks the bullet run with a check mark in cVerde.
        T1("5 · Productos y stock")
        T2("Introducción")
        P("El módulo de Productos administra el catálogo de artículos que vendés: alimentos, medicamentos, accesorios, productos de higiene, etc. Cada producto tiene datos, foto, múltiples precios y nivel de stock con alertas.")
        BR()

        T2("Campos del producto")
        T3("Datos de identificación")
        Li("Código — identificador único alfanumérico. Puede ser el código interno del negocio o el código de barra.")
        Li("Descripción — nombre visible del producto en grillas y ventas.")
        Li("Código de barra — EAN-13 u otro. Útil para lectoras de código de barra.")
        Li("Rubro — categoría del producto (ej: Alimento, Medicamento, Accesorio).")
        Li("Proveedor — proveedor habitual del producto.")
        Li("Activo — si está desmarcado, el producto no aparece en búsquedas de ventas.")
        BR()

        T3("Precios y costo")
        Li("Costo — precio de costo del producto. Base para el cálculo de listas de precios.")
        Li("Precio efectivo — precio de venta al contado.")
        Li("Precio tarjeta — precio de venta con tarjeta de débito/crédito.")
        Li("Precio mayorista — precio para ventas al por mayor.")
        Consejo("Mantené el Costo actualizado para que las listas de precios calculen correctamente el margen.")
        BR()

        T3("Stock")
        Li("Stock actual — cantidad disponible actualmente.")
        Li("Stock mínimo — alerta amarilla cuando el stock llega a este valor.")
        Li("Stock crítico — alerta roja cuando el stock está por debajo de este valor.")
        BR()

        T3("Foto")
        Li("Podés cargar una foto del producto (PNG, JPG, BMP).")
        Li("La imagen se guarda directamente en la base de datos.")
        Li("Se redimensiona automáticamente para no ocupar demasiado espacio.")
        Li("Usá Sin foto para quitarla.")
        BR()

        T2("Cómo crear un producto")
        LiN(1, "Ir a Productos desde la barra de navegación.")
        LiN(2, "Clic en Nuevo.")
        LiN(3, "Completar Código y Descripción (obligatorios).")
        LiN(4, "Seleccionar Rubro y Proveedor.")
        LiN(5, "Cargar Costo, Precios y Stock.")
        LiN(6, "Opcionalmente, cargar foto.")
        LiN(7, "Guardar.")
        BR()

        T2("Alertas de stock")
        P("En el encabezado superior aparece 'Stock a revisar' con la cantidad de productos que tienen el stock actual por debajo del mínimo. En la grilla de productos, las filas se colorean:")
        Li("Amarillo — stock llegó al mínimo.")
        Li("Rojo — stock llegó al nivel crítico o está en cero.")
        Consejo("Definí stock mínimo para todos los productos que no podés quedarte sin tener. Así el sistema te avisa antes de quedarte sin stock.")
        BR()

        T2("Importación masiva de precios")
        P("Desde Productos podés usar la opción Importar lista de proveedor para cargar actualizaciones masivas de precios desde un archivo Excel o CSV. El sistema te permite mapear las columnas del archivo con los campos del producto (código, descripción, costo, precio).")
        ' This numbered list starts again at 1 because each LiN call carries its own number. It is
        ' independent of the earlier list in the same section.
        LiN(1, "Clic en Importar lista proveedor.")
        LiN(2, "Seleccionar el archivo Excel o CSV del proveedor.")
        LiN(3, "Asignar qué columna del archivo corresponde a cada campo.")
        LiN(4, "Configurar si se actualizan solo precios, solo stock o ambos.")
        LiN(5, "Vista previa de los cambios.")
        LiN(6, "Confirmar la importación.")
        Nota("Hacé un Backup antes de una importación masiva.")
        BR()

        T2("Fórmula de precio por proveedor")
        ' The formula in this paragraph is text only. This form neither parses nor evaluates it.
        P("Podés definir una fórmula por proveedor para calcular el precio de venta automáticamente al importar. Por ejemplo: costo × 1.40 + 50. El sistema aplica la fórmula al importar, actualizando los precios según la lógica de ese proveedor.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 6 — SERVICIOS
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionServicios()
        ' A short section in which every block is one heading plus either a list or a paragraph.
        ' It ends with a Consejo and no closing BR.
        T1("6 · Servicios")
        T2("¿Qué es un servicio?")
        P("Los servicios son las prestaciones que ofrece el negocio: consulta veterinaria, baño y corte, desparasitación, vacunación, cirugía, peluquería, etc. A diferencia de los productos, los servicios no tienen stock físico.")
        BR()

        T2("Campos del servicio")
        Li("Nombre — nombre visible del servicio.")
        Li("Descripción — detalle opcional.")
        Li("Precio — valor base del servicio.")
        Li("Duración estimada (minutos) — útil para la agenda.")
        Li("Activo — activo por defecto.")
        BR()

        T2("Cómo crear un servicio")
        LiN(1, "Ir a Servicios desde el menú lateral.")
        LiN(2, "Clic en Nuevo.")
        LiN(3, "Completar Nombre y Precio.")
        LiN(4, "Opcionalmente, agregar descripción y duración.")
        LiN(5, "Guardar.")
        BR()

        T2("Uso en la agenda")
        P("Al crear un turno, podés vincular un servicio. Esto permite ver en la agenda qué tipo de atención tiene programada cada mascota y usar el precio del servicio como referencia para la venta.")
        BR()

        T2("Uso en ventas")
        P("Al registrar una venta, podés incluir servicios junto con productos. El sistema toma el precio del servicio como referencia pero podés modificarlo en la venta.")
        Consejo("Creá servicios para cada tipo de atención que cobrás. Así tendrás estadísticas de ingresos por tipo de servicio en los informes.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 7 — VENTAS
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionVentas()
        ' The longest list structure so far: four T3 groups under one T2 heading, each closed by
        ' BR, followed by a numbered procedure.
        T1("7 · Ventas")
        T2("¿Qué es una venta?")
        P("Una venta registra una transacción comercial: qué se vendió, a qué cliente, en qué fecha, con qué forma de pago y por qué importe. El módulo de Ventas es el corazón del sistema financiero del negocio.")
        BR()

        T2("Campos de la venta")
        T3("Datos generales")
        Li("Cliente — seleccioná el cliente (buscá por apellido o nombre).")
        Li("Mascota — mascota vinculada a la venta (opcional pero recomendado).")
        Li("Fecha — fecha de la transacción (por defecto hoy).")
        Li("Sucursal — sucursal donde se realizó la venta.")
        Li("Observaciones — notas internas.")
        BR()

        T3("Detalle de productos y servicios")
        Li("Buscá productos por código, descripción o código de barra.")
        Li("Para cada ítem: cantidad, precio unitario, descuento por ítem.")
        Li("El subtotal se calcula automáticamente.")
        BR()

        T3("Formas de pago")
        Li("Efectivo, Tarjeta de débito, Tarjeta de crédito, Transferencia.")
        Li("Cuenta corriente — registra una deuda a pagar después.")
        Li("Podés combinar múltiples formas de pago en una misma venta.")
        BR()

        T3("Totales")
        Li("Subtotal — suma de ítems antes del descuento general.")
        Li("Descuento (%) — descuento general sobre el subtotal.")
        Li("Total — importe final a cobrar.")
        BR()

        T2("Cómo registrar una venta")
        LiN(1, "Ir a Ventas desde la barra de navegación.")
        LiN(2, "Clic en Nueva venta.")
        LiN(3, "Seleccionar el cliente.")
        LiN(4, "Agregar productos o servicios buscando por código o descripción.")
        LiN(5, "Ajustar cantidades y precios si es necesario.")
        LiN(6, "Aplicar descuento general si corresponde.")
        LiN(7, "Seleccionar la forma de pago.")
        LiN(8, "Revisar el total y confirmar.")
        BR()

        T2("Historial de ventas")
        ' The count of transactions mentioned here is text only; this form loads no records.
        P("La grilla de Ventas muestra las últimas 200 transacciones con cliente, fecha, total, forma de pago y estado. Podés exportar el historial a Excel o imprimirlo.")
        BR()

        T2("Cuenta corriente")
        P("Si un cliente paga 'en cuenta corriente', el sistema registra la deuda. Para cobrarla después:")
        LiN(1, "Desde Ventas, usá el acceso rápido 'Registrar pago CC'.")
        LiN(2, "Seleccioná el cliente.")
        LiN(3, "Ingresá el monto del pago.")
        LiN(4, "El saldo de cuenta corriente se actualiza automáticamente.")
        BR()

        T2("Factura electrónica ARCA")
        P("Si la empresa usa facturación ARCA, después de guardar una venta podés solicitar el CAE desde el módulo ARCA. Ver sección 15 de este manual para el procedimiento completo.")
        Consejo("Verificá subtotal, descuento y total antes de guardar. Una vez guardada la venta es más difícil corregirla si ya se emitió comprobante.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 8 — LISTAS DE PRECIOS
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionListasPrecios()
        ' Describes bulk price updates. The worked numbers further down are written out as text
        ' and are not calculated by this form.
        T1("8 · Listas de precios")
        T2("¿Para qué sirven las listas de precios?")
        P("Las listas de precios permiten actualizar de forma masiva los precios de todos los productos activos en una sola operación. En lugar de editar producto por producto, definís un margen sobre el costo y el sistema recalcula todos los precios automáticamente.")
        BR()

        T2("Tipos de precio")
        Li("Efectivo — precio al contado en efectivo.")
        Li("Tarjeta — precio para pagos con débito o crédito.")
        Li("Mayorista — precio para ventas en cantidad.")
        BR()

        T2("Campos de una lista")
        Li("Nombre — identificador de la lista (ej: 'Actualización mayo 2026').")
        Li("Tipo de precio — qué precio actualiza: Efectivo, Tarjeta o Mayorista.")
        Li("Margen sobre costo (%) — porcentaje de ganancia sobre el costo.")
        Li("Redondeo — a cuántos pesos redondear el resultado (0 = sin redondeo, 10 = redondear a decenas, etc.).")
        Li("Activo — solo las listas activas se pueden aplicar.")
        BR()

        T2("Cómo crear y aplicar una lista")
        LiN(1, "Ir a Listas de precios desde el menú lateral.")
        LiN(2, "Clic en Nuevo.")
        LiN(3, "Completar nombre, tipo de precio, margen y redondeo.")
        LiN(4, "Guardar la lista.")
        LiN(5, "Seleccionar la lista en la grilla.")
        LiN(6, "Clic en Aplicar lista.")
        LiN(7, "Confirmar la operación en el diálogo de aviso.")
        BR()

        T2("Ejemplo de cálculo")
        ' One P call whose lines are joined with vbNewLine, with a blank line between the two
        ' cases. The figures follow the rule the text describes: 1,000 × 1.40 = 1,400, already a
        ' multiple of 10; and 1,320 × 1.40 = 1,848, whose nearest multiple of 50 is 1,850.
        P("  Costo del producto:    $ 1.000" & vbNewLine & _
          "  Margen configurado:      40%" & vbNewLine & _
          "  Precio calculado:      $ 1.400" & vbNewLine & _
          "  Redondeo a 10:         $ 1.400  (ya es múltiplo de 10)" & vbNewLine & vbNewLine & _
          "  Costo del producto:    $ 1.320" & vbNewLine & _
          "  Margen configurado:      40%" & vbNewLine & _
          "  Precio calculado:      $ 1.848" & vbNewLine & _
          "  Redondeo a 50:         $ 1.850")
        BR()

        T2("Condiciones para que la lista actualice un producto")
        ' These bullet items state conditions as plain text. Whether they hold depends on the code
        ' that applies the lists, not on this form.
        Li("El producto debe estar activo.")
        Li("El costo del producto debe ser mayor que cero.")
        Li("Si el costo es 0, el producto se saltea (no se puede calcular margen sobre cero).")
        BR()

        T2("¿Qué pasa con el precio manual?")
        P("Si querés que un producto tenga un precio específico independiente de la lista, editalo manualmente después de aplicar la lista. El precio manual reemplaza el calculado por la lista.")
        Nota("Aplicar una lista de precios es una operación masiva e irreversible. Hacé siempre un Backup antes de aplicarla.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 9 — RECORDATORIOS
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionRecordatorios()
        ' Lists the fields with Li, then gives the creation steps with LiN numbers 1 to 7 written
        ' in by hand.
        T1("9 · Recordatorios")
        T2("¿Qué son los recordatorios?")
        P("Los recordatorios son avisos programados para fechas específicas. Se usan para notificar al equipo o al cliente sobre eventos como: vencimiento de vacunas, desparasitaciones, controles, baños periódicos, pago de deudas, renovación de medicamentos, etc.")
        BR()

        T2("Campos del recordatorio")
        Li("Fecha programada — fecha en la que se debe ejecutar el recordatorio.")
        Li("Tipo — Vacuna, Desparasitación, Control, Baño, Pago, Otro.")
        Li("Canal — dónde se envía el aviso: Interno (solo en PRIBERA), WhatsApp, Email.")
        Li("Mensaje — texto del aviso.")
        Li("Cliente — cliente al que refiere el recordatorio.")
        Li("Mascota — mascota específica (si aplica).")
        Li("Estado — Pendiente, Enviado, Cancelado.")
        BR()

        T2("Cómo crear un recordatorio")
        LiN(1, "Ir a Recordatorios desde la barra de navegación.")
        LiN(2, "Clic en Nuevo.")
        LiN(3, "Seleccionar la fecha programada.")
        LiN(4, "Elegir Tipo y Canal.")
        LiN(5, "Escribir el mensaje.")
        LiN(6, "Vincular cliente y/o mascota.")
        LiN(7, "Guardar con estado Pendiente.")
        BR()

        T2("Métrica de recordatorios")
        P("En el encabezado superior y en el dashboard se muestra 'Recordatorios': la cantidad de recordatorios con estado Pendiente para los próximos días.")
        BR()

        T2("Marcar como enviado")
        P("Cuando realizás el contacto con el cliente (llamada, WhatsApp, email), editá el recordatorio y cambiá su estado a Enviado. Así queda el historial de comunicaciones.")
        Consejo("Para recordatorios recurrentes (ej: baño mensual), cuando completás el recordatorio actual creá inmediatamente el próximo para el mes siguiente.")
        BR()

        T2("Exportación")
        P("Podés exportar la lista de recordatorios a Excel para trabajarla en una planilla o enviarla por email.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 10 — PROVEEDORES Y PEDIDOS
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionProveedores()
        ' A T2 heading with T3 subgroups for suppliers, then a second T2 heading for orders with
        ' its own subgroups. Only T2 adds a rule, so the page splits visually into exactly these
        ' two parts.
        T1("10 · Proveedores y pedidos")
        T2("Proveedores")
        P("Los proveedores son las empresas o personas que te suministran los productos. Registrar proveedores permite vincularlos a los productos y usarlos como filtro en grillas e informes.")
        BR()

        T3("Campos del proveedor")
        Li("Razón social — nombre comercial o legal.")
        Li("CUIT — identificación fiscal.")
        Li("Contacto — nombre de la persona de contacto.")
        Li("Teléfono y Email.")
        Li("Domicilio.")
        Li("Observaciones — notas sobre condiciones de pago, plazos, etc.")
        Li("Activo — activo por defecto.")
        BR()

        T3("Fórmula de precios por proveedor")
        P("Podés definir una fórmula de cálculo para cada proveedor. Cuando importás una lista de precios de ese proveedor, el sistema aplica la fórmula automáticamente para calcular el precio de venta.")
        ' The formula examples are literal text. Read as arithmetic, COSTO*1.40 on a cost of 500
        ' gives 700, and COSTO/0.65 on a cost of 650 gives 1,000.
        P("Ejemplos de fórmula: COSTO*1.40, COSTO*1.35+100, COSTO/0.65")
        BR()

        T2("Pedidos")
        P("El módulo de Pedidos permite gestionar órdenes de compra a proveedores. Registra qué se pidió, a quién, cuándo y en qué estado está el pedido.")
        BR()

        T3("Campos del pedido")
        Li("Proveedor — a quién se le hace el pedido.")
        Li("Fecha del pedido.")
        Li("Fecha estimada de entrega.")
        Li("Estado — Pendiente, Enviado, Recibido parcial, Recibido, Cancelado.")
        Li("Detalle — productos y cantidades pedidas.")
        Li("Observaciones.")
        BR()

        T3("Flujo de un pedido")
        LiN(1, "Crearlo en estado Pendiente.")
        LiN(2, "Cuando se envía al proveedor, cambiar a Enviado.")
        LiN(3, "Cuando llega la mercadería, cambiar a Recibido y actualizar el stock manualmente.")
        LiN(4, "Si llega solo parte, usar Recibido parcial.")
        BR()

        T3("Calendario de pedidos")
        P("Al igual que la agenda de turnos, los pedidos tienen una vista de calendario mensual que muestra la fecha estimada de entrega de cada pedido. Los colores indican el estado del pedido.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 11 — RUBROS, ESPECIES Y RAZAS
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionRubros()
        ' The setup steps for each table use Li, so they show bullets rather than numbers. Only
        ' the recommended load order at the end uses LiN.
        T1("11 · Rubros, especies y razas")

        T2("Rubros (Categorías de productos)")
        P("Los rubros permiten clasificar los productos en categorías. Ejemplos: Alimentos, Medicamentos, Accesorios, Higiene, Juguetes, Veterinaria.")
        Li("Ir a Rubros desde el menú lateral.")
        Li("Clic en Nuevo para agregar una categoría.")
        Li("Completar Nombre y opcionalmente Descripción.")
        Li("Los rubros activos aparecen en el combo al crear/editar productos.")
        BR()

        T2("Especies")
        P("Las especies son los tipos de animales: Perro, Gato, Conejo, Hurón, Ave, Reptil, etc.")
        Li("Ir a Especies desde el menú lateral.")
        Li("Clic en Nuevo para agregar una especie.")
        Li("Completar Nombre.")
        Li("Las especies se usan en la ficha de mascotas y para filtrar razas.")
        BR()

        T2("Razas")
        P("Las razas están asociadas a una especie. Cada raza pertenece a una especie específica.")
        Li("Ir a Razas desde el menú lateral.")
        Li("Clic en Nuevo.")
        Li("Completar Nombre y seleccionar la Especie a la que pertenece.")
        Li("En la ficha de la mascota, al elegir la especie se filtran automáticamente las razas de esa especie.")
        BR()

        T2("Orden recomendado de carga inicial")
        ' A numbered list of eight steps whose numbers are passed in explicitly. It is followed by
        ' a Consejo with no BR, because the section ends there.
        LiN(1, "Crear todas las Especies (Perro, Gato, etc.).")
        LiN(2, "Crear las Razas vinculadas a cada especie.")
        LiN(3, "Crear los Rubros de productos.")
        LiN(4, "Crear los Proveedores.")
        LiN(5, "Crear los Servicios.")
        LiN(6, "Cargar los Productos con rubro y proveedor.")
        LiN(7, "Cargar los Clientes.")
        LiN(8, "Cargar las Mascotas vinculadas a los clientes.")
        Consejo("Dedicá 30 minutos a configurar estas tablas base antes de empezar a operar. Hacerlo bien desde el principio ahorra tiempo y errores después.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 12 — INFORMES Y EXPORTACIÓN
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionInformes()
        ' Mixes T3 filter and data lists with two numbered LiN procedures. Each procedure restarts
        ' at 1 because the numbers are passed in.
        T1("12 · Informes y exportación")

        T2("Informe de ventas (solo Administrador)")
        P("El módulo Informes está disponible solo para usuarios con rol Administrador. Muestra un resumen de ventas filtrable por período, rubro y proveedor.")
        T3("Filtros disponibles")
        Li("Período — desde/hasta fecha.")
        Li("Rubro — filtra solo productos de ese rubro.")
        Li("Proveedor — filtra solo productos de ese proveedor.")
        Li("Tipo de precio — Efectivo, Tarjeta, Mayorista.")
        BR()

        T3("Datos que muestra")
        Li("Total de ventas en el período.")
        Li("Cantidad de transacciones.")
        Li("Desglose por forma de pago.")
        Li("Productos más vendidos.")
        BR()

        T2("Exportar a Excel (todas las grillas)")
        P("Todas las grillas del sistema tienen un botón Excel. Al pulsarlo:")
        LiN(1, "Abre un diálogo para elegir la carpeta y nombre del archivo.")
        LiN(2, "Genera un archivo CSV compatible con Excel y LibreOffice Calc.")
        LiN(3, "El archivo tiene los mismos datos y columnas que la grilla visible.")
        Consejo("Si querés exportar solo una parte de los datos, primero filtrá la grilla con la búsqueda y luego exportá.")
        BR()

        T2("Imprimir grillas")
        P("Todas las grillas tienen un botón Imprimir. Al pulsarlo:")
        LiN(1, "Abre el diálogo estándar de impresión de Windows.")
        LiN(2, "Imprime en orientación horizontal.")
        LiN(3, "Incluye título de la sección y fecha de impresión.")
        LiN(4, "Si hay muchos registros, divide automáticamente en páginas.")
        BR()

        T2("Imprimir facturas")
        P("Desde la grilla de Ventas, seleccioná una venta y usá el botón Imprimir o Ver factura para obtener el comprobante.")
        Li("Ver factura — muestra el comprobante en pantalla antes de imprimir.")
        Li("Imprimir — envía directamente el comprobante a la impresora.")
        BR()

        T2("Métricas del encabezado")
        ' The statements about when the header values refresh are text only. This form updates no
        ' values.
        P("Las 4 métricas que aparecen siempre en el encabezado superior se actualizan automáticamente cada vez que abrís el sistema o pulsás Actualizar:")
        Li("Turnos hoy — turnos pendientes/confirmados para hoy.")
        Li("Stock a revisar — productos con stock bajo el mínimo.")
        Li("Recordatorios — recordatorios pendientes en los próximos días.")
        Li("Ventas hoy — importe total de ventas del día actual.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 13 — USUARIOS Y ROLES
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionUsuarios()
        ' Describes the two roles with parallel T3 groups, each closed by BR so the groups stay
        ' separated.
        T1("13 · Usuarios y roles")
        T2("¿Por qué gestionar usuarios?")
        P("El módulo de usuarios permite que cada empleado tenga su propio acceso con nombre, usuario, contraseña y rol. Así sabés quién realizó cada venta, turno o modificación, y podés restringir el acceso a funciones sensibles.")
        BR()

        T2("Roles disponibles")
        T3("Administrador")
        Li("Acceso completo a todos los módulos.")
        Li("Puede ver el módulo de Informes.")
        Li("Puede crear, editar y eliminar usuarios.")
        Li("Puede hacer backup y configurar la empresa.")
        BR()

        T3("Operador / Usuario estándar")
        Li("Acceso a agenda, clientes, mascotas, productos, ventas y recordatorios.")
        Li("No ve el módulo de Informes.")
        Li("No puede configurar la empresa ni hacer backup.")
        BR()

        T2("Campos del usuario")
        Li("Nombre completo — nombre real de la persona.")
        Li("Usuario — nombre de acceso al sistema (sin espacios, minúsculas recomendado).")
        Li("Contraseña — mínimo 6 caracteres.")
        Li("Rol — Administrador u Operador.")
        Li("Activo — si se desactiva, el usuario no puede ingresar.")
        BR()

        T2("Cómo crear un usuario")
        LiN(1, "Ir a Usuarios desde el menú lateral (solo Administrador).")
        LiN(2, "Clic en Nuevo.")
        LiN(3, "Completar nombre, usuario y contraseña.")
        LiN(4, "Seleccionar Rol.")
        LiN(5, "Guardar.")
        BR()

        T2("Cambiar contraseña")
        P("Editá el usuario y completá el campo Contraseña con el nuevo valor. Confirmá y guardá.")
        BR()

        T2("Desactivar un usuario")
        P("Si un empleado ya no trabaja en el negocio, editá su usuario y desmarcá Activo. El usuario no podrá ingresar pero su historial de ventas y acciones queda registrado.")
        ' Closes the section with a Nota. Its italic cNota block is the last thing appended before
        ' CambiarSeccion scrolls back to the top.
        Nota("Siempre debe existir al menos un usuario Administrador activo. No desactives el último administrador.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 14 — MI EMPRESA Y LOGO
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionEmpresa()
        ' Splits the company data into commercial and tax T3 groups, followed by numbered logo
        ' steps and a closing Nota about the connection setting.
        T1("14 · Mi empresa y logo")
        T2("¿Para qué sirve esta sección?")
        P("Mi Empresa almacena los datos fiscales y comerciales del negocio. Estos datos se usan en los comprobantes impresos, en la pantalla de login y en la configuración de ARCA/AFIP.")
        BR()

        T2("Datos de empresa")
        T3("Datos comerciales")
        Li("Nombre de fantasía — nombre del negocio (ej: Estética Animal Los Cachorros).")
        Li("Razón social — nombre legal (ej: PÉREZ JUAN CARLOS).")
        Li("Domicilio — dirección fiscal.")
        Li("Teléfono.")
        Li("Email.")
        BR()

        T3("Datos fiscales (necesarios para ARCA)")
        Li("CUIT — 11 dígitos sin guiones.")
        Li("Condición IVA — Responsable inscripto, Monotributista, Exento, etc.")
        Li("Punto de venta — número de punto de venta habilitado en ARCA.")
        Li("Usar facturación ARCA/AFIP — activar si se van a emitir comprobantes electrónicos.")
        BR()

        T2("Logo")
        P("El logo se muestra en la pantalla de login (reemplaza el texto 'PRIBERA') y en los comprobantes impresos.")
        LiN(1, "Clic en Cargar imagen.")
        LiN(2, "Seleccioná un archivo PNG, JPG o BMP.")
        LiN(3, "El sistema guarda la imagen en la base de datos.")
        LiN(4, "Reiniciá el login para ver el logo actualizado.")
        Consejo("Usá una imagen horizontal con fondo blanco o transparente. Tamaño recomendado: 300×80 píxeles. El sistema la redimensiona automáticamente.")
        BR()

        T2("Cómo eliminar el logo")
        Li("Clic en Sin logo.")
        Li("Al guardar, el sistema vuelve a mostrar el texto 'PRIBERA' en el login.")
        BR()

        T2("Conexión a la base de datos (SQL Server)")
        ' The file name in this paragraph is text shown to the user. This form neither reads nor
        ' writes it.
        P("Desde Conexión BD podés cambiar la cadena de conexión si cambia el servidor SQL Server. La configuración se guarda en el archivo conexion.cfg junto al ejecutable.")
        Nota("La versión portable SQLite no necesita esta configuración ya que usa un archivo de base de datos local.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 15 — ARCA FACTURACIÓN ELECTRÓNICA
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionArca()
        ' Opens with a Nota directly under the title, so the italic warning is the first block
        ' below the heading, ahead of any subtitle.
        T1("15 · ARCA — Facturación electrónica")
        Nota("Este manual explica el uso del módulo dentro de PRIBERA. No reemplaza el asesoramiento contable ni la normativa vigente. Antes de usar producción, validá CUIT, condición fiscal, punto de venta, tipo de comprobante, alícuotas e importes con tu contador.")
        BR()

        T2("¿Qué hace el módulo ARCA?")
        Li("Se conecta al servicio WSAA de AFIP/ARCA para obtener un Token y Sign mediante certificado digital.")
        Li("Usa el servicio WSFEv1 para emitir Factura Electrónica sin detalle de ítems.")
        Li("Permite probar la conexión, consultar el último número autorizado y solicitar el CAE.")
        ' The type numbers, concept codes and document codes listed in this section are display
        ' text only. This form contacts no service and sends nothing.
        Li("Soporta Factura A (tipo 1), Factura B (tipo 6) y Factura C (tipo 11).")
        Li("Usa moneda PES (Pesos argentinos) y cotización 1.00.")
        Li("Si el campo IVA es mayor a 0, envía una alícuota IVA 21% (Id 5).")
        BR()

        T2("Requisitos previos")
        LiN(1, "CUIT emisor habilitado y con obligación de facturar electrónicamente.")
        LiN(2, "Punto de venta habilitado para Web Services / Factura Electrónica en ARCA.")
        LiN(3, "Certificado digital X.509 generado para el ambiente correcto (HOMO o PROD).")
        LiN(4, "Relación del certificado con el servicio 'Factura Electrónica' en la web de ARCA.")
        LiN(5, "Archivo de certificado en formato PFX o P12 con su clave.")
        LiN(6, "Acceso a internet y fecha/hora de Windows correctas.")
        BR()

        T2("Configuración inicial en PRIBERA")
        LiN(1, "Abrir ARCA desde el menú lateral.")
        LiN(2, "Elegir Ambiente: HOMO - Pruebas o PROD - Producción.")
        LiN(3, "Ingresar el CUIT sin guiones (11 dígitos).")
        LiN(4, "Ingresar el número de Punto de venta.")
        LiN(5, "Clic en Buscar y seleccionar el archivo .pfx o .p12 del certificado.")
        LiN(6, "Escribir la Clave del PFX.")
        LiN(7, "Clic en Guardar configuración.")
        BR()

        T2("Dónde se guarda la configuración")
        Li("Archivo arca.cfg junto al ejecutable.")
        ' These statements about where settings and keys are stored are text for the user and do
        ' not describe anything this form does.
        Li("La clave del PFX se cifra con el perfil de usuario de Windows.")
        Nota("Si cambiás de PC o de usuario de Windows, puede ser necesario volver a ingresar la clave del certificado.")
        BR()

        T2("Ambientes")
        T3("HOMO — Pruebas")
        P("Ambiente de homologación. Los comprobantes emitidos aquí NO son fiscalmente válidos. Usalo para probar sin riesgo antes de salir a producción.")
        T3("PROD — Producción")
        P("Ambiente real. Los comprobantes emitidos son fiscalmente válidos y van al registro de AFIP. Usalo solo cuando hayas validado todo en HOMO.")
        BR()

        T2("Prueba recomendada paso a paso")
        LiN(1, "Configurar ambiente HOMO con certificado de homologación.")
        ' Numbered steps reach 9 in the production checklist further down. LiN's colored prefix
        ' grows with the number of digits, so these steps keep their alignment only while the
        ' numbers stay single-digit.
        LiN(2, "Clic en Probar conexión. Debe mostrar AppServer OK, DbServer OK, AuthServer OK.")
        LiN(3, "Seleccionar tipo de comprobante (ej: Factura B).")
        LiN(4, "Clic en Ver último número. Verificar que devuelve un número correcto.")
        LiN(5, "Completar los datos del comprobante con importes de prueba.")
        LiN(6, "Clic en Solicitar CAE.")
        LiN(7, "Revisar Resultado, Número de comprobante, CAE, Vencimiento y Observaciones.")
        BR()

        T2("Cómo completar un comprobante")
        T3("Tipo de comprobante")
        Li("Factura A — para ventas a Responsables inscriptos.")
        Li("Factura B — para ventas a Consumidores finales y Monotributistas.")
        Li("Factura C — para emisores Monotributistas a cualquier receptor.")
        BR()

        T3("Concepto")
        Li("1 — Productos.")
        Li("2 — Servicios.")
        Li("3 — Productos y servicios.")
        BR()

        T3("Documento del receptor")
        Li("99 — Consumidor final (número: 0).")
        Li("80 — CUIT (ingresar CUIT sin guiones).")
        Li("96 — DNI (ingresar DNI sin puntos).")
        BR()

        T3("Importes")
        Li("Neto — importe gravado neto sin IVA.")
        Li("IVA — importe del IVA. En Factura C o sin IVA: 0.")
        Li("Total — se recalcula automáticamente como Neto + IVA.")
        BR()

        T2("Secuencia de numeración")
        P("PRIBERA consulta el último comprobante autorizado para el punto de venta y tipo elegido, luego solicita el CAE para el número siguiente. Si cambiaste punto de venta o tipo de comprobante, verificá siempre el último número antes de facturar.")
        BR()

        T2("Errores frecuentes y soluciones")
        ' Each error case is a T3 heading followed by one P paragraph. T3 adds no rule, so the
        ' whole error list reads as a single block under its T2 heading.
        T3("Certificado no encontrado")
        P("La ruta del PFX/P12 no existe o el archivo fue movido. Volvé a buscar el archivo en la configuración de ARCA.")
        T3("El certificado no tiene clave privada")
        P("Se exportó mal el certificado. Hay que exportarlo nuevamente desde el gestor de certificados de Windows marcando 'Incluir clave privada'.")
        T3("CUIT inválido o no autorizado")
        P("Verificar: CUIT correcto, relación de certificado con el servicio en ARCA, servicio activo para ese CUIT.")
        T3("Punto de venta inexistente")
        P("El número ingresado no está habilitado en ARCA para ese CUIT. Darlo de alta en la web de ARCA o corregir el número.")
        T3("Error de token/sign")
        P("Revisar: certificado vigente, clave correcta, fecha y hora de Windows sincronizadas, ambiente correcto (HOMO vs PROD).")
        T3("CAE con observaciones")
        P("ARCA puede autorizar el comprobante pero incluir advertencias en las observaciones. Siempre leer el campo Observaciones del resultado.")
        BR()

        T2("Paso a producción")
        LiN(1, "Completar todas las pruebas exitosas en HOMO.")
        LiN(2, "Confirmar con el contador el tipo de comprobante, condición IVA y punto de venta.")
        LiN(3, "Obtener certificado digital para el ambiente de producción.")
        LiN(4, "Crear la relación del certificado de producción con el servicio en ARCA.")
        LiN(5, "Cambiar el Ambiente a PROD en la configuración.")
        LiN(6, "Verificar punto de venta real.")
        LiN(7, "Probar conexión en PROD.")
        LiN(8, "Consultar el último número real.")
        LiN(9, "Emitir el primer comprobante real con importes correctos.")
        BR()

        T2("Recursos oficiales de AFIP/ARCA")
        ' DetectUrls, enabled in Construir, makes the box display these addresses as links on
        ' screen. When printed they come out as plain text like the rest.
        Li("Portal ARCA: https://www.arca.gob.ar")
        Li("Factura electrónica: https://www.arca.gob.ar/fe/")
        Li("Documentación WSFEv1: https://www.arca.gob.ar/ws/documentacion/ws-factura-electronica.asp")
        Li("WSAA: https://www.arca.gob.ar/ws/documentacion/wsaa.asp")
        Li("Certificados digitales: https://www.arca.gob.ar/ws/documentacion/certificados.asp")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  SECCIÓN 16 — BACKUP Y MANTENIMIENTO
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub SeccionBackup()
        ' The final section, reached through Case Else in CambiarSeccion. It starts with a
        ' paragraph followed immediately by a Nota.
        T1("16 · Backup y mantenimiento")
        T2("¿Por qué es importante el backup?")
        P("El backup es una copia de seguridad de toda la base de datos del sistema. Si la PC sufre un problema de hardware, un virus o un error humano, el backup permite recuperar todos los datos. Sin backup, podés perder años de información.")
        Nota("El backup NO reemplaza el mantenimiento del servidor ni el RAID de discos. Es una capa adicional de protección.")
        BR()

        T2("Cómo hacer un backup")
        LiN(1, "Clic en Backup en el menú lateral.")
        LiN(2, "El sistema genera la copia automáticamente.")
        ' VB string literals treat the backslash as an ordinary character, so the Windows paths in
        ' this section need no escaping.
        LiN(3, "La copia se guarda en Documentos\JalnoLin_Backup\ (versión SQL Server).")
        LiN(4, "En la versión portable, se copia el archivo .db a la misma carpeta.")
        LiN(5, "El nombre del archivo incluye la fecha y hora (ej: JalnoLin_20260523_150400.bak).")
        BR()

        T2("Cuándo hacer backup")
        Li("Antes de aplicar una lista de precios masiva.")
        Li("Antes de una importación masiva de productos.")
        Li("Al fin del día, como rutina.")
        Li("Antes de actualizar el software.")
        Li("Antes de cambiar la estructura de la base de datos.")
        BR()

        T2("Dónde guardar los backups")
        Li("En la misma PC: carpeta Documentos (destino por defecto).")
        Li("En un disco externo o pendrive: copiar manualmente desde Documentos.")
        Li("En la nube: podés configurar la carpeta de Documentos para que sincronice con OneDrive, Google Drive o Dropbox.")
        Consejo("Guardá una copia del backup en al menos dos lugares distintos. Si el disco de la PC falla, los backups guardados solo en esa PC también se pierden.")
        BR()

        T2("Restaurar un backup")
        ' Two restore procedures each start their numbering at 1. They are separated by BR and
        ' introduced by plain P lines rather than by headings.
        P("Versión SQL Server:")
        LiN(1, "Abrir SQL Server Management Studio.")
        LiN(2, "Botón derecho en la base JalnoLin → Tareas → Restaurar.")
        LiN(3, "Seleccionar el archivo .bak.")
        LiN(4, "Confirmar la restauración.")
        BR()
        P("Versión portable SQLite:")
        LiN(1, "Cerrar JalnoLin.")
        LiN(2, "Ir a C:\ProgramData\JalnoLin\.")
        LiN(3, "Renombrar el archivo JalnoLin.db actual (ej: JalnoLin_viejo.db).")
        LiN(4, "Copiar el archivo .db del backup a esa carpeta.")
        LiN(5, "Renombrarlo a JalnoLin.db.")
        LiN(6, "Abrir JalnoLin.")
        BR()

        T2("Mantenimiento de la base SQL Server")
        Li("Ejecutar periódicamente el script crear_base_jalnolin.sql para asegurarse de que la estructura esté actualizada.")
        Li("El sistema verifica y agrega columnas nuevas automáticamente al iniciar (si tiene permisos).")
        Li("Para mejorar el rendimiento en bases grandes, ejecutar DBCC CHECKDB y reorganizar índices desde SQL Server Management Studio.")
        BR()

        T2("Licencia del sistema")
        ' A paragraph, two bullet items and a Consejo close the last section. Consejo's single
        ' line break is the final text in the box.
        P("La licencia controla el período de uso del sistema. Podés ver el estado desde Licencia en el menú lateral. Si la licencia vence, el sistema mostrará un aviso al iniciar y limitará algunas funciones.")
        Li("Fecha de vencimiento — hasta cuándo está vigente la licencia actual.")
        Li("Contactar al proveedor del sistema para renovar la licencia con el código de activación.")
        Consejo("Renová la licencia antes de que venza. El sistema avisa con anticipación cuando está próxima a vencer.")
    End Sub

    ' ══════════════════════════════════════════════════════════════════════
    '  IMPRESIÓN
    ' ══════════════════════════════════════════════════════════════════════
    Private Sub ImprimirManual(sender As Object, e As EventArgs)
        ' printIndex is reset here rather than in the page handler, because ImprimirPagina runs
        ' once per page and must keep its position between calls. Without this reset, a second
        ' print would start where the previous job ended.
        printIndex = 0
        Using doc As New PrintDocument()
            ' cboSeccion.Text is the text of the selected item, so the job name identifies the
            ' section being printed after a fixed prefix.
            doc.DocumentName = "Manual PRIBERA — " & cboSeccion.Text
            ' The handler is attached to this PrintDocument only. The Using block disposes the
            ' document once printing returns.
            AddHandler doc.PrintPage, AddressOf ImprimirPagina
            Using dlg As New PrintDialog()
                dlg.Document       = doc
                ' UseEXDialog asks WinForms for the newer Windows print dialog instead of the
                ' older style.
                dlg.UseEXDialog    = True
                ' Printing happens only if the user confirms. doc.Print raises PrintPage
                ' repeatedly until the handler sets HasMorePages to False, and only after that do
                ' the Using blocks dispose the dialog and the document.
                If dlg.ShowDialog(Me) = DialogResult.OK Then doc.Print()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' PrintPage handler, called once per page with that page's Graphics and margins. It prints as
    ''' much of the remaining text from printIndex as fits, then reports whether any text is left.
    ''' </summary>
    Private Sub ImprimirPagina(sender As Object, e As PrintPageEventArgs)
        ' Each page creates and disposes its own font. The output is txtManual.Text in this single
        ' font in black, so the colors, sizes and italics shown on screen are not carried to
        ' paper.
        Using fuenteP As New Font("Segoe UI", 9.5)
        ' Points scaled to 1/100 inch: the same page, but Mono's printer puts text drawn in Display units out of place.
        e.Graphics.PageUnit = GraphicsUnit.Point : e.Graphics.ScaleTransform(0.72F, 0.72F)
        Dim chars, usedLines As Integer
        ' MeasureString lays out the text from printIndex onward inside the margin rectangle and
        ' returns in chars how many characters fit on this page. GenericTypographic is used here
        ' and for drawing, so the measured and drawn layouts agree.
        e.Graphics.MeasureString(txtManual.Text.Substring(printIndex),
            fuenteP, e.MarginBounds.Size, StringFormat.GenericTypographic,
            chars, usedLines)
        ' Draws exactly the chars characters that were measured, inside the same rectangle. Any
        ' text that did not fit is left for the next PrintPage call.
        e.Graphics.DrawString(txtManual.Text.Substring(printIndex, chars),
            fuenteP, Brushes.Black, e.MarginBounds, StringFormat.GenericTypographic)
        ' Example: with 5,000 characters of text and 3,100 fitting on the first page, printIndex
        ' becomes 3,100, and 3,100 < 5,000 asks for another page. If the second page fits the
        ' remaining 1,900, printIndex reaches 5,000 and printing stops.
        printIndex += chars
        ' An empty box gives 0 < 0, which is False, so a single blank page is printed and the job
        ' ends.
        e.HasMorePages = printIndex < txtManual.Text.Length
        End Using
    End Sub

End Class
