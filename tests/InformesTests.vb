''' <summary>Pestaña Informes: el aviso de filtros y los totales de un informe sobre ventas cargadas.</summary>
Public Class InformesTests

    Public Sub New()
        BaseDePrueba.Preparar()
    End Sub

    <Fact>
    Public Sub AvisoNombraSoloLosCombosConValor()
        Using f As New frmPrincipal()
            ' With no combo chosen, the notice says it searches "sin otros filtros" and names no
            ' Sucursal.
            Invocar(f, "btnInformeBuscar_Click", Nothing, EventArgs.Empty)
            Dim aviso As String = Campo(f, "lblInformeBuscando").Text
            Assert.Contains("sin otros filtros", aviso)
            Assert.DoesNotContain("Sucursal:", aviso)

            ' Index 1 is the first real branch, Principal; the notice then names it and drops the
            ' "sin otros filtros" wording.
            Campo(f, "cboInformeSucursal").SelectedIndex = 1
            Invocar(f, "btnInformeBuscar_Click", Nothing, EventArgs.Empty)
            aviso = Campo(f, "lblInformeBuscando").Text
            Assert.Contains("Sucursal: Principal", aviso)
            Assert.DoesNotContain("Cliente:", aviso)
            Assert.DoesNotContain("sin otros filtros", aviso)
        End Using
    End Sub

    <Fact>
    Public Sub InformePorRubroSumaProductosServiciosYVarios()
        BaseDatos.EjecutarSQL("INSERT INTO Categorias (Nombre) VALUES (@N)", BaseDatos.Param("@N", "Alimentos"))
        BaseDatos.EjecutarSQL("INSERT INTO Productos (Codigo, Descripcion, CategoriaId) SELECT 'CROQ', 'Croqueta', Id FROM Categorias WHERE Nombre='Alimentos'")
        ' A service of Tipo Baño; the report groups it under Consultorio.
        BaseDatos.EjecutarSQL("INSERT INTO Servicios (Nombre, Tipo) VALUES ('Baño chico', 'Baño')")
        Dim venta = Sub(total As Decimal, estado As String)
                        BaseDatos.EjecutarSQL("INSERT INTO Ventas (UsuarioId, SucursalId, Subtotal, Total, Estado, Fecha) VALUES (1, 1, @T, @T, @E, @F)",
                                              BaseDatos.Param("@T", total), BaseDatos.Param("@E", estado), BaseDatos.Param("@F", Date.Now))
                    End Sub
        Dim linea = Sub(prod As String, serv As String, desc As String, cant As Decimal, precio As Decimal)
                        BaseDatos.EjecutarSQL("INSERT INTO DetalleVentas (VentaId, ProductoId, ServicioId, Descripcion, Cantidad, PrecioUnitario, CostoUnitario, Subtotal) " &
                                              "SELECT (SELECT MAX(Id) FROM Ventas), (SELECT Id FROM Productos WHERE Codigo=@P), (SELECT Id FROM Servicios WHERE Nombre=@S), @D, @C, @U, 0, @C*@U",
                                              BaseDatos.Param("@P", prod), BaseDatos.Param("@S", serv), BaseDatos.Param("@D", desc), BaseDatos.Param("@C", cant), BaseDatos.Param("@U", precio))
                    End Sub
        ' Sale 1: 2 × 100 of CROQ (category Alimentos) plus 1 × 50 manual line with neither
        ' product nor service.
        venta(250D, "Confirmada") : linea("CROQ", Nothing, "Croqueta", 2D, 100D) : linea(Nothing, Nothing, "Varios", 1D, 50D)
        venta(300D, "Confirmada") : linea(Nothing, "Baño chico", "Baño chico", 1D, 300D)
        ' An Anulada sale of 999 that the report must leave out.
        venta(999D, "Anulada") : linea("CROQ", Nothing, "Croqueta", 1D, 999D)

        Using f As New frmPrincipal()
            Dim chip As Button = DirectCast(Campo(f, "_chipsReporte"), List(Of Button)).First(Function(b) CStr(b.Tag) = "Rubro")
            ' The handler takes the Rubro chip as sender, as a click on it would.
            Invocar(f, "btnInformeAccion_Click", chip, EventArgs.Empty)
            Dim totales As New Dictionary(Of String, Decimal)
            For Each r As DataRowView In DirectCast(Campo(f, "grillas")("Informes").DataSource, DataView)
                totales(CStr(r("Rubro"))) = Convert.ToDecimal(r("Total vendido"))
            Next
            ' Alimentos 200, Consultorio 300 and Varios 50: three rubros, with the anulada 999
            ' excluded.
            Assert.Equal(3, totales.Count)
            Assert.Equal(200D, totales("Alimentos"))
            Assert.Equal(300D, totales("Consultorio"))
            Assert.Equal(50D, totales("Varios (carga manual)"))
            Assert.Equal("4", Campo(f, "lblKpiVentas").Text)
            ' 550 = 200 + 300 + 50, formatted N2 in the current culture.
            Assert.Equal("$ " & 550D.ToString("N2"), Campo(f, "lblKpiTotal").Text)
            ' The search box takes [, % and * as plain characters.
            Campo(f, "txtInformeBuscar").Text = "[Varios*"
            ' FiltrarGrillaInformes applies the text box to the grid's DataView.
            Invocar(f, "FiltrarGrillaInformes")
            Assert.Equal(0, DirectCast(Campo(f, "grillas")("Informes").DataSource, DataView).Count)
        End Using
    End Sub

    <Fact>
    Public Sub DetalleAgrupadoSinPermisoDeCostosNoMuestraCostoNiMargen()
        ' Takes VerCostos away from the logged-in admin (Id 1).
        BaseDatos.EjecutarSQL("UPDATE Usuarios SET VerCostos=0 WHERE Id=1")
        ' One sale, so the grouped detail has a row to show.
        BaseDatos.EjecutarSQL("INSERT INTO Ventas (UsuarioId, SucursalId, Subtotal, Total, Fecha) VALUES (1, 1, 100, 100, @F)", BaseDatos.Param("@F", Date.Now))
        Dim visibles As New List(Of String)
        Using f As New frmPrincipal()
            ConTimer(Sub(tmr)
                         Dim d = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Modal AndAlso x.Visible)
                         If d Is Nothing Then Exit Sub
                         ' PrimeraGrilla is shared, so it is invoked on the Type with no instance;
                         ' only visible column names are recorded.
                         For Each c As DataGridViewColumn In DirectCast(Invocar(GetType(frmPrincipal), "PrimeraGrilla", d), DataGridView).Columns
                             If c.Visible Then visibles.Add(c.Name)
                         Next
                         ' Cancelling closes the detail modal so VerDetalleAgrupadoInforme
                         ' returns.
                         d.DialogResult = DialogResult.Cancel
                     End Sub, Sub() Invocar(f, "VerDetalleAgrupadoInforme", "Vendedor", "Administrador"))
        End Using
        Assert.Contains("Total", visibles)
        Assert.DoesNotContain("Costo", visibles)
        Assert.DoesNotContain("Margen", visibles)
    End Sub

End Class
