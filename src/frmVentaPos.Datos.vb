Imports System.Data.SQLite

Partial Public Class frmVentaPos
    Inherits Form

#Region " - DATOS DE RECIBO - "

    Private Sub CargarDatos()
        Try
            Dim idVarios As Object = BaseDatos.ObtenerValor(
                "SELECT TOP 1 Id FROM Productos WHERE Codigo='VARIOS'")
            ' Both Ids stay 0 when the code is missing or the query fails.
            If idVarios IsNot Nothing AndAlso idVarios IsNot DBNull.Value Then _prodVariosId = Convert.ToInt32(idVarios)
            Dim idBano As Object = BaseDatos.ObtenerValor(
                "SELECT TOP 1 Id FROM Productos WHERE Codigo='BANOPELU'")
            If idBano IsNot Nothing AndAlso idBano IsNot DBNull.Value Then _prodBanoId = Convert.ToInt32(idBano)
        Catch : End Try

        ' ── Cargar sucursales ─────────────────────────────────────────────────
        Dim dtSuc = BaseDatos.ObtenerTabla(
            "SELECT Id, Nombre FROM Sucursales WHERE Activa=1 ORDER BY Nombre")
        cboSucursal.DisplayMember = "Nombre"
        cboSucursal.ValueMember   = "Id"
        cboSucursal.DataSource    = dtSuc
        If dtSuc.Rows.Count > 0 Then cboSucursal.SelectedIndex = 0
        ' The handler is attached after DataSource and SelectedIndex are set, so the initial
        ' binding does not trigger CargarProductosSucursal().
        AddHandler cboSucursal.SelectedIndexChanged, Sub() CargarProductosSucursal()

        ' ── Cargar clientes para autocompletado ───────────────────────────────
        _clientesLookup.Clear()
        Dim acC As New AutoCompleteStringCollection()
        Try
            Dim dtC = BaseDatos.ObtenerTabla(
                "SELECT Id, Apellido + ', ' + Nombre AS Texto " & _
                "FROM Clientes WHERE Activo=1 ORDER BY Apellido, Nombre")
            For Each rw As DataRow In dtC.Rows
                Dim txt = Convert.ToString(rw("Texto")).Trim()
                ' Blank names are skipped. For duplicate "Apellido, Nombre" texts only the first
                ' Id in sort order is kept, and the duplicate never reaches autocomplete.
                If txt <> "" AndAlso Not _clientesLookup.ContainsKey(txt) Then
                    _clientesLookup(txt) = Convert.ToInt32(rw("Id"))
                    acC.Add(txt)
                End If
            Next
        Catch : End Try
        txtCliente.AutoCompleteCustomSource = acC

        ' ── Leer formas de pago desde la tabla FormasPago ────────────────────
        _formasPago.Clear()
        Try
            Dim dtFP = BaseDatos.ObtenerTabla(
                "SELECT Nombre, " & _
                "CASE WHEN TieneCosto=1 THEN Porcentaje ELSE 0 END AS Porcentaje, " & _
                "CASE WHEN TieneCosto=1 THEN MontoFijo ELSE 0 END AS MontoFijo " & _
                "FROM FormasPago WHERE Activo=1 ORDER BY Nombre")
            For Each rw As DataRow In dtFP.Rows
                _formasPago.Add(New FormaPagoPos() With {
                    .Nombre     = Convert.ToString(rw("Nombre")),
                    .Porcentaje = ValD(rw("Porcentaje")),
                    .MontoFijo  = ValD(rw("MontoFijo"))})
            Next
        Catch : End Try
        ' This fallback also runs when the query fails before any row is added. If it fails
        ' midway, the rows already read are kept and no fallback is added.
        If _formasPago.Count = 0 Then
            ' Fallback si la tabla está vacía
            For Each n In {"Efectivo", "Tarjeta", "Transferencia", "Débito",
                           "QR", "Cuenta corriente"}
                _formasPago.Add(New FormaPagoPos() With {
                    .Nombre = n, .Porcentaje = 0D, .MontoFijo = 0D})
            Next
        End If
        ConstruirBotonesFormaPago()

        CargarProductosSucursal()
    End Sub

    ''' <summary>Sucursal "Casa Central" (pool de stock compartido de la clínica).
    ''' Si no existe, se usa la primera sucursal activa.</summary>
    Private Function SucursalStockPool() As Integer
        ' A value of 0 means the pool has not been resolved, so the lookup repeats on each call
        ' until a branch is found.
        If _sucStockPoolId > 0 Then Return _sucStockPoolId
        Try
            ' 1) La sucursal llamada "Casa Central" (la oficina compartida).
            Dim idCasaCentral = BaseDatos.ObtenerValor(
                "SELECT TOP 1 Id FROM Sucursales WHERE Activa=1 AND LOWER(Nombre) LIKE '%casa central%' ORDER BY Id")
            If idCasaCentral IsNot Nothing AndAlso Not IsDBNull(idCasaCentral) Then _sucStockPoolId = Convert.ToInt32(idCasaCentral)
        Catch
        End Try
        If _sucStockPoolId <= 0 Then
            Try
                ' 2) Si no existe ninguna Casa Central, la primera sucursal activa.
                Dim idPrimera = BaseDatos.ObtenerValor(
                    "SELECT TOP 1 Id FROM Sucursales WHERE Activa=1 ORDER BY Id")
                If idPrimera IsNot Nothing AndAlso Not IsDBNull(idPrimera) Then _sucStockPoolId = Convert.ToInt32(idPrimera)
            Catch
            End Try
        End If
        Return _sucStockPoolId
    End Function


    Private Sub CargarProductosSucursal()
        _productos.Clear()

        ' ── Productos: FILTRADOS por la sucursal activa ───────────────────────
        Dim sucId As Object = If(cboSucursal Is Nothing, Nothing, cboSucursal.SelectedValue)
        If sucId IsNot Nothing AndAlso Not IsDBNull(sucId) Then
            ' The INNER JOIN leaves out products with no ProductoStockSucursal row for this
            ' branch. A branch price of 0 or less falls back to PrecioEfectivo. With the formula
            ' applied, cost 100 and 25% give 125.00. A null AplicarFormula counts as 1.
            Dim dtP = BaseDatos.ObtenerTabla(
                "SELECT p.Id, p.Descripcion, " &
                "CASE WHEN pss.PrecioVenta > 0 THEN pss.PrecioVenta ELSE p.PrecioEfectivo END AS Precio, " &
                "ROUND(CASE WHEN ISNULL(p.AplicarFormula,1)=1 THEN p.Costo*(1+ISNULL(pr.ResultadoFormulaPorcentaje,0)/100.0) ELSE p.Costo END,2) AS Costo, " &
                "ISNULL(pr.Nombre, 'Sin proveedor') AS Proveedor, " &
                "ISNULL(c.Nombre, 'Sin rubro') AS Rubro, " &
                "ISNULL(p.Favorito,0) AS Favorito, " &
                "ISNULL(p.CodigoJuguete,'') AS CodigoJuguete, " &
                "CASE WHEN p.Foto IS NULL THEN 0 ELSE 1 END AS TieneFoto, " &
                "CASE WHEN LOWER(ISNULL(p.Unidad,''))='kg' THEN 1 ELSE 0 END AS Granel, " &
                "ISNULL(p.StockActual,0) AS Stock " &
                "FROM Productos p " &
                "INNER JOIN ProductoStockSucursal pss ON pss.ProductoId = p.Id AND pss.SucursalId = @Suc " &
                "LEFT JOIN Proveedores pr ON pr.Id = p.ProveedorId " &
                "LEFT JOIN Categorias c ON c.Id = p.CategoriaId " &
                "WHERE p.Activo=1 " &
                "ORDER BY p.Descripcion",
            BaseDatos.Param("@Suc", sucId))
            For Each rw As DataRow In dtP.Rows
                Dim rubroP As String = Convert.ToString(rw("Rubro"))
                _productos.Add(New ProdPos With {
                    .Id               = Convert.ToInt32(rw("Id")),
                    .Descripcion      = Convert.ToString(rw("Descripcion")),
                    .Precio           = ValD(rw("Precio")),
                    .Costo            = ValD(rw("Costo")),
                    .EsServicio       = False,
                    .Grupo            = Convert.ToString(rw("Proveedor")),
                    .Rubro            = rubroP,
                    .Favorito         = Convert.ToInt32(rw("Favorito")) = 1,
                    .CodigoJuguete    = Convert.ToString(rw("CodigoJuguete")),
                    .EsJuguete        = (Not String.IsNullOrEmpty(rubroP)) AndAlso rubroP.ToLowerInvariant().Contains("juguete"),
                    .TieneFoto        = Convert.ToInt32(rw("TieneFoto")) = 1,
                    .EsGranel         = Convert.ToInt32(rw("Granel")) = 1,
                    .Stock            = If(IsDBNull(rw("Stock")), 0, Convert.ToInt32(rw("Stock")))})
            Next
        End If

        ' ID de la sucursal activa (para el precio de los servicios).
        Dim sid As Integer = -1
        ' sid stays -1 when no branch is selected. Services still load, the LEFT JOIN finds no
        ' branch price, and PrecioBase is used.
        If sucId IsNot Nothing AndAlso Not IsDBNull(sucId) Then Integer.TryParse(Convert.ToString(sucId), sid)

        ' ── Servicios (consultas / peluquería) con su RUBRO (tipo) + su
        '    COSTO y CONTROL DE STOCK.
        ' El PRECIO se toma del ajuste por sucursal (ServicioPrecioSucursal); si
        ' no hay ajuste para esta sucursal, cae al precio base del servicio.
        Dim dtS = BaseDatos.ObtenerTabla(
            "SELECT s.Id, s.Nombre, s.Tipo, " &
            "CASE WHEN ISNULL(sp.PrecioVenta,0) > 0 THEN sp.PrecioVenta ELSE s.PrecioBase END AS PrecioBase, " &
            "ISNULL(s.Costo,0) AS Costo, ISNULL(s.ControlaStock,0) AS CS, ISNULL(s.StockActual,0) AS St " &
            "FROM Servicios s " &
            "LEFT JOIN ServicioPrecioSucursal sp ON sp.ServicioId=s.Id AND sp.SucursalId=@SucS " &
            "WHERE s.Activo=1 ORDER BY s.Tipo, s.Nombre",
            BaseDatos.Param("@SucS", sid))
        For Each rw As DataRow In dtS.Rows
            _productos.Add(New ProdPos With {
                .Id               = Convert.ToInt32(rw("Id")),
                .Descripcion      = Convert.ToString(rw("Tipo")) & " - " & Convert.ToString(rw("Nombre")),
                .Precio           = ValD(rw("PrecioBase")),
                .Costo            = ValD(rw("Costo")),
                .EsServicio       = True,
                .Grupo            = "Servicios",
                .Rubro            = "Servicio",
                .ControlaStock    = (Not IsDBNull(rw("CS"))) AndAlso Convert.ToInt32(rw("CS")) <> 0,
                .Stock            = If(IsDBNull(rw("St")), 0, Convert.ToInt32(rw("St")))})
        Next

        ConstruirVocabulario() ' vocabulario completo → motor de sugerencias

        ConstruirGrupos()
        FiltrarLista(BuscadorPalabras.TextoBusqueda(txtBuscar))
        ' The fingerprint is taken after the reload, so ChequearCambios compares against exactly
        ' what is on screen.
        _fpDatos = FingerprintDatos()
        MostrarBotonActualizarNormal()
        MostrarFotoProducto()
    End Sub

    ' Vocabulario completo para el motor de sugerencias (descripción + grupo).
    Private Sub ConstruirVocabulario()
        If _acBuscar Is Nothing Then Return
        _acBuscar.CargarPalabras(_productos.Select(Function(p)
            ' Services add only their description, because their group is always "Servicios".
            Return p.Descripcion & " " & If(p.EsServicio, "", p.Grupo)
        End Function))
    End Sub

    ' ── Muestra la foto del producto seleccionado ───────────────────────────
    Private Sub MostrarFotoProducto()
        If picProducto Is Nothing Then Return
        Dim sel As ProdPos = TryCast(lstProductos.SelectedItem, ProdPos)
        ' Services never show a photo.
        If sel Is Nothing OrElse sel.EsServicio Then
            _ultFotoId = -1
            MostrarPlaceholderFoto()
            Return
        End If
        ' No repetir la carga con el mismo producto.
        If sel.Id = _ultFotoId Then Return
        _ultFotoId = sel.Id
        If Not sel.TieneFoto Then
            MostrarPlaceholderFoto()
            Return
        End If
        ' Sólo se carga UNA foto, no toda la tabla.
        Try
            Dim o As Object = BaseDatos.ObtenerValor(
                "SELECT Foto FROM Productos WHERE Id=@Id",
                BaseDatos.Param("@Id", sel.Id))
            If o IsNot Nothing AndAlso Not IsDBNull(o) Then
                Dim bytes As Byte() = DirectCast(o, Byte())
                If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
                    Using ms As New System.IO.MemoryStream(bytes)
                        Using img As Image = Image.FromStream(ms)
                            ' The previous image is disposed before it is replaced so its GDI+
                            ' handle is released.
                            If picProducto.Image IsNot Nothing Then picProducto.Image.Dispose()
                            ' The stream is disposed when the Using ends, and an Image loaded from
                            ' a stream needs that stream for its whole lifetime, so a standalone
                            ' Bitmap copy is kept instead.
                            picProducto.Image = New Bitmap(img)
                        End Using
                    End Using
                    Return
                End If
            End If
        Catch
        End Try
        MostrarPlaceholderFoto()
    End Sub

    ' ── Dibuja un placeholder cuando no hay foto ─────────────────────────────
    Private Sub MostrarPlaceholderFoto()
        If picProducto Is Nothing Then Return
        ' A Bitmap cannot have zero width or height, which a collapsed control would give.
        Dim w As Integer = Math.Max(1, picProducto.Width)
        Dim h As Integer = Math.Max(1, picProducto.Height)
        Dim bmp As New Bitmap(w, h)
        Using gr As Graphics = Graphics.FromImage(bmp)
            gr.Clear(Color.FromArgb(245, 247, 250))
            Using fSin As New Font("Segoe UI", 8, FontStyle.Italic)
                Dim sf As New StringFormat() With {.Alignment = StringAlignment.Center,
                                                   .LineAlignment = StringAlignment.Center}
                gr.DrawString("Sin foto", fSin, Brushes.Gray, New RectangleF(0, 0, w, h), sf)
            End Using
        End Using
        ' The picture box keeps bmp until the next replacement disposes it.
        If picProducto.Image IsNot Nothing Then picProducto.Image.Dispose()
        picProducto.Image = bmp
    End Sub

    ' ── Devoluciones ─────────────────────────────────────────────────────────
    Private Sub AbrirDevolucion()
        ' The dialog gets True when no client is selected. The list reloads after it closes,
        ' whatever the dialog's result.
        Using f As New frmDevolucion(Not _clienteIdSel.HasValue)
            f.ShowDialog(Me)
        End Using
        CargarProductosSucursal()
    End Sub

#End Region

    ' ── ACTUALIZACIÓN ─────────────────────────────────
    ' Recarga los datos desde la base.
    Private Sub ActualizarDesdeBase()
        CargarProductosSucursal()   ' refresca datos y re-calcula la huella
    End Sub

    ' Devuelve el botón de actualizar a su estado normal.
    Private Sub MostrarBotonActualizarNormal()
        If btnActualizar Is Nothing Then Return
        btnActualizar.Text = "🔄  Actualizar"
        btnActualizar.BackColor = cSec
    End Sub

    ' Revisa si hay cambios nuevos en la base respecto de la última recarga.
    ' Hay cambios sólo si la huella actual difiere de la guardada.
    ' Si el usuario está buscando, se avisa en el botón; si no, se recarga sola.
    Private Sub ChequearCambios()
        Try
            Dim act As String = FingerprintDatos()
            ' An empty fingerprint means there is no branch, the query failed, or nothing has
            ' loaded yet. Comparing it would report a change that never happened, so the check is
            ' skipped.
            If act = "" OrElse _fpDatos = "" Then Return
            If act = _fpDatos Then Return               ' sin cambios
            ' Hay cambios: se indica a la espera de que se puedan aplicar.
            If (txtBuscar IsNot Nothing AndAlso txtBuscar.Focused) OrElse
               (cboGrupo IsNot Nothing AndAlso cboGrupo.DroppedDown) Then
                btnActualizar.Text = "🔄  Actualizar (hay cambios)"   ' el usuario está buscando
                btnActualizar.BackColor = Color.FromArgb(217, 119, 6)
            Else
                ' The reload also restores the button to its normal state.
                ActualizarDesdeBase()                   ' puede recargar → se aplica sola
            End If
        Catch
        End Try
    End Sub
    ' Huella barata del estado: conteos + última modificación de stock de la sucursal.
    Private Function FingerprintDatos() As String
        Dim sucId As Object = If(cboSucursal Is Nothing, Nothing, cboSucursal.SelectedValue)
        ' With no branch selected, "" is returned, so change checks are skipped.
        If sucId Is Nothing OrElse IsDBNull(sucId) Then Return ""
        Try
            Dim dt = BaseDatos.ObtenerTabla(
                "SELECT (SELECT COUNT(*) FROM Productos WHERE Activo=1) AS P, " &
                "(SELECT COUNT(*) FROM ProductoStockSucursal WHERE SucursalId=@S) AS S, " &
                "(SELECT MAX(FechaActualizacion) FROM ProductoStockSucursal WHERE SucursalId=@S) AS M",
                BaseDatos.Param("@S", sucId))
            If dt.Rows.Count = 0 Then Return ""
            ' For example, 120 active products and 85 stock rows give "120|85|" followed by the
            ' latest update text. An edit that changes none of these three values goes unnoticed.
            Return Convert.ToString(dt.Rows(0)("P")) & "|" & Convert.ToString(dt.Rows(0)("S")) & "|" & Convert.ToString(dt.Rows(0)("M"))
        Catch
            Return ""
        End Try
    End Function

    Private Sub FiltrarLista(filtro As String)
        lstProductos.BeginUpdate()
        Try
            lstProductos.Items.Clear()
            ' Filtro por GRUPO (proveedor) y coincidencia por descripción.
            Dim q = _productos.AsEnumerable()
            ' "Juguetes" is checked first and selects by rubro, not by Grupo.
            If _grupoActivo = "Juguetes" Then
                ' "Juguetes" no es un proveedor: agrupa los productos cuyo
                ' rubro contiene "juguete".
                q = q.Where(Function(p) p.EsJuguete)
            ElseIf _grupoActivo <> "Todos" Then
                q = q.Where(Function(p) p.Grupo = _grupoActivo)
            End If
            If Not String.IsNullOrWhiteSpace(filtro) Then
                Dim f = filtro.Trim()
                ' Sorting by MejorScore happens only while searching. Otherwise products keep
                ' query order, followed by services by type and name.
                q = q.Where(Function(p) CoincideBusqueda(p, f)) _
                     .OrderBy(Function(p) BuscadorPalabras.MejorScore(p.Descripcion, f))
            End If
            ' A single AddRange inside BeginUpdate avoids repainting for each item.
            Dim arr As Object() = q.Cast(Of Object)().ToArray()
            lstProductos.Items.AddRange(arr)
        Finally
            lstProductos.EndUpdate()
        End Try
    End Sub

    ' Un producto coincide si el texto buscado coincide con su descripción, su GRUPO o su código de juguete.
    Private Function CoincideBusqueda(p As ProdPos, f As String) As Boolean
        Return BuscadorPalabras.Coincide(p.Descripcion, f) OrElse
               BuscadorPalabras.Coincide(p.Grupo, f) OrElse
               BuscadorPalabras.Coincide(p.CodigoJuguete, f)
    End Function

    ' Construye los grupos según los proveedores que realmente tienen
    ' productos activos en la sucursal seleccionada.
    Private Sub ConstruirGrupos()
        Dim grupos As New List(Of String) From {"Todos"}
        If _productos.Any(Function(p) p.EsJuguete) Then grupos.Add("Juguetes")
        For Each g In _productos.Where(Function(p) Not p.EsServicio) _
                                .Select(Function(p) p.Grupo).Distinct().OrderBy(Function(g0) g0)
            grupos.Add(g)
        Next
        If _productos.Any(Function(p) p.EsServicio) Then grupos.Add("Servicios")
        If Not grupos.Contains(_grupoActivo) Then _grupoActivo = "Todos"

        ' Repuebla el combo de grupos; _cargandoGrupos evita que SelectedIndexChanged actúe.
        _cargandoGrupos = True
        cboGrupo.BeginUpdate()
        cboGrupo.Items.Clear()
        For Each g In grupos
            cboGrupo.Items.Add(g)
        Next
        cboGrupo.EndUpdate()
        ' This runs while _cargandoGrupos is still True, so SeleccionarGrupo ignores the resulting
        ' selection change.
        cboGrupo.SelectedItem = _grupoActivo
        _cargandoGrupos = False
        MostrarItemsGrupo()
    End Sub

    ' Selecciona un grupo/categoría y actualiza la lista.
    Private Sub SeleccionarGrupo(grupo As String)
        ' Ignores changes raised while the combo is being repopulated, and names that are not a
        ' current group.
        If _cargandoGrupos OrElse cboGrupo Is Nothing OrElse String.IsNullOrEmpty(grupo) Then Return
        If cboGrupo.Items.Contains(grupo) Then
            _grupoActivo = grupo
            _grupoPorBusqueda = False
            MostrarItemsGrupo()
            FiltrarLista(BuscadorPalabras.TextoBusqueda(txtBuscar))
        End If
    End Sub

End Class
