''' <summary>Calendarios de Agenda, Pedidos y Recordatorios: botones de las tarjetas del día y tarjeta elegida.</summary>
Public Class CalendariosTests

    Public Sub New()
        BaseDePrueba.Preparar()
    End Sub

    ' The cards are never shown, so PerformClick (which needs a visible control) is replaced by OnClick.
    Private Shared Sub Pulsar(c As Control, texto As String)
        ' Takes the first button, depth first, whose text matches exactly; First throws if the
        ' card has none.
        Invocar(Botones(c).First(Function(b) b.Text = texto), "OnClick", EventArgs.Empty)
    End Sub

    Private Shared Function Botones(c As Control) As IEnumerable(Of Button)
        ' A Button is yielded itself and its children are not searched; any other control
        ' contributes the buttons found under it.
        Return c.Controls.Cast(Of Control)().SelectMany(Function(h) If(TypeOf h Is Button, {DirectCast(h, Button)}, Botones(h)))
    End Function

    Private Shared Function Estado(tabla As String, id As Integer) As String
        ' The table name is concatenated into the SQL; only the fixed names used in this class are
        ' passed.
        Return Convert.ToString(BaseDatos.ObtenerValor("SELECT Estado FROM " & tabla & " WHERE Id=@Id", BaseDatos.Param("@Id", id)))
    End Function

    Private Shared Function NuevoTurno() As Integer
        ' A pending turno for today at 10:00; the returned Id is what later assertions look up.
        Return BaseDatos.EjecutarInsertId("INSERT INTO Turnos (ClienteManual, Inicio, Estado) VALUES ('Prueba', @I, 'Pendiente')", BaseDatos.Param("@I", Date.Today.AddHours(10)))
    End Function

    Private Shared Function NuevoPedido() As Integer
        Return BaseDatos.EjecutarInsertId("INSERT INTO Pedidos (ClienteManual, Descripcion, FechaPrometida) VALUES ('Prueba', 'Alimento', @F)", BaseDatos.Param("@F", Date.Today.AddHours(11)))
    End Function

    Private Shared Function Fila(f As frmPrincipal, nombre As String, id As Integer) As DataRow
        ' TablaDeGrilla returns the DataTable behind the named grid; indexing (0) throws if the Id
        ' is not loaded.
        Return DirectCast(Invocar(f, "TablaDeGrilla", nombre), DataTable).Select("Id=" & id)(0)
    End Function

    <Fact>
    Public Sub TurnoHechoYCancelarDelDia()
        Dim id = NuevoTurno()
        Using f As New frmPrincipal()
            ' Fills the day panel for today; with a single turno there is only one card, so Hecho
            ' and Cancelar act on it.
            Invocar(f, "RecargarDiaAgenda", "Agenda", Date.Today)
            Dim dia As Panel = Campo(f, "panelDiaTurnos")("Agenda")
            Pulsar(dia, "Hecho")
            ' Hecho marks the turno Atendido; Cancelar on the same card then overwrites that with
            ' Cancelado.
            Assert.Equal("Atendido", Estado("Turnos", id))
            Pulsar(dia, "Cancelar")
            Assert.Equal("Cancelado", Estado("Turnos", id))
        End Using
    End Sub

    <Fact>
    Public Sub RecordatorioHechoYCancelarSinVentanaDelDia()
        Dim id = BaseDatos.EjecutarInsertId("INSERT INTO Recordatorios (Tipo, Mensaje, FechaProgramada) VALUES ('Vacuna', 'Prueba', @F)", BaseDatos.Param("@F", Date.Today.AddHours(9)))
        Using f As New frmPrincipal()
            Invocar(f, "RecargarDiaRecordatorios", "Recordatorios", Date.Today)
            Dim dia As Panel = Campo(f, "panelDiaRecordatorios")("Recordatorios")
            ' The first card is kept so the test can check it gets disposed on the next reload.
            Dim tarjeta = dia.Controls(0)
            Pulsar(dia, "Hecho")
            Assert.Equal("Enviado", Estado("Recordatorios", id))
            ' Cancelling a reminder asks for confirmation; answering Yes lets it proceed to
            ' Cancelado.
            CerrandoDialogos(Sub() Pulsar(dia, "Cancelar"), DialogResult.Yes)
            Assert.Equal("Cancelado", Estado("Recordatorios", id))
            ' Redrawing the day list and the month releases what they showed before.
            Invocar(f, "RecargarDiaRecordatorios", "Recordatorios", Date.Today)
            Assert.True(tarjeta.IsDisposed)
            Dim mes As Control = Campo(f, "calendariosRecordatorios")("Recordatorios")
            ' The month is rendered twice, and the first cell from the first render must be
            ' disposed by the second.
            Invocar(f, "RenderizarCalendarioRecordatorios", "Recordatorios", Invocar(f, "TablaDeGrilla", "Recordatorios"))
            Dim celda = mes.Controls(0)
            Invocar(f, "RenderizarCalendarioRecordatorios", "Recordatorios", Invocar(f, "TablaDeGrilla", "Recordatorios"))
            Assert.True(celda.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub PedidoEntregadoDelDia()
        Dim id = NuevoPedido()
        Using f As New frmPrincipal()
            Invocar(f, "SeleccionarTab", "Pedidos")
            Invocar(f, "RecargarDiaPedidos", "Pedidos", Date.Today)
            ' Only one pedido exists today, so the Entregado button belongs to it.
            Pulsar(Campo(f, "panelDiaPedidos")("Pedidos"), "Entregado")
            Assert.Equal("Entregado", Estado("Pedidos", id))
        End Using
    End Sub

    <Fact>
    Public Sub LaTarjetaPulsadaEsLaQueEditaLaBarra()
        ' Two of each, so a card for the second item differs from the row the grid would pick on
        ' its own.
        Dim turno = NuevoTurno(), otroTurno = NuevoTurno(), pedido = NuevoPedido(), otroPedido = NuevoPedido()
        Using f As New frmPrincipal()
            Invocar(f, "CargarGrilla", "Agenda", "vw_AgendaTurnos")
            Invocar(f, "CargarGrilla", "Pedidos", "Pedidos")
            ' Cards are built directly for the second turno and the second pedido, without showing
            ' the calendar.
            Dim tarjetaTurno As Control = Invocar(f, "CrearTarjetaAgenda", Fila(f, "Agenda", otroTurno), "Agenda")
            Dim tarjetaPedido As Control = Invocar(f, "CrearTarjetaPedido", Fila(f, "Pedidos", otroPedido), "Pedidos")
            ' Clicking a card opens a modal editor, which is cancelled; what counts is which Id
            ' the click left selected.
            CerrandoDialogos(Sub() Invocar(tarjetaTurno, "OnClick", EventArgs.Empty), DialogResult.Cancel)
            ' Reloading the hidden grid moves its current row; the clicked turno stays.
            Invocar(f, "CargarGrilla", "Agenda", "vw_AgendaTurnos")
            ' IdSeleccionado still gives the clicked turno, not whatever row the reload made
            ' current.
            Assert.Equal(otroTurno, CInt(Invocar(f, "IdSeleccionado", "Agenda")))
            CerrandoDialogos(Sub() Invocar(tarjetaPedido, "OnClick", EventArgs.Empty), DialogResult.Cancel)
            Assert.Equal(otroPedido, CInt(Invocar(f, "IdSeleccionado", "Pedidos")))
            ' A search shows the grid: its current row is the pedido, not the card clicked before.
            Invocar(f, "BuscarHistorialPedidos", "Pedidos", "Prueba", "")
            ' After the search, IdSeleccionado follows the grid's current row, the first pedido,
            ' instead of the card clicked earlier.
            Assert.Equal(pedido, CInt(Invocar(f, "IdSeleccionado", "Pedidos")))
            ' [, % and * in a search are plain characters.
            Invocar(f, "BuscarHistorialPedidos", "Pedidos", "Prueba [50%*", "")
            ' No ClienteManual contains that literal text, so the filtered DataView is empty.
            Assert.Equal(0, DirectCast(Campo(f, "grillas")("Pedidos").DataSource, DataView).Count)
        End Using
    End Sub

    <Fact>
    Public Sub ElChipPulsadoEsElRecordatorioQueEditaLaBarra()
        For Each d In {9, 11}
            BaseDatos.EjecutarSQL("INSERT INTO Recordatorios (Tipo, Mensaje, FechaProgramada) VALUES ('Vacuna', 'Prueba', @F)", BaseDatos.Param("@F", Date.Today.AddHours(d)))
        Next
        Using f As New frmPrincipal()
            Invocar(f, "CargarGrilla", "Recordatorios", "vw_RecordatoriosPendientes")
            ' Rows(1) is the second reminder in the loaded view, so the chip is not for the first
            ' row.
            Dim segunda As DataRow = DirectCast(Invocar(f, "TablaDeGrilla", "Recordatorios"), DataTable).Rows(1)
            Invocar(Invocar(f, "CrearChipRecordatorio", segunda, "Recordatorios"), "OnClick", EventArgs.Empty)
            ' Clicking the chip makes its reminder the one IdSeleccionado returns.
            Assert.Equal(CInt(segunda("Id")), CInt(Invocar(f, "IdSeleccionado", "Recordatorios")))
            ' The same literal-character search on reminders must leave no rows.
            Invocar(f, "BuscarHistorialRecordatorios", "Recordatorios", "Prueba [50%*", "")
            Assert.Equal(0, DirectCast(Campo(f, "grillas")("Recordatorios").DataSource, DataView).Count)
        End Using
    End Sub

End Class
