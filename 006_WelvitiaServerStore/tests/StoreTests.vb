Imports System.Resources

''' <summary>
''' xUnit builds a single StoreStandIn for the whole class and hands it to every test. Each test
''' therefore creates a database under a name no other test uses, so tests never see each other's
''' tables or rows.
''' </summary>
Public Class StoreTests
    Implements IClassFixture(Of StoreStandIn)

    ''' <summary>
    ''' The expected error texts are read from the store's own resources in the assembly that
    ''' defines IDataStore. The assertions then match whatever wording those resources hold, not a
    ''' copy of it.
    ''' </summary>
    Private Shared ReadOnly Messages As New ResourceManager("Welvitia.Server.Store.Resources", GetType(IDataStore).Assembly)
    Private ReadOnly _server As StoreStandIn

    Public Sub New(server As StoreStandIn)
        _server = server
    End Sub

    ''' <summary>
    ''' This passes COUNT(*) as the field of SearchValue, with no filter, order or group. The scalar
    ''' comes back as Object and is converted to Integer for comparison.
    ''' </summary>
    Private Shared Function Count(store As IDataStore, table As String) As Integer
        Return Convert.ToInt32(store.SearchValue("COUNT(*)", table, Nothing, Nothing, Nothing))
    End Function

    ''' <summary>
    ''' This flattens one column of every row into strings, so assertions can compare plain arrays
    ''' whatever the column type. Convert.ToString turns DBNull into an empty string.
    ''' </summary>
    Private Shared Function Column(data As DataTable, name As String) As String()
        Return data.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToString(r(name))).ToArray()
    End Function

    <Fact>
    Public Sub Database_IsCreatedExistsHasASizeAndListsAsCompany()
        Dim store = _server.NewDatabase("Emp001")

        Assert.True(store.ExistsDatabase())
        Assert.True(store.SizeDatabase() > 0)
        ' Emp999 is never created. Opening a store on it must not throw, and ExistsDatabase must
        ' report False.
        Assert.False(_server.Open("Emp999").ExistsDatabase())
        ' The company list is read through the master database, and each database appears under
        ' the Name column.
        Assert.Contains("Emp001", Column(_server.Open("master").ListCompanysServer(), "Name"))
    End Sub

    <Fact>
    Public Sub Tables_CreateRenameListDuplicateCleanResetAndDrop()
        Dim store = _server.NewDatabase("Tablas")
        store.CreateTable("Articulos")
        Assert.True(store.ExistsTable("Articulos"))

        ' After the rename only the new name exists. Every later call uses Productos.
        store.RenameTable("Articulos", "Productos")
        Assert.False(store.ExistsTable("Articulos"))
        store.CreateField("Productos", "Nombre", "nvarchar(50) NULL")
        store.CreateField("Productos", "ExistenArchivos", "bit NULL")
        store.AddData("Productos", "Nombre", "N'a'")
        store.AddData("Productos", "Nombre", "N'b'")
        Dim tables = store.ListTables()
        Assert.Equal({"Productos"}, Column(tables, "Tabla"))
        ' The test expects the ExistenArchivos flag in the ListTables row to be True once a column
        ' of that name exists. ExisteImagenPrincipal stays False because no such column was added.
        Assert.True(CBool(tables.Rows(0)("ExistenArchivos")))
        Assert.False(CBool(tables.Rows(0)("ExisteImagenPrincipal")))

        ' DuplicateTable copies into another database, so the target is created first. It is
        ' closed at once because only its name is passed on.
        _server.NewDatabase("TablasCopia").CloseDatabase()
        store.DuplicateTable("TablasCopia", "Productos")
        ' The arguments are no filter, order by ID, a top of 0 and no group. Both rows come back,
        ' so 0 imposes no limit here.
        Assert.Equal({"a", "b"}, Column(_server.Open("TablasCopia").SearchData("Nombre", "Productos", Nothing, "ID", 0, Nothing, False), "Nombre"))

        ' CleanTable removes the rows but not the identity seed. Only after ResetIDTable does the
        ' next insert return ID 1 again.
        store.CleanTable("Productos")
        Assert.Equal(0, Count(store, "Productos"))
        store.ResetIDTable("Productos")
        Assert.Equal(1L, store.AddData("Productos", "Nombre", "N'c'"))

        store.DropTable("Productos")
        Assert.False(store.ExistsTable("Productos"))
    End Sub

    <Fact>
    Public Sub Fields_AreAddedAlteredAndDropped()
        Dim store = _server.NewDatabase("Campos")
        store.CreateTable("Clientes")
        store.CreateField("Clientes", "Nombre", "nvarchar(20) NULL")
        store.AddData("Clientes", "Nombre", "N'Ana'")

        ' The column is widened from 20 to 60 and made NOT NULL while a row exists. The existing
        ' value Ana must survive the change.
        store.AlterField("Clientes", "Nombre", "nvarchar(60) NOT NULL")
        Dim nombre = store.SchemaTable("Clientes", "*").Columns("Nombre")
        Assert.Equal(60, nombre.MaxLength)
        Assert.False(nombre.AllowDBNull)
        Assert.Equal("Ana", store.SearchValue("Nombre", "Clientes", "ID=1", Nothing, Nothing))

        store.DropField("Clientes", "Nombre")
        Assert.False(store.SchemaTable("Clientes", "*").Columns.Contains("Nombre"))
    End Sub

    <Fact>
    Public Sub Indexes_AreCreatedAndDropped()
        Dim store = _server.NewDatabase("Indices")
        store.CreateTable("Clientes")
        store.CreateField("Clientes", "Nif", "nvarchar(15) NULL")
        ' The query joins sys.indexes, sys.index_columns and sys.columns to get the column an
        ' index named @1 covers. The internal:=True flag is needed because the guard refuses sys
        ' references in ordinary calls.
        Dim sql = "SELECT c.name FROM sys.indexes i INNER JOIN sys.index_columns ic ON ic.object_id = i.object_id AND ic.index_id = i.index_id INNER JOIN sys.columns c ON c.object_id = ic.object_id AND c.column_id = ic.column_id WHERE i.name = @1"

        store.CreateIndex("Clientes", "IX_Clientes_Nif", "Nif")
        Assert.Equal("Nif", store.ExecuteScalar(sql, New DataParameters("IX_Clientes_Nif"), internal:=True))

        store.DropIndex("Clientes", "IX_Clientes_Nif")
        ' Once the index is dropped the query finds no row. ExecuteScalar then gives Nothing
        ' rather than DBNull.
        Assert.Null(store.ExecuteScalar(sql, New DataParameters("IX_Clientes_Nif"), internal:=True))
    End Sub

    <Fact>
    Public Sub Schema_OfATableTakesItsDefaults_OfAQueryItsColumns()
        Dim store = _server.NewDatabase("Esquema")
        store.CreateTable("Articulos")
        store.CreateField("Articulos", "Nombre", "nvarchar(40) NOT NULL DEFAULT 'Nuevo'")
        store.CreateField("Articulos", "Unidades", "int NOT NULL DEFAULT 5")
        store.CreateField("Articulos", "Precio", "decimal(10,2) NOT NULL DEFAULT 1.5")
        store.CreateField("Articulos", "Activo", "bit NOT NULL DEFAULT 1")

        ' An explicit field list is used here. Each column's DefaultValue must carry the typed
        ' default from its DDL.
        Dim table = store.SchemaTable("Articulos", "ID, Nombre, Unidades, Precio, Activo")
        Assert.Equal("Articulos", table.TableName)
        Assert.True(table.Columns("ID").AutoIncrement)
        ' Formatting uses InvariantCulture so the decimal 1.5 prints with a point under any
        ' culture. The bit default 1 arrives as Boolean and prints True.
        Assert.Equal({"Nuevo", "5", "1.5", "True"}, {"Nombre", "Unidades", "Precio", "Activo"}.Select(Function(c) Convert.ToString(table.Columns(c).DefaultValue, Globalization.CultureInfo.InvariantCulture)))

        ' SchemaSQL returns only the shape of the query: the aliased column is named Importe and
        ' typed Decimal, and there are zero rows.
        Dim query = store.SchemaSQL("SELECT a.Nombre, a.Precio AS Importe FROM Articulos a WHERE a.Activo = 1")
        Assert.Equal({"Nombre", "Importe"}, query.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Assert.Equal(GetType(Decimal), query.Columns("Importe").DataType)
        Assert.Equal(0, query.Rows.Count)
    End Sub

    <Fact>
    Public Sub ForeignKeys_ListTheLinkingTables_AndSkipCascadesWhenAsked()
        Dim store = _server.NewDatabase("Relaciones")
        store.CreateTable("Clientes")
        ' Raw DDL runs with internal:=True. One table gets a plain foreign key and the other an ON
        ' DELETE CASCADE one, so the exclusion option below has something to drop.
        store.ExecuteNonQuery("CREATE TABLE Facturas (ID int IDENTITY (1, 1) NOT NULL PRIMARY KEY CLUSTERED, IdCliente int NULL, CONSTRAINT FK_Facturas_Clientes FOREIGN KEY (IdCliente) REFERENCES Clientes (ID))", internal:=True)
        store.ExecuteNonQuery("CREATE TABLE Contactos (ID int IDENTITY (1, 1) NOT NULL PRIMARY KEY CLUSTERED, IdCliente int NULL, CONSTRAINT FK_Contactos_Clientes FOREIGN KEY (IdCliente) REFERENCES Clientes (ID) ON DELETE CASCADE)", internal:=True)

        Dim links = store.ForeignKeysTable("Clientes")
        ' The rows are sorted before comparing because the test does not rely on the order
        ' ForeignKeysTable returns.
        Assert.Equal({"Contactos.IdCliente>ID", "Facturas.IdCliente>ID"}, links.Rows.Cast(Of DataRow)().Select(Function(r) $"{r("TablaEnlace")}.{r("ColumnaEnlace")}>{r("ColumnaReferencia")}").OrderBy(Function(s) s))
        ' With excludeDeleteInCascade the cascading Contactos link is left out, so only Facturas
        ' remains.
        Assert.Equal({"Facturas"}, Column(store.ForeignKeysTable("Clientes", excludeDeleteInCascade:=True), "TablaEnlace"))

        ' The overload that takes a list of tables returns a different shape. It has origin and
        ' destination table and field columns and covers only the listed tables.
        Dim linked = store.ForeignKeysTable("Clientes", New List(Of String) From {"Facturas"})
        Assert.Equal({"Facturas.IdCliente>Clientes.ID"}, linked.Rows.Cast(Of DataRow)().Select(Function(r) $"{r("TablaOrigen")}.{r("CampoOrigen")}>{r("TablaDestino")}.{r("CampoDestino")}"))
    End Sub

    <Fact>
    Public Sub Transactions_CommitKeeps_RollbackDrops()
        Dim store = _server.NewDatabase("Transacciones")
        store.CreateTable("Cajas")
        store.CreateField("Cajas", "Nombre", "nvarchar(20) NULL")

        ' TransactionBegin returns True when it opens a transaction and False while one is already
        ' open. A second call is refused rather than nested.
        Assert.True(store.TransactionBegin())
        Assert.False(store.TransactionBegin())
        store.AddData("Cajas", "Nombre", "N'descartada'")
        store.TransactionRollback()
        ' After the rollback no transaction is open, so TransactionBegin returns True again.
        Assert.True(store.TransactionBegin())
        store.AddData("Cajas", "Nombre", "N'guardada'")
        store.TransactionEnd()

        ' A fresh store on the same database reads the table, so the check sees only what was
        ' committed. The discarded row is gone.
        Assert.Equal({"guardada"}, Column(_server.Open("Transacciones").SearchData("SELECT Nombre FROM Cajas", False), "Nombre"))
    End Sub

    <Fact>
    Public Sub Search_ValueRowAndDataWithTopOrderAndGroup()
        Dim store = _server.NewDatabase("Busquedas")
        store.CreateTable("Ventas")
        store.CreateField("Ventas", "Tienda", "nvarchar(20) NULL")
        store.CreateField("Ventas", "Importe", "decimal(10,2) NULL")
        ' The rows get IDs 1 to 3: Norte 10.5, Sur 20 and Norte 30.
        For Each venta In {"N'Norte', 10.5", "N'Sur', 20", "N'Norte', 30"}
            store.AddData("Ventas", "Tienda, Importe", venta)
        Next

        Assert.Equal("Sur", store.SearchValue("Tienda", "Ventas", "ID=2", Nothing, Nothing))
        ' The @1 placeholder in the filter is bound to the first DataParameters value, Sur, which
        ' selects the row with 20.
        Assert.Equal(20D, CDec(store.SearchValueWithParameters("Importe", "Ventas", "Tienda=@1", Nothing, Nothing, New DataParameters("Sur"))))
        ' Of the two Norte rows, ordering by Importe DESC puts the 30 row first, and SearchRow
        ' returns that row.
        Assert.Equal(30D, CDec(store.SearchRow("*", "Ventas", "Tienda=N'Norte'", "Importe DESC", Nothing)("Importe")))
        ' A top of 2 with Importe DESC keeps ID 3 (30) and ID 2 (20).
        Assert.Equal({"3", "2"}, Column(store.SearchData("ID", "Ventas", Nothing, "Importe DESC", 2, Nothing, False), "ID"))
        ' Grouping by Tienda sums Norte as 10.5 + 30 = 40.5 and Sur as 20. Ordering by Tienda puts
        ' Norte first.
        Dim groups = store.SearchData("Tienda, SUM(Importe) AS Total", "Ventas", Nothing, "Tienda", 0, "Tienda", False)
        Assert.Equal({("Norte", 40.5D), ("Sur", 20D)}, groups.Rows.Cast(Of DataRow)().Select(Function(r) (r("Tienda").ToString(), Convert.ToDecimal(r("Total")))))

        Dim data As DataSet = Nothing
        ' The DataSet starts as Nothing, so SearchWithDataSet must create it and hand it back
        ' through the argument. It adds a table named after the second argument.
        store.SearchWithDataSet(data, "Norte", "ID, Importe", "Ventas", "Tienda=N'Norte'", "ID", 0, Nothing)
        Assert.Equal({"1", "3"}, Column(data.Tables("Norte"), "ID"))
    End Sub

    <Fact>
    Public Sub Data_InsertReturnsTheNewId_UpdateAndDeleteCountTheirRows()
        Dim store = _server.NewDatabase("Datos")
        store.CreateTable("Pedidos")
        store.CreateField("Pedidos", "Cliente", "nvarchar(20) NULL")
        store.CreateField("Pedidos", "Fecha", "datetime NULL")

        ' AddData returns the new identity as a Long, so three inserts into a fresh table give 1,
        ' 2 and 3.
        Assert.Equal(1L, store.AddData("Pedidos", "Cliente, Fecha", "N'Ana', #2024-05-01 10:30:00#"))
        Assert.Equal(2L, store.AddData("Pedidos", "Cliente", "N'Luis'"))
        Assert.Equal(3L, store.AddData("Pedidos", "Cliente", "N'Sol'"))
        Assert.Equal(New DateTime(2024, 5, 1, 10, 30, 0), CDate(store.SearchValue("Fecha", "Pedidos", "Fecha >= #01/05/2024#", Nothing, Nothing)))

        Assert.Equal(1, store.UpdateData("Pedidos", "Cliente=N'Eva'", "ID=2"))
        ' This overload names the table twice. Only rows 2 and 3 still have no Fecha, so two rows
        ' are counted.
        Assert.Equal(2, store.UpdateData("Pedidos", "Pedidos", "Fecha=#2025-01-31#", "Fecha IS NULL"))
        Assert.Equal({"Ana", "Eva", "Sol"}, Column(store.SearchData("Cliente", "Pedidos", Nothing, "ID", 0, Nothing, False), "Cliente"))

        Assert.Equal(1, store.DeleteData("Pedidos", "ID=1"))
        ' The overload that names the table twice deletes Sol, which is ID 3. Only ID 2 is left.
        Assert.Equal(1, store.DeleteData("Pedidos", "Pedidos", "Cliente=N'Sol'"))
        ' This #...# literal can only be read day-first. It must match the year-first value
        ' written by the earlier UpdateData.
        Assert.Equal({"2"}, Column(store.SearchData("SELECT ID FROM Pedidos WHERE Fecha = #31/01/2025#", False), "ID"))
    End Sub

    <Fact>
    Public Sub Data_RowsOfTheTableSchemaAreInsertedWithTheirIdAndUpdated()
        Dim store = _server.NewDatabase("Filas")
        store.CreateTable("Pedidos")
        store.CreateField("Pedidos", "Cliente", "nvarchar(20) NULL")
        store.AddData("Pedidos", "Cliente", "N'Ana'")

        ' SchemaTable with * gives an empty table that carries the real columns. Rows added to it
        ' can be sent back through AddData.
        Dim table = store.SchemaTable("Pedidos", "*")
        Dim row = table.Rows.Add()
        row("Cliente") = "Luis"
        store.AddData(table)
        ' AddData writes the new identity back into the DataRow. Ana already holds ID 1, so Luis
        ' gets 2.
        Assert.Equal(2, Convert.ToInt32(row("ID")))

        row("Cliente") = "Eva"
        ' UpdateData locates the changed row by the ID key column and reports one row updated.
        Assert.Equal(1, store.UpdateData(table, "ID"))
        Assert.Equal({"Ana", "Eva"}, Column(store.SearchData("Cliente", "Pedidos", Nothing, "ID", 0, Nothing, False), "Cliente"))
    End Sub

    <Fact>
    Public Sub Guard_RefusesExecCommentsAndSysOutsideInternalCalls()
        Dim store = _server.NewDatabase("Guardia")
        store.CreateTable("Cajas")

        ' Each pair holds a refused statement and the exact message expected. The bracketed part
        ' differs by rule: sys is shown as [...], while a leading EXEC echoes the whole statement.
        For Each refused In {("SELECT ID FROM Cajas WHERE 1=1 exec sp_who", "Access denied [execute]"),
                             ("SELECT ID FROM Cajas -- comentario", "Incorrect syntax [--]"),
                             ("SELECT name FROM sys.tables", "Access denied [...]"),
                             ("SELECT ID FROM Cajas; DROP TABLE Cajas", "Incorrect syntax [;]"),
                             ("EXEC sp_rename 'Cajas', 'Otra'", "Access denied [EXEC sp_rename 'Cajas', 'Otra']")}
            Assert.Equal(refused.Item2, Assert.ThrowsAny(Of Exception)(Function() store.SearchData(refused.Item1, False)).Message)
        Next
        ' The table still exists, so the DROP after the semicolon never ran.
        Assert.True(store.ExistsTable("Cajas"))
        ' The same sys query that was refused works once internal:=True is passed.
        Assert.Equal("Cajas", store.ExecuteScalar("SELECT name FROM sys.tables", internal:=True))
    End Sub

    <Fact>
    Public Sub Errors_DuplicateKeysAndForeignKeysBecomeTheStoreMessages()
        Dim store = _server.NewDatabase("Errores")
        store.CreateTable("Clientes")
        store.CreateField("Clientes", "Nif", "nvarchar(15) NULL")
        store.ExecuteNonQuery("CREATE UNIQUE INDEX IX_Clientes_Nif ON Clientes (Nif)", internal:=True)
        store.ExecuteNonQuery("CREATE TABLE Facturas (ID int IDENTITY (1, 1) NOT NULL PRIMARY KEY CLUSTERED, Numero nvarchar(10) NULL CONSTRAINT UQ_Facturas_Numero UNIQUE, IdCliente int NULL, CONSTRAINT FK_Facturas_Clientes FOREIGN KEY (IdCliente) REFERENCES Clientes (ID))", internal:=True)
        store.AddData("Clientes", "Nif", "N'B123'")
        store.AddData("Facturas", "Numero, IdCliente", "N'F1', 1")

        ' The four cases are a duplicate in a unique index, a duplicate in a UNIQUE constraint, a
        ' foreign key pointing to a missing client 9, and deleting client 1 while an invoice
        ' references it. Each expected text fills the resource template with quoted names.
        For Each [error] In {(New Action(Sub() store.AddData("Clientes", "Nif", "N'B123'")), String.Format(Messages.GetString("Message_CannotInsertDuplicateValues"), "'Nif'")),
                             (New Action(Sub() store.AddData("Facturas", "Numero", "N'F1'")), String.Format(Messages.GetString("Message_CannotInsertDuplicateValues"), "'Numero'")),
                             (New Action(Sub() store.AddData("Facturas", "Numero, IdCliente", "N'F2', 9")), String.Format(Messages.GetString("Message_CannotInsertNonExistentValues"), "'IdCliente'", "'Clientes'")),
                             (New Action(Sub() store.DeleteData("Clientes", "ID=1")), String.Format(Messages.GetString("Message_CannotDeleteExistRelatedData"), "'Facturas'"))}
            Dim converted = Assert.Throws(Of DataException)([error].Item1)
            ' Converted must be True, meaning the server error was turned into the store's own
            ' message rather than passed through.
            Assert.True(converted.Converted)
            Assert.Equal([error].Item2, converted.Message)
        Next
        ' Only the first invoice remains, so none of the failed calls left a row behind.
        Assert.Equal(1, Count(store, "Facturas"))
    End Sub

    <Fact>
    Public Sub Backup_IsEncryptedWithTheKey_AndRestoresIntoANewDatabase()
        Dim store = _server.NewDatabase("Origen")
        store.CreateTable("Cajas")
        store.CreateField("Cajas", "Nombre", "nvarchar(20) NULL")
        store.AddData("Cajas", "Nombre", "N'Central'")
        Dim folder = Path.Combine(_server.DataFolder, "copias")
        Dim master = _server.Open("master")

        ' The backup is made through master with a key. The returned path inserts .encrypted
        ' before .bak.
        Dim backup = master.BackupDatabase("Origen", Path.Combine(folder, "Origen.bak"), Nothing, "clave-servidor", Nothing)
        Assert.Equal(Path.Combine(folder, "Origen.encrypted.bak"), backup)
        ' Only the encrypted file is left in the folder, with no plain backup beside it.
        Assert.Equal({"Origen.encrypted.bak"}, Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)))

        ' Restoring with a different key must fail before the correct restore is attempted.
        Assert.ThrowsAny(Of Exception)(Sub() master.RestoreDatabase("Destino", folder, backup, "otra-clave"))
        master.RestoreDatabase("Destino", folder, backup, "clave-servidor")
        ' No decrypted copy of that name is left in the folder after the restore.
        Assert.False(File.Exists(Path.Combine(folder, "Origen.encrypted.decrypted.bak")))
        ' The restored database holds the row written in Origen.
        Assert.Equal("Central", _server.Open("Destino").SearchValue("Nombre", "Cajas", Nothing, Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub Reduce_ShrinksTheDatabaseOnceItsDataIsGone()
        Dim store = _server.NewDatabase("Reducir")
        store.CreateTable("Archivos")
        store.CreateField("Archivos", "Contenido", "nvarchar(max) NULL")
        For i = 1 To 5
            ' Five rows of 100,000 characters each are inserted, which gives the database space
            ' that CleanTable frees but does not return.
            store.ExecuteNonQuery("INSERT INTO Archivos (Contenido) VALUES (@1)", New DataParameters(New String("x"c, 100000)))
        Next
        store.CleanTable("Archivos")
        ' The size is taken after the clean, so any drop can only come from ReduceDatabase.
        Dim size = store.SizeDatabase()

        store.ReduceDatabase()
        Assert.True(store.SizeDatabase() < size)
    End Sub

End Class

Public Class DataHelperTests

    <Fact>
    Public Sub EncryptFile_DecryptFile_RoundTrip()
        ' A unique temporary folder keeps the file names from clashing between runs.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), $"welvitia-{Guid.NewGuid():N}")).FullName
        ' This builds 5000 bytes cycling through 0 to 250, so the input is not uniform.
        Dim bytes = Enumerable.Range(0, 5000).Select(Function(i) CByte(i Mod 251)).ToArray()
        File.WriteAllBytes(Path.Combine(folder, "datos.bin"), bytes)

        DataHelper.EncryptFile(Path.Combine(folder, "datos.bin"), Path.Combine(folder, "datos.enc"), "clave")
        ' The first 16 bytes of the output are skipped. The bytes after them must differ from the
        ' plain input, so the content was not merely copied.
        Assert.NotEqual(bytes, File.ReadAllBytes(Path.Combine(folder, "datos.enc")).Skip(16).Take(bytes.Length).ToArray())
        DataHelper.DecryptFile(Path.Combine(folder, "datos.enc"), Path.Combine(folder, "datos.out"), "clave")
        ' Decrypting with the same key must give back exactly the original bytes.
        Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(folder, "datos.out")))
        Directory.Delete(folder, True)
    End Sub

End Class
