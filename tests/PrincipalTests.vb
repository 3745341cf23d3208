Imports System.Reflection

''' <summary>La ventana principal (frmPrincipal) sobre una base nueva, a través de sus propios métodos.</summary>
Public Class PrincipalTests

    ' La ventana tal como la abre el programa después del login, ya mostrada.
    Private Shared Function AbrirPrincipal() As frmPrincipal
        ' `Preparar` runs before the form is built, so the form loads its data from the prepared
        ' database. `Show` followed by `DoEvents` lets the load handlers and pending window
        ' messages run before a test touches the form.
        BaseDePrueba.Preparar()
        Dim f As New frmPrincipal()
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    Private Shared Function Grilla(f As frmPrincipal, nombre As String) As DataGridView
        ' The grid is looked up by tab name in the form's "grillas" dictionary. An unknown name
        ' makes the dictionary indexer throw `KeyNotFoundException`.
        Return DirectCast(Campo(f, "grillas"), Dictionary(Of String, DataGridView))(nombre)
    End Function

    ' frmEdicion es modal: mientras corre accion, completa el primero que se abra y lo guarda con su Guardar.
    Private Shared Sub GuardandoEdicion(nombreCampo As String, valor As String, accion As Action)
        ' The callback polls while the action is blocked inside the modal `frmEdicion`. It returns
        ' until such a dialog is open. It then stops the timer before filling the field, so the
        ' same dialog is never filled and saved twice. The save goes through the dialog's own
        ' `Guardar` handler, as a click would.
        ConTimer(Sub(tmr)
                     Dim ed = Application.OpenForms.OfType(Of frmEdicion)().FirstOrDefault()
                     If ed Is Nothing Then Return
                     tmr.Stop()
                     ' `nombreCampo` must be a key of the dialog's `_controles`, otherwise the
                     ' lookup throws inside the callback and the dialog stays open.
                     DirectCast(Campo(ed, "_controles"), Dictionary(Of String, Control))(nombreCampo).Text = valor
                     Invocar(ed, "Guardar", Nothing, EventArgs.Empty)
                 End Sub, accion)
    End Sub

    ''' <summary>
    ''' Grid loading is deferred until a tab is chosen. The test holds the `_grillasPendientes` set
    ''' it read before `SeleccionarTab`, so the second check only passes if the form removes
    ''' "Especies" from that same `HashSet` instance rather than replacing the field. Binding a
    ''' `DataTable` as `DataSource` shows that the grid really loaded.
    ''' </summary>
    <Fact>
    Public Sub LaGrillaPendienteCargaAlElegirSuPestana()
        Using f = AbrirPrincipal()
            Dim pendientes = DirectCast(Campo(f, "_grillasPendientes"), HashSet(Of String))
            Assert.Contains("Especies", pendientes)
            Invocar(f, "SeleccionarTab", "Especies")
            Assert.DoesNotContain("Especies", pendientes)
            Assert.IsType(Of DataTable)(Grilla(f, "Especies").DataSource)
        End Using
    End Sub

    <Fact>
    Public Sub LoGuardadoConAbrirAbmApareceEnSuGrilla()
        Using f = AbrirPrincipal()
            ' The tab is selected first so its grid is already loaded. The assertion then sees the
            ' rows the grid shows after the edit dialog saved "Hurón".
            Invocar(f, "SeleccionarTab", "Especies")
            GuardandoEdicion("Nombre", "Hurón", Sub() Invocar(f, "AbrirAbm", "Especies"))
            Assert.Contains(Grilla(f, "Especies").Rows.Cast(Of DataGridViewRow)(), Function(r) CStr(r.Cells("Nombre").Value) = "Hurón")
        End Using
    End Sub

    <Fact>
    Public Sub EliminarDaDeBajaElRegistroYLoSacaDeActivos()
        Using f = AbrirPrincipal()
            ' The row is inserted after the form opened, so it only appears because
            ' `SeleccionarTab` loads the Rubros grid at that moment. That grid is fed from the
            ' Categorias table.
            BaseDatos.EjecutarSQL("INSERT INTO Categorias (Nombre, Activa) VALUES ('Rubro de prueba', 1)")
            Invocar(f, "SeleccionarTab", "Rubros")
            Dim g = Grilla(f, "Rubros")
            ' Setting `CurrentCell` on the inserted row makes it the selection that
            ' `EliminarSeleccionado` acts on.
            g.CurrentCell = g.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Nombre").Value) = "Rubro de prueba").Cells("Nombre")
            ' The confirmation is answered Yes. The assertions then expect a soft delete: the row
            ' stays in Categorias with Activa 0, and it leaves the grid of active records.
            CerrandoDialogos(Sub() Invocar(f, "EliminarSeleccionado", "Rubros"), DialogResult.Yes)
            Assert.Equal(0, Convert.ToInt32(BaseDatos.ObtenerValor("SELECT Activa FROM Categorias WHERE Nombre='Rubro de prueba'")))
            Assert.DoesNotContain(g.Rows.Cast(Of DataGridViewRow)(), Function(r) CStr(r.Cells("Nombre").Value) = "Rubro de prueba")
        End Using
    End Sub

    <Fact>
    Public Sub LaFichaDeUnaMascotaAbreConSuEspecieYRaza()
        BaseDePrueba.Preparar()
        ' On the fresh database each table numbers from 1, so `EspecieId` 1, `ClienteId` 1 and
        ' `RazaId` 1 point at the rows inserted just above.
        BaseDatos.EjecutarSQL("INSERT INTO Especies (Nombre) VALUES ('Perro')")
        BaseDatos.EjecutarSQL("INSERT INTO Razas (EspecieId, Nombre) VALUES (1, 'Caniche')")
        BaseDatos.EjecutarSQL("INSERT INTO Clientes (Nombre, Apellido) VALUES ('Ana', 'Gomez')")
        BaseDatos.EjecutarSQL("INSERT INTO Mascotas (ClienteId, Nombre, EspecieId, RazaId) VALUES (1, 'Firu', 1, 1)")
        Using m As New frmMascotaEdit(1, 1)
            m.Show()
            Application.DoEvents()
            ' After the form loads, both combos must display the stored names, not merely hold the
            ' ids.
            Assert.Equal("Perro", DirectCast(Campo(m, "cboEspecie"), ComboBox).Text)
            Assert.Equal("Caniche", DirectCast(Campo(m, "cboRaza"), ComboBox).Text)
        End Using
    End Sub

    <Fact>
    Public Sub EditarConservaLoElegidoEnLosCombos()
        Using f = AbrirPrincipal()
            ' Gato gets Id 1 and Perro Id 2, so the breed belongs to the second species. Saving
            ' the edit must keep `EspecieId` at 2 instead of falling back to the first combo item,
            ' whose Id is 1.
            BaseDatos.EjecutarSQL("INSERT INTO Especies (Nombre) VALUES ('Gato')")
            BaseDatos.EjecutarSQL("INSERT INTO Especies (Nombre) VALUES ('Perro')")
            BaseDatos.EjecutarSQL("INSERT INTO Razas (EspecieId, Nombre) VALUES (2, 'Caniche')")
            Invocar(f, "SeleccionarTab", "Razas")
            GuardandoEdicion("Nombre", "Caniche toy", Sub() Invocar(f, "AbrirAbmSeleccionado", "Razas"))
            Assert.Equal(2, Convert.ToInt32(BaseDatos.ObtenerValor("SELECT EspecieId FROM Razas")))
        End Using
    End Sub

    <Fact>
    Public Sub TrasUnaBusquedaAvanzadaLaPestanaSigueAlcanzable()
        Using f = AbrirPrincipal()
            Dim tabs = DirectCast(Campo(f, "tabs"), TabControl)
            Invocar(f, "SeleccionarTab", "Agenda")
            Dim agenda = tabs.SelectedTab
            ' The search text "nadie" matches nothing. After leaving the tab and coming back,
            ' `Assert.Same` checks that the very same `TabPage` object is selected again.
            Invocar(f, "EjecutarBusquedaAvanzada", "Agenda", "Todos los campos", "nadie")
            Invocar(f, "SeleccionarTab", "Inicio")
            Invocar(f, "SeleccionarTab", "Agenda")
            Assert.Same(agenda, tabs.SelectedTab)
        End Using
    End Sub

    <Fact>
    Public Sub MiEmpresaYConexionMuestranElEncabezadoSobreSusCampos()
        BaseDePrueba.Preparar()
        For Each f As Form In {New frmConfigEmpresa(), New frmConexion()}
            Using f
                f.Show()
                Application.DoEvents()
                ' `Single` demands exactly one `Label` directly on each form and exactly one
                ' control docked with Fill. The body must start at or below the header's bottom
                ' edge, and the form title labels a failure.
                Dim encabezado = f.Controls.OfType(Of Label)().Single()
                Dim cuerpo = f.Controls.Cast(Of Control)().Single(Function(c) c.Dock = DockStyle.Fill)
                Assert.True(cuerpo.Top >= encabezado.Bottom, f.Text)
                If TypeOf f Is frmConexion Then
                    Dim caja = DirectCast(Campo(f, "txtConexion"), TextBox)
                    ' The body's controls are sorted by `Top`, and each is named by the first word
                    ' of its text, or "caja" for the connection text box. The expected order puts
                    ' the box between the "Cadena" label and the text starting "Se".
                    Dim orden = cuerpo.Controls.Cast(Of Control)().OrderBy(Function(c) c.Top).Select(Function(c) If(c Is caja, "caja", c.Text.Split(" "c)(0)))
                    Assert.Equal({"Cadena", "caja", "Se"}, orden)
                End If
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ElTimerAvisaLosTurnosQueEntranEnMinutosAntesYNoLosDeMasAdelante()
        Using f = AbrirPrincipal()
            Dim cfg = ConfigNotificaciones.Cargar()
            ConfigNotificaciones.Guardar(cfg)   ' sin suspender; Turnos avisa MinutosAntes (15) antes
            Try
                Dim antes = cfg("Turnos").MinutosAntes
                ' With `MinutosAntes` at 15, "Dentro" starts 14.5 minutes ahead, inside the
                ' warning window. "Fuera" starts 45 minutes ahead, past it, so only the first may
                ' be announced.
                For Each t In {("Dentro", antes - 0.5), ("Fuera", antes + 30.0)}
                    BaseDatos.EjecutarSQL("INSERT INTO Turnos (ClienteManual, Inicio, Estado) VALUES (@C, @I, 'Pendiente')",
                                          BaseDatos.Param("@C", t.Item1), BaseDatos.Param("@I", Date.Now.AddMinutes(t.Item2)))
                Next
                ' El tick anterior fue hace un minuto.
                f.GetType().GetField("ultimaRevisionVencidos", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, Date.Now.AddMinutes(-1))
                ' `OnTick` is called directly, which raises the timer's `Tick` without waiting for
                ' its interval.
                Invocar(Campo(f, "timerNotif"), "OnTick", EventArgs.Empty)
                Dim aviso = DirectCast(Campo(f, "popupAviso"), Form)
                Assert.Contains("Dentro", aviso.Controls(0).Text)
                Assert.DoesNotContain("Fuera", aviso.Controls(0).Text)
                aviso.Close()
            Finally
                ' Deleting the saved file in `Finally` keeps the notification settings from
                ' leaking into later tests, even when an assertion fails.
                IO.File.Delete(IO.Path.Combine(Application.StartupPath, "notificaciones.cfg"))
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub LaFacturaDeMuchasLineasSigueEnOtraHojaConLosTotales()
        BaseDePrueba.Preparar()
        ' Sale 7 has 40 detail lines at 10 each, matching its total of 400. Forty lines are
        ' expected not to fit one page inside the 900-pixel-high margin rectangle.
        BaseDatos.EjecutarSQL("INSERT INTO Ventas (Id, UsuarioId, SucursalId, Subtotal, Total, Fecha) VALUES (7, 1, 1, 400, 400, @F)", BaseDatos.Param("@F", Date.Now))
        For i = 1 To 40
            BaseDatos.EjecutarSQL("INSERT INTO DetalleVentas (VentaId, Descripcion, Cantidad, PrecioUnitario, Subtotal) VALUES (7, @D, 1, 10, 10)", BaseDatos.Param("@D", "Línea " & i))
        Next
        Using f As New frmPrincipal(), hoja As New Bitmap(850, 1100)
            ' The form is never shown. `comprobanteVentaId` is set directly so the print handler
            ' reads sale 7.
            f.GetType().GetField("comprobanteVentaId", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, 7)
            Dim paginas As New List(Of Boolean)
            For Each i In {1, 2}
                Using g = Graphics.FromImage(hoja)
                    ' Each page gets new event args, as a print job would supply. The first page
                    ' must report `HasMorePages` True and the second False, so the totals end on
                    ' page two.
                    Dim e As New Printing.PrintPageEventArgs(g, New Rectangle(100, 100, 650, 900), New Rectangle(0, 0, 850, 1100), Nothing)
                    Invocar(f, "ImprimirFacturaVenta", Nothing, e)
                    paginas.Add(e.HasMorePages)
                End Using
            Next
            Assert.Equal({True, False}, paginas)
        End Using
    End Sub

End Class
