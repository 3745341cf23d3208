' Groups the form logic for price maintenance: a generic add, edit and delete dialog for table
' records, the service-type options, and two routines that rebuild product sale prices from
' supplier formulas and per-branch percentages. Both price routines follow one path. The invoice
' cost becomes "Costo Bien" through the supplier's formula in CalculadoraFormulaProveedor, or
' through the supplier percentage when the formula is blank or fails. Each branch price is then
' Costo Bien × (1 + branch % / 100); without a branch % it is the stored branch price or the
' product's cash price. EjecutarEdicion can hand off to the per-supplier recalculation after
' saving, and all data access goes through the BaseDatos helpers.
Option Explicit On
Imports System.Data.SQLite
Imports System.Text

Partial Public Class frmPrincipal
    Inherits Form

    ' ── Tipos de servicio ───────

    Private Function ColumnasSucursalesServiciosSql() As String
        ' Each active branch adds one fragment that starts with ", ", so the result can be
        ' appended straight after the fixed columns of a SELECT over services aliased as s; with
        ' no branches the result is an empty string.
        Dim sb As New StringBuilder()
        Try
            Dim dt As DataTable = BaseDatos.ObtenerTabla(
                "SELECT Id, Nombre FROM Sucursales WHERE Activa=1 ORDER BY Id")
            For Each r As DataRow In dt.Rows
                Dim sid As Integer = Convert.ToInt32(r("Id"))
                ' Brackets are stripped so the name cannot close the [..] quoted alias early; a
                ' name that is blank after trimming produces no column.
                Dim nombreCol As String = Convert.ToString(r("Nombre")).Replace("[", "").Replace("]", "").Trim()
                If nombreCol = "" Then Continue For
                ' Per branch, the branch's PrecioVenta is used unless it is missing or 0, in which
                ' case the service's PrecioBase (or 0) is used. Example: branch Id 3 named
                ' "Centro" yields "...SucursalId=3),0), ISNULL(s.PrecioBase,0)) AS DECIMAL(18,2))
                ' AS [Centro]".
                sb.Append(", CAST(ISNULL(NULLIF((SELECT sp.PrecioVenta FROM ServicioPrecioSucursal sp " &
                    "WHERE sp.ServicioId=s.Id AND sp.SucursalId=" & sid.ToString() & "),0), " &
                    "ISNULL(s.PrecioBase,0)) AS DECIMAL(18,2)) AS [" & nombreCol & "]")
            Next
        Catch
        End Try
        ' Any error while reading branches is swallowed, so the caller gets whatever fragments
        ' were built before the failure.
        Return sb.ToString()
    End Function

    Private Sub EditarTipoServicio(id As Integer?)
        ' Nombre is marked required and Activo is an optional checkbox; the CSV passed below must
        ' name the same fields, because EjecutarEdicion reads each listed column back from the
        ' dialog.
        Dim campos As New List(Of CampoFormulario) From {
            New CampoFormulario("Nombre", "Nombre", TipoCampo.Texto, True),
            New CampoFormulario("Activo", "Activo", TipoCampo.Check, False)
        }
        ' Passing Nothing as id opens a blank "Nuevo" form that inserts; a value opens "Editar"
        ' and updates that row. Deletion is not offered because permiteEliminar keeps its default.
        EjecutarEdicion("Tipo de servicio", "TiposServicio", id, campos, "Nombre,Activo")
    End Sub

    ' Opciones del combo de tipo de servicio.
    ' Lee la tabla TiposServicio; si está vacía o falla, usa la lista histórica.
    Private Function OpcionesTipoServicio() As List(Of String)
        Dim lista As New List(Of String)
        Try
            Dim dt = BaseDatos.ObtenerTabla("SELECT Nombre FROM TiposServicio WHERE Activo=1 ORDER BY Nombre")
            For Each r As DataRow In dt.Rows
                Dim n As String = Convert.ToString(r("Nombre"))
                ' Blank or whitespace-only names are skipped, so they neither appear in the combo
                ' nor prevent the fallback list.
                If Not String.IsNullOrWhiteSpace(n) Then lista.Add(n)
            Next
        Catch
        End Try
        ' The fixed list is used only when not a single usable name was read; one active row is
        ' enough to suppress it.
        If lista.Count = 0 Then
            lista.AddRange({"Baño", "Peluquería", "Consulta", "Vacunación", "Venta", "Otro"})
        End If
        Return lista
    End Function

    ''' <summary>
    ''' Shared add, edit and delete flow: load values, show frmEdicion, then write only the columns
    ''' named in columnasCsv to tabla as parameters. Extras seed the form when a key is absent and
    ''' are inserted as extra columns on new rows, but are not in the UPDATE SET list.
    ''' normalizarValores may rewrite the parameter dictionary in place and returns False to cancel
    ''' the save.
    ''' </summary>
    Private Sub EjecutarEdicion(titulo As String, tabla As String, id As Integer?, campos As List(Of CampoFormulario), columnasCsv As String, Optional extras As Dictionary(Of String, Object) = Nothing, Optional normalizarValores As Func(Of Dictionary(Of String, Object), Boolean) = Nothing, Optional valoresIniciales As Dictionary(Of String, Object) = Nothing, Optional permiteEliminar As Boolean = False, Optional mostrarAplicarFormula As Boolean = False)
        ' Editing reads the current row; a new record starts from each field's default.
        Dim valores As Dictionary(Of String, Object) = If(id.HasValue, CargarRegistro(tabla, id.Value), ValoresDefault(campos))
        ' Caller-supplied initial values take precedence over both the stored row and the
        ' defaults.
        If valoresIniciales IsNot Nothing Then
            For Each kv In valoresIniciales
                valores(kv.Key) = kv.Value
            Next
        End If
        If extras IsNot Nothing Then
            For Each kv In extras
                ' Extras only fill gaps, so a value already loaded or preset is never overwritten
                ' by them.
                If Not valores.ContainsKey(kv.Key) Then
                    valores(kv.Key) = kv.Value
                End If
            Next
        End If

        ' The delete option is enabled only for existing records and only when the caller allows
        ' it.
        Using f As New frmEdicion(If(id.HasValue, "Editar " & titulo, "Nuevo " & titulo), campos, valores, permiteEliminar AndAlso id.HasValue, mostrarAplicarFormula)
            f.ShowDialog(Me)
            ' A delete request always ends the method, whether or not the user confirms, and
            ' nothing is saved in that case; CargarTodo reloads only after an actual delete.
            If f.DebeEliminar AndAlso id.HasValue Then
                If MessageBox.Show("¿Confirmás eliminar este registro?", titulo, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                    EliminarEntidad(tabla, id.Value)
                    CargarTodo()
                End If
                Return
            End If
            If f.DialogResult <> DialogResult.OK Then Return

            Dim columnas As List(Of String) = New List(Of String)
            ' Names are trimmed so "Nombre, Activo" and "Nombre,Activo" produce identical
            ' parameter names and SQL columns.
            For Each col In columnasCsv.Split(","c)
                columnas.Add(col.Trim())
            Next

            Dim parametros As New Dictionary(Of String, Object)
            For Each col In columnas
                parametros(col) = f.ObtenerValor(col)
            Next
            ' Runs after reading the form but before any SQL, so a rejecting normalizer leaves the
            ' database untouched.
            If normalizarValores IsNot Nothing AndAlso Not normalizarValores(parametros) Then Return

            Dim paramSql As New List(Of SQLiteParameter)
            For Each col In columnas
                paramSql.Add(BaseDatos.Param("@" & col, parametros(col)))
            Next
            ' Extras are bound as parameters on both paths; on UPDATE the SET list simply does not
            ' reference them.
            If extras IsNot Nothing Then
                For Each kv In extras
                    paramSql.Add(BaseDatos.Param("@" & kv.Key, kv.Value))
                Next
            End If

            If id.HasValue Then
                paramSql.Add(BaseDatos.Param("@Id", id.Value))
                Dim sets As New List(Of String)
                For Each col In columnas
                    sets.Add(col & "=@" & col)
                Next
                Dim setsSql = String.Join(", ", sets)
                ' Example: columnasCsv "Nombre,Activo" on TiposServicio gives "UPDATE
                ' TiposServicio SET Nombre=@Nombre, Activo=@Activo WHERE Id=@Id".
                BaseDatos.EjecutarSQLArray("UPDATE " & tabla & " SET " & setsSql & " WHERE Id=@Id", paramSql.ToArray())
            Else
                ' On insert, extra keys follow the form columns in dictionary order, and each
                ' placeholder is "@" plus the column name, matching the parameters built above.
                Dim extraCols As List(Of String) = If(extras Is Nothing, New List(Of String)(), extras.Keys.ToList())
                Dim cols As New List(Of String)
                For Each col In columnas
                    cols.Add(col)
                Next
                For Each ec In extraCols
                    cols.Add(ec)
                Next
                Dim valsSql As New List(Of String)
                For Each col In cols
                    valsSql.Add("@" & col)
                Next
                BaseDatos.EjecutarSQLArray("INSERT INTO " & tabla & " (" & String.Join(",", cols) & ") VALUES (" & String.Join(",", valsSql) & ")", paramSql.ToArray())
            End If

            ' Si se confirmó guardar y se marcó "aplicar fórmula", recalcular los
            ' productos del proveedor con la fórmula recién guardada.
            If mostrarAplicarFormula AndAlso f.AplicarFormula AndAlso id.HasValue Then
                ' The edited record's Id is passed as the supplier Id, and only existing records
                ' qualify, so creating a record never triggers the recalculation.
                RecalcularProductosAplicandoFormula(id.Value)
            End If
        End Using
    End Sub

    ' Recalcula, para todos los productos activos del proveedor, el "Costo Bien"
    ' (costo × fórmula) y el precio de venta (Costo Bien × (1 + % de la sucursal)),
    ' tomando la fórmula y el % actualmente guardados. Marca los productos con
    ' AplicarFormula=1.
    Private Sub RecalcularProductosAplicandoFormula(proveedorId As Integer)
        Try
            ' Fórmula y % del proveedor
            Dim pct As Decimal = 0D
            Dim formula As String = ""
            ' A missing supplier row leaves pct at 0 and formula empty, so Costo Bien equals the
            ' plain cost.
            Dim pRes = BaseDatos.ObtenerTabla("SELECT ISNULL(ResultadoFormulaPorcentaje,0) AS Pct, ISNULL(Formula,'') AS Formula FROM Proveedores WHERE Id=@Id", BaseDatos.Param("@Id", proveedorId))
            If pRes.Rows.Count > 0 Then
                pct = Convert.ToDecimal(pRes.Rows(0)("Pct"))
                formula = Convert.ToString(pRes.Rows(0)("Formula"))
            End If

            ' Productos activos del proveedor
            Dim dt = BaseDatos.ObtenerTabla("SELECT Id, Costo, ISNULL(MargenVenta,0) AS Margen, ISNULL(PrecioEfectivo,0) AS PrecioEfectivo FROM Productos WHERE ProveedorId=@Id AND Activo=1", BaseDatos.Param("@Id", proveedorId))
            Dim cantidad As Integer = 0
            For Each r As DataRow In dt.Rows
                Dim pid As Integer = Convert.ToInt32(r("Id"))
                ' A NULL cost counts as 0; a product with zero or negative cost keeps that value
                ' as Costo Bien and skips the formula.
                Dim costo As Decimal = If(IsDBNull(r("Costo")), 0D, Convert.ToDecimal(r("Costo")))
                Dim margen As Decimal = Convert.ToDecimal(r("Margen"))
                ' Read before any update below, so a branch without its own price falls back to
                ' the cash price as it was before this run.
                Dim efectivoActual As Decimal = Convert.ToDecimal(r("PrecioEfectivo"))

                Dim costoBien As Decimal = costo
                If costo > 0 Then
                    If Not String.IsNullOrWhiteSpace(formula) Then
                        Dim resCalc As Decimal : Dim errCalc As String = ""
                        ' Order of precedence: a formula that evaluates wins; if it fails, or is
                        ' blank, the supplier % is used; if that is also 0, Costo Bien stays equal
                        ' to cost. Example: cost 100, failing formula, pct 10 gives 110.00.
                        If CalculadoraFormulaProveedor.TryCalcularCostoPorFormula(formula, costo, resCalc, errCalc) Then
                            costoBien = Math.Round(resCalc, 2)
                        ElseIf pct <> 0 Then
                            costoBien = Math.Round(costo * (1 + pct / 100), 2)
                        End If
                    ElseIf pct <> 0 Then
                        costoBien = Math.Round(costo * (1 + pct / 100), 2)
                    End If
                End If

                ' Example: Costo Bien 110 with margin 30 sets the cash, card and wholesale prices
                ' all to 143.00; with no margin only the flag is set and those prices are kept.
                If margen > 0 Then
                    ' Con margen de venta, fija el precio en efectivo, tarjeta y mayorista.
                    Dim efectivoNuevo As Decimal = Math.Round(costoBien * (1 + margen / 100), 2)
                    BaseDatos.EjecutarSQL("UPDATE Productos SET AplicarFormula=1, PrecioEfectivo=@P, PrecioTarjeta=@P, PrecioMayorista=@P WHERE Id=@Id", BaseDatos.Param("@P", efectivoNuevo), BaseDatos.Param("@Id", pid))
                Else
                    BaseDatos.EjecutarSQL("UPDATE Productos SET AplicarFormula=1 WHERE Id=@Id", BaseDatos.Param("@Id", pid))
                End If

                ' Por sucursal: con % propio, Costo Bien × (1 + %); si no, el precio
                ' de venta guardado o, si no tiene, el PrecioEfectivo anterior del producto.
                Dim pss = BaseDatos.ObtenerTabla("SELECT SucursalId, ISNULL(Porcentaje,0) AS Pc, ISNULL(PrecioVenta,0) AS PV FROM ProductoStockSucursal WHERE ProductoId=@P", BaseDatos.Param("@P", pid))
                ' Example: Costo Bien 110 and branch % 25 gives 137.50; a branch with % 0 and
                ' stored price 0 receives efectivoActual.
                For Each rp As DataRow In pss.Rows
                    Dim sid As Integer = Convert.ToInt32(rp("SucursalId"))
                    Dim pctSuc As Decimal = Convert.ToDecimal(rp("Pc"))
                    Dim pvGuardado As Decimal = Convert.ToDecimal(rp("PV"))
                    Dim precio As Decimal
                    If pctSuc <> 0 Then
                        precio = Math.Round(costoBien * (1 + pctSuc / 100), 2)
                    ElseIf pvGuardado > 0 Then
                        precio = pvGuardado
                    Else
                        precio = efectivoActual
                    End If
                    ' Each statement runs on its own, with no shared transaction, so an error
                    ' partway leaves earlier products already updated when the error message
                    ' appears.
                    BaseDatos.EjecutarSQL("UPDATE ProductoStockSucursal SET PrecioVenta=@Pr, FechaActualizacion=GETDATE() WHERE ProductoId=@P AND SucursalId=@S", BaseDatos.Param("@Pr", precio), BaseDatos.Param("@P", pid), BaseDatos.Param("@S", sid))
                Next

                ' Counts every active product of the supplier, including those whose cost is 0 and
                ' whose prices were left unchanged.
                cantidad += 1
            Next
            MessageBox.Show("Se aplicó la fórmula a " & CStr(cantidad) & " producto(s) del proveedor." & vbCrLf & "Se recalculó el Costo Bien y los precios de venta.", "Aplicar fórmula", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudo aplicar la fórmula a los productos:" & vbCrLf & ex.Message, "Aplicar fórmula", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Recalcula todos los precios de venta aplicando el margen (% venta) de cada
    ' sucursal sobre el Costo Bien (costo × fórmula del proveedor):
    '   precio = Costo Bien × (1 + % venta / 100)
    ' Para las sucursales con margen 0, deja su precio de lista guardado (si trae)
    ' o el PrecioEfectivo del producto. Refresca la grilla indicada al terminar.
    ' Antes de recalcular guarda un respaldo automático de los precios actuales
    ' (tabla RespaldoPreciosVenta) por seguridad.
    Private Sub RecalcularPreciosTodos(nombreGrilla As String, origenGrilla As String)
        ' Nothing is read or written unless the user answers Yes.
        If MessageBox.Show("Esto recalcula el PRECIO DE VENTA de todos los productos activos, en las sucursales con margen configurado (distinto de 0)," & vbCrLf & "usando Costo Bien (fórmula del proveedor) × (1 + % de la sucursal), igual que la ficha." & vbCrLf & vbCrLf & "En las sucursales con margen 0 se respeta su precio de lista guardado (si no tiene, el del producto)." & vbCrLf & "Antes de recalcular se guarda un respaldo automático de los precios actuales (tabla RespaldoPreciosVenta)." & vbCrLf & "¿Continuar?", "Recalcular precios", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        Dim productosActualizados As Integer = 0
        Dim filasActualizadas As Integer = 0
        ' The previous cursor is restored on both the error path and the success path before any
        ' message box is shown.
        Dim cursorAnterior = Me.Cursor
        Me.Cursor = Cursors.WaitCursor
        Try
            ' Respaldo automático de los precios actuales (única copia; se sobrescribe
            ' en cada recálculo). Tabla propia, antes de la transacción por seguridad.
            BaseDatos.EjecutarSQL("CREATE TABLE IF NOT EXISTS RespaldoPreciosVenta (ProductoId INTEGER NOT NULL, SucursalId INTEGER NOT NULL, PrecioVenta DECIMAL(18,2), Porcentaje DECIMAL(18,6), Fecha DATETIME)")
            ' The backup holds a single snapshot: it is emptied and then refilled from every
            ' branch row, including rows of inactive products, before any price changes.
            BaseDatos.EjecutarSQL("DELETE FROM RespaldoPreciosVenta")
            BaseDatos.EjecutarSQL("INSERT INTO RespaldoPreciosVenta (ProductoId, SucursalId, PrecioVenta, Porcentaje, Fecha) SELECT ProductoId, SucursalId, PrecioVenta, Porcentaje, GETDATE() FROM ProductoStockSucursal")

            ' Fórmula y % del proveedor de cada producto activo
            Dim dtProd As DataTable = BaseDatos.ObtenerTabla(
                "SELECT p.Id, p.Costo, ISNULL(p.AplicarFormula,1) AS AplicarFormula, " &
                "ISNULL(pr.ResultadoFormulaPorcentaje,0) AS Pct, ISNULL(pr.Formula,'') AS Formula, " &
                "ISNULL(p.PrecioEfectivo,0) AS PrecioEfectivo " &
                "FROM Productos p LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId " &
                "WHERE p.Activo=1")

            ' Todas las filas por sucursal, indexadas por ProductoId (una sola lectura)
            Dim dtStock As DataTable = BaseDatos.ObtenerTabla(
                "SELECT ProductoId, SucursalId, ISNULL(Porcentaje,0) AS Pc, ISNULL(PrecioVenta,0) AS PV FROM ProductoStockSucursal")
            ' Branch rows are grouped by ProductoId from one query, so the product loop below
            ' needs no per-product read.
            Dim porProducto As New Dictionary(Of Integer, List(Of DataRow))
            For Each rs As DataRow In dtStock.Rows
                Dim pid As Integer = Convert.ToInt32(rs("ProductoId"))
                If Not porProducto.ContainsKey(pid) Then porProducto(pid) = New List(Of DataRow)()
                porProducto(pid).Add(rs)
            Next

            ' All CostoBien and branch price updates go through conn and tx inside EnTransaccion,
            ' and the counters are incremented inside this callback.
            BaseDatos.EnTransaccion(
                Sub(conn, tx)
                    For Each rp As DataRow In dtProd.Rows
                        Dim productoId As Integer = Convert.ToInt32(rp("Id"))
                        Dim costoOriginal As Decimal = If(IsDBNull(rp("Costo")), 0D, Convert.ToDecimal(rp("Costo")))
                        ' The query maps a NULL AplicarFormula to 1, so only an explicit 0 keeps
                        ' Costo Bien equal to the invoice cost; a product without a supplier
                        ' arrives through the LEFT JOIN with pct 0 and an empty formula.
                        Dim aplica As Boolean = (Convert.ToInt32(rp("AplicarFormula")) = 1)
                        Dim pct As Decimal = Convert.ToDecimal(rp("Pct"))
                        Dim formula As String = Convert.ToString(rp("Formula"))
                        Dim costoBase As Decimal = costoOriginal

                        ' Costo Bien = costo de factura × fórmula del proveedor
                        ' (o porcentaje si no hay fórmula útil). Toma el costo de
                        ' factura como base; si no se puede calcular, el costo de factura.
                        If aplica AndAlso costoOriginal > 0 Then
                            ' Same rule as CostoBienDeFila: the formula first, then the supplier
                            ' %, otherwise the invoice cost. Example: cost 200, no formula, pct 15
                            ' gives 230.00.
                            If Not String.IsNullOrWhiteSpace(formula) Then
                                Dim resCalc As Decimal = 0D : Dim errCalc As String = ""
                                If CalculadoraFormulaProveedor.TryCalcularCostoPorFormula(formula, costoOriginal, resCalc, errCalc) Then
                                    costoBase = Math.Round(resCalc, 2)
                                ElseIf pct <> 0 Then
                                    costoBase = Math.Round(costoOriginal * (1 + pct / 100), 2)
                                End If
                            ElseIf pct <> 0 Then
                                costoBase = Math.Round(costoOriginal * (1 + pct / 100), 2)
                            End If
                        End If

                        ' Guarda el Costo Bien en el producto (es el costo "bien" al que
                        ' se le aplica el margen); el costo de factura se mantiene.
                        BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE Productos SET CostoBien=@CB WHERE Id=@P",
                                        BaseDatos.Param("@CB", costoBase),
                                        BaseDatos.Param("@P", productoId))

                        ' CostoBien is written before this point, so a product with no branch rows
                        ' still gets it updated.
                        Dim precioRespaldo As Decimal = Convert.ToDecimal(rp("PrecioEfectivo"))
                        ' Such products skip the increment at the end of this loop, so
                        ' productosActualizados does not include them.
                        If Not porProducto.ContainsKey(productoId) Then Continue For
                        For Each rs As DataRow In porProducto(productoId)
                            Dim sucursalId As Integer = Convert.ToInt32(rs("SucursalId"))
                            Dim pctSucursal As Decimal = Convert.ToDecimal(rs("Pc"))
                            Dim precioGuardado As Decimal = Convert.ToDecimal(rs("PV"))

                            Dim precio As Decimal
                            If pctSucursal <> 0 Then
                                ' Example: Costo Bien 230 and branch % 40 gives 322.00; a negative
                                ' branch % lowers the price by the same formula.
                                precio = Math.Round(costoBase * (1 + pctSucursal / 100), 2)
                            ElseIf precioGuardado > 0 Then
                                precio = precioGuardado
                            Else
                                precio = precioRespaldo
                            End If

                            BaseDatos.EjecutarSQLTx(conn, tx, "UPDATE ProductoStockSucursal SET PrecioVenta=@Pr, FechaActualizacion=GETDATE() " &
                                                  "WHERE ProductoId=@P AND SucursalId=@S",
                                                  BaseDatos.Param("@Pr", precio),
                                                  BaseDatos.Param("@P", productoId),
                                                  BaseDatos.Param("@S", sucursalId))
                            ' Counts one per branch row written, whether or not the price actually
                            ' changed.
                            filasActualizadas += 1
                        Next
                        productosActualizados += 1
                    Next
                End Sub)
        Catch ex As Exception
            Me.Cursor = cursorAnterior
            MessageBox.Show("No se pudieron recalcular los precios:" & vbCrLf & ex.Message, "Recalcular precios", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On failure no success message is shown and the grid is not reloaded.
            Return
        End Try
        Me.Cursor = cursorAnterior

        MessageBox.Show("Precios recalculados correctamente." & vbCrLf & vbCrLf &
                        "Productos procesados: " & productosActualizados.ToString() & vbCrLf &
                        "Precios por sucursal actualizados: " & filasActualizadas.ToString(),
                        "Recalcular precios", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' The grid reload runs after the success message, and any error from it is ignored.
        Try : CargarGrilla(nombreGrilla, origenGrilla) : Catch : End Try
    End Sub

    ' Costo Bien de una fila de producto = costo de factura × fórmula del proveedor
    ' (idéntica a la lógica de guardar un producto). Devuelve 0 si no hay costo.
    Private Function CostoBienDeFila(rp As DataRow) As Decimal
        ' A NULL cost becomes 0; with zero or negative cost the formula is skipped and that value
        ' is returned.
        Dim costoOriginal As Decimal = If(IsDBNull(rp("Costo")), 0D, Convert.ToDecimal(rp("Costo")))
        ' The row must carry Costo, AplicarFormula, Pct and Formula columns, as in the product
        ' query of RecalcularPreciosTodos; a NULL AplicarFormula would fail Convert.ToInt32 unless
        ' the query replaces it.
        Dim aplica As Boolean = (Convert.ToInt32(rp("AplicarFormula")) = 1)
        Dim pct As Decimal = Convert.ToDecimal(rp("Pct"))
        Dim formula As String = Convert.ToString(rp("Formula"))
        Dim costoBase As Decimal = costoOriginal
        If aplica AndAlso costoOriginal > 0 Then
            If Not String.IsNullOrWhiteSpace(formula) Then
                Dim resCalc As Decimal = 0D : Dim errCalc As String = ""
                ' Example: cost 100 with a failing formula and pct -5 returns 95.00; with pct 0 it
                ' returns 100.
                If CalculadoraFormulaProveedor.TryCalcularCostoPorFormula(formula, costoOriginal, resCalc, errCalc) Then
                    costoBase = Math.Round(resCalc, 2)
                ElseIf pct <> 0 Then
                    costoBase = Math.Round(costoOriginal * (1 + pct / 100), 2)
                End If
            ElseIf pct <> 0 Then
                costoBase = Math.Round(costoOriginal * (1 + pct / 100), 2)
            End If
        End If
        Return costoBase
    End Function

    ' Normaliza el valor de una celda de %. Acepta "35", "35%", coma o punto
    ' decimal y devuelve el valor redondeado a 2 decimales.
    ' Devuelve False si no es un número válido mayor que -100 % y hasta 10000 %.
    Private Shared Function LeerPorcentajeCelda(valor As Object, ByRef pct As Decimal) As Boolean
        pct = 0D
        ' Nothing, DBNull, or text that is empty after removing "%" and trimming is rejected, with
        ' pct left at 0.
        If valor Is Nothing OrElse valor Is DBNull.Value Then Return False
        Dim txt As String = Convert.ToString(valor).Replace("%", "").Trim()
        If txt = "" Then Return False
        ' Every dot becomes a comma, and the text is parsed with the es-AR culture, where the
        ' comma is the decimal separator: "12.5" and "12,5" both give 12.5, while "1.000" reads as
        ' 1.
        txt = txt.Replace(".", ",")
        If Not Decimal.TryParse(txt, Globalization.NumberStyles.Number, New Globalization.CultureInfo("es-AR"), pct) Then Return False
        ' The range excludes -100, which would zero a price through 1 + pct/100, and includes
        ' 10000. On a range failure pct still holds the parsed number, so callers must rely on the
        ' return value.
        If pct <= -100D OrElse pct > 10000D Then Return False
        ' Example: "35,456%" passes the range check and becomes 35.46.
        pct = Math.Round(pct, 2)
        Return True
    End Function


End Class
