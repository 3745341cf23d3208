' Checks and normalizes column-to-value dictionaries before a supplier formula or an order is
' saved, and deletes or deactivates records chosen by entity name. Both normalizers edit the
' caller's dictionary in place, turning empty or non-positive values into DBNull.Value. They
' return False after showing a warning when the save should stop. ValorDecimalDic does their
' numeric reads and treats a missing or null key as zero. EliminarEntidad sends each entity name
' to a hard DELETE or an Activo/Activa=0 update through BaseDatos, and suppliers take one of two
' paths depending on their current Activo value.
Partial Public Class frmPrincipal
    Inherits Form

    ' ===== Control de guardado de formulas de proveedor =====

    Private Function NormalizarFormulaProveedor(valores As Dictionary(Of String, Object)) As Boolean
        ' A missing or null base cost reads as 0, and that 0 also drives the test-cost choice and
        ' the result-clearing branch further down.
        Dim costoBase As Decimal = ValorDecimalDic(valores, "CostoFormulaBase")
        ' The key is only overwritten when it is already present, so the dictionary never gains a
        ' column it did not have. The local costoBase keeps its read value.
        If valores.ContainsKey("CostoFormulaBase") AndAlso costoBase <= 0D Then
            valores("CostoFormulaBase") = DBNull.Value
        End If

        ' A missing, Nothing or DBNull formula becomes an empty string, which means no formula:
        ' validation is skipped and the results are cleared.
        Dim formulaObj = If(valores.ContainsKey("Formula"), valores("Formula"), Nothing)
        Dim formula As String = If(formulaObj Is Nothing OrElse formulaObj Is DBNull.Value,
                                   "", Convert.ToString(formulaObj).Trim())

        ' Without a positive base cost the formula is still test-run on 1000, so a broken formula
        ' is rejected anyway. That result is never stored, because the stored result also needs
        ' costoBase > 0.
        Dim costoPrueba As Decimal = If(costoBase > 0D, costoBase, 1000D)
        Dim costoCalculado As Decimal
        Dim errorFormula As String = ""
        ' AndAlso means the calculator only runs for a non-empty formula. On failure the result
        ' columns stay untouched, but CostoFormulaBase may already have been set to DBNull.
        If formula <> "" AndAlso
           Not CalculadoraFormulaProveedor.TryCalcularCostoPorFormula(formula, costoPrueba, costoCalculado, errorFormula) Then
            MessageBox.Show("No se pudo calcular la formula del proveedor." & vbCrLf & errorFormula,
                            "Formula", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' The results are written only when both result columns are present in the dictionary.
        If valores.ContainsKey("ResultadoFormulaCosto") AndAlso
           valores.ContainsKey("ResultadoFormulaPorcentaje") Then
            If formula <> "" AndAlso costoBase > 0D Then
                valores("ResultadoFormulaCosto") = Math.Round(costoCalculado, 2)
                ' Example: base 200 with a calculated cost of 230 stores 230.00 and
                ' ((230-200)/200)*100 = 15. Dividing by costoBase is safe here because the branch
                ' requires it to be positive.
                valores("ResultadoFormulaPorcentaje") =
                    Math.Round(((costoCalculado - costoBase) / costoBase) * 100D, 6)
            Else
                valores("ResultadoFormulaCosto") = DBNull.Value
                valores("ResultadoFormulaPorcentaje") = DBNull.Value
            End If
        End If

        Return True
    End Function

    ' ===== Control de guardado de pedidos =====

    Private Function NormalizarPedido(valores As Dictionary(Of String, Object)) As Boolean
        ' A missing or null Total or Pagado counts as 0.
        Dim total = ValorDecimalDic(valores, "Total")
        Dim pagado = ValorDecimalDic(valores, "Pagado")
        If pagado < 0D OrElse total < 0D Then
            MessageBox.Show("Total y pagado no pueden ser negativos.",
                            "Pedido", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' A total of 0 skips this check, so any non-negative payment passes. With total 500 and
        ' pagado 600 the save is refused.
        If total > 0D AndAlso pagado > total Then
            MessageBox.Show("El pagado/seña no puede ser mayor al total del pedido.",
                            "Pedido", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        ' A value that is blank or whitespace-only is stored as DBNull. Convert.ToString turns
        ' Nothing into "", so Nothing is also replaced.
        If valores.ContainsKey("ClienteManual") AndAlso
           valores("ClienteManual") IsNot DBNull.Value AndAlso
           Convert.ToString(valores("ClienteManual")).Trim() = "" Then
            valores("ClienteManual") = DBNull.Value
        End If

        If valores.ContainsKey("Telefono") AndAlso
           valores("Telefono") IsNot DBNull.Value AndAlso
           Convert.ToString(valores("Telefono")).Trim() = "" Then
            valores("Telefono") = DBNull.Value
        End If

        Return True
    End Function

    Private Function ValorDecimalDic(valores As Dictionary(Of String, Object), clave As String) As Decimal
        ' Any other value goes through Convert.ToDecimal, so a value it cannot convert raises an
        ' exception to the caller.
        If Not valores.ContainsKey(clave) OrElse valores(clave) Is Nothing OrElse valores(clave) Is DBNull.Value Then
            Return 0
        End If
        Return Convert.ToDecimal(valores(clave))
    End Function

    Private Sub EliminarEntidad(entidad As String, id As Integer)
        ' An entity name that matches no case falls through and does nothing.
        Select Case entidad
            Case "Turnos"
                BaseDatos.EjecutarSQL("DELETE FROM Turnos WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "Clientes"
                BaseDatos.EjecutarSQL("UPDATE Clientes SET Activo=0 WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "Mascotas"
                BaseDatos.EjecutarSQL("UPDATE Mascotas SET Activa=0 WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "Especies"
                BaseDatos.EjecutarSQL("DELETE FROM Especies WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "Razas"
                BaseDatos.EjecutarSQL("DELETE FROM Razas WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "Productos"
                BorrarProductosDeBd(id.ToString())
            Case "Categorias"
                BaseDatos.EjecutarSQL("UPDATE Categorias SET Activa=0 WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "Proveedores"
                Dim activoObj = BaseDatos.ObtenerValor("SELECT Activo FROM Proveedores WHERE Id=@Id",
                    BaseDatos.Param("@Id", id))
                ' A null or DBNull Activo counts as inactive, which sends the supplier straight to
                ' the permanent-delete branch.
                Dim estaActivo As Boolean = (activoObj IsNot Nothing AndAlso
                                             Not IsDBNull(activoObj) AndAlso
                                             Convert.ToBoolean(activoObj))

                ' On the first delete, only the supplier's products that are still active are
                ' deactivated, and then the supplier itself. The row stays in the table.
                If estaActivo Then
                    ' Primera presion: baja logica - no pierde el historial del proveedor
                    BaseDatos.EjecutarSQL("UPDATE Productos SET Activo=0 WHERE ProveedorId=@Id AND Activo=1",
                        BaseDatos.Param("@Id", id))
                    BaseDatos.EjecutarSQL("UPDATE Proveedores SET Activo=0 WHERE Id=@Id",
                        BaseDatos.Param("@Id", id))
                Else
                    ' Segunda presion: borrado de la base de datos, anonimizando el historial
                    BaseDatos.EjecutarSQL("DELETE FROM ProductoCostosProveedor WHERE ProveedorId=@Id",
                        BaseDatos.Param("@Id", id))
                    ' The references in Ingresos, DetalleVentas and Productos are set to NULL, and
                    ' the cost rows are deleted, before the supplier row goes. This way the final
                    ' DELETE leaves no rows pointing at it, and sales and stock-entry history is
                    ' kept without the supplier.
                    BaseDatos.EjecutarSQL("UPDATE Ingresos SET ProveedorId=NULL WHERE ProveedorId=@Id",
                        BaseDatos.Param("@Id", id))
                    BaseDatos.EjecutarSQL("UPDATE DetalleVentas SET ProveedorId=NULL WHERE ProveedorId=@Id",
                        BaseDatos.Param("@Id", id))
                    BaseDatos.EjecutarSQL("UPDATE Productos SET ProveedorId=NULL WHERE ProveedorId=@Id",
                        BaseDatos.Param("@Id", id))
                    BaseDatos.EjecutarSQL("DELETE FROM Proveedores WHERE Id=@Id",
                        BaseDatos.Param("@Id", id))
                End If
            Case "Sucursales"
                BaseDatos.EjecutarSQL("UPDATE Sucursales SET Activa=0 WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "ListasPrecios"
                ' Price lists also get FechaActualizacion stamped with the database server's
                ' GETDATE().
                BaseDatos.EjecutarSQL("UPDATE ListasPrecios SET Activa=0, FechaActualizacion=GETDATE() WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "Acuerdos"
                BaseDatos.EjecutarSQL("UPDATE Acuerdos SET Activo=0 WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "FormasPago"
                BaseDatos.EjecutarSQL("DELETE FROM FormasPago WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "Roles"
                BaseDatos.EjecutarSQL("UPDATE Roles SET Activo=0 WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "Recordatorios"
                BaseDatos.EjecutarSQL("DELETE FROM Recordatorios WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "Usuarios"
                BaseDatos.EjecutarSQL("UPDATE Usuarios SET Activo=0 WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "Servicios"
                BaseDatos.EjecutarSQL("UPDATE Servicios SET Activo=0 WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "TiposServicio"
                BaseDatos.EjecutarSQL("UPDATE TiposServicio SET Activo=0 WHERE Id=@Id", BaseDatos.Param("@Id", id))
            ' The detail rows are deleted before the header in the same batch, so no DetalleVentas
            ' row still points at the sale when it is removed.
            Case "Ventas"
                ' Borra la venta completa (cabecera + detalle) para que tambien desaparezca de la grilla.
                BaseDatos.EjecutarSQL("DELETE FROM DetalleVentas WHERE VentaId=@Id; DELETE FROM Ventas WHERE Id=@Id", BaseDatos.Param("@Id", id))
            Case "Pedidos"
                ' Orders are deleted permanently; there is no flag here.
                BaseDatos.EjecutarSQL("DELETE FROM Pedidos WHERE Id=@Id", BaseDatos.Param("@Id", id))
        End Select
    End Sub

End Class
