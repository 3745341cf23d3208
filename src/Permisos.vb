''' <summary>
''' Permisos por rol para el rol NO administrador (el administrador conserva
''' acceso total a todo). Se guarda en la tabla PermisosRol de la base, así la
''' configuración se hace desde la pantalla del Administrador y queda disponible
''' en cualquier PC de la red. La tabla es una clave->allow, sin categorías, así
''' se pueden ir agregando puntos (menús, funciones y kiosco) sin migrar.
''' </summary>
Public NotInheritable Class Permisos

    Private Sub New()
    End Sub

    Private Shared _rol As String = ""
    Private Shared ReadOnly _denegados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private Shared ReadOnly _permitidos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ' Precedencia por usuario: si el usuario logueado tiene VerCostos definido
    ' (Si/No) en su ficha, manda sobre la regla del rol. Null = sin override.
    Private Shared _verCostosUsuario As Boolean? = Nothing

    ' Catálogo de informes: Id -> descripción. Los ids se guardan en permisos
    ' con el prefijo "inf:". "VerCostos" NO es un informe: es la clave que
    ' habilita/oculta las columnas de costo en todos los informes.
    Public Shared ReadOnly Informes As String(,) = {
        {"Ventas", "Resumen por venta"},
        {"Items", "Detalle de ítems vendidos"},
        {"Dia", "Cierre por día"},
        {"Mes", "Cierre por mes"},
        {"FormaPago", "Totales por forma de pago"},
        {"Rubro", "Totales por rubro"},
        {"Proveedor", "Totales por proveedor"},
        {"TipoServicio", "Totales por tipo de servicio"},
        {"Producto", "Ranking de productos"},
        {"Cliente", "Totales por cliente"},
        {"Vendedor", "Totales por vendedor"},
        {"KilosCompras", "Kilos comprados x proveedor"}
    }

    ''' <summary>Carga las denegaciones del rol dado (llamar al iniciar sesión).</summary>
    Public Shared Sub Cargar(rol As String)
        ' The role is trimmed here and the stored role is trimmed and lowercased in SQL, so "
        ' Vendedor" and "vendedor" load the same rows.
        _rol = If(rol, "").Trim()
        ' Both sets are cleared before loading, so entries from a previously loaded role never
        ' carry over.
        _denegados.Clear()
        _permitidos.Clear()
        ' If this query fails, both sets stay empty: Puede then allows everything, but
        ' PuedeInforme denies every report because reports need an explicit allow.
        Try
            Dim dt = BaseDatos.ObtenerTabla(
                "SELECT Clave, Permitido FROM PermisosRol WHERE LOWER(LTRIM(RTRIM(Rol)))=LOWER(@Rol)", BaseDatos.Param("@Rol", _rol))
            For Each r As DataRow In dt.Rows
                Dim clave As String = Convert.ToString(r("Clave"))
                If String.IsNullOrWhiteSpace(clave) Then Continue For
                ' A NULL or unrecognised Permitido value counts as allowed (see EsPermitido).
                If EsPermitido(r("Permitido")) Then _permitidos.Add(clave.Trim()) Else _denegados.Add(clave.Trim())
            Next
        Catch
            ' Sin permisos configurados = sin restricciones.
        End Try
        ' Override por usuario: VerCostos individual (tiene precedencia sobre el rol).
        _verCostosUsuario = Nothing
        ' Reads the row for Sesion.UsuarioId, so that id must be set before Cargar is called. NULL
        ' or a failed read leaves no override.
        Try
            Dim du = BaseDatos.ObtenerTabla("SELECT VerCostos FROM Usuarios WHERE Id=@Id",
                                            BaseDatos.Param("@Id", Sesion.UsuarioId))
            If du.Rows.Count > 0 AndAlso Not IsDBNull(du.Rows(0)("VerCostos")) Then
                _verCostosUsuario = EsPermitido(du.Rows(0)("VerCostos"))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>Interpreta una columna Permitido (bit/int/bool/null) como bool.
    ''' Por defecto (null / no reconocido) devuelve True.</summary>
    Private Shared Function EsPermitido(v As Object) As Boolean
        ' "True"/"False" text is tried first, then integers: "0" gives False, "2" gives True, and
        ' any other text gives True.
        If v Is Nothing OrElse IsDBNull(v) Then Return True
        Dim b As Boolean
        If Boolean.TryParse(Convert.ToString(v), b) Then Return b
        Dim i As Integer
        If Integer.TryParse(Convert.ToString(v), i) Then Return i <> 0
        Return True
    End Function

    ''' <summary>True si la función/punto está permitido. El administrador siempre puede.</summary>
    Public Shared Function Puede(clave As String) As Boolean
        ' Menus and functions use a deny list: anything not explicitly denied is allowed,
        ' including a blank key.
        If Sesion.EsAdministrador Then Return True
        If String.IsNullOrWhiteSpace(clave) Then Return True
        Return Not _denegados.Contains(clave.Trim())
    End Function

    ''' <summary>True si el informe <paramref name="idInforme"/> está permitido.</summary>
    Public Shared Function PuedeInforme(idInforme As String) As Boolean
        If Sesion.EsAdministrador Then Return True
        ' Reports use an allow list: the key "inf:" & id, for example "inf:Ventas", must be stored
        ' as permitted.
        If String.IsNullOrWhiteSpace(idInforme) Then Return False
        Return _permitidos.Contains("inf:" & idInforme.Trim())
    End Function

    ''' <summary>True si el rol puede ver las columnas de costo en informes.</summary>
    Public Shared Function PuedeVerCostos() As Boolean
        ' Override por usuario primero; si no tiene, el rol (admin = todo).
        If _verCostosUsuario.HasValue Then Return _verCostosUsuario.Value
        ' The per-user override is checked before this line, so a user marked No cannot see costs
        ' even as administrator.
        If Sesion.EsAdministrador Then Return True
        Return _permitidos.Contains("inf:VerCostos")
    End Function

    ''' <summary>True si el rol puede ver al menos un informe (para mostrar su botón).</summary>
    Public Shared Function PuedeAlgunInforme() As Boolean
        If Sesion.EsAdministrador Then Return True
        ' Only ids in the Informes catalog count, so "inf:VerCostos" alone does not make the
        ' reports button visible.
        For i As Integer = 0 To Informes.GetLength(0) - 1
            If PuedeInforme(Informes(i, 0)) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Conjunto de claves denegadas para el rol dado (para la pantalla de configuración).</summary>
    Public Shared Function DenegadosDeRol(rol As String) As HashSet(Of String)
        Return ClavesDeRol(rol, "0")
    End Function

    ''' <summary>Conjunto de claves explícitamente permitidas para el rol dado.</summary>
    Public Shared Function PermitidosDeRol(rol As String) As HashSet(Of String)
        Return ClavesDeRol(rol, "1")
    End Function

    Private Shared Function ClavesDeRol(rol As String, permitido As String) As HashSet(Of String)
        Dim lista As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim dt = BaseDatos.ObtenerTabla(
                "SELECT Clave FROM PermisosRol WHERE LOWER(LTRIM(RTRIM(Rol)))=LOWER(@Rol) AND Permitido=" & permitido,
                BaseDatos.Param("@Rol", If(rol, "").Trim()))
            For Each r As DataRow In dt.Rows
                Dim clave As String = Convert.ToString(r("Clave"))
                If Not String.IsNullOrWhiteSpace(clave) Then lista.Add(clave.Trim())
            Next
        Catch
        End Try
        Return lista
    End Function

    ''' <summary>Guarda las denegaciones que configuró el Administrador para un rol.</summary>
    Public Shared Sub GuardarRol(rol As String, denegados As IEnumerable(Of String))
        ' Every row for the role is deleted before inserting, so this overload also wipes the
        ' role's explicit allows, including all report permissions.
        GuardarRol(rol, denegados, New List(Of String)())
    End Sub

    ''' <summary>Guarda las excepciones (explícitas) que configuró el Administrador.</summary>
    Public Shared Sub GuardarRol(rol As String, denegados As IEnumerable(Of String), permitidos As IEnumerable(Of String))
        rol = If(rol, "").Trim()
        ' Deleting and reinserting replaces the role's full configuration. A key passed in both
        ' lists is stored twice, and Cargar then puts it in both sets.
        BaseDatos.EjecutarSQL("DELETE FROM PermisosRol WHERE LOWER(LTRIM(RTRIM(Rol)))=LOWER(@Rol)", BaseDatos.Param("@Rol", rol))
        For Each c In denegados
            If String.IsNullOrWhiteSpace(c) Then Continue For
            BaseDatos.EjecutarSQL("INSERT INTO PermisosRol (Rol, Clave, Permitido) VALUES (@Rol, @Clave, 0)",
                                  BaseDatos.Param("@Rol", rol), BaseDatos.Param("@Clave", c.Trim()))
        Next
        If permitidos IsNot Nothing Then
            For Each c In permitidos
                If String.IsNullOrWhiteSpace(c) Then Continue For
                BaseDatos.EjecutarSQL("INSERT INTO PermisosRol (Rol, Clave, Permitido) VALUES (@Rol, @Clave, 1)",
                                      BaseDatos.Param("@Rol", rol), BaseDatos.Param("@Clave", c.Trim()))
            Next
        End If
        ' Reloads when the saved role is the one in session, so the changes apply without logging
        ' in again.
        If String.Equals(rol, _rol, StringComparison.OrdinalIgnoreCase) Then Cargar(rol)
    End Sub

End Class
