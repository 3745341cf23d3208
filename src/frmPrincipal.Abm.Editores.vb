' Builds the add/edit dialogs for the main form's records: pets, species, breeds, categories,
' suppliers, branches, appointments, price lists, agreements, payment methods, roles, orders,
' reminders and users. Most editors build a list of CampoFormulario descriptors (section headers,
' combos filled by an "Id, Texto" SQL query, fixed option lists and typed inputs) and pass it to
' EjecutarEdicion. With it they pass the table name, a comma-separated list of columns, extra
' fixed values, an optional normalizer callback and default values for new records. Products,
' services, sales, payment changes and role permissions open their own forms instead, and several
' paths then reload the main view with CargarTodo. EditarRol and EditarUsuario read or act on the
' database after EjecutarEdicion returns.
Option Strict Off
Imports System.Data.SQLite
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Linq
Imports System.Windows.Forms

Partial Public Class frmPrincipal
    Inherits Form

#Region "Menu y edición"

    ''' <summary>
    ''' Section headers from Seccion are not named in the column string given to EjecutarEdicion;
    ''' only real data keys are, in the same order as the fields.
    ''' </summary>
    Private Sub EditarMascota(id As Integer?)
        Dim campos As New List(Of CampoFormulario)
        campos.Add(Seccion("Dueño y mascota"))
        ' Only active clients are offered, ordered by surname and then first name, and shown as
        ' "Surname, Name".
        campos.Add(Combo("ClienteId", "Cliente", "SELECT Id, Apellido + ', ' + Nombre AS Texto FROM Clientes WHERE Activo=1 ORDER BY Apellido, Nombre", True, False))
        campos.Add(New CampoFormulario("Nombre", "Nombre", TipoCampo.Texto, True))
        campos.Add(Combo("EspecieId", "Especie", "SELECT Id, Nombre AS Texto FROM Especies ORDER BY Nombre", False, True))
        ' Breeds are listed for every species at once, labelled "Species - Breed", so the list
        ' does not follow the species picked above it; the LEFT JOIN keeps breeds that have no
        ' matching species.
        campos.Add(Combo("RazaId", "Raza", "SELECT r.Id, e.Nombre + ' - ' + r.Nombre AS Texto FROM Razas r LEFT JOIN Especies e ON e.Id=r.EspecieId ORDER BY e.Nombre, r.Nombre", False, True))
        campos.Add(Lista("Sexo", "Sexo", {"Macho", "Hembra", "Otro"}))
        campos.Add(Seccion("Características"))
        campos.Add(New CampoFormulario("Color", "Color", TipoCampo.Texto, False))
        campos.Add(New CampoFormulario("PesoKg", "Peso kg", TipoCampo.DecimalNumero, False))
        campos.Add(New CampoFormulario("Chip", "Chip", TipoCampo.Texto, False))
        campos.Add(New CampoFormulario("Castrado", "Castrado", TipoCampo.Check, False))
        campos.Add(Seccion("Salud"))
        campos.Add(New CampoFormulario("Alergias", "Alergias", TipoCampo.Multilinea, False))
        campos.Add(New CampoFormulario("MedicacionHabitual", "Medicación habitual", TipoCampo.Multilinea, False))
        campos.Add(Seccion("Otros"))
        campos.Add(New CampoFormulario("Observaciones", "Observaciones", TipoCampo.Multilinea, False))
        campos.Add(New CampoFormulario("Activa", "Activa", TipoCampo.Check, False))
        ' Column names are passed separately from the field list, so a new field needs an entry in
        ' campos and its key added to this string.
        EjecutarEdicion("Mascota", "Mascotas", id, campos, "ClienteId,Nombre,EspecieId,RazaId,Sexo,Color,PesoKg,Chip,Castrado,Alergias,MedicacionHabitual,Observaciones,Activa", Nothing, Nothing, Nothing, False, False)
    End Sub

    ''' <summary>
    ''' Species only have a required name.
    ''' </summary>
    Private Sub EditarEspecie(id As Integer?)
        Dim campos As New List(Of CampoFormulario) From {New CampoFormulario("Nombre", "Nombre", TipoCampo.Texto, True)}
        EjecutarEdicion("Especie", "Especies", id, campos, "Nombre", Nothing, Nothing, Nothing, False, False)
    End Sub

    ''' <summary>
    ''' A breed must be linked to a species, which is chosen from a combo over the Especies table.
    ''' </summary>
    Private Sub EditarRaza(id As Integer?)
        Dim campos As New List(Of CampoFormulario) From {
            Combo("EspecieId", "Especie", "SELECT Id, Nombre AS Texto FROM Especies ORDER BY Nombre", True, False),
            New CampoFormulario("Nombre", "Raza", TipoCampo.Texto, True)
        }
        EjecutarEdicion("Raza", "Razas", id, campos, "EspecieId,Nombre", Nothing, Nothing, Nothing, False, False)
    End Sub

    Private Sub EditarCategoria(id As Integer?)
        ' Categories are saved to the Categorias table but shown to the user under the title
        ' "Rubro".
        Dim campos As New List(Of CampoFormulario) From {New CampoFormulario("Nombre", "Nombre", TipoCampo.Texto, True), New CampoFormulario("Descripcion", "Descripcion", TipoCampo.Multilinea, False), New CampoFormulario("Activa", "Activa", TipoCampo.Check, False)}
        EjecutarEdicion("Rubro", "Categorias", id, campos, "Nombre,Descripcion,Activa", Nothing, Nothing, Nothing, False, False)
    End Sub

    ''' <summary>
    ''' Supplier editor with a cost-formula section, where a base cost without VAT and a formula
    ''' feed two read-only result fields.
    ''' </summary>
    Private Sub EditarProveedor(id As Integer?)
        Dim campos As New List(Of CampoFormulario)
        campos.Add(Seccion("Datos"))
        campos.Add(New CampoFormulario("Nombre", "Nombre", TipoCampo.Texto, True))
        campos.Add(New CampoFormulario("Cuit", "CUIT", TipoCampo.Texto, False))
        campos.Add(New CampoFormulario("Contacto", "Contacto", TipoCampo.Texto, False))
        campos.Add(Seccion("Contacto"))
        campos.Add(New CampoFormulario("Telefono", "Telefono", TipoCampo.Texto, False))
        campos.Add(New CampoFormulario("WhatsApp", "WhatsApp", TipoCampo.Texto, False))
        campos.Add(New CampoFormulario("Email", "Email", TipoCampo.Texto, False))
        campos.Add(New CampoFormulario("Web", "Web", TipoCampo.Texto, False))
        campos.Add(Seccion("Domicilio"))
        campos.Add(New CampoFormulario("Domicilio", "Domicilio", TipoCampo.Texto, False))
        campos.Add(New CampoFormulario("Localidad", "Localidad", TipoCampo.Texto, False))
        campos.Add(New CampoFormulario("Provincia", "Provincia", TipoCampo.Texto, False))
        campos.Add(Seccion("Comercial"))
        campos.Add(Lista("CondicionIva", "Condicion IVA", {"Responsable Inscripto", "Monotributo", "Exento", "Consumidor Final", "No informado"}))
        campos.Add(New CampoFormulario("PlazoPago", "Plazo de pago", TipoCampo.Texto, False))
        campos.Add(Seccion("Costo con acuerdo (fórmula del proveedor)"))
        campos.Add(New CampoFormulario("CostoFormulaBase", "Costo sin Iva", TipoCampo.DecimalNumero, False))
        campos.Add(New CampoFormulario("Formula", "Fórmula", TipoCampo.Texto, False))
        ' The two read-only result fields are still in the column list, so the computed cost and
        ' percentage are saved with the supplier.
        campos.Add(New CampoFormulario("ResultadoFormulaCosto", "Costo Bien", TipoCampo.Texto, False) With {.SoloLectura = True})
        campos.Add(New CampoFormulario("ResultadoFormulaPorcentaje", "% s/IVA → Bien", TipoCampo.Texto, False) With {.SoloLectura = True})
        ' Help row with an empty key, which is not listed among the columns; its text tells the
        ' user how to chain formula steps such as "* 1.21 -13% -5%".
        campos.Add(New CampoFormulario("", "Fórmula = las cuentas del acuerdo.  Ej:  * 1.21 (suma 21% de IVA)  ·  -13% (descuento del 13%)  ·  se encadenan: * 1.21 -13% -5%" & vbCrLf & "Cargá un valor en «Costo sin Iva» y tocá Calcular: «Costo Bien» es lo que te cuesta de verdad con el acuerdo.", TipoCampo.Ayuda, False))
        campos.Add(Seccion("Otros"))
        campos.Add(New CampoFormulario("Observaciones", "Observaciones", TipoCampo.Multilinea, False))
        campos.Add(New CampoFormulario("Activo", "Activo", TipoCampo.Check, False))
        ' NormalizarFormulaProveedor receives the values before the save, and the last argument is
        ' True only when an existing supplier is being edited.
        EjecutarEdicion("Proveedor", "Proveedores", id, campos, "Nombre,Cuit,Contacto,Telefono,WhatsApp,Email,Domicilio,Localidad,Provincia,CondicionIva,PlazoPago,Formula,Web,Observaciones,Activo,CostoFormulaBase,ResultadoFormulaCosto,ResultadoFormulaPorcentaje", Nothing, AddressOf NormalizarFormulaProveedor, Nothing, False, id.HasValue)
    End Sub

    Private Sub EditarSucursal(id As Integer?)
        ' Only active price lists can be assigned to a branch.
        Dim campos As New List(Of CampoFormulario) From {
            New CampoFormulario("Nombre", "Nombre", TipoCampo.Texto, True),
            New CampoFormulario("Domicilio", "Domicilio", TipoCampo.Texto, False),
            New CampoFormulario("Telefono", "Telefono", TipoCampo.Texto, False),
             Combo("ListaPrecioId", "Lista de precio", "SELECT Id, Nombre AS Texto FROM ListasPrecios WHERE Activa=1 ORDER BY Nombre", False, True),
            New CampoFormulario("Activa", "Activa", TipoCampo.Check, False)
        }
        EjecutarEdicion("Sucursal", "Sucursales", id, campos, "Nombre,Domicilio,Telefono,ListaPrecioId,Activa", Nothing, Nothing, Nothing, False, False)
    End Sub

    ' "inicioDefault" es sólo un empuje inicial para el inicio de un turno
    ' nuevo; si no viene, se usa la hora actual.
    Private Sub EditarTurno(id As Integer?, Optional inicioDefault As DateTime? = Nothing)
        ' Client and pet each have a combo and a manual text alternative, and the "Modo manual"
        ' check spans its own row above them.
        Dim campos As New List(Of CampoFormulario)
        campos.Add(Seccion("Cliente y mascota"))
        campos.Add(New CampoFormulario("ModoManual", "Modo manual", TipoCampo.Check, False) With {.OcupaFila = True})
        campos.Add(ComboTurno("ClienteId", "Cliente", "SELECT Id, Apellido + ', ' + Nombre AS Texto FROM Clientes WHERE Activo=1 ORDER BY Apellido, Nombre"))
        campos.Add(TextoManualTurno("ClienteManual", "Cliente manual", True))
        campos.Add(ComboTurno("MascotaId", "Mascota", "SELECT Id, Nombre AS Texto FROM Mascotas WHERE Activa=1 ORDER BY Nombre"))
        campos.Add(TextoManualTurno("MascotaManual", "Mascota manual", True))
        campos.Add(Seccion("Servicio y atención"))
        campos.Add(Combo("ServicioId", "Servicio", "SELECT Id, Tipo + ' - ' + Nombre AS Texto FROM Servicios WHERE Activo=1 ORDER BY Tipo, Nombre", False, True))
        campos.Add(Combo("ProfesionalId", "Responsable", "SELECT Id, Nombre AS Texto FROM Usuarios WHERE Activo=1 ORDER BY Nombre", False, True))
        campos.Add(Combo("SucursalId", "Sucursal", "SELECT Id, Nombre AS Texto FROM Sucursales WHERE Activa=1 ORDER BY Nombre", False, True))
        campos.Add(Seccion("Programación"))
        campos.Add(New CampoFormulario("Inicio", "Inicio", TipoCampo.FechaHora, True))
        campos.Add(New CampoFormulario("Fin", "Fin", TipoCampo.FechaHora, False))
        campos.Add(Lista("Estado", "Estado", {"Pendiente", "Confirmado", "En curso", "Atendido", "Cancelado", "Ausente"}))
        campos.Add(Lista("Canal", "Canal", {"Mostrador", "WhatsApp", "Teléfono", "Web"}))
        campos.Add(Seccion("Observaciones"))
        campos.Add(New CampoFormulario("Observaciones", "Observaciones", TipoCampo.Multilinea, False))

        ' Defaults apply only to new appointments; an existing appointment opens with its stored
        ' values.
        Dim valoresDefault As Dictionary(Of String, Object) = Nothing
        If Not id.HasValue Then
            ' Start comes from inicioDefault, or the current time if that is not given; with 10:00
            ' as the start, Fin is prefilled to 10:30.
            Dim inicio = If(inicioDefault, DateTime.Now)
            valoresDefault = New Dictionary(Of String, Object) From {{"Inicio", inicio}, {"Fin", inicio.AddMinutes(30)}, {"Estado", "Pendiente"}, {"Canal", "Mostrador"}}
        End If
        ' The session user's id is added as UsuarioId beside the form fields, and NormalizarTurno
        ' runs on the collected values.
        EjecutarEdicion("Turno", "Turnos", id, campos, "ModoManual,ClienteId,ClienteManual,MascotaId,MascotaManual,ServicioId,ProfesionalId,SucursalId,Inicio,Fin,Estado,Canal,Observaciones", New Dictionary(Of String, Object) From {{"UsuarioId", Sesion.UsuarioId}}, AddressOf NormalizarTurno, valoresDefault, True, False)
    End Sub

    ''' <summary>
    ''' Checks and completes appointment values before saving. It returns False after a warning when
    ''' Inicio is missing, null or DBNull. Otherwise it returns True, after repairing Fin when Fin
    ''' is not later than Inicio.
    ''' </summary>
    Private Function NormalizarTurno(valores As Dictionary(Of String, Object)) As Boolean
        If Not valores.ContainsKey("Inicio") OrElse valores("Inicio") Is Nothing OrElse valores("Inicio") Is DBNull.Value Then
            MessageBox.Show("Indicá la fecha y hora de inicio del turno.", "Turno", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        Dim inicio = Convert.ToDateTime(valores("Inicio"))
        ' A Nothing DateTime is DateTime.MinValue, so a missing Fin always falls into the repair
        ' branch below.
        Dim fin As DateTime = Nothing
        If valores.ContainsKey("Fin") AndAlso valores("Fin") IsNot Nothing AndAlso valores("Fin") IsNot DBNull.Value Then fin = Convert.ToDateTime(valores("Fin"))
        ' Example: Inicio 9:00 with Fin 8:45 or no Fin, and no service, gives Fin 9:30; a service
        ' with DuracionMinutos 3 is raised to 5 minutes, giving 9:05.
        If fin <= inicio Then
            Dim duracion As Integer = 30
            If valores.ContainsKey("ServicioId") AndAlso valores("ServicioId") IsNot Nothing AndAlso valores("ServicioId") IsNot DBNull.Value Then
                ' The service's own duration replaces the 30-minute fallback only when the query
                ' returns a non-null value.
                Dim dur = BaseDatos.ObtenerValor("SELECT DuracionMinutos FROM Servicios WHERE Id=@Id", BaseDatos.Param("@Id", valores("ServicioId")))
                If dur IsNot Nothing AndAlso dur IsNot DBNull.Value Then duracion = Math.Max(5, Convert.ToInt32(dur))
            End If
            valores("Fin") = inicio.AddMinutes(duracion)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Products have a dedicated dialog, and the main view is not reloaded after it closes.
    ''' </summary>
    Private Sub EditarProducto(id As Integer?)
        Using f As New frmProducto(id)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub EditarListaPrecio(id As Integer?)
        ' Margin and rounding are required numeric fields, and the price type comes from a fixed
        ' list.
        Dim campos As New List(Of CampoFormulario) From {
            New CampoFormulario("Nombre", "Nombre", TipoCampo.Texto, True),
            Lista("TipoPrecio", "Tipo de precio", {"Efectivo", "Tarjeta", "Mayorista", "Libre"}),
             New CampoFormulario("Porcentaje", "Margen sobre costo (%)", TipoCampo.DecimalNumero, True),
             New CampoFormulario("Redondeo", "Redondeo", TipoCampo.DecimalNumero, True),
            New CampoFormulario("Activa", "Activa", TipoCampo.Check, False)
        }
        ' FechaActualizacion is stamped with the current time on every save from this editor.
        EjecutarEdicion("Lista de precios", "ListasPrecios", id, campos, "Nombre,TipoPrecio,Porcentaje,Redondeo,Activa", New Dictionary(Of String, Object) From {{"FechaActualizacion", DateTime.Now}}, Nothing, Nothing, False, False)
    End Sub

    Private Sub EditarAcuerdo(id As Integer?)
        Dim campos As New List(Of CampoFormulario) From {
            New CampoFormulario("Nombre", "Nombre", TipoCampo.Texto, True),
            New CampoFormulario("Porcentaje", "Porcentaje (%)", TipoCampo.DecimalNumero, True),
            New CampoFormulario("Observacion", "Observación", TipoCampo.Multilinea, False),
            New CampoFormulario("Activo", "Activo", TipoCampo.Check, False)
        }
        ' Agreements have a required percentage and an optional note.
        EjecutarEdicion("Acuerdo", "Acuerdos", id, campos, "Nombre,Porcentaje,Observacion,Activo", Nothing, Nothing, Nothing, False, False)
    End Sub

    Private Sub EditarFormaPago(id As Integer?)
        ' Porcentaje and MontoFijo are tied to the "Tiene costo" check through HabilitadoPorCheck,
        ' and are enabled only while it is checked.
        Dim campos As New List(Of CampoFormulario) From {
            New CampoFormulario("Nombre", "Nombre", TipoCampo.Texto, True),
            New CampoFormulario("TieneCosto", "Tiene costo", TipoCampo.Check, False),
            New CampoFormulario("Porcentaje", "Porcentaje (%)", TipoCampo.DecimalNumero, False) With {.HabilitadoPorCheck = "TieneCosto", .HabilitadoCuandoCheck = True},
            New CampoFormulario("MontoFijo", "Monto fijo ($)", TipoCampo.DecimalNumero, False) With {.HabilitadoPorCheck = "TieneCosto", .HabilitadoCuandoCheck = True},
            New CampoFormulario("Observacion", "Observación", TipoCampo.Multilinea, False),
            New CampoFormulario("Activo", "Activo", TipoCampo.Check, False)
            }
        EjecutarEdicion("Forma de pago", "FormasPago", id, campos, "Nombre,TieneCosto,Porcentaje,MontoFijo,Observacion,Activo", Nothing, Nothing, Nothing, False, False)
    End Sub

    ' Renombrable y desactivable. Si cambia el nombre se propaga a los
    ' usuarios y a PermisosRol, que referencian al rol por su nombre.
    Private Sub EditarRol(id As Integer?)
        Dim campos As New List(Of CampoFormulario) From {
            New CampoFormulario("Nombre", "Nombre del rol", TipoCampo.Texto, True),
            New CampoFormulario("Activo", "Activo", TipoCampo.Check, False)
        }
        ' The name before editing is captured so a rename can be detected afterwards; a failed
        ' lookup leaves it empty, which disables propagation.
        Dim nombreAnterior = ""
        If id.HasValue Then
            Try
                nombreAnterior = Convert.ToString(BaseDatos.ObtenerValor("SELECT Nombre FROM Roles WHERE Id=@Id",
                                                  BaseDatos.Param("@Id", id.Value))).Trim()
            Catch
            End Try
        End If
        EjecutarEdicion("Rol", "Roles", id, campos, "Nombre,Activo", Nothing, Nothing, Nothing, False, False)
        ' The name is re-read from the table rather than the form. The comparison is ordinal, so a
        ' change of case only, such as "Caja" to "caja", still counts as a rename.
        If id.HasValue AndAlso nombreAnterior <> "" Then
            Try
                Dim nombreNuevo = Convert.ToString(BaseDatos.ObtenerValor("SELECT Nombre FROM Roles WHERE Id=@Id",
                                                   BaseDatos.Param("@Id", id.Value))).Trim()
                If nombreNuevo <> "" AndAlso Not String.Equals(nombreNuevo, nombreAnterior, StringComparison.Ordinal) Then
                    ' Matching trims the stored value, so a user row holding " Caja " is also
                    ' moved to the new name; errors in either update are ignored.
                    BaseDatos.EjecutarSQL("UPDATE Usuarios SET Rol=@N WHERE LTRIM(RTRIM(Rol))=@A",
                                          BaseDatos.Param("@N", nombreNuevo), BaseDatos.Param("@A", nombreAnterior))
                    BaseDatos.EjecutarSQL("UPDATE PermisosRol SET Rol=@N WHERE LTRIM(RTRIM(Rol))=@A",
                                          BaseDatos.Param("@N", nombreNuevo), BaseDatos.Param("@A", nombreAnterior))
                End If
            Catch
            End Try
        End If
    End Sub

    ' Abre el diálogo modal "Cambiar forma de pago" de la venta seleccionada.
    Private Sub CambiarPagoVenta(nombreTab As String)
        ' A value of zero or less means no usable sale row is selected, so the user is told to
        ' pick one.
        Dim idSel = IdSeleccionado(nombreTab)
        If idSel <= 0 Then
            MessageBox.Show("Seleccioná una venta para cambiar su forma de pago.", "Forma de pago", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using f As New frmCambiarPago(idSel)
            ' The main view is reloaded only when the payment dialog closes with OK.
            If f.ShowDialog(Me) = DialogResult.OK Then CargarTodo()
        End Using
    End Sub

    ' Abre el diálogo modal de permisos finos del rol seleccionado en Roles.
    Private Sub AbrirPermisosRol(nombreTab As String)
        ' Nothing happens for a tab without a registered grid. A row must be selected and the grid
        ' must have a Nombre column, because permissions are keyed by role name.
        If grillas.ContainsKey(nombreTab) Then
            With grillas(nombreTab)
                If .CurrentRow Is Nothing OrElse Not .Columns.Contains("Nombre") Then
                    MessageBox.Show("Seleccioná un rol de la lista para configurar sus permisos.", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
            End With
            Dim nombreRol = Convert.ToString(grillas(nombreTab).CurrentRow.Cells("Nombre").Value)
            ' A blank role name returns silently, without opening the dialog or reloading.
            If String.IsNullOrWhiteSpace(nombreRol) Then Return
            Using f As New frmPermisosRol(nombreRol)
                f.ShowDialog(Me)
            End Using
            ' Reloads after the permissions dialog however it was closed.
            CargarTodo()
        End If
    End Sub

    ' VENTAS
    ' Sin id abre el punto de venta (modal) para registrar ventas directo;
    ' con id abre la ficha completa de la venta existente.
    Private Sub EditarVenta(id As Integer?)
        ' The sale-entry dialog stays open across several sales, so each VentaRegistrada event
        ' refreshes today's sales and the summary straight away; a failing summary refresh is
        ' ignored.
        If Not id.HasValue Then
            Using f As New frmVentaPos
                AddHandler f.VentaRegistrada, Sub()
                                                  ActualizarVentasHoy()
                                                  Try
                                                      CargarResumen()
                                                  Catch
                                                  End Try
                                              End Sub
                f.ShowDialog(Me)
            End Using
            ' A full reload follows once the sale-entry dialog is closed.
            CargarTodo()
        Else
            ' Ficha completa, no modal; al cerrarla se recarga todo.
            Dim frm = New frmVenta(id)
            ' The sale detail form is non-modal, so the main form remains usable; the reload is
            ' tied to its FormClosed event.
            AddHandler frm.FormClosed, Sub(s, e) CargarTodo()
            frm.Show(Me)
        End If
    End Sub

    ' PEDIDOS
    ' "fechaPrometidaDefault" precarga la fecha prometida de un pedido nuevo.
    Private Sub EditarPedido(id As Integer?, Optional fechaPrometidaDefault As DateTime? = Nothing)
        ' Reads the stored status first so the status list can open on it; a missing or blank
        ' result falls back to "Pendiente".
        Dim estadoActual As String = "Pendiente"
        If id.HasValue Then estadoActual = Convert.ToString(BaseDatos.ObtenerValor("SELECT TOP 1 Estado FROM Pedidos WHERE Id=@Id", BaseDatos.Param("@Id", id.Value))).Trim()
        If estadoActual = "" Then estadoActual = "Pendiente"
        Dim campos As New List(Of CampoFormulario)
        campos.Add(Seccion("Cliente"))
        campos.Add(Combo("ClienteId", "Cliente", "SELECT Id, Apellido + ', ' + Nombre AS Texto FROM Clientes WHERE Activo=1 ORDER BY Apellido, Nombre", False, True))
        campos.Add(New CampoFormulario("ClienteManual", "Cliente manual", TipoCampo.Texto, False))
        campos.Add(New CampoFormulario("Telefono", "Teléfono", TipoCampo.Texto, False))
        campos.Add(Seccion("Producto y montos"))
        campos.Add(Combo("ProductoId", "Producto", "SELECT Id, Descripcion AS Texto FROM Productos WHERE Activo=1 ORDER BY Descripcion", False, True))
        campos.Add(New CampoFormulario("Descripcion", "Detalle pedido", TipoCampo.Texto, True))
        campos.Add(New CampoFormulario("Cantidad", "Cantidad", TipoCampo.DecimalNumero, True))
        campos.Add(New CampoFormulario("Total", "Total pedido", TipoCampo.DecimalNumero, False))
        campos.Add(New CampoFormulario("Pagado", "Pagado / seña", TipoCampo.DecimalNumero, False))
        campos.Add(Seccion("Entrega y estado"))
        campos.Add(New CampoFormulario("FechaPrometida", "Fecha prometida", TipoCampo.FechaHora, False))
        ' Example: for a stored status of "Pagado" the list becomes Pagado, Pendiente, Encargado,
        ' Reservado, Entregado, Cancelado.
        campos.Add(Lista("Estado", "Estado", EstadosPedidoConPrimero(estadoActual)))
        campos.Add(Lista("Canal", "Canal", {"Mostrador", "WhatsApp", "Teléfono", "Web", "Otro"}))
        campos.Add(Seccion("Observaciones"))
        campos.Add(New CampoFormulario("Observaciones", "Observaciones", TipoCampo.Multilinea, False))
        Dim valoresDefault As Dictionary(Of String, Object) = Nothing
        ' An existing order gets only its current status as a default. A new order starts with
        ' quantity 1, status Pendiente, channel Mostrador, and the promised date from the
        ' parameter or the current time.
        If id.HasValue Then
            valoresDefault = New Dictionary(Of String, Object) From {{"Estado", estadoActual}}
        Else
            valoresDefault = New Dictionary(Of String, Object) From {{"Cantidad", 1D}, {"FechaPrometida", If(fechaPrometidaDefault, DateTime.Now)}, {"Estado", "Pendiente"}, {"Canal", "Mostrador"}}
        End If
        ' FechaActualizacion is refreshed on each save, and NormalizarPedido receives the values
        ' before they are stored.
        EjecutarEdicion("Pedido", "Pedidos", id, campos, "ClienteId,ClienteManual,Telefono,ProductoId,Descripcion,Cantidad,Total,Pagado,FechaPrometida,Estado,Canal,Observaciones", New Dictionary(Of String, Object) From {{"FechaActualizacion", DateTime.Now}}, AddressOf NormalizarPedido, valoresDefault, True, False)
    End Sub

    ''' <summary>
    ''' Returns the fixed order statuses with the given one moved to the front. A null or blank
    ''' input returns the standard order. A value outside the standard set is put first and stays
    ''' selectable. Matching is exact and case-sensitive after trimming, so only identical entries
    ''' are removed.
    ''' </summary>
    Private Function EstadosPedidoConPrimero(estadoInicial As String) As IEnumerable(Of String)
        Dim estados As New List(Of String) From {"Pendiente", "Encargado", "Reservado", "Pagado", "Entregado", "Cancelado"}
        estadoInicial = (If(estadoInicial, "")).Trim()
        If estadoInicial <> "" Then
            estados.RemoveAll(Function(x) x = estadoInicial)
            estados.Insert(0, estadoInicial)
        End If
        Return estados
    End Function

    ' RECORDATORIOS
    ' "fechaDefault" precarga la fecha programada de un recordatorio nuevo.
    Private Sub EditarRecordatorio(id As Integer?, Optional fechaDefault As DateTime? = Nothing)
        ' Client and pet are optional here, while the message and the scheduled date are required.
        Dim campos As New List(Of CampoFormulario) From {
            Combo("ClienteId", "Cliente", "SELECT Id, Apellido + ', ' + Nombre AS Texto FROM Clientes WHERE Activo=1 ORDER BY Apellido, Nombre", False, True),
            Combo("MascotaId", "Mascota", "SELECT Id, Nombre AS Texto FROM Mascotas WHERE Activa=1 ORDER BY Nombre", False, True),
            Lista("Tipo", "Tipo", {"Turno", "Vacuna", "Servicio", "Pago", "Otro"}),
            New CampoFormulario("Mensaje", "Mensaje", TipoCampo.Multilinea, True),
            New CampoFormulario("FechaProgramada", "Fecha programada", TipoCampo.FechaHora, True),
            Lista("Canal", "Canal", {"WhatsApp", "Teléfono", "Email", "Mostrador"}),
            Lista("Estado", "Estado", {"Pendiente", "Enviado", "Cancelado", "Vencido"})
        }
        Dim valoresDefault As Dictionary(Of String, Object) = Nothing
        ' Only new reminders are prefilled, with the scheduled date from the parameter or the
        ' current time and status Pendiente.
        If Not id.HasValue Then valoresDefault = New Dictionary(Of String, Object) From {{"FechaProgramada", If(fechaDefault, DateTime.Now)}, {"Estado", "Pendiente"}}
        EjecutarEdicion("Recordatorio", "Recordatorios", id, campos, "ClienteId,MascotaId,Tipo,Mensaje,FechaProgramada,Canal,Estado", Nothing, Nothing, valoresDefault, True, False)
    End Sub

    ' USUARIOS
    Private Sub EditarUsuario(id As Integer?)
        ' The role combo uses the role name as its Id, so users store the role by name, which is
        ' why EditarRol rewrites Usuarios.Rol on a rename.
        Dim campos As New List(Of CampoFormulario) From {
            Seccion("Acceso"),
            New CampoFormulario("Nombre", "Nombre", TipoCampo.Texto, True),
            New CampoFormulario("Usuario", "Usuario", TipoCampo.Texto, True),
            New CampoFormulario("Password", "Contraseña", TipoCampo.Password, True),
            Seccion("Rol y sucursal"),
            Combo("Rol", "Rol", "SELECT Nombre AS Id, Nombre AS Texto FROM Roles WHERE Activo=1 ORDER BY Nombre", True, False),
            Combo("SucursalId", "Sucursal", "SELECT Id, Nombre AS Texto FROM Sucursales WHERE Activa=1 ORDER BY Nombre", False, True),
            New CampoFormulario("Activo", "Activo", TipoCampo.Check, False),
            Seccion("Informes"),
            New CampoFormulario("VerCostos", "Puede ver costo y margen (Ventas e Informes)", TipoCampo.Check, False)
        }
        EjecutarEdicion("Usuario", "Usuarios", id, campos, "Nombre,Usuario,Password,Rol,SucursalId,Activo,VerCostos", Nothing, Nothing, Nothing, False, False)
        ' After the logged-in user is edited, permissions are reloaded for the role held in
        ' Sesion.Rol.
        If id.HasValue AndAlso id.Value = Sesion.UsuarioId Then Permisos.Cargar(Sesion.Rol)
    End Sub

    ' SERVICIOS
    Private Sub EditarServicio(id As Integer?)
        ' The service dialog receives the list of service-type options from OpcionesTipoServicio.
        Using f As New frmServicio(id, OpcionesTipoServicio())
            f.ShowDialog(Me)
        End Using
    End Sub

#End Region

End Class
