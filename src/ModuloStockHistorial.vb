Imports System.Data.SQLite

''' <summary>Movimientos de stock de un producto, para la ventana "Histórico de stock".</summary>
Public Module ModuloStockHistorial

    ''' <summary>
    ''' Los movimientos del producto, el más nuevo primero, con Fecha, Tipo, Detalle, Cantidad, Stock
    ''' y Sucursal. desde incluye, hasta no (el llamador pasa el día siguiente); Nothing = sin límite.
    ''' tipo Nothing = todos; "Venta" = los movimientos de una venta (se guardan como Salida).
    ''' sucursalId Nothing = todas las sucursales.
    ''' </summary>
    Public Function ObtenerHistorial(prodId As Integer, desde As Date?, hasta As Date?, tipo As String, sucursalId As Integer?) As DataTable
        Dim cond As New List(Of String) From {"m.ProductoId=@P"}
        Dim pars As New List(Of SQLiteParameter) From {BaseDatos.Param("@P", prodId)}
        If desde.HasValue Then cond.Add("m.Fecha >= @Desde") : pars.Add(BaseDatos.Param("@Desde", desde.Value))
        If hasta.HasValue Then cond.Add("m.Fecha < @Hasta") : pars.Add(BaseDatos.Param("@Hasta", hasta.Value))
        If tipo = "Venta" Then
            cond.Add("(m.Motivo='Venta' OR m.VentaId IS NOT NULL)")
        ElseIf tipo IsNot Nothing Then
            cond.Add("m.Tipo=@T") : pars.Add(BaseDatos.Param("@T", tipo))
        End If
        If sucursalId.HasValue Then cond.Add("m.SucursalId=@S") : pars.Add(BaseDatos.Param("@S", sucursalId.Value))
        Return BaseDatos.ObtenerTabla(
            "SELECT m.Fecha, m.Tipo, m.Motivo AS Detalle, m.Cantidad, m.StockNuevo AS Stock, s.Nombre AS Sucursal " &
            "FROM MovimientosStock m LEFT JOIN Sucursales s ON s.Id=m.SucursalId " &
            "WHERE " & String.Join(" AND ", cond) & " ORDER BY m.Fecha DESC, m.Id DESC",
            pars.ToArray())
    End Function

    ''' <summary>True si el texto buscado aparece en alguna columna de la fila (BuscadorPalabras.Coincide).</summary>
    Public Function CoincideBusqueda(row As DataRow, texto As String) As Boolean
        Return row.ItemArray.Any(Function(v) BuscadorPalabras.Coincide(Convert.ToString(v), texto))
    End Function

End Module
