' Modal para mover stock de un producto a otro (ej. bolsa de alimento
' abierta), dentro de la misma sucursal, dejando registro en
' MovimientosStock con el motivo.
Public Class frmMoverStock
    Inherits Form

    ''' <summary>
    ''' Master list of active products, loaded once by CargarDatos; both product combos are refilled
    ''' from it on every category change, so it is never changed after loading.
    ''' </summary>
    Private ReadOnly _productos As New List(Of ProdItem)
    Private cboSucursal As ComboBox
    Private cboRubroOrigen As ComboBox
    Private cboOrigen As ComboBox
    Private cboRubroDestino As ComboBox
    Private cboDestino As ComboBox
    Private numCantidad As NumericUpDown
    Private txtMotivo As TextBox

    Private ReadOnly cAzulOsc As Color = Color.FromArgb(8, 37, 67)
    Private ReadOnly cSec As Color = Color.FromArgb(100, 116, 139)

    Public Sub New()
        Text = "Mover stock entre productos"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(560, 470)
        BackColor = Color.White
        Font = New Font("Segoe UI", 9.5F)

        ' If the executable's icon cannot be read, the form keeps its default icon and still
        ' opens.
        Try
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try

        ' Construir must run first, because CargarDatos fills the combos it creates.
        Construir()
        CargarDatos()
    End Sub

    Private Sub Construir()
        Dim encabezado As New Panel With {.Dock = DockStyle.Top, .Height = 50, .BackColor = cAzulOsc}
        encabezado.Controls.Add(New Label With {.Text = "Mover stock entre productos", .Dock = DockStyle.Fill,
                                                .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 13, FontStyle.Bold),
                                                .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(16, 0, 0, 0)})

        Dim cuerpo As New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White, .Padding = New Padding(18, 12, 18, 12)}

        cuerpo.Controls.Add(Etiqueta("Sucursal:", 18))
        cboSucursal = Combo(150, 14) : cuerpo.Controls.Add(cboSucursal)

        cuerpo.Controls.Add(Etiqueta("Rubro origen:", 60))
        ' Changing either category repopulates only its own product combo, so origin and
        ' destination can be filtered independently.
        cboRubroOrigen = Combo(150, 56) : AddHandler cboRubroOrigen.SelectedIndexChanged, Sub() FiltrarProductos(cboRubroOrigen, cboOrigen)
        cuerpo.Controls.Add(cboRubroOrigen)
        cuerpo.Controls.Add(Etiqueta("Producto origen:", 102))
        cboOrigen = Combo(150, 98) : cuerpo.Controls.Add(cboOrigen)
        cuerpo.Controls.Add(Etiqueta("Rubro destino:", 144))
        cboRubroDestino = Combo(150, 140) : AddHandler cboRubroDestino.SelectedIndexChanged, Sub() FiltrarProductos(cboRubroDestino, cboDestino)
        cuerpo.Controls.Add(cboRubroDestino)
        cuerpo.Controls.Add(Etiqueta("Producto destino:", 186))
        cboDestino = Combo(150, 182) : cuerpo.Controls.Add(cboDestino)

        cuerpo.Controls.Add(Etiqueta("Cantidad:", 228))
        ' Whole units only, from 1 to 1,000,000; Mover converts the decimal Value with CInt.
        numCantidad = New NumericUpDown With {.Location = New Point(150, 224), .Width = 120,
                                              .Minimum = 1, .Maximum = 1000000, .Value = 1,
                                              .Font = New Font("Segoe UI", 10)}
        cuerpo.Controls.Add(numCantidad)

        cuerpo.Controls.Add(Etiqueta("Motivo:", 270))
        txtMotivo = New TextBox With {.Location = New Point(150, 266), .Width = 360, .Font = New Font("Segoe UI", 10)}
        cuerpo.Controls.Add(txtMotivo)

        Dim barra As New Panel With {.Dock = DockStyle.Bottom, .Height = 56, .BackColor = Color.FromArgb(245, 248, 250), .Padding = New Padding(18, 11, 18, 11)}
        Dim btnOk As New Button With {.Text = "Mover stock", .Dock = DockStyle.Right, .Width = 150,
                                      .BackColor = Color.FromArgb(0, 140, 190), .ForeColor = Color.White,
                                      .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 10)}
        btnOk.FlatAppearance.BorderSize = 0
        AddHandler btnOk.Click, AddressOf Mover
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Dock = DockStyle.Right, .Width = 110,
                                            .BackColor = Color.White, .ForeColor = cSec, .FlatStyle = FlatStyle.Flat,
                                            .Margin = New Padding(0, 0, 8, 0)}
        btnCancelar.FlatAppearance.BorderColor = Color.FromArgb(210, 218, 228)
        AddHandler btnCancelar.Click, Sub() Close()
        barra.Controls.Add(btnOk)
        ' The narrow empty panel docked between the two right-docked buttons keeps a gap of 8
        ' pixels between them.
        barra.Controls.Add(New Panel With {.Dock = DockStyle.Right, .Width = 8})
        barra.Controls.Add(btnCancelar)

        ' The Fill panel is added before the Top and Bottom panels so that docking gives the
        ' header and button bar their edges first, and the body takes only the space that is left.
        Controls.Add(cuerpo)
        Controls.Add(barra)
        Controls.Add(encabezado)
    End Sub

    ''' <summary>
    ''' Every selector is a fixed drop-down list, so the user can only choose loaded values and
    ''' never type free text.
    ''' </summary>
    Private Function Combo(x As Integer, y As Integer) As ComboBox
        Return New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(x, y),
                                  .Width = 360, .Font = New Font("Segoe UI", 10)}
    End Function

    Private Function Etiqueta(texto As String, y As Integer) As Label
        Return New Label With {.Text = texto, .Location = New Point(0, y), .AutoSize = True,
                               .ForeColor = Color.FromArgb(20, 45, 75), .Font = New Font("Segoe UI Semibold", 9.5F)}
    End Function

    ''' <summary>
    ''' Loads branches, products and categories from the database; it is called only from the
    ''' constructor, so stock figures shown in the list are a snapshot taken when the dialog opens.
    ''' </summary>
    Private Sub CargarDatos()
        ' sucursales
        Dim sucursales = BaseDatos.ObtenerTabla("SELECT Id, Nombre FROM Sucursales WHERE Activa=1 ORDER BY Nombre")
        cboSucursal.DisplayMember = "Nombre"
        cboSucursal.ValueMember = "Id"
        cboSucursal.DataSource = sucursales
        ' With no active branches nothing is selected, and Mover then stops at its branch check.
        If sucursales.Rows.Count > 0 Then cboSucursal.SelectedIndex = 0

        ' productos con dato de rubro
        _productos.Clear()
        ' Products with no category are grouped under 'Sin rubro', and a null global stock shows
        ' as 0, so every product gets a category and a number.
        Dim dt = BaseDatos.ObtenerTabla(
            "SELECT p.Id, p.Descripcion, ISNULL(p.StockActual,0) AS StockActual, ISNULL(c.Nombre,'Sin rubro') AS Rubro " &
            "FROM Productos p LEFT JOIN Categorias c ON c.Id=p.CategoriaId WHERE p.Activo=1 ORDER BY p.Descripcion")
        ' Each display text embeds the stock at load time, for example 'Alimento 15kg   (stock:
        ' 12)'.
        For Each r As DataRow In dt.Rows
            _productos.Add(New ProdItem With {
                .Id = Convert.ToInt32(r("Id")),
                .Rubro = Convert.ToString(r("Rubro")),
                .Texto = Convert.ToString(r("Descripcion")) & "   (stock: " & Convert.ToString(r("StockActual")) & ")"})
        Next

        ' lista de rubros para los combos
        Dim rubros As New List(Of String) From {"(Todos los rubros)"}
        For Each ru In _productos.Select(Function(p) p.Rubro).Distinct().OrderBy(Function(x) x)
            rubros.Add(ru)
        Next
        ' Both category combos get the same list, so index 0 means 'all categories' in either one.
        cboRubroOrigen.Items.Clear() : cboRubroDestino.Items.Clear()
        For Each ru In rubros
            cboRubroOrigen.Items.Add(ru) : cboRubroDestino.Items.Add(ru)
        Next
        cboRubroOrigen.SelectedIndex = 0
        cboRubroDestino.SelectedIndex = 0

        ' Fills both product combos for the initial 'all categories' selection.
        FiltrarProductos(cboRubroOrigen, cboOrigen)
        FiltrarProductos(cboRubroDestino, cboDestino)
    End Sub

    ''' <summary>
    ''' Rebuilds one product combo from _productos for whatever is selected in the given category
    ''' combo, then selects the first match.
    ''' </summary>
    Private Sub FiltrarProductos(cboRubro As ComboBox, cboProd As ComboBox)
        Dim rubro = Convert.ToString(cboRubro.SelectedItem)
        cboProd.Items.Clear()
        For Each p In _productos
            ' Index 0, the 'all' entry, or no selection (-1) lets every product through; otherwise
            ' names must match exactly.
            If cboRubro.SelectedIndex <= 0 OrElse p.Rubro = rubro Then
                ' Adds a fresh copy rather than the master item; Mover compares products by Id,
                ' not by reference.
                cboProd.Items.Add(New ProdItem With {.Id = p.Id, .Texto = p.Texto, .Rubro = p.Rubro})
            End If
        Next
        ' If no product matches, the combo stays empty and Mover asks the user to choose products.
        If cboProd.Items.Count > 0 Then cboProd.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Validates branch, both products and quantity, makes sure both products have a stock row for
    ''' the branch, then writes the exit and the entry in a single transaction.
    ''' </summary>
    Private Sub Mover(ByVal sender As Object, ByVal e As EventArgs)
        If cboSucursal.SelectedValue Is Nothing OrElse cboSucursal.SelectedValue Is DBNull.Value Then
            MessageBox.Show("Seleccioná una sucursal.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim origen = TryCast(cboOrigen.SelectedItem, ProdItem)
        Dim destino = TryCast(cboDestino.SelectedItem, ProdItem)
        If origen Is Nothing OrElse destino Is Nothing Then
            MessageBox.Show("Seleccioná el producto origen y destino.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Comparing by Id matters because the two combos hold separate copies of the same product.
        If origen.Id = destino.Id Then
            MessageBox.Show("El producto origen y destino no pueden ser el mismo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim cantidad As Integer = CInt(numCantidad.Value)
        If cantidad <= 0 Then Return

        ' Kept as the bound Object from the branch table's Id column and passed unchanged as the
        ' @S parameter.
        Dim sucursalId = cboSucursal.SelectedValue
        Dim motivo As String = txtMotivo.Text.Trim()

        Try
            ' la sucursal puede no tener aún fila propia (caso de producto
            ' cargado sin stock): se garantiza la fila antes de operar
            AsegurarFila(origen.Id, sucursalId)
            AsegurarFila(destino.Id, sucursalId)

            ' The origin's exit and the destination's entry are written together or not at all.
            BaseDatos.EnTransaccion(Sub(conn, tx)
                ' salida del producto origen
                BaseDatos.EjecutarSQLTx(conn, tx,
                    "INSERT INTO MovimientosStock (ProductoId,SucursalId,Tipo,Cantidad,StockAnterior,StockNuevo,Motivo,UsuarioId) " &
                    "SELECT @P,@S,'Salida',@C,StockActual,StockActual-@C,@M,@U FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S",
                    BaseDatos.Param("@P", origen.Id), BaseDatos.Param("@S", sucursalId),
                    BaseDatos.Param("@C", cantidad), BaseDatos.Param("@M", If(motivo = "", "Movimiento a otro producto", motivo & " (mov.)")),
                    BaseDatos.Param("@U", Sesion.UsuarioId))
                ' The movement is recorded before this update so that StockAnterior captures the
                ' value before the change: with StockActual 12 and a quantity of 5 it logs 12 and
                ' 7, then the row becomes 7. If no branch row exists, the INSERT ... SELECT
                ' inserts nothing.
                BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE ProductoStockSucursal SET StockActual=StockActual-@C WHERE ProductoId=@P AND SucursalId=@S",
                    BaseDatos.Param("@C", cantidad), BaseDatos.Param("@P", origen.Id), BaseDatos.Param("@S", sucursalId))
                ' Recomputes the product's global stock as the sum over all branches, for example
                ' branch rows of 7 and 20 give 27; ISNULL keeps the old value only when the
                ' product has no branch rows at all.
                BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE Productos SET StockActual=ISNULL((SELECT SUM(StockActual) FROM ProductoStockSucursal WHERE ProductoId=@P), StockActual) WHERE Id=@P",
                    BaseDatos.Param("@P", origen.Id))

                ' entrada del producto destino
                BaseDatos.EjecutarSQLTx(conn, tx,
                    "INSERT INTO MovimientosStock (ProductoId,SucursalId,Tipo,Cantidad,StockAnterior,StockNuevo,Motivo,UsuarioId) " &
                    "SELECT @P,@S,'Entrada',@C,StockActual,StockActual+@C,@M,@U FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S",
                    BaseDatos.Param("@P", destino.Id), BaseDatos.Param("@S", sucursalId),
                    BaseDatos.Param("@C", cantidad), BaseDatos.Param("@M", If(motivo = "", "Movimiento desde otro producto", motivo & " (mov.)")),
                    BaseDatos.Param("@U", Sesion.UsuarioId))
                ' Mirrors the origin steps with addition: for example a destination at 3 receiving
                ' 5 is logged as 3 to 8 before the row is raised.
                BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE ProductoStockSucursal SET StockActual=StockActual+@C WHERE ProductoId=@P AND SucursalId=@S",
                    BaseDatos.Param("@C", cantidad), BaseDatos.Param("@P", destino.Id), BaseDatos.Param("@S", sucursalId))
                ' The destination's global total is re-summed the same way, so both products'
                ' totals match their branch rows when the transaction commits.
                BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE Productos SET StockActual=ISNULL((SELECT SUM(StockActual) FROM ProductoStockSucursal WHERE ProductoId=@P), StockActual) WHERE Id=@P",
                    BaseDatos.Param("@P", destino.Id))
            End Sub)

            ' Reached only when the transaction call returns without throwing; any database error
            ' falls to the Catch and shows its message instead.
            MessageBox.Show("Stock movido correctamente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' For a dialog opened with ShowDialog, setting DialogResult closes it and reports OK
            ' to the caller.
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MessageBox.Show("No se pudo mover el stock: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Si el producto no tiene aún una fila en ProductoStockSucursal para la
    ' sucursal (caso de productos cargados sin stock), se crea con el mismo
    ' umbral global del producto.
    Private Sub AsegurarFila(productoId As Integer, sucursalId As Object)
        ' Only creates the row when it is missing, seeding it with the part of the product's global
        ' StockActual not already held by other branches, and its thresholds; existing branch rows
        ' are left untouched. If no product has that Id, nothing is inserted.
        BaseDatos.EjecutarSQL(
            "IF NOT EXISTS (SELECT 1 FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S) " &
            "INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico) " &
            "SELECT Id,@S,StockActual-ISNULL((SELECT SUM(StockActual) FROM ProductoStockSucursal WHERE ProductoId=@P),0),StockMinimo,StockCritico FROM Productos WHERE Id=@P",
            BaseDatos.Param("@P", productoId), BaseDatos.Param("@S", sucursalId))
    End Sub

    ''' <summary>
    ''' Display item for the product combos; they have no DisplayMember, so the shown text comes
    ''' from ToString.
    ''' </summary>
    Private Class ProdItem
        Public Property Id As Integer
        Public Property Texto As String
        Public Property Rubro As String
        ''' <summary>
        ''' Returns the prepared text, which already includes the stock snapshot.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class
End Class
