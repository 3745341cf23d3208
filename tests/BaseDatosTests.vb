Imports System.IO

''' <summary>Arranque (base, licencia, login) y traducción de SQL Server a SQLite en BaseDatos.</summary>
Public Class BaseDatosTests

    ''' <summary>
    ''' xUnit runs this before each test, so every test starts from a deleted and re-initialized
    ''' base with the admin session loaded.
    ''' </summary>
    Public Sub New()
        BaseDePrueba.Preparar()
    End Sub

    <Fact>
    Public Sub BaseNuevaSeInicializaYSeReabre()
        ' The product gets StockActual 10 but no ProductoStockSucursal row, the case the second
        ' Inicializar must repair.
        BaseDatos.EjecutarSQL("INSERT INTO Productos (Codigo, Descripcion, StockActual) VALUES ('S', 'Sin fila por sucursal', 10)")
        ' Re-running Inicializar on an existing base must add the missing row for branch 1 with
        ' the product's stock of 10, while leaving exactly one license row and one admin user.
        BaseDatos.Inicializar()
        Assert.Equal(10, Convert.ToInt32(BaseDatos.ObtenerValor("SELECT StockActual FROM ProductoStockSucursal WHERE SucursalId=1 AND ProductoId=(SELECT Id FROM Productos WHERE Codigo='S')")))
        Assert.Equal(1, Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM LicenciaSistema")))
        Assert.Equal(1, Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM Usuarios WHERE Usuario='admin'")))
        Assert.True(Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM HistorialPrecioProducto WHERE Motivo='Snapshot inicial'")) > 0)
    End Sub

    <Fact>
    Public Sub LoginAceptaAdminYRechazaClaveIncorrecta()
        Using f As New frmLogin()
            Campo(f, "txtUsuario").Text = "admin"
            Campo(f, "txtPassword").Text = "mala"
            ' Ingresar is called directly as the click handler; with the wrong password it sets
            ' lblError and leaves DialogResult other than OK.
            Invocar(f, "Ingresar", Nothing, EventArgs.Empty)
            Assert.Equal("Usuario o contraseña incorrectos.", Campo(f, "lblError").Text)
            Assert.NotEqual(DialogResult.OK, f.DialogResult)
            ' With admin123 the same form accepts and sets DialogResult OK.
            Campo(f, "txtPassword").Text = "admin123"
            Invocar(f, "Ingresar", Nothing, EventArgs.Empty)
            Assert.Equal(DialogResult.OK, f.DialogResult)
            Assert.Equal("Administrador", Sesion.Nombre)
        End Using
    End Sub

    <Fact>
    Public Sub LicenciaDePruebaYCodigoIncorrecto()
        Dim estado = LicenciaService.ObtenerEstado()
        Assert.True(estado.EstaVigente)
        ' A fresh base starts on a valid 30-day license.
        Assert.Equal(30, estado.DiasRestantes)
        Dim mensaje As String = ""
        ' AplicarCodigo returns False for this code, fills mensaje through its ByRef parameter,
        ' and must leave FechaLimite untouched.
        Assert.False(LicenciaService.AplicarCodigo("PRIBERA-20991231-ABCDEF123456", mensaje))
        Assert.NotEqual("", mensaje)
        Assert.Equal(estado.FechaLimite, LicenciaService.ObtenerEstado().FechaLimite)
    End Sub

    <Fact>
    Public Sub SiNoExisteInsertaUnaSolaVez()
        ' T-SQL IF NOT EXISTS … INSERT, which BaseDatos must translate for SQLite; run twice, it
        ' must insert only once.
        Dim sql = "IF NOT EXISTS (SELECT 1 FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S) " &
                  "INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico) VALUES (@P,@S,0,0,0)"
        ' Branch 7 is new, so the pairs (1,7) and (2,7) do not exist yet.
        BaseDatos.EjecutarSQL("INSERT INTO Sucursales (Id, Nombre) VALUES (7, 'Otra')")
        For i = 1 To 2
            BaseDatos.EjecutarSQL(sql, BaseDatos.Param("@P", 1), BaseDatos.Param("@S", 7))
        Next
        Dim conSelect = "IF NOT EXISTS (SELECT 1 FROM ProductoStockSucursal WHERE ProductoId=@P AND SucursalId=@S) " &
                        "INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico) SELECT Id,@S,StockActual,StockMinimo,StockCritico FROM Productos WHERE Id=@P"
        ' The INSERT … SELECT variant runs twice inside one transaction, so the second run must
        ' see the row the first one added through the same connection.
        BaseDatos.EnTransaccion(Sub(cn, tx)
                                    BaseDatos.EjecutarSQLTx(cn, tx, conSelect, BaseDatos.Param("@P", 2), BaseDatos.Param("@S", 7))
                                    BaseDatos.EjecutarSQLTx(cn, tx, conSelect, BaseDatos.Param("@P", 2), BaseDatos.Param("@S", 7))
                                End Sub)
        ' Exactly one row each for products 1 and 2 at branch 7 gives a count of 2.
        Assert.Equal(2, Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM ProductoStockSucursal WHERE SucursalId=7")))
    End Sub

    <Fact>
    Public Sub DateAddConParametroYFechaLocal()
        ' Reminders fall 1, 3 and 10 days from now.
        For Each dias In {1, 3, 10}
            BaseDatos.EjecutarSQL("INSERT INTO Recordatorios (ClienteId, Tipo, Canal, Mensaje, FechaProgramada, Estado) VALUES (NULL, 'Vacuna', 'WhatsApp', 'x', @F, 'Pendiente')",
                                  BaseDatos.Param("@F", Date.Now.AddDays(dias)))
        Next
        ' With @D = 5, only the +1 and +3 reminders fall before now + 5 days, so the count is 2.
        Assert.Equal(2, Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM Recordatorios WHERE FechaProgramada <= DATEADD(DAY, @D, GETDATE())", BaseDatos.Param("@D", 5))))
        ' CAST(GETDATE() AS DATE) must drop the time: tomorrow at 00:00 is earlier than now + 1
        ' day, so no reminder is before it.
        Assert.Equal(0, Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM Recordatorios WHERE FechaProgramada < DATEADD(DAY, 1, CAST(GETDATE() AS DATE))")))
        Dim ahora = CStr(BaseDatos.ObtenerValor("SELECT GETDATE()"))
        ' GETDATE must come back as local time text in yyyy-MM-dd HH… form; only the first 13
        ' characters, down to the hour, are compared.
        Assert.Equal(Date.Now.ToString("yyyy-MM-dd HH"), ahora.Substring(0, 13))
    End Sub

    <Fact>
    Public Sub TextoUnidoConMasYFuncionesDeTexto()
        BaseDatos.EjecutarSQL("INSERT INTO Clientes (Nombre, Apellido) VALUES ('Ana', 'Pérez')")
        ' + between strings must become concatenation: Apellido + ', ' + Nombre gives "Pérez,
        ' Ana".
        Assert.Equal("Pérez, Ana", CStr(BaseDatos.ObtenerValor("SELECT TOP 1 COALESCE(cl.Apellido + ', ' + cl.Nombre, 'x') FROM Clientes cl")))
        Assert.Equal("Vacuna - Ana", CStr(BaseDatos.ObtenerValor("SELECT ISNULL('Vacuna','') + ' - ' + ISNULL(Nombre,'') FROM Clientes")))
        BaseDatos.EjecutarSQL("UPDATE Productos SET Descripcion='Alimento - Caniche' WHERE Codigo='VARIOS'")
        ' " - " starts at 9 in "Alimento - Caniche"; 9 + 3 = 12 is the C, so SUBSTRING from 12
        ' with LEN as length yields "Caniche".
        Assert.Equal("Caniche", CStr(BaseDatos.ObtenerValor("SELECT CASE WHEN CHARINDEX(' - ', p.Descripcion)>0 THEN LTRIM(RTRIM(SUBSTRING(p.Descripcion, CHARINDEX(' - ', p.Descripcion)+3, LEN(p.Descripcion)))) ELSE '' END FROM Productos p WHERE Codigo='VARIOS'")))
        ' DISTINCT together with TOP 1 must still translate and return a single row.
        Dim t = BaseDatos.ObtenerTabla("SELECT DISTINCT TOP 1 Activo FROM Productos")
        Assert.Equal(1, t.Rows.Count)
    End Sub

    <Fact>
    Public Sub ColumnaSinTipoConservaLosCentavosDeFilasPosteriores()
        ' Como el estado de cuenta: el primer SELECT del UNION da un 0 entero, el segundo un pago con centavos.
        Dim cuenta = BaseDatos.ObtenerTabla("SELECT 0 AS Haber, 1 AS Id UNION ALL SELECT 1500.75, 2")
        ' The column's type must not be fixed by the integer 0 in the first row, or 1500.75 would
        ' lose its cents; the all-integer Id column stays Long.
        Assert.Equal({0D, 1500.75D}, cuenta.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToDecimal(r("Haber"))))
        Assert.Equal(GetType(Long), cuenta.Columns("Id").DataType)
        ' Como los informes: ISNULL(g.Gastos,0) vale 0 en la primera fila y 2500.5 en la siguiente.
        Dim gastos = BaseDatos.ObtenerTabla("SELECT ISNULL(g.Gastos,0) AS Gastos FROM (SELECT 1 AS P UNION SELECT 2) per " &
                                            "LEFT JOIN (SELECT 2 AS P, 2500.5 AS Gastos) g ON g.P=per.P ORDER BY per.P")
        Assert.Equal({0D, 2500.5D}, gastos.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToDecimal(r("Gastos"))))
    End Sub

    <Fact>
    Public Sub ColumnasQueEscribeElCodigo()
        ' Writing BajaLogica and CostoBien must work, so both columns have to exist in the schema
        ' Inicializar creates.
        BaseDatos.EjecutarSQL("INSERT INTO GruposClientes (Nombre, BajaLogica) VALUES ('VIP', 0)")
        BaseDatos.EjecutarSQL("UPDATE Productos SET CostoBien=12.5 WHERE Codigo='VARIOS'")
        Assert.Equal(12.5, Convert.ToDouble(BaseDatos.ObtenerValor("SELECT CostoBien FROM Productos WHERE Codigo='VARIOS'")))
    End Sub

End Class
