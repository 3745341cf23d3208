''' <summary>Clientes → Grupos (J16): la ventana de grupos, manejada por sus propios botones.</summary>
Public Class GruposTests

    Public Sub New()
        ' All three clients are named Ana, so surnames tell them apart in the list and in the SQL
        ' checks.
        BaseDePrueba.Preparar()
        For Each apellido In {"Perez", "Gomez", "Diaz"}
            BaseDatos.EjecutarSQL("INSERT INTO Clientes (Nombre, Apellido) VALUES ('Ana', @A)", BaseDatos.Param("@A", apellido))
        Next
    End Sub

    <Fact>
    Public Sub CreaRenombraYGuardaDosClientes()
        Dim vistos As New List(Of Integer)
        ' Each tuple runs when a modal with that title is on top, in order; clienteId 0 opens the
        ' window without a preselected client.
        Dim problemas = AbrirGrupos(0,
            ("Grupos de clientes", Sub(f As Form) Boton(f, "＋ Nuevo").PerformClick()),
            ("Nuevo grupo", Sub(f As Form) Nombrar(f, "Mayoristas")),
            ("Grupos de clientes", Sub(f As Form) Boton(f, "Modificar").PerformClick()),
            ("Modificar grupo", Sub(f As Form) Nombrar(f, "VIP")),
            ("Grupos de clientes", Sub(f As Form)
                                       Dim lista = Buscar(Of CheckedListBox)(f)
                                       For Each apellido In {"Perez", "Gomez"}
                                           ' Ticks the item whose text starts with the surname;
                                           ' FindIndex gives -1 if none matches, and
                                           ' SetItemChecked then throws.
                                           lista.SetItemChecked(lista.Items.Cast(Of Object)().ToList().FindIndex(Function(i) i.ToString().StartsWith(apellido)), True)
                                       Next
                                       ' Saving assigns the ticked clients to the current group,
                                       ' VIP after the rename.
                                       Boton(f, "Guardar clientes").PerformClick()
                                       ' Typing "gom" filters the list down to Gomez alone, so the
                                       ' first count recorded is 1.
                                       Buscar(Of TextBox)(f).Text = "gom"
                                       vistos.Add(lista.Items.Count)
                                       Buscar(Of TextBox)(f).Text = ""
                                       ' With the filter cleared and the CheckBox ticked, the list
                                       ' holds 2 items, the two clients just saved.
                                       Buscar(Of CheckBox)(f).Checked = True
                                       vistos.Add(lista.Items.Count)
                                       Boton(f, "Cerrar").PerformClick()
                                   End Sub))
        ' Empty means no step threw, none was force-closed, and none was left undone.
        Assert.Empty(problemas)
        ' Only one group exists, named VIP, so the rename changed Mayoristas instead of adding a
        ' second group.
        Assert.Equal("VIP", BaseDatos.ObtenerValor("SELECT GROUP_CONCAT(Nombre) FROM GruposClientes"))
        ' The inner ORDER BY makes GROUP_CONCAT list the surnames alphabetically.
        Assert.Equal("Gomez,Perez", BaseDatos.ObtenerValor("SELECT GROUP_CONCAT(c.Apellido) FROM (SELECT c.Apellido FROM Clientes c JOIN GruposClientes g ON g.Id=c.GrupoId ORDER BY c.Apellido) c"))
        Assert.Equal("1,2", String.Join(",", vistos))
        ' Two audit rows for GruposClientes are expected from this whole sequence.
        Assert.Equal(2, Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM Auditoria WHERE Tabla='GruposClientes'")))
    End Sub

    <Fact>
    Public Sub EliminaSoloElGrupoSinClientes()
        BaseDatos.EjecutarSQL("INSERT INTO GruposClientes (Nombre) VALUES ('Con'), ('Vacio')")
        ' Con gets Perez as its member while Vacio stays empty, so only Vacio can be deleted.
        BaseDatos.EjecutarSQL("UPDATE Clientes SET GrupoId=(SELECT Id FROM GruposClientes WHERE Nombre='Con') WHERE Apellido='Perez'")
        ' Perez's Id is passed in, so the window opens with Perez's group, Con, selected.
        Dim perez = Convert.ToInt32(BaseDatos.ObtenerValor("SELECT Id FROM Clientes WHERE Apellido='Perez'"))
        Dim tildados As New List(Of Integer)
        Dim problemas = AbrirGrupos(perez,
            ("Grupos de clientes", Sub(f As Form) Boton(f, "Eliminar").PerformClick()),
            ("Grupos", Sub(f As Form) f.DialogResult = DialogResult.OK),
            ("Grupos de clientes", Sub(f As Form)
                                       Dim grilla = Buscar(Of DataGridView)(f)
                                       ' One client is ticked for Con; after the CurrentCell moves
                                       ' to Vacio, none are.
                                       tildados.Add(Buscar(Of CheckedListBox)(f).CheckedItems.Count)
                                       grilla.CurrentCell = grilla.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Grupo").Value) = "Vacio").Cells("Grupo")
                                       tildados.Add(Buscar(Of CheckedListBox)(f).CheckedItems.Count)
                                       ' Deleting Vacio raises a "Grupos" confirmation, answered
                                       ' Yes by the next step.
                                       Boton(f, "Eliminar").PerformClick()
                                   End Sub),
            ("Grupos", Sub(f As Form) f.DialogResult = DialogResult.Yes),
            ("Grupos de clientes", Sub(f As Form) Boton(f, "Cerrar").PerformClick()))
        Assert.Empty(problemas)
        ' The counts read before and after switching to Vacio.
        Assert.Equal("1,0", String.Join(",", tildados))
        Assert.Equal("Con", BaseDatos.ObtenerValor("SELECT GROUP_CONCAT(Nombre) FROM GruposClientes"))
        ' Perez keeps GrupoId, so the refused deletion of Con left its member in place.
        Assert.Equal(1, Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM Clientes WHERE GrupoId IS NOT NULL")))
    End Sub

    ''' <summary>
    ''' Abre Grupos de clientes desde un frmPrincipal y da cada paso cuando la ventana de su título queda arriba.
    ''' Devuelve lo que falló o lo que hubo que cerrar a la fuerza (p. ej. si Cerrar no cierra).
    ''' </summary>
    Private Shared Function AbrirGrupos(clienteId As Integer, ParamArray pasos() As (Titulo As String, Hacer As Action(Of Form))) As List(Of String)
        Dim problemas As New List(Of String)
        ' Steps are taken strictly in order; whatever remains at the end is reported as not done.
        Dim cola As New Queue(Of (Titulo As String, Hacer As Action(Of Form)))(pasos)
        ' pendiente blocks further steps while one is queued on the form; esperas counts ticks
        ' without a matching title.
        Dim pendiente = False, esperas = 0
        Using principal As New frmPrincipal()
            ConTimer(Sub(tmr)
                         ' The topmost modal is taken as the last visible modal in OpenForms.
                         Dim arriba = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                         If pendiente OrElse arriba Is Nothing Then Exit Sub
                         If cola.Count > 0 AndAlso arriba.Text = cola.Peek().Titulo Then
                             ' Fuera del Tick, para que el timer siga andando mientras el paso abre otro modal.
                             Dim paso = cola.Dequeue()
                             ' Set before BeginInvoke, so ticks that fire before the step runs do
                             ' not dequeue the next one.
                             pendiente = True
                             esperas = 0
                             arriba.BeginInvoke(Sub()
                                                    pendiente = False
                                                    Try
                                                        ' Exceptions are collected instead of thrown, so a
                                                        ' failing step does not stop the modal loop and the
                                                        ' remaining steps can be reported.
                                                        paso.Hacer(arriba)
                                                    Catch ex As Exception
                                                        problemas.Add(paso.Titulo & ": " & ex.Message)
                                                    End Try
                                                End Sub)
                         Else
                             esperas += 1
                             ' After more than 100 ticks (about 5 s at 50 ms) without a match, the
                             ' modal on top is cancelled and recorded, so the test cannot hang.
                             If esperas > 100 Then problemas.Add("cerrada a la fuerza: " & arriba.Text) : arriba.DialogResult = DialogResult.Cancel : esperas = 0
                         End If
                     End Sub, Sub() Invocar(principal, "AdministrarGruposClientes", clienteId))
        End Using
        problemas.AddRange(cola.Select(Function(p) "sin hacer: " & p.Titulo))
        Return problemas
    End Function

    Private Shared Sub Nombrar(f As Form, nombre As String)
        ' Only direct child TextBoxes are searched; AcceptButton must be set on the form or this
        ' throws.
        f.Controls.OfType(Of TextBox)().First().Text = nombre
        f.AcceptButton.PerformClick()
    End Sub

    Private Shared Function Boton(f As Form, texto As String) As Button
        Return Buscar(Of Button)(f, texto)
    End Function

    ''' <summary>
    ''' Depth-first: the first control of type T, optionally with exactly that text, is returned, or
    ''' Nothing if there is none.
    ''' </summary>
    Private Shared Function Buscar(Of T As Control)(raiz As Control, Optional texto As String = Nothing) As T
        For Each c As Control In raiz.Controls
            If TypeOf c Is T AndAlso (texto Is Nothing OrElse c.Text = texto) Then Return DirectCast(c, T)
            Dim hijo = Buscar(Of T)(c, texto)
            If hijo IsNot Nothing Then Return hijo
        Next
        Return Nothing
    End Function

End Class
