' Keeps a single SQLite database file for the program and gives the rest of it static helpers to
' read and write that file. Inicializar must run first: it sets the file path and connection
' string in shared fields, builds or upgrades the schema, seeds default rows and rebuilds the
' views, all through the same helpers. Each plain helper opens its own connection and passes the
' SQL through ConvertirSql, so SQL Server–style queries run on SQLite. It binds parameters
' normalized by Param and closes the connection before returning. EnTransaccion and the Tx helpers
' are the one path where several statements share a connection and a transaction, while the backup
' methods copy the database file and keep the newest twenty copies.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO

''' <summary>
''' Static-only class: its whole state is the two shared fields, so every caller in the process
''' works against the same database file.
''' </summary>
Public Class BaseDatos

    ''' <summary>
    ''' Full path of the database file, set by Inicializar; the backup methods copy this file and
    ''' CadenaConexionActual returns it.
    ''' </summary>
    Private Shared _rutaDb As String
    ''' <summary>
    ''' Built from _rutaDb by Inicializar; ObtenerConexion opens every connection with it, so no
    ''' helper here can work before Inicializar has run.
    ''' </summary>
    Private Shared _cadenaConexion As String

    ''' <summary>
    ''' Startup sequence, in an order the later steps depend on. The file is created if absent
    ''' before the first statement runs, the schema is built or upgraded, seed rows go in, and the
    ''' license step runs last. The schema and seed statements are guarded (IF NOT EXISTS, NOT IN,
    ''' OR IGNORE, column checks), so calling this on an existing database mostly adds only what is
    ''' missing.
    ''' </summary>
    Public Shared Sub Inicializar()
        ' CommonApplicationData is the machine-wide application data folder, so every Windows user
        ' of the computer opens the same database file.
        Dim carpeta = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "JalnoLin")
        If Not Directory.Exists(carpeta) Then Directory.CreateDirectory(carpeta)
        _rutaDb = Path.Combine(carpeta, "JalnoLin.db")
        ' Foreign Keys=True asks the provider to turn foreign-key enforcement on for each
        ' connection it opens, since SQLite keeps that setting per connection.
        _cadenaConexion = "Data Source=" & _rutaDb & ";Version=3;Foreign Keys=True;"
        ' CreateFile writes an empty database file; all tables come from CrearEstructura below.
        If Not File.Exists(_rutaDb) Then SQLiteConnection.CreateFile(_rutaDb)
        EjecutarSQL("PRAGMA foreign_keys = ON")
        CrearEstructura()
        ' Must follow CrearEstructura: its INSERT into Usuarios names the VerCostos column, which
        ' an older database only gains inside MigrarEstructura.
        CargarDatosIniciales()
        ' Runs after CrearEstructura has created the LicenciaSistema table.
        LicenciaService.AsegurarLicenciaInicial()
    End Sub

    ''' <summary>
    ''' Opens a new connection on every call; the caller owns it and must dispose it, as every
    ''' helper here does with Using.
    ''' </summary>
    Public Shared Function ObtenerConexion() As SQLiteConnection
        Dim conn As New SQLiteConnection(_cadenaConexion)
        conn.Open()
        Return conn
    End Function

    ''' <summary>Ejecuta un comando no-query. Acepta parámetros posicionales (array o lista).</summary>
    Public Shared Sub EjecutarSQL(sql As String, ParamArray parametros() As SQLiteParameter)
        ' An array argument goes straight into a ParamArray without being wrapped, so the caller's
        ' parameters reach EjecutarSQLArray unchanged, and a call with no parameters passes an
        ' empty array.
        EjecutarSQLArray(sql, parametros)
    End Sub

    Public Shared Sub Ejecutar(sql As String, ParamArray parametros() As SQLiteParameter)
        ' Same behaviour as EjecutarSQL under a second name; both end in EjecutarSQLArray.
        EjecutarSQL(sql, parametros)
    End Sub

    ''' <summary>Ejecuta un INSERT y devuelve el Id nuevo, en la misma conexión.</summary>
    Public Shared Function EjecutarInsertId(sql As String, ParamArray parametros() As SQLiteParameter) As Integer
        ' The INSERT and the SELECT run as one command on one connection, which is what lets
        ' last_insert_rowid, kept by SQLite per connection, see this INSERT. A Nothing result from
        ' ObtenerValorArray becomes 0 through Convert.ToInt32.
        Return Convert.ToInt32(ObtenerValorArray(sql & "; SELECT last_insert_rowid()", parametros))
    End Function

    ''' <summary>
    ''' Every plain non-query goes through here. The SQL Server column-guard form is tried first,
    ''' and only text that does not have that shape is translated and executed. The 120-second
    ''' timeout is set on every command this class builds.
    ''' </summary>
    Public Shared Sub EjecutarSQLArray(sql As String, parametros As SQLiteParameter())
        ' True means the statement was fully dealt with by the emulation, whether or not it
        ' changed anything, so nothing more runs here.
        If EjecutarCompatibilidadSqlServer(sql) Then Return
        Using conexion As SQLiteConnection = ObtenerConexion()
            Using cmd As New SQLiteCommand(ConvertirSql(sql), conexion)
                cmd.CommandTimeout = 120
                AgregarParametros(cmd, parametros)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Emulates the SQL Server idiom that adds a column only when COL_LENGTH reports it missing,
    ''' which SQLite cannot parse. Example: IF COL_LENGTH('Productos','Foto') IS NULL ALTER TABLE
    ''' Productos ADD Foto VARBINARY(MAX) becomes ALTER TABLE Productos ADD COLUMN Foto BLOB when
    ''' Productos has no Foto column. It returns False only when the text lacks this shape; every
    ''' matching statement returns True.
    ''' </summary>
    Private Shared Function EjecutarCompatibilidadSqlServer(sql As String) As Boolean
        Dim match = System.Text.RegularExpressions.Regex.Match(
            sql,
            "^\s*IF\s+COL_LENGTH\('([^']+)',\s*'([^']+)'\)\s+IS\s+NULL\s+ALTER\s+TABLE\s+(\S+)\s+ADD\s+(\S+)\s+(.+?)\s*$",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        If Not match.Success Then Return False

        ' Groups 1 and 2 are the table and column tested by COL_LENGTH, groups 3 and 4 the ones
        ' named in ALTER TABLE, and group 5 the rest of the line (the SQL Server type and any
        ' options).
        Dim tablaCondicion As String = match.Groups(1).Value
        Dim columnaCondicion As String = match.Groups(2).Value
        Dim tablaAlter As String = match.Groups(3).Value
        Dim columnaAlter As String = match.Groups(4).Value
        Dim definicionOriginal As String = match.Groups(5).Value.Trim()

        ' When the tested and altered names differ, the statement still counts as handled and
        ' nothing is executed.
        If Not String.Equals(tablaCondicion, tablaAlter, System.StringComparison.OrdinalIgnoreCase) Then Return True
        If Not String.Equals(columnaCondicion, columnaAlter, System.StringComparison.OrdinalIgnoreCase) Then Return True

        Dim columnas = ObtenerTabla("PRAGMA table_info(" & tablaCondicion & ")")
        Dim existe As Boolean = False
        For Each fila As DataRow In columnas.Rows
            If String.Equals(CStr(fila("name")), columnaCondicion, System.StringComparison.OrdinalIgnoreCase) Then
                existe = True
                Exit For
            End If
        Next

        ' A column that already exists, matched without regard to case, ends the call with no
        ' change.
        If existe Then Return True

        ' Only two SQLite types come out of this: a definition containing VARBINARY becomes BLOB
        ' and any other becomes TEXT, and the original's NOT NULL or DEFAULT options are not
        ' carried over.
        Dim definicion As String = If(definicionOriginal.IndexOf("VARBINARY", StringComparison.OrdinalIgnoreCase) >= 0, "BLOB", "TEXT")
        ' This generated ALTER has no IF prefix, so the nested EjecutarSQL call does not match the
        ' guard pattern again and goes straight to execution.
        EjecutarSQL("ALTER TABLE " & tablaCondicion & " ADD COLUMN " & columnaCondicion & " " & definicion)
        Return True
    End Function

    ''' <summary>
    ''' Reads the whole result into a DataTable that keeps no link to the database; the connection
    ''' is closed before the table is returned.
    ''' </summary>
    Public Shared Function ObtenerTabla(sql As String, ParamArray parametros() As SQLiteParameter) As DataTable
        Dim tabla As New DataTable
        Using conexion As SQLiteConnection = ObtenerConexion()
            Using cmd As New SQLiteCommand(ConvertirSql(sql), conexion)
                cmd.CommandTimeout = 120
                AgregarParametros(cmd, parametros)
                Using rd = cmd.ExecuteReader()
                    LlenarTabla(tabla, rd)
                End Using
            End Using
        End Using
        Return tabla
    End Function

    ''' <summary>
    ''' Fills tabla as SQLiteDataAdapter does (column names, and types as SQLite gives them for the
    ''' first row), except for a column without a declared type (a literal 0, IFNULL(...,0), a UNION)
    ''' that the first row types as integer while a later row holds a fraction: the adapter would
    ''' round 1500.75 into it, so it becomes Decimal, as on SQL Server. All-whole columns stay Int64.
    ''' </summary>
    Private Shared Sub LlenarTabla(tabla As DataTable, rd As SQLiteDataReader)
        Dim tipos = Enumerable.Range(0, rd.FieldCount).Select(Function(i) rd.GetFieldType(i)).ToArray()
        Dim nombres = Enumerable.Range(0, rd.FieldCount).Select(Function(i) rd.GetName(i)).ToArray()
        ' All rows are buffered first because a column's type can only be settled after every row
        ' has been seen, and the DataTable columns must exist before any row is loaded.
        Dim filas As New List(Of Object())
        While rd.Read()
            Dim valores(rd.FieldCount - 1) As Object
            rd.GetValues(valores)
            filas.Add(valores)
        End While
        For i = 0 To tipos.Length - 1
            Dim col = i
            ' Worked example: IFNULL(SUM(Monto),0) over rows 0, 250.0 and 1500.75 starts as Int64
            ' from the first row. 250.0 passes because Math.Truncate leaves it unchanged, but
            ' 1500.75 does not, so the column is added as Decimal and all three values load as
            ' Decimal. With only 0 and 250.0 the column stays Int64.
            If tipos(i) Is GetType(Long) AndAlso filas.Any(Function(f) TypeOf f(col) Is Double AndAlso CDbl(f(col)) <> Math.Truncate(CDbl(f(col)))) Then tipos(i) = GetType(Decimal)
            ' The adapter's names: "Column1" for a blank one, a number after a repeated one.
            Dim raiz = nombres(i), nombre = raiz, n = 0
            ' Example: reader names '', 'Total', 'Total' give columns Column1, Total and Total1,
            ' and a second blank name after Column1 gives Column2.
            If raiz = "" Then raiz = "Column" : n = 1 : nombre = "Column1"
            While tabla.Columns.Contains(nombre) : n += 1 : nombre = raiz & n : End While
            tabla.Columns.Add(nombre, tipos(i))
        Next
        ' BeginLoadData suspends notifications, index upkeep and constraints while rows load, and
        ' EndLoadData restores them. LoadDataRow with True converts each value to its column's
        ' type and marks the row Unchanged, so the table reports no pending changes until it is
        ' edited.
        tabla.BeginLoadData()
        For Each valores In filas : tabla.LoadDataRow(valores, True) : Next
        tabla.EndLoadData()
    End Sub

    Public Shared Function ObtenerValor(sql As String, ParamArray parametros() As SQLiteParameter) As Object
        Return ObtenerValorArray(sql, parametros)
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, mapping both an empty result and SQL NULL to
    ''' Nothing; a caller wrapping it in Convert.ToInt32 gets 0 in either case. Unlike
    ''' EjecutarSQLArray, it never tries the COL_LENGTH emulation.
    ''' </summary>
    Public Shared Function ObtenerValorArray(sql As String, parametros As SQLiteParameter()) As Object
        Using conexion As SQLiteConnection = ObtenerConexion()
            Using cmd As New SQLiteCommand(ConvertirSql(sql), conexion)
                cmd.CommandTimeout = 120
                AgregarParametros(cmd, parametros)
                Dim v = cmd.ExecuteScalar()
                Return If(v Is Nothing OrElse v Is DBNull.Value, Nothing, v)
            End Using
        End Using
    End Function

    Public Shared Function Param(nombre As String, valor As Object) As SQLiteParameter
        Return New SQLiteParameter(nombre) With {.Value = NormalizarValorParametro(valor)}
    End Function

    ''' <summary>
    ''' For byte arrays: the type is fixed as Binary so the value is stored as a BLOB, and Nothing
    ''' becomes SQL NULL. The CType to Object lets If return either the array or DBNull.
    ''' </summary>
    Public Shared Function ParamBin(nombre As String, bytes As Byte()) As SQLiteParameter
        Return New SQLiteParameter(nombre, Data.DbType.Binary) With {.Value = If(bytes Is Nothing, CType(DBNull.Value, Object), bytes)}
    End Function

    ''' <summary>
    ''' Runs accion inside one transaction on one connection, committing if it returns and rolling
    ''' back if it throws. Work inside accion must use EjecutarSQLTx, ObtenerValorTx and UltimoIdTx
    ''' with the conn and tx it receives, because the plain helpers open their own connection and
    ''' are not part of this transaction.
    ''' </summary>
    Public Shared Sub EnTransaccion(accion As Action(Of SQLiteConnection, SQLiteTransaction))
        Using conn As SQLiteConnection = ObtenerConexion()
            Using tx = conn.BeginTransaction()
                Try
                    accion(conn, tx)
                    tx.Commit()
                Catch
                    ' A failing rollback is ignored so that Throw rethrows the exception raised by
                    ' accion or Commit, not the rollback's.
                    Try : tx.Rollback() : Catch : End Try
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Transaction counterpart of EjecutarSQLArray, with the same translation, timeout and binding
    ''' but without the COL_LENGTH emulation. It runs on the caller's connection and transaction,
    ''' and the caller keeps that connection open.
    ''' </summary>
    Public Shared Sub EjecutarSQLTx(conn As SQLiteConnection, tx As SQLiteTransaction, sql As String, ParamArray parametros() As SQLiteParameter)
        Using cmd As New SQLiteCommand(ConvertirSql(sql), conn)
            cmd.Transaction = tx
            cmd.CommandTimeout = 120
            AgregarParametros(cmd, parametros)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Scalar read on the caller's connection and transaction, so it sees rows written earlier in
    ''' the same transaction; an empty result or NULL gives Nothing.
    ''' </summary>
    Public Shared Function ObtenerValorTx(conn As SQLiteConnection, tx As SQLiteTransaction, sql As String, ParamArray parametros() As SQLiteParameter) As Object
        Using cmd As New SQLiteCommand(ConvertirSql(sql), conn)
            cmd.Transaction = tx
            cmd.CommandTimeout = 120
            AgregarParametros(cmd, parametros)
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse v Is DBNull.Value, Nothing, v)
        End Using
    End Function

    ''' <summary>
    ''' Id of the last row inserted on this connection, so it must be called after the INSERT on the
    ''' same conn. SQLite reports 0 when the connection has inserted nothing, and a missing value
    ''' also returns 0.
    ''' </summary>
    Public Shared Function UltimoIdTx(conn As SQLiteConnection, tx As SQLiteTransaction) As Integer
        Dim v = ObtenerValorTx(conn, tx, "SELECT last_insert_rowid()")
        If v Is Nothing OrElse v Is DBNull.Value Then Return 0
        Return Convert.ToInt32(v)
    End Function

    ''' <summary>
    ''' Snapshot of one product's prices for the history table. CostoBien is Costo raised by the
    ''' supplier's ResultadoFormulaPorcentaje when AplicarFormula is 1 or NULL, and plain Costo
    ''' otherwise; the LEFT JOIN makes a product with no supplier count as 0%. Example: Costo 1000
    ''' at 21% gives 1000*(1+21/100.0) = 1210. ConvertirSql turns ISNULL into IFNULL, and an Id
    ''' matching no product inserts no row.
    ''' </summary>
    Private Shared ReadOnly _sqlHistPrecio As String =
        "INSERT INTO HistorialPrecioProducto (ProductoId, Costo, CostoBien, PrecioVenta, Motivo) " &
        "SELECT p.Id, p.Costo, CAST(CASE WHEN ISNULL(p.AplicarFormula,1)=1 THEN p.Costo*(1+ISNULL(pr.ResultadoFormulaPorcentaje,0)/100.0) ELSE p.Costo END AS DECIMAL(18,2)), p.PrecioEfectivo, @M " &
        "FROM Productos p LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId WHERE p.Id=@P"

    ''' <summary>
    ''' Runs on its own connection and swallows any error, so a failed history row never reaches the
    ''' caller; a Nothing motivo is stored as an empty string.
    ''' </summary>
    Public Shared Sub RegistrarHistorialPrecio(productoId As Integer, motivo As String)
        Try
            EjecutarSQL(_sqlHistPrecio, Param("@P", productoId), Param("@M", If(motivo, "")))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Errors are not caught here, so a failure inside EnTransaccion rolls back the whole unit of
    ''' work together with the price change it records.
    ''' </summary>
    Public Shared Sub RegistrarHistorialPrecioTx(conn As SQLiteConnection, tx As SQLiteTransaction, productoId As Integer, motivo As String)
        EjecutarSQLTx(conn, tx, _sqlHistPrecio, Param("@P", productoId), Param("@M", If(motivo, "")))
    End Sub

    ''' <summary>
    ''' Converts .NET values to what the columns here store. Booleans become 1 or 0 to match the
    ''' INTEGER flag columns. Dates become invariant yyyy-MM-dd HH:mm:ss text, the layout
    ''' CURRENT_TIMESTAMP defaults use, so stored dates compare and sort as text. Nothing and DBNull
    ''' both become DBNull, and any other value passes unchanged.
    ''' </summary>
    Private Shared Function NormalizarValorParametro(valor As Object) As Object
        If valor Is Nothing OrElse valor Is DBNull.Value Then Return DBNull.Value
        If TypeOf valor Is Boolean Then
            Return If(CBool(valor), 1, 0)
        ElseIf TypeOf valor Is Date Then
            Return CDate(valor).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        ElseIf TypeOf valor Is DateTimeOffset Then
            ' Takes the offset's clock time as written and drops the offset itself, with no
            ' conversion to another time zone.
            Return DirectCast(valor, DateTimeOffset).DateTime.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End If
        Return valor
    End Function

    Public Shared Function HacerBackupSilencioso() As String
        Return HacerBackupSilencioso(Nothing)
    End Function

    ''' <summary>
    ''' Copies the database file to a timestamped file and returns its path. With no folder given,
    ''' it uses a backup folder under My Documents and creates that folder if it is missing.
    ''' </summary>
    Public Shared Function HacerBackupSilencioso(carpeta As String) As String
        If String.IsNullOrWhiteSpace(carpeta) Then
            carpeta = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "JalnoLin_Backup")
        End If
        If Not Directory.Exists(carpeta) Then Directory.CreateDirectory(carpeta)
        ' The name carries the local time to the second, so two backups in the same second get the
        ' same name and the second copy overwrites the first.
        Dim destino = Path.Combine(carpeta, "JalnoLin_" & Date.Now.ToString("yyyyMMdd_HHmmss") & ".db")
        File.Copy(_rutaDb, destino, True)
        ' Keeps the 20 newest backups in that folder and deletes the older ones.
        LimpiarBackupsViejos(carpeta, "JalnoLin_*.db", 20)
        Return destino
    End Function

    ''' <summary>
    ''' Sorting names in descending order puts the newest first because the yyyyMMdd_HHmmss stamp
    ''' sorts as text in time order, and Skip leaves only the files beyond the first conservar.
    ''' Example: 23 backups with conservar 20 delete the three oldest. A file that cannot be
    ''' deleted, or an error listing the folder, is ignored so the backup itself still succeeds.
    ''' </summary>
    Private Shared Sub LimpiarBackupsViejos(carpeta As String, patron As String, conservar As Integer)
        Try
            Dim archivos = Directory.GetFiles(carpeta, patron).
                OrderByDescending(Function(f) f).Skip(conservar)
            For Each a In archivos
                Try : File.Delete(a) : Catch : End Try
            Next
        Catch
        End Try
    End Sub

    Public Shared Sub HacerBackup()
        HacerBackup(Nothing)
    End Sub

    ''' <summary>
    ''' Makes the same backup and then shows the destination path in a message box; if the copy
    ''' throws, the exception propagates and no message is shown.
    ''' </summary>
    Public Shared Sub HacerBackup(carpeta As String)
        Dim destino = HacerBackupSilencioso(carpeta)
        MessageBox.Show("Backup guardado en:" & vbCrLf & destino, "Backup OK",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Returns the database file path set by Inicializar, or Nothing before that call.
    ''' </summary>
    Public Shared ReadOnly Property CadenaConexionActual As String
        Get
            Return _rutaDb
        End Get
    End Property

    ''' <summary>
    ''' Builds or upgrades the schema on every start. CREATE TABLE IF NOT EXISTS leaves an existing
    ''' table's columns as they are, so newer columns reach existing databases through
    ''' AsegurarColumna and MigrarEstructura. Seed rows are guarded with NOT IN or NOT EXISTS so
    ''' repeated runs add nothing twice. Views are dropped first and rebuilt by CrearVistas at the
    ''' end, after every table they read has its final columns.
    ''' </summary>
    Private Shared Sub CrearEstructura()
        EjecutarSQL("DROP VIEW IF EXISTS vw_AgendaTurnos")
        EjecutarSQL("DROP VIEW IF EXISTS vw_RecordatoriosPendientes")

        ' Flag columns such as Activa are INTEGER 0/1, which is what Param sends for Booleans, and
        ' date columns default to CURRENT_TIMESTAMP text.
        EjecutarSQL("CREATE TABLE IF NOT EXISTS Sucursales (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL, Domicilio TEXT, Telefono TEXT, ListaPrecioId INTEGER, Activa INTEGER NOT NULL DEFAULT 1, FechaCreacion TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Usuarios (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL, Usuario TEXT NOT NULL UNIQUE, Password TEXT NOT NULL, Rol TEXT NOT NULL DEFAULT 'Mostrador', SucursalId INTEGER, Activo INTEGER NOT NULL DEFAULT 1, FechaCreacion TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS ConfiguracionEmpresa (Id INTEGER PRIMARY KEY AUTOINCREMENT, RazonSocial TEXT NOT NULL, NombreFantasia TEXT, Cuit TEXT, CondicionIva TEXT, PuntoVenta INTEGER, Domicilio TEXT, Telefono TEXT, Email TEXT, Logo BLOB, UsaFacturacionAfip INTEGER NOT NULL DEFAULT 0, FechaActualizacion TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Clientes (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL, Apellido TEXT NOT NULL, DNI TEXT, Telefono TEXT, WhatsApp TEXT, Email TEXT, Domicilio TEXT, Localidad TEXT, Observaciones TEXT, Activo INTEGER NOT NULL DEFAULT 1, FechaAlta TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Especies (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL UNIQUE)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Razas (Id INTEGER PRIMARY KEY AUTOINCREMENT, EspecieId INTEGER, Nombre TEXT NOT NULL)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Mascotas (Id INTEGER PRIMARY KEY AUTOINCREMENT, ClienteId INTEGER NOT NULL, Nombre TEXT NOT NULL, EspecieId INTEGER, RazaId INTEGER, Sexo TEXT, Color TEXT, PesoKg REAL, Chip TEXT, Castrado INTEGER NOT NULL DEFAULT 0, Alergias TEXT, MedicacionHabitual TEXT, Observaciones TEXT, Activa INTEGER NOT NULL DEFAULT 1, FechaAlta TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Vacunas (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL, EspecieId INTEGER, FrecuenciaMeses INTEGER)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Turnos (Id INTEGER PRIMARY KEY AUTOINCREMENT, ClienteId INTEGER, ClienteManual TEXT, MascotaId INTEGER, MascotaManual TEXT, ServicioId INTEGER, ServicioManual TEXT, ProfesionalId INTEGER, ResponsableManual TEXT, SucursalId INTEGER, SucursalManual TEXT, UsuarioId INTEGER, Inicio TEXT NOT NULL, Fin TEXT, Estado TEXT NOT NULL DEFAULT 'Pendiente', Canal TEXT NOT NULL DEFAULT 'Mostrador', Observaciones TEXT, ModoManual INTEGER NOT NULL DEFAULT 0, FechaCreacion TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Servicios (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL, Tipo TEXT NOT NULL, DuracionMinutos INTEGER NOT NULL DEFAULT 30, PrecioBase REAL NOT NULL DEFAULT 0, Activo INTEGER NOT NULL DEFAULT 1)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Recordatorios (Id INTEGER PRIMARY KEY AUTOINCREMENT, ClienteId INTEGER, MascotaId INTEGER, Tipo TEXT NOT NULL, Mensaje TEXT NOT NULL, FechaProgramada TEXT NOT NULL, Canal TEXT NOT NULL DEFAULT 'Mostrador', Estado TEXT NOT NULL DEFAULT 'Pendiente')")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Categorias (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL, Descripcion TEXT, Activa INTEGER NOT NULL DEFAULT 1)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS PagosCuentaCorriente (Id INTEGER PRIMARY KEY AUTOINCREMENT, ClienteId INTEGER NOT NULL, Fecha TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, Monto REAL NOT NULL DEFAULT 0, FormaPago TEXT, Observaciones TEXT, UsuarioId INTEGER)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Gastos (Id INTEGER PRIMARY KEY AUTOINCREMENT, Fecha TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, Categoria TEXT, Descripcion TEXT, Monto REAL NOT NULL DEFAULT 0, FormaPago TEXT, SucursalId INTEGER, UsuarioId INTEGER)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Proveedores (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL, Cuit TEXT, Contacto TEXT, Telefono TEXT, WhatsApp TEXT, Email TEXT, Domicilio TEXT, Localidad TEXT, Provincia TEXT, CondicionIva TEXT, PlazoPago TEXT, Web TEXT, Observaciones TEXT, Formula TEXT, Activo INTEGER NOT NULL DEFAULT 1)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Productos (Id INTEGER PRIMARY KEY AUTOINCREMENT, Codigo TEXT NOT NULL UNIQUE, Descripcion TEXT NOT NULL, CategoriaId INTEGER, ProveedorId INTEGER, Foto BLOB, PrecioEfectivo REAL NOT NULL DEFAULT 0, PrecioTarjeta REAL NOT NULL DEFAULT 0, PrecioMayorista REAL NOT NULL DEFAULT 0, Costo REAL NOT NULL DEFAULT 0, StockActual INTEGER NOT NULL DEFAULT 0, StockMinimo INTEGER NOT NULL DEFAULT 5, StockCritico INTEGER NOT NULL DEFAULT 2, Unidad TEXT NOT NULL DEFAULT 'Unidad', Peso REAL NOT NULL DEFAULT 0, CodigoBarra TEXT, Activo INTEGER NOT NULL DEFAULT 1, FechaCreacion TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS ListasPrecios (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL, TipoPrecio TEXT NOT NULL, Porcentaje REAL NOT NULL DEFAULT 0, Redondeo REAL NOT NULL DEFAULT 1, Activa INTEGER NOT NULL DEFAULT 1, FechaActualizacion TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS ProductoStockSucursal (Id INTEGER PRIMARY KEY AUTOINCREMENT, ProductoId INTEGER NOT NULL, SucursalId INTEGER NOT NULL, StockActual INTEGER NOT NULL DEFAULT 0, StockMinimo INTEGER NOT NULL DEFAULT 5, StockCritico INTEGER NOT NULL DEFAULT 2, FechaActualizacion TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, UNIQUE(ProductoId, SucursalId))")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS MovimientosStock (Id INTEGER PRIMARY KEY AUTOINCREMENT, ProductoId INTEGER NOT NULL, SucursalId INTEGER, Tipo TEXT NOT NULL, Cantidad INTEGER NOT NULL, StockAnterior INTEGER NOT NULL, StockNuevo INTEGER NOT NULL, Motivo TEXT, UsuarioId INTEGER, VentaId INTEGER, Fecha TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Ventas (Id INTEGER PRIMARY KEY AUTOINCREMENT, ClienteId INTEGER, ClienteManual TEXT, MascotaId INTEGER, UsuarioId INTEGER NOT NULL, SucursalId INTEGER, FormaPago TEXT NOT NULL DEFAULT 'Efectivo', Subtotal REAL NOT NULL DEFAULT 0, Descuento REAL NOT NULL DEFAULT 0, Impuesto REAL NOT NULL DEFAULT 0, IIBB REAL NOT NULL DEFAULT 0, Total REAL NOT NULL DEFAULT 0, Estado TEXT NOT NULL DEFAULT 'Confirmada', Observaciones TEXT, Fecha TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS DetalleVentas (Id INTEGER PRIMARY KEY AUTOINCREMENT, VentaId INTEGER NOT NULL, ProductoId INTEGER, ServicioId INTEGER, ProveedorId INTEGER, Descripcion TEXT NOT NULL, Cantidad REAL NOT NULL DEFAULT 1, PrecioUnitario REAL NOT NULL DEFAULT 0, CostoUnitario REAL NOT NULL DEFAULT 0, Subtotal REAL NOT NULL DEFAULT 0)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS ProductoCostosProveedor (Id INTEGER PRIMARY KEY AUTOINCREMENT, ProductoId INTEGER NOT NULL, ProveedorId INTEGER NOT NULL, Fecha TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, Costo REAL NOT NULL DEFAULT 0, CodigoProveedor TEXT, Observaciones TEXT)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Pedidos (Id INTEGER PRIMARY KEY AUTOINCREMENT, Fecha TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, ClienteId INTEGER, ClienteManual TEXT, Telefono TEXT, ProductoId INTEGER, Descripcion TEXT NOT NULL, Cantidad REAL NOT NULL DEFAULT 1, Total REAL NOT NULL DEFAULT 0, Pagado REAL NOT NULL DEFAULT 0, FechaPrometida TEXT, Estado TEXT NOT NULL DEFAULT 'Pendiente', Canal TEXT NOT NULL DEFAULT 'Mostrador', Observaciones TEXT, FechaActualizacion TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS FacturasAfip (Id INTEGER PRIMARY KEY AUTOINCREMENT, VentaId INTEGER NOT NULL, PuntoVenta INTEGER NOT NULL, TipoComprobante INTEGER NOT NULL, NumeroComprobante INTEGER NOT NULL, Cae TEXT, VencimientoCae TEXT, ImporteTotal REAL NOT NULL DEFAULT 0, Estado TEXT NOT NULL DEFAULT 'Pendiente', FechaSolicitud TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, FechaAnulacion TEXT, MotivoAnulacion TEXT, AnuladaPorUsuarioId INTEGER)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS Auditoria (Id INTEGER PRIMARY KEY AUTOINCREMENT, UsuarioId INTEGER, Tabla TEXT, RegistroId INTEGER, Accion TEXT, Detalle TEXT, Fecha TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        '============================================================
        ' INGRESOS DE MERCADERÍA (costos y precios por compra)
        '============================================================
        EjecutarSQL("CREATE TABLE IF NOT EXISTS Ingresos (Id INTEGER PRIMARY KEY AUTOINCREMENT, Fecha TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, ProveedorId INTEGER, SucursalId INTEGER, UsuarioId INTEGER, NroFactura TEXT, FechaFactura TEXT, Total REAL NOT NULL DEFAULT 0, TotalBien REAL NOT NULL DEFAULT 0)")

        EjecutarSQL("CREATE TABLE IF NOT EXISTS IngresoDetalle (Id INTEGER PRIMARY KEY AUTOINCREMENT, IngresoId INTEGER NOT NULL, ProductoId INTEGER, Descripcion TEXT, Cantidad INTEGER NOT NULL DEFAULT 0, CostoUnitario REAL NOT NULL DEFAULT 0, CostoBien REAL NOT NULL DEFAULT 0, ProvPct REAL NOT NULL DEFAULT 0, Formula TEXT, PrecioVenta REAL NOT NULL DEFAULT 0, Importe REAL NOT NULL DEFAULT 0, ImporteBien REAL NOT NULL DEFAULT 0)")

        ' Migración: ingresos anteriores pueden no tener las columnas nuevas
        AsegurarColumna("Ingresos", "NroFactura", "TEXT")
        AsegurarColumna("Ingresos", "FechaFactura", "TEXT")
        AsegurarColumna("Ingresos", "TotalBien", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("IngresoDetalle", "ProvPct", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("IngresoDetalle", "ImporteBien", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("IngresoDetalle", "Formula", "TEXT")

        '============================================================
        ' HISTORIAL DE PRECIOS (snapshot de costo y precio de venta de cada
        ' producto al pasar el tiempo: al cambiar el costo, al cambiar el
        ' precio de venta, y en cada ingreso de mercadería).
        '============================================================
        EjecutarSQL("CREATE TABLE IF NOT EXISTS HistorialPrecioProducto (Id INTEGER PRIMARY KEY AUTOINCREMENT, ProductoId INTEGER NOT NULL, Fecha TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP, Costo REAL NOT NULL DEFAULT 0, CostoBien REAL NOT NULL DEFAULT 0, PrecioVenta REAL NOT NULL DEFAULT 0, Motivo TEXT)")

        ' Índices para que el Kardex responda instantáneamente, incluso con varios años de historial
        EjecutarSQL("CREATE INDEX IF NOT EXISTS IX_HistPrecio_Prod_Fecha ON HistorialPrecioProducto (ProductoId, Fecha)")
        ' Both indexes lead with ProductoId and then Fecha, so one product's history filtered or
        ' ordered by date can be read straight from the index.
        EjecutarSQL("CREATE INDEX IF NOT EXISTS IX_MovStock_Prod_Fecha ON MovimientosStock (ProductoId, Fecha)")

        ' Licencia local del software.
        EjecutarSQL("CREATE TABLE IF NOT EXISTS LicenciaSistema (Id INTEGER PRIMARY KEY CHECK (Id = 1), Clave TEXT NOT NULL, FechaLimite TEXT NOT NULL, UltimoCodigo TEXT, FechaActualizacion TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")

        ' Tipos de servicio (en lugar de texto libre)
        EjecutarSQL("CREATE TABLE IF NOT EXISTS TiposServicio (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL, Activo INTEGER NOT NULL DEFAULT 1)")
        ' Adds only the default service types not already present. NOT IN compares exact text, so
        ' a name differing in case or spacing counts as new.
        EjecutarSQL("INSERT INTO TiposServicio (Nombre) SELECT Nombre FROM (SELECT 'Baño' AS Nombre UNION ALL SELECT 'Peluquería' UNION ALL SELECT 'Consulta' UNION ALL SELECT 'Vacunación' UNION ALL SELECT 'Venta' UNION ALL SELECT 'Otro') v WHERE Nombre NOT IN (SELECT Nombre FROM TiposServicio)")
        ' Rellenar con tipos sueltos previos en la tabla Servicios
        EjecutarSQL("INSERT INTO TiposServicio (Nombre) SELECT DISTINCT Tipo FROM Servicios WHERE Tipo IS NOT NULL AND TRIM(Tipo)<>'' AND Tipo NOT IN (SELECT Nombre FROM TiposServicio)")

        '============================================================
        ' ACUERDOS (descuentos con porcentaje, aplicables en ventas)
        '============================================================
        EjecutarSQL("CREATE TABLE IF NOT EXISTS Acuerdos (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL, Porcentaje REAL NOT NULL DEFAULT 0, Observacion TEXT, Activo INTEGER NOT NULL DEFAULT 1)")

        ' Formas de pago con costo (comisión tarjeta, o a futuro mercado pago con tarifa %)
        EjecutarSQL("CREATE TABLE IF NOT EXISTS FormasPago (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL, TieneCosto INTEGER NOT NULL DEFAULT 0, Porcentaje REAL NOT NULL DEFAULT 0, MontoFijo REAL NOT NULL DEFAULT 0, Observacion TEXT, Activo INTEGER NOT NULL DEFAULT 1)")
        ' Default payment methods, all without cost (TieneCosto 0); names already present are
        ' skipped, and existing rows are left untouched.
        EjecutarSQL("INSERT INTO FormasPago (Nombre, TieneCosto) SELECT Nombre,0 FROM (SELECT 'Efectivo' AS Nombre UNION ALL SELECT 'Tarjeta' UNION ALL SELECT 'Transferencia' UNION ALL SELECT 'Débito' UNION ALL SELECT 'QR' UNION ALL SELECT 'Cuenta corriente') v WHERE Nombre NOT IN (SELECT Nombre FROM FormasPago)")

        ' Roles de venta (independientes del perfil de acceso)
        EjecutarSQL("CREATE TABLE IF NOT EXISTS Roles (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL, Activo INTEGER NOT NULL DEFAULT 1)")
        EjecutarSQL("CREATE TABLE IF NOT EXISTS PermisosRol (Id INTEGER PRIMARY KEY AUTOINCREMENT, Rol TEXT NOT NULL, Clave TEXT NOT NULL, Permitido INTEGER NOT NULL DEFAULT 1)")
        ' Seeds the default sale roles the same way; the next statement then adds any role name
        ' already used in Usuarios.
        EjecutarSQL("INSERT INTO Roles (Nombre) SELECT Nombre FROM (SELECT 'Administrador' AS Nombre UNION ALL SELECT 'Mostrador' UNION ALL SELECT 'Baño' UNION ALL SELECT 'Consultorio' UNION ALL SELECT 'Veterinario' UNION ALL SELECT 'Stock') v WHERE Nombre NOT IN (SELECT Nombre FROM Roles)")
        ' Los roles que ya estaban cargados en Usuarios se incorporan también a la tabla Roles
        EjecutarSQL("INSERT INTO Roles (Nombre) SELECT DISTINCT Rol FROM Usuarios WHERE Rol IS NOT NULL AND TRIM(Rol)<>'' AND Rol NOT IN (SELECT Nombre FROM Roles)")

        ' ---- Catálogo por defecto (Varios / Baños y peluquerias) ----
        ' "Ventas" -> "Varios"
        EjecutarSQL("UPDATE Categorias SET Nombre='Varios' WHERE Id=(SELECT Id FROM Categorias WHERE TRIM(Nombre)='Ventas' ORDER BY Id LIMIT 1) AND NOT EXISTS (SELECT 1 FROM Categorias WHERE TRIM(Nombre)='Varios')")
        ' Runs after the rename above, so it inserts 'Varios' only when there was neither a
        ' 'Varios' nor a 'Ventas' to rename; TRIM makes names with stray spaces match.
        EjecutarSQL("INSERT INTO Categorias (Nombre) SELECT 'Varios' WHERE NOT EXISTS (SELECT 1 FROM Categorias WHERE TRIM(Nombre)='Varios')")
        ' Moves every product of any 'Ventas' category, and the VARIOS article wherever it is, to
        ' the lowest-Id 'Varios'. It runs before 'Ventas' is deactivated, although the match is by
        ' name and not by Activa.
        EjecutarSQL("UPDATE Productos SET CategoriaId=(SELECT Id FROM Categorias WHERE TRIM(Nombre)='Varios' ORDER BY Id LIMIT 1) WHERE CategoriaId IN (SELECT Id FROM Categorias WHERE TRIM(Nombre)='Ventas') OR Codigo='VARIOS'")
        ' Quita 'Ventas' de la lista de categorías (se desactiva, no se borra)
        EjecutarSQL("UPDATE Categorias SET Activa=0 WHERE TRIM(Nombre)='Ventas'")
        ' Forces the 'Varios' that products now point to back to active, even if it had been
        ' deactivated.
        EjecutarSQL("UPDATE Categorias SET Activa=1 WHERE Id=(SELECT Id FROM Categorias WHERE TRIM(Nombre)='Varios' ORDER BY Id LIMIT 1)")
        ' Nueva: Baños y peluquerias
        EjecutarSQL("INSERT INTO Categorias (Nombre) SELECT 'Baños y peluquerias' WHERE NOT EXISTS (SELECT 1 FROM Categorias WHERE Nombre='Baños y peluquerias')")
        ' ---- Artículos por defecto ----
        ' Varios (para venta rápida de cosas no definidas antes)
        EjecutarSQL("INSERT INTO Productos (Codigo,Descripcion,CategoriaId,Activo,PrecioEfectivo,Costo,StockActual) SELECT 'VARIOS', 'Varios', (SELECT Id FROM Categorias WHERE TRIM(Nombre)='Varios' ORDER BY Id LIMIT 1), 0, 0, 0, 0 WHERE NOT EXISTS (SELECT 1 FROM Productos WHERE Codigo='VARIOS')")
        ' Baño y peluquería
        EjecutarSQL("INSERT INTO Productos (Codigo,Descripcion,CategoriaId,Activo,PrecioEfectivo,Costo,StockActual) SELECT 'BANOPELU', 'Baño y peluquería', (SELECT Id FROM Categorias WHERE Nombre='Baños y peluquerias' LIMIT 1), 0, 0, 0, 0 WHERE NOT EXISTS (SELECT 1 FROM Productos WHERE Codigo='BANOPELU')")

        '============================================================
        ' ÍNDICES (aceleran Historial, Kardex, Informes, Whatsapp, Agenda)
        '============================================================
        Dim indices() As String = {
            "CREATE INDEX IF NOT EXISTS IX_DetVentas_VentaId ON DetalleVentas (VentaId)",
            "CREATE INDEX IF NOT EXISTS IX_DetVentas_ProductoId ON DetalleVentas (ProductoId)",
            "CREATE INDEX IF NOT EXISTS IX_DetVentas_ServicioId ON DetalleVentas (ServicioId)",
            "CREATE INDEX IF NOT EXISTS IX_Ventas_Fecha ON Ventas (Fecha)",
            "CREATE INDEX IF NOT EXISTS IX_Ventas_ClienteId ON Ventas (ClienteId)",
            "CREATE INDEX IF NOT EXISTS IX_PagosCC_ClienteId ON PagosCuentaCorriente (ClienteId)",
            "CREATE INDEX IF NOT EXISTS IX_PSS_Prod_Suc ON ProductoStockSucursal (ProductoId, SucursalId)",
            "CREATE INDEX IF NOT EXISTS IX_Gastos_Fecha ON Gastos (Fecha)",
            "CREATE INDEX IF NOT EXISTS IX_Mascotas_ClienteId ON Mascotas (ClienteId)",
            "CREATE INDEX IF NOT EXISTS IX_Productos_Codigo ON Productos (Codigo)",
            "CREATE INDEX IF NOT EXISTS IX_Turnos_Inicio ON Turnos (Inicio)",
            "CREATE INDEX IF NOT EXISTS IX_SPS_Serv_Suc ON ServicioPrecioSucursal (ServicioId, SucursalId)"}
        ' Each index is created in its own Try, so one that fails to build, for instance on a
        ' table that does not exist yet, is skipped without stopping the others or startup. IF NOT
        ' EXISTS lets a later start create it.
        For Each idx In indices
            Try : EjecutarSQL(idx) : Catch : End Try
        Next

        ' Must run before the two history inserts below, which read Productos.AplicarFormula and
        ' Proveedores.ResultadoFormulaPorcentaje, columns an older database only gains here. The
        ' first insert dates each product's starting snapshot '2000-01-01' so it sorts before any
        ' real entry. The second adds an 'Ingreso mercadería' row for each goods-receipt line not
        ' yet recorded for that product, date and motive.
        MigrarEstructura()

        ' Punto de partida: el estado actual de cada producto que todavía no tenga historial
        EjecutarSQL("INSERT INTO HistorialPrecioProducto (ProductoId, Fecha, Costo, CostoBien, PrecioVenta, Motivo) " &
                    "SELECT p.Id, '2000-01-01', p.Costo, " &
                    "CAST(CASE WHEN ISNULL(p.AplicarFormula,1)=1 THEN p.Costo*(1+ISNULL(pr.ResultadoFormulaPorcentaje,0)/100.0) ELSE p.Costo END AS DECIMAL(18,2)), " &
                    "p.PrecioEfectivo, 'Snapshot inicial' " &
                    "FROM Productos p LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId " &
                    "WHERE NOT EXISTS (SELECT 1 FROM HistorialPrecioProducto h WHERE h.ProductoId=p.Id)")

        ' Snapshots por cada reprecio de ingreso que aún no figuren
        EjecutarSQL("INSERT INTO HistorialPrecioProducto (ProductoId, Fecha, Costo, CostoBien, PrecioVenta, Motivo) " &
                    "SELECT idt.ProductoId, ig.Fecha, idt.CostoUnitario, idt.CostoBien, idt.PrecioVenta, 'Ingreso mercadería' " &
                    "FROM IngresoDetalle idt INNER JOIN Ingresos ig ON ig.Id=idt.IngresoId " &
                    "WHERE idt.ProductoId IS NOT NULL AND NOT EXISTS (SELECT 1 FROM HistorialPrecioProducto h WHERE h.ProductoId=idt.ProductoId AND h.Fecha=ig.Fecha AND h.Motivo='Ingreso mercadería')")

        ' Last step, once every table the views join has its final columns.
        CrearVistas()
    End Sub

    ''' <summary>
    ''' Adds to an existing database every column and table the current code expects, plus the data
    ''' fixes tied to them; AsegurarColumna makes each addition a no-op when the column exists. It
    ''' also gives every active product a ProductoStockSucursal row for each active branch that
    ''' lacks one. The lowest-Id branch gets the product's StockActual, the others get 0, and
    ''' PrecioVenta is copied from PrecioEfectivo. Example: StockActual 12 with branches 1 and 2
    ''' gives rows of 12 and 0.
    ''' </summary>
    Private Shared Sub MigrarEstructura()
        AsegurarColumna("ConfiguracionEmpresa", "Logo", "BLOB")
        AsegurarColumna("ConfiguracionEmpresa", "UsaFacturacionAfip", "INTEGER NOT NULL DEFAULT 0")
        AsegurarColumna("Productos", "Foto", "BLOB")
        AsegurarColumna("Productos", "PrecioEfectivo", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("Productos", "PrecioTarjeta", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("Productos", "PrecioMayorista", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("Productos", "Costo", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("Productos", "StockActual", "INTEGER NOT NULL DEFAULT 0")
        AsegurarColumna("Productos", "StockMinimo", "INTEGER NOT NULL DEFAULT 5")
        AsegurarColumna("Productos", "StockCritico", "INTEGER NOT NULL DEFAULT 2")
        AsegurarColumna("Productos", "Unidad", "TEXT NOT NULL DEFAULT 'Unidad'")
        AsegurarColumna("Productos", "Peso", "REAL NOT NULL DEFAULT 0")
        ' Fórmula de costo + gestión de precios
        AsegurarColumna("Productos", "AplicarFormula", "INTEGER NOT NULL DEFAULT 1")
        AsegurarColumna("Productos", "MargenVenta", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("Productos", "AutoPrecioVenta", "INTEGER NOT NULL DEFAULT 0")
        ' Vencimientos + fraccionamiento (separación / desarme de productos)
        ' FechaVencimiento es TEXT (ISO yyyy-MM-dd)
        AsegurarColumna("Productos", "TieneVencimiento", "INTEGER NOT NULL DEFAULT 0")
        AsegurarColumna("Productos", "FechaVencimiento", "TEXT")
        ' Fracción derivada de (otro producto) — este producto viene del desarme
        AsegurarColumna("Productos", "FraccionDeId", "INTEGER")
        AsegurarColumna("Productos", "FraccionKg", "REAL")
        AsegurarColumna("Productos", "Fraccionable", "INTEGER NOT NULL DEFAULT 0")
        AsegurarColumna("Productos", "Favorito", "INTEGER NOT NULL DEFAULT 0")
        AsegurarColumna("Productos", "CostoBien", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("Mascotas", "Foto", "BLOB")
        AsegurarColumna("ProductoStockSucursal", "Porcentaje", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("ProductoStockSucursal", "PrecioVenta", "REAL NOT NULL DEFAULT 0")
        ' Nuevas columnas del Kardex
        AsegurarColumna("MovimientosStock", "CostoUnitario", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("MovimientosStock", "Importe", "REAL NOT NULL DEFAULT 0")
        ' Bases antiguas: agregar la columna VerCostos a Usuarios y activarla en los que tenían rol Admin
        Dim tieneVerCostos As Boolean = False
        ' VerCostos is checked by hand rather than through AsegurarColumna because the UPDATE that
        ' follows must run only on the start that adds the column; later starts keep whatever
        ' values were set since.
        For Each cf As DataRow In ObtenerTabla("PRAGMA table_info(Usuarios)").Rows
            If String.Equals(CStr(cf("name")), "VerCostos", StringComparison.OrdinalIgnoreCase) Then tieneVerCostos = True
        Next
        If Not tieneVerCostos Then
            EjecutarSQL("ALTER TABLE Usuarios ADD COLUMN VerCostos INTEGER NOT NULL DEFAULT 0")
            ' Quienes ya estaban en rol Administrador o tenían el permiso inf:VerCostos, conservan el acceso
            EjecutarSQL("UPDATE Usuarios SET VerCostos=1 WHERE LOWER(TRIM(Rol))='administrador' OR Rol IN (SELECT Rol FROM PermisosRol WHERE Clave='inf:VerCostos' AND Permitido=1)")
        End If
        ' Inicializar stock en todas las sucursales activas para los productos activos que aún no lo tengan
        EjecutarSQL("INSERT INTO ProductoStockSucursal (ProductoId,SucursalId,StockActual,StockMinimo,StockCritico,Porcentaje,PrecioVenta) SELECT p.Id, s.Id, CASE WHEN s.Id=(SELECT Id FROM Sucursales ORDER BY Id LIMIT 1) THEN p.StockActual ELSE 0 END, 5, 2, 0, p.PrecioEfectivo FROM Productos p CROSS JOIN Sucursales s WHERE p.Activo=1 AND s.Activa=1 AND NOT EXISTS (SELECT 1 FROM ProductoStockSucursal x WHERE x.ProductoId=p.Id AND x.SucursalId=s.Id)")
        AsegurarColumna("Ventas", "MontoCtaCte", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("Productos", "CodigoBarra", "TEXT")
        AsegurarColumna("Productos", "CodigoJuguete", "TEXT")
        AsegurarColumna("Gastos", "Tipo", "TEXT")
        ' Corrección previa de las devoluciones con cuenta corriente:
        ' una nota de crédito con monto ctacte (<0) compensa la DEUDA del cliente
        ' y no debe restar ni sumar a la caja física. Si la devolución estaba
        ' registrada como "Nota de crédito", se reclasifica como "Cuenta corriente".
        Try
            ' Reclassifies returns stored with FormaPago 'Nota de crédito'. A negative MontoCtaCte
            ' takes the first payment method whose name looks like cuenta corriente, or the
            ' literal 'Cuenta corriente' if there is none, and anything else becomes 'Efectivo'.
            ' Rewritten rows no longer match the WHERE, so later starts change nothing, and any
            ' error is swallowed.
            EjecutarSQL("UPDATE Ventas SET FormaPago = CASE WHEN IFNULL(MontoCtaCte,0) < 0 THEN IFNULL((SELECT Nombre FROM FormasPago WHERE LOWER(Nombre) LIKE '%cuenta corriente%' OR LOWER(Nombre) LIKE '%cta%cte%' ORDER BY Id LIMIT 1), 'Cuenta corriente') ELSE 'Efectivo' END WHERE Estado = 'Devolución' AND FormaPago = 'Nota de crédito'")
        Catch
        End Try
        AsegurarColumna("Productos", "Activo", "INTEGER NOT NULL DEFAULT 1")
        AsegurarColumna("Sucursales", "ListaPrecioId", "INTEGER")
        AsegurarColumna("MovimientosStock", "SucursalId", "INTEGER")
        AsegurarColumna("Ventas", "MascotaId", "INTEGER")
        AsegurarColumna("Ventas", "ClienteManual", "TEXT")
        AsegurarColumna("Ventas", "PagoEnDomicilio", "INTEGER NOT NULL DEFAULT 0")
        ' Historial de cambios de forma de pago y de pago en domicilio
        EjecutarSQL("CREATE TABLE IF NOT EXISTS HistorialPagoVenta (Id INTEGER PRIMARY KEY AUTOINCREMENT, VentaId INTEGER NOT NULL, FormaAnterior TEXT, FormaNueva TEXT, DomicilioAnterior INTEGER NOT NULL DEFAULT 0, DomicilioNuevo INTEGER NOT NULL DEFAULT 0, UsuarioId INTEGER, Fecha TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")
        AsegurarColumna("Ventas", "SucursalId", "INTEGER")
        AsegurarColumna("Ventas", "Descuento", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("Ventas", "Impuesto", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("Ventas", "IIBB", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("Ventas", "Estado", "TEXT NOT NULL DEFAULT 'Confirmada'")
        AsegurarColumna("Ventas", "Observaciones", "TEXT")
        AsegurarColumna("DetalleVentas", "ProveedorId", "INTEGER")
        AsegurarColumna("DetalleVentas", "CostoUnitario", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("FacturasAfip", "FechaAnulacion", "TEXT")
        AsegurarColumna("FacturasAfip", "MotivoAnulacion", "TEXT")
        AsegurarColumna("FacturasAfip", "AnuladaPorUsuarioId", "INTEGER")
        ' Pedidos
        AsegurarColumna("Pedidos", "ClienteManual", "TEXT")
        AsegurarColumna("Pedidos", "Telefono", "TEXT")
        AsegurarColumna("Pedidos", "ProductoId", "INTEGER")
        AsegurarColumna("Pedidos", "Pagado", "REAL NOT NULL DEFAULT 0")
        AsegurarColumna("Pedidos", "FechaPrometida", "TEXT")
        AsegurarColumna("Pedidos", "Canal", "TEXT NOT NULL DEFAULT 'Mostrador'")
        AsegurarColumna("Pedidos", "FechaActualizacion", "TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP")
        ' Turnos manuales: columnas extra + quitar NOT NULL en ClienteId/MascotaId/ServicioId
        AsegurarColumna("Turnos", "ModoManual", "INTEGER NOT NULL DEFAULT 0")
        AsegurarColumna("Turnos", "ClienteManual", "TEXT")
        AsegurarColumna("Turnos", "MascotaManual", "TEXT")
        AsegurarColumna("Turnos", "ServicioManual", "TEXT")
        AsegurarColumna("Turnos", "ResponsableManual", "TEXT")
        AsegurarColumna("Turnos", "SucursalManual", "TEXT")
        ' Runs after the five manual-text columns above exist, because the rebuilt table's copy
        ' selects them by name.
        MigrarTurnosManual()
        ' Clientes: datos de contacto + grupo (nuevo) + tabla Grupos
        AsegurarColumna("Clientes", "WhatsApp", "TEXT")
        AsegurarColumna("Clientes", "Email", "TEXT")
        AsegurarColumna("Clientes", "Domicilio", "TEXT")
        AsegurarColumna("Clientes", "Localidad", "TEXT")
        AsegurarColumna("Clientes", "Observaciones", "TEXT")
        AsegurarColumna("Clientes", "Activo", "INTEGER NOT NULL DEFAULT 1")
        ' Grupos de clientes: se carga en la tabla GruposClientes y se apunta por GrupoId.
        ' La columna "Grupo" (texto) queda legacy por si alguna vez guardaron algo a mano.
        AsegurarColumna("Clientes", "Grupo", "TEXT")
        EjecutarSQL("CREATE TABLE IF NOT EXISTS GruposClientes (Id INTEGER PRIMARY KEY AUTOINCREMENT, Nombre TEXT NOT NULL, Descripcion TEXT, Activo INTEGER NOT NULL DEFAULT 1)")
        AsegurarColumna("Clientes", "GrupoId", "INTEGER")
        AsegurarColumna("GruposClientes", "BajaLogica", "INTEGER NOT NULL DEFAULT 0")
        ' Migrar el texto libre a grupos formales (carga nombres que ya usaban los clientes)
        EjecutarSQL("INSERT INTO GruposClientes (Nombre) SELECT DISTINCT TRIM(c.Grupo) FROM Clientes c WHERE c.Grupo IS NOT NULL AND TRIM(c.Grupo)<>'' AND NOT EXISTS (SELECT 1 FROM GruposClientes g WHERE g.Nombre=TRIM(c.Grupo))")
        ' Links each client without a GrupoId to the group named by its trimmed text. Example: '
        ' Criadores ' and 'Criadores' became the single group 'Criadores' in the insert above, and
        ' both get its Id here.
        EjecutarSQL("UPDATE Clientes SET GrupoId=(SELECT g.Id FROM GruposClientes g WHERE g.Nombre=TRIM(Clientes.Grupo) LIMIT 1) WHERE GrupoId IS NULL AND Grupo IS NOT NULL AND TRIM(Grupo)<>''")
        ' Clears the text only where a link now exists, so a text that matched no group is kept.
        EjecutarSQL("UPDATE Clientes SET Grupo=NULL WHERE Grupo IS NOT NULL AND GrupoId IS NOT NULL")
        ' Servicios: costo y margen de venta
        AsegurarColumna("Servicios", "Costo", "REAL")
        AsegurarColumna("Servicios", "MargenVenta", "REAL")
        ' Precios por servicio, por sucursal (gemelo del stock).
        EjecutarSQL("CREATE TABLE IF NOT EXISTS ServicioPrecioSucursal (Id INTEGER PRIMARY KEY AUTOINCREMENT, ServicioId INTEGER NOT NULL, SucursalId INTEGER NOT NULL, PrecioVenta REAL NOT NULL DEFAULT 0)")
        AsegurarColumna("ServicioPrecioSucursal", "Porcentaje", "REAL NOT NULL DEFAULT 0")
        ' ========== Stock de servicios (opcional por servicio) ==========
        AsegurarColumna("Servicios", "ControlaStock", "INTEGER NOT NULL DEFAULT 0")
        AsegurarColumna("Servicios", "StockActual", "INTEGER NOT NULL DEFAULT 0")
        AsegurarColumna("IngresoDetalle", "ServicioId", "INTEGER")
        EjecutarSQL("CREATE TABLE IF NOT EXISTS MovimientosServicio (Id INTEGER PRIMARY KEY AUTOINCREMENT, ServicioId INTEGER NOT NULL, Tipo TEXT NOT NULL, Cantidad INTEGER NOT NULL, StockAnterior INTEGER NOT NULL, StockNuevo INTEGER NOT NULL, Motivo TEXT, UsuarioId INTEGER, VentaId INTEGER, IngresoId INTEGER, CostoUnitario REAL NOT NULL DEFAULT 0, Fecha TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")
        ' Ampliar Proveedores hacia los campos completos que usaba la pantalla
        AsegurarColumna("Proveedores", "Contacto", "TEXT")
        AsegurarColumna("Proveedores", "WhatsApp", "TEXT")
        AsegurarColumna("Proveedores", "Localidad", "TEXT")
        AsegurarColumna("Proveedores", "Provincia", "TEXT")
        AsegurarColumna("Proveedores", "CondicionIva", "TEXT")
        AsegurarColumna("Proveedores", "PlazoPago", "TEXT")
        AsegurarColumna("Proveedores", "Web", "TEXT")
        AsegurarColumna("Proveedores", "Observaciones", "TEXT")
        ' Fórmula extendida (igual que Formula de Productos) + snapshot del último resultado
        AsegurarColumna("Proveedores", "Formula", "TEXT")
        AsegurarColumna("Proveedores", "CostoFormulaBase", "REAL")
        AsegurarColumna("Proveedores", "ResultadoFormulaCosto", "REAL")
        AsegurarColumna("Proveedores", "ResultadoFormulaPorcentaje", "REAL")
        ' Migraciones de una sola vez (tabla versionada). Así no vuelven a correr en cada apertura.
        Try
            ' Each one-time migration is recorded here by name. The data change and its marker
            ' share one Try, so if anything fails no marker is written and the migration runs
            ' again on the next start.
            EjecutarSQL("CREATE TABLE IF NOT EXISTS MigracionesAplicadas (Nombre TEXT NOT NULL PRIMARY KEY, Fecha TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")
            Dim yaAplicada = Convert.ToInt32(ObtenerValor("SELECT COUNT(*) FROM MigracionesAplicadas WHERE Nombre='CostoBienEnVentas'"))
            ' Rewrites CostoUnitario of product lines after copying the old values into
            ' DetalleVentas_CostoAntes, which is created only if missing, so a retry keeps the
            ' first copy. The new value is the first non-null of these: the latest history
            ' CostoBien above 0 dated on or before the sale; the current cost with the supplier
            ' percentage, rounded to 2 decimals, with 0 read as NULL; the existing value. Example:
            ' history 900 before and 950 after the sale gives 900.
            If yaAplicada = 0 Then
                ' Backup por si acaso antes de tocar números ya guardados en ventas
                EjecutarSQL("CREATE TABLE IF NOT EXISTS DetalleVentas_CostoAntes AS SELECT Id, CostoUnitario FROM DetalleVentas")
                ' Los costos cargados hasta ahora eran los del proveedor (costo en bruto). Los reemplazamos con el COSTO BIEN:
                ' Prioridad: 1) snapshot de historial más cercano a la fecha de la venta  2) costo bien actual del producto  3) costo bruto.
                EjecutarSQL("UPDATE DetalleVentas SET CostoUnitario = COALESCE(" &
                            "(SELECT h.CostoBien FROM HistorialPrecioProducto h, Ventas v WHERE v.Id=DetalleVentas.VentaId AND h.ProductoId=DetalleVentas.ProductoId AND h.Fecha<=v.Fecha AND IFNULL(h.CostoBien,0)>0 ORDER BY h.Fecha DESC, h.Id DESC LIMIT 1), " &
                            "(SELECT NULLIF(ROUND(CASE WHEN IFNULL(p.AplicarFormula,1)=1 THEN p.Costo*(1+IFNULL(pr.ResultadoFormulaPorcentaje,0)/100.0) ELSE p.Costo END,2),0) FROM Productos p LEFT JOIN Proveedores pr ON pr.Id=p.ProveedorId WHERE p.Id=DetalleVentas.ProductoId), " &
                            "CostoUnitario) " &
                            "WHERE ProductoId IS NOT NULL")
                ' Written only after the UPDATE has succeeded, so the costs are rewritten once.
                EjecutarSQL("INSERT INTO MigracionesAplicadas (Nombre) VALUES ('CostoBienEnVentas')")
            End If
        Catch
        End Try
    End Sub

    Private Shared Sub AsegurarColumna(tabla As String, columna As String, definicion As String)
        Dim tabla2 = ObtenerTabla("PRAGMA table_info(" & tabla & ")")
        For Each fila As DataRow In tabla2.Rows
            If String.Equals(CStr(fila("name")), columna, StringComparison.OrdinalIgnoreCase) Then Return
        Next
        EjecutarSQL("ALTER TABLE " & tabla & " ADD COLUMN " & columna & " " & definicion)
    End Sub

    '------------------------------------------------------------------
    ' Si la tabla Turnos tiene todavía las columnas ClienteId/MascotaId/
    ' ServicioId con NOT NULL de una versión vieja, se recrea sin esa
    ' restricción para permitir turnos manuales "en blanco", y se copian
    ' los registros existentes.
    '------------------------------------------------------------------
    Private Shared Sub MigrarTurnosManual()
        Dim info = ObtenerTabla("PRAGMA table_info(Turnos)")
        Dim hayNotNullLegacy As Boolean = False
        For Each fila As DataRow In info.Rows
            Dim n As String = CStr(fila("name"))
            If String.Equals(n, "ClienteId", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(n, "MascotaId", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(n, "ServicioId", StringComparison.OrdinalIgnoreCase) Then
                If Convert.ToInt32(fila("notnull")) = 1 Then
                    hayNotNullLegacy = True
                    Exit For
                End If
            End If
        Next
        If Not hayNotNullLegacy Then Return

        ' Same column list as the CREATE TABLE for Turnos in CrearEstructura, so the rebuilt table
        ' matches what a new database gets.
        EjecutarSQL("CREATE TABLE Turnos_MigracionManual (Id INTEGER PRIMARY KEY AUTOINCREMENT, ClienteId INTEGER, ClienteManual TEXT, MascotaId INTEGER, MascotaManual TEXT, ServicioId INTEGER, ServicioManual TEXT, ProfesionalId INTEGER, ResponsableManual TEXT, SucursalId INTEGER, SucursalManual TEXT, UsuarioId INTEGER, Inicio TEXT NOT NULL, Fin TEXT, Estado TEXT NOT NULL DEFAULT 'Pendiente', Canal TEXT NOT NULL DEFAULT 'Mostrador', Observaciones TEXT, ModoManual INTEGER NOT NULL DEFAULT 0, FechaCreacion TEXT NOT NULL DEFAULT CURRENT_TIMESTAMP)")
        ' Ids are copied explicitly so every row keeps the Id other rows may refer to.
        EjecutarSQL("INSERT INTO Turnos_MigracionManual (Id, ClienteId, ClienteManual, MascotaId, MascotaManual, ServicioId, ServicioManual, ProfesionalId, ResponsableManual, SucursalId, SucursalManual, UsuarioId, Inicio, Fin, Estado, Canal, Observaciones, ModoManual, FechaCreacion) SELECT Id, ClienteId, ClienteManual, MascotaId, MascotaManual, ServicioId, ServicioManual, ProfesionalId, ResponsableManual, SucursalId, SucursalManual, UsuarioId, Inicio, Fin, Estado, Canal, Observaciones, ModoManual, FechaCreacion FROM Turnos")
        EjecutarSQL("DROP TABLE Turnos")
        EjecutarSQL("ALTER TABLE Turnos_MigracionManual RENAME TO Turnos")
    End Sub

    ''' <summary>
    ''' Each view is dropped and created again on every start, so its definition always follows this
    ''' code.
    ''' </summary>
    Private Shared Sub CrearVistas()
        EjecutarSQL("DROP VIEW IF EXISTS vw_AgendaTurnos")
        ' Each display field prefers the linked row and falls back to the manual text. For
        ' Cliente, Apellido || ', ' || Nombre is NULL when no client row joins, because || with
        ' NULL gives NULL, so COALESCE takes ClienteManual. Tipo is the service's type, 'Manual'
        ' when only ServicioManual is set, and NULL when neither is.
        EjecutarSQL("CREATE VIEW vw_AgendaTurnos AS SELECT t.Id, t.Inicio, t.Fin, t.Estado, COALESCE(s.Tipo, CASE WHEN t.ServicioManual IS NULL THEN NULL ELSE 'Manual' END) AS Tipo, COALESCE(s.Nombre, t.ServicioManual) AS Servicio, COALESCE(m.Nombre, t.MascotaManual) AS Mascota, e.Nombre AS Especie, COALESCE(c.Apellido || ', ' || c.Nombre, t.ClienteManual) AS Cliente, c.Telefono, c.WhatsApp, COALESCE(u.Nombre, t.ResponsableManual) AS Responsable, COALESCE(su.Nombre, t.SucursalManual) AS Sucursal FROM Turnos t LEFT JOIN Servicios s ON s.Id = t.ServicioId LEFT JOIN Mascotas m ON m.Id = t.MascotaId LEFT JOIN Especies e ON e.Id = m.EspecieId LEFT JOIN Clientes c ON c.Id = t.ClienteId LEFT JOIN Usuarios u ON u.Id = t.ProfesionalId LEFT JOIN Sucursales su ON su.Id = t.SucursalId")

        EjecutarSQL("DROP VIEW IF EXISTS vw_RecordatoriosPendientes")
        ' Lists pending reminders programmed up to seven days ahead, overdue ones included,
        ' compared as text against datetime(CURRENT_TIMESTAMP, '+7 days').
        EjecutarSQL("CREATE VIEW vw_RecordatoriosPendientes AS SELECT r.Id, r.FechaProgramada, r.Tipo, r.Canal, r.Mensaje, c.Nombre, c.Apellido, c.Telefono, c.WhatsApp, m.Nombre AS Mascota FROM Recordatorios r LEFT JOIN Clientes c ON c.Id = r.ClienteId LEFT JOIN Mascotas m ON m.Id = r.MascotaId WHERE r.Estado = 'Pendiente' AND r.FechaProgramada <= datetime(CURRENT_TIMESTAMP, '+7 days')")
    End Sub

    ''' <summary>
    ''' Seeds rows the program needs. INSERT OR IGNORE with fixed Ids inserts only when that Id is
    ''' free, so later edits to these rows survive every start. Branches without a price list then
    ''' get the first active list, preferring TipoPrecio 'Efectivo' and then the lowest Id. Each
    ''' product and branch pair gets a ProductoStockSucursal row, and UNIQUE(ProductoId, SucursalId)
    ''' makes OR IGNORE skip pairs that already exist.
    ''' </summary>
    Private Shared Sub CargarDatosIniciales()
        EjecutarSQL("INSERT OR IGNORE INTO Sucursales (Id, Nombre, Domicilio, Telefono) VALUES (1, 'Principal', '', '')")
        ' The seeded administrator gets VerCostos 1, a column that exists by now because
        ' MigrarEstructura ran first.
        EjecutarSQL("INSERT OR IGNORE INTO Usuarios (Id, Nombre, Usuario, Password, Rol, SucursalId, Activo, VerCostos) VALUES (1, 'Administrador', 'admin', 'admin123', 'Administrador', 1, 1, 1)")
        EjecutarSQL("INSERT OR IGNORE INTO ConfiguracionEmpresa (Id, RazonSocial, NombreFantasia, CondicionIva, PuntoVenta, UsaFacturacionAfip) VALUES (1, 'JalnoLin', 'PRIBERA Pet Shops, Baños y Veterinarias', 'Responsable Inscripto', 1, 0)")

        EjecutarSQL("INSERT OR IGNORE INTO ListasPrecios (Id, Nombre, TipoPrecio, Porcentaje, Redondeo) VALUES (1, 'Efectivo', 'Efectivo', 40, 10)")
        EjecutarSQL("INSERT OR IGNORE INTO ListasPrecios (Id, Nombre, TipoPrecio, Porcentaje, Redondeo) VALUES (2, 'Tarjeta', 'Tarjeta', 55, 10)")
        EjecutarSQL("INSERT OR IGNORE INTO ListasPrecios (Id, Nombre, TipoPrecio, Porcentaje, Redondeo) VALUES (3, 'Mayorista', 'Mayorista', 25, 10)")
        EjecutarSQL("INSERT OR IGNORE INTO ListasPrecios (Id, Nombre, TipoPrecio, Porcentaje, Redondeo) VALUES (4, 'Libre elección', 'Libre', 0, 1)")

        ' Asigna lista de precios por defecto a las sucursales que aún no la tenían
        EjecutarSQL("UPDATE Sucursales SET ListaPrecioId = (SELECT Id FROM ListasPrecios WHERE Activa=1 ORDER BY CASE WHEN TipoPrecio='Efectivo' THEN 0 ELSE 1 END, Id LIMIT 1) WHERE ListaPrecioId IS NULL")

        ' Replica el stock actual a la tabla por sucursal (sucursal principal toma el stock actual del producto)
        EjecutarSQL("INSERT OR IGNORE INTO ProductoStockSucursal (ProductoId, SucursalId, StockActual, StockMinimo, StockCritico) " &
                    "SELECT p.Id, s.Id, CASE WHEN s.Id=(SELECT Id FROM Sucursales ORDER BY Id LIMIT 1) THEN p.StockActual ELSE 0 END, p.StockMinimo, p.StockCritico FROM Productos p CROSS JOIN Sucursales s")
    End Sub

    ''' <summary>
    ''' Rewrites a fixed set of SQL Server constructs into SQLite syntax. The plain replacements are
    ''' case-sensitive, so a query written any other way passes through unchanged.
    ''' </summary>
    Private Shared Function ConvertirSql(sql As String) As String
        ' The rewrites run in order on one string, and each sees the output of the ones before.
        ' Example: DATEADD(DAY, -30, GETDATE()) first becomes datetime(GETDATE(), (-30) || '
        ' days'). At the GETDATE step it becomes datetime(datetime('now','localtime'), (-30) || '
        ' days'), where (-30) || ' days' is the modifier '-30 days'.
        Dim convertido As String = sql

        ' SQL Server usa "SELECT TOP n". SQLite usa LIMIT al final de la consulta.
        ' "SELECT DISTINCT TOP n" keeps its DISTINCT.
        convertido = System.Text.RegularExpressions.Regex.Replace(
            convertido,
            "SELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+",
            "SELECT $1",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        ' Example: SELECT TOP 5 Nombre FROM Clientes ORDER BY Nombre becomes SELECT Nombre FROM
        ' Clientes ORDER BY Nombre LIMIT 5. The number is read from the original text and only the
        ' first TOP's number is used; a query already ending in LIMIT n gets no second LIMIT.
        Dim top = System.Text.RegularExpressions.Regex.Match(
            sql,
            "SELECT\s+(DISTINCT\s+)?TOP\s+(\d+)\s+",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        If top.Success AndAlso
           Not System.Text.RegularExpressions.Regex.IsMatch(
               convertido,
               "\sLIMIT\s+\d+\s*$",
               System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            convertido &= " LIMIT " & top.Groups(2).Value
        End If

        ' "IF NOT EXISTS (SELECT ...) INSERT INTO T (cols) VALUES (...) | SELECT ..." becomes one INSERT ... SELECT
        ' guarded by WHERE NOT EXISTS.
        Dim siNoExiste = System.Text.RegularExpressions.Regex.Match(convertido,
            "^\s*IF\s+NOT\s+EXISTS\s*(\((?>[^()]+|\((?<d>)|\)(?<-d>))*(?(d)(?!))\))\s*INSERT\s+INTO\s+(\S+)\s*(\([^)]*\))\s*(.*?)\s*$",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
        ' Example: IF NOT EXISTS (SELECT 1 FROM Roles WHERE Nombre='X') INSERT INTO Roles (Nombre)
        ' VALUES ('X') becomes INSERT INTO Roles (Nombre) SELECT 'X' WHERE NOT EXISTS (SELECT 1
        ' FROM Roles WHERE Nombre='X'). The balancing groups in the pattern let the condition hold
        ' nested parentheses.
        If siNoExiste.Success Then
            Dim origen As String = siNoExiste.Groups(4).Value
            Dim valores = System.Text.RegularExpressions.Regex.Match(origen, "^VALUES\s*\((.*)\)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            ' A VALUES list becomes a bare SELECT of those values. A SELECT source is wrapped as a
            ' subquery so the appended WHERE NOT EXISTS applies to the outer SELECT and does not
            ' collide with the source's own WHERE or ORDER BY.
            origen = If(valores.Success, "SELECT " & valores.Groups(1).Value, "SELECT * FROM (" & origen & ")")
            convertido = "INSERT INTO " & siNoExiste.Groups(2).Value & " " & siNoExiste.Groups(3).Value & " " & origen & " WHERE NOT EXISTS " & siNoExiste.Groups(1).Value
        End If
        ' Text joined with + next to a string literal: "a + ', ' + b" becomes "a || ', ' || b".
        convertido = System.Text.RegularExpressions.Regex.Replace(convertido, "\s\+\s*(?=')", " || ")
        ' Only a + touching a quoted literal is changed, so arithmetic such as Costo + 10 is left
        ' alone. The + must also have whitespace on its side away from the literal, so 'a'+b
        ' written without spaces stays as it is.
        convertido = System.Text.RegularExpressions.Regex.Replace(convertido, "(?<=')\s*\+\s", " || ")
        ' DATEADD(DAY, n, x) with any n and x (x may hold parentheses).
        convertido = System.Text.RegularExpressions.Regex.Replace(convertido,
            "DATEADD\(\s*DAY\s*,\s*([^,]+?)\s*,\s*((?>[^()]+|\((?<d>)|\)(?<-d>))*(?(d)(?!)))\)",
            "datetime($2, ($1) || ' days')", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' CHARINDEX(buscado, texto) is instr(texto, buscado); LEN is length.
        convertido = System.Text.RegularExpressions.Regex.Replace(convertido, "CHARINDEX\(\s*('[^']*'|[^,()]+?)\s*,\s*([^,()]+?)\s*\)", "instr($2, $1)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' CHARINDEX('x', Nombre) became instr(Nombre, 'x') just above, and its arguments may hold
        ' no comma or parenthesis, except a quoted first one. The \b here leaves a name that
        ' merely ends in LEN untouched.
        convertido = System.Text.RegularExpressions.Regex.Replace(convertido, "\bLEN\(", "length(", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' GETDATE() is the local clock, as every date the program stores through Param.
        convertido = convertido.Replace("GETDATE()", "datetime('now','localtime')")
        ' These Replace calls are ordinal and case-sensitive, so getdate() or isnull( written in
        ' lower case pass through unchanged. last_insert_rowid() refers only to inserts made on
        ' the same connection.
        convertido = convertido.Replace("SCOPE_IDENTITY()", "last_insert_rowid()")
        convertido = convertido.Replace("ISNULL(", "IFNULL(")
        ' "CAST(v.Fecha AS DATE)" becomes "date(v.Fecha)"; the inner expression may hold balanced
        ' parentheses, as GETDATE's translation does.
        convertido = System.Text.RegularExpressions.Regex.Replace(convertido, "CAST\(((?:[^()]|\((?<d>)|\)(?<-d>))+?(?(d)(?!)))\s+AS\s+DATE\)", "date($1)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' Example: CAST(GETDATE() AS DATE) reaches the line above as
        ' CAST(datetime('now','localtime') AS DATE) and becomes date(datetime('now','localtime')).
        ' CONVERT(char(7), v.Fecha, 120) becomes strftime('%Y-%m', v.Fecha), the 7-character
        ' year-month.
        convertido = System.Text.RegularExpressions.Regex.Replace(convertido, "CONVERT\(char\(7\),\s*([^,]+),\s*120\)", "strftime('%Y-%m', $1)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return convertido
    End Function

    ''' <summary>
    ''' Adds the caller's parameter objects themselves to the command; Nothing means there are no
    ''' parameters to bind.
    ''' </summary>
    Private Shared Sub AgregarParametros(cmd As SQLiteCommand, parametros As SQLiteParameter())
        If parametros Is Nothing Then Return
        For Each p In parametros
            cmd.Parameters.Add(p)
        Next
    End Sub

End Class
