Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions

Public Class DataMSSQLServer

    Implements IDataStore
    Implements IDisposable

#Region " Declaraciones "

    'Propiedades
    Protected _guid As Long
    Protected _server As String
    ''' <summary>
    ''' A blank user makes ConnectionString choose integrated security.
    ''' CheckCompanyGroupAccessInExpression passes server, user and password on to a second
    ''' instance.
    ''' </summary>
    Protected _user As String
    Protected _password As String
    Protected _dataBase As String
    ''' <summary>
    ''' When True, CheckExpression also matches "name.dbo." prefixes in non-internal SQL, and each
    ''' database named that way must pass the company-group check.
    ''' </summary>
    Protected _lockOutsideDatabase As Boolean '= False

    ''' <summary>
    ''' Built on the first read of ConnectionString and then reused unchanged, so a later change to
    ''' _dataBase, such as the one BackupDatabase makes, does not reach it.
    ''' </summary>
    Protected _connectionString As String = String.Empty                'Cadena de conexión BD de datos
    ''' <summary>
    ''' One connection per instance. Connection creates and opens it on demand, and CloseDatabase
    ''' closes it, disposes it and sets it back to Nothing so it can be created again.
    ''' </summary>
    Protected _connectionDB As SqlConnection = Nothing                  'Conexión
    ''' <summary>
    ''' GetCommand attaches this transaction to a command only while TransactionActive is True.
    ''' TransactionEnd and TransactionRollback reset both in their Finally blocks.
    ''' </summary>
    Protected _transaction As SqlTransaction = Nothing                  'Transaccion
    Protected _transactionActive As Boolean                             'Transaccion iniciada
    ''' <summary>
    ''' The buckets that ToCategoryData maps .NET column types into. FieldValue switches on them to
    ''' pick a literal format, and CheckSchema switches on them to parse column defaults.
    ''' </summary>
    Private Enum CategoryData

        Undefined
        [String]
        [Integer]
        [Decimal]
        [Boolean]
        DateTime
        TimeSpan
        DateTimeOffset

    End Enum
    ''' <summary>
    ''' Selects the counter name in SetValueInPerformanceCounter; Transactions is the only member
    ''' mapped there.
    ''' </summary>
    Private Enum TypeCounter

        Transactions

    End Enum

#End Region

#Region " Propiedades "

    ''' <summary>
    ''' Lazily creates the connection and opens it when it is not already open. Because GetCommand
    ''' reads this property, any command may trigger the open. A SqlException raised while opening
    ''' is turned into a DataException; any other exception passes through unchanged.
    ''' </summary>
    Private ReadOnly Property Connection As SqlConnection
        Get
            If _connectionDB Is Nothing Then
                _connectionDB = New SqlConnection(Me.ConnectionString)
            End If
            If _connectionDB.State <> ConnectionState.Open Then
                Try
                    ' This log line carries the previous _guid, which is 0 on the first open.
                    DataHelper.SaveFileLog(_dataBase, "Abriendo...", _guid.ToString())
                    _connectionDB.Open()
                    ' GetScalar goes through GetCommand, which reads this property again. By then
                    ' the state is Open, so the nested read returns the connection at once instead
                    ' of recursing.
                    Me._guid = Convert.ToInt64(Me.GetScalar("SELECT @@spid AS Id"))
                Catch ex As SqlException
                    Throw ConvertToDataException(ex)
                Catch ex As Exception
                    Throw
                End Try
            End If
            Return _connectionDB
        End Get
    End Property
    ''' <summary>
    ''' With no user, this builds a Windows integrated-security string; otherwise it builds a SQL
    ''' login string. Both variants set Encrypt=false. The result is cached in _connectionString.
    ''' </summary>
    ReadOnly Property ConnectionString As String
        Get
            If String.IsNullOrWhiteSpace(_connectionString) Then
                If String.IsNullOrWhiteSpace(_user) Then
                    _connectionString = String.Format("Data Source={0};Initial Catalog={1};Integrated Security=True;TrustServerCertificate=false;Encrypt=false;", _server, _dataBase)
                Else
                    ' A user or password holding a semicolon, quote or equals sign is quoted.
                    Dim text As New Text.StringBuilder(String.Format("Data Source={0};Initial Catalog={1};", _server, _dataBase))
                    Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(text, "User Id", _user)
                    Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(text, "Password", _password)
                    ' The leading ';' separates Encrypt from the Password pair appended just
                    ' before it.
                    _connectionString = text.Append(";Encrypt=false;").ToString()
                End If
            End If
            Return _connectionString
        End Get
    End Property
    ''' <summary>
    ''' Only TransactionBegin, TransactionEnd and TransactionRollback change this flag, because the
    ''' setter is private.
    ''' </summary>
    Public Property TransactionActive As Boolean
        Get
            Return _transactionActive
        End Get
        Private Set(value As Boolean)
            _transactionActive = value
        End Set
    End Property
    ''' <summary>
    ''' CheckExpression reads this on each non-internal command, so a change applies from the next
    ''' command built.
    ''' </summary>
    Public Property LockOutsideDatabase As Boolean Implements IDataStore.LockOutsideDatabase
        Get
            Return _lockOutsideDatabase
        End Get
        Set(value As Boolean)
            _lockOutsideDatabase = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Only stores the settings. No connection is made until the first command or property access
    ''' needs one.
    ''' </summary>
    Sub New(ByVal dataBase As String, ByVal server As String, ByVal user As String, ByVal password As String)
        _dataBase = dataBase
        _server = server
        _user = user
        _password = password
    End Sub

    ''' <summary>
    ''' Delegates to CloseDatabase, which leaves the instance reusable: a later command builds and
    ''' opens a fresh connection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CloseDatabase()
    End Sub
    ''' <summary>
    ''' Rolls back a pending transaction, releases the transaction and connection, and swallows
    ''' every exception so that Dispose cannot throw.
    ''' </summary>
    Protected Sub CloseDatabase() Implements IDataStore.CloseDatabase
        Try
            If _transaction IsNot Nothing AndAlso Me.TransactionActive Then
                Me.TransactionRollback()
            End If
            ' TransactionRollback already set _transaction to Nothing in its Finally, so the
            ' null-conditional call covers that case.
            _transaction?.Dispose()
            _transaction = Nothing

            If _connectionDB IsNot Nothing Then
                DataHelper.SaveFileLog(_dataBase, "Cerrando BD", _guid.ToString())
                _connectionDB.Close()
            End If
            _connectionDB?.Dispose()
            _connectionDB = Nothing
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' sys.master_files reports Size in 8 KB pages, so SUM(Size)*8*1024 is bytes; for example,
    ''' 12800 pages give 104,857,600. Internal mode skips the checks that would reject master.sys
    ''' references. Any failure returns 0.
    ''' </summary>
    Public Function SizeDatabase() As Long Implements IDataStore.SizeDatabase
        Dim sql As String
        Try
            sql = "SELECT CONVERT(DECIMAL,SUM(Size))*8*1024 AS [Size] FROM master.sys.databases JOIN master.sys.master_files ON master.sys.databases.database_id=master.sys.master_files.database_id where master.sys.databases.name=@1 GROUP BY master.sys.databases.name;"
            ' The database name is bound as parameter @1 rather than written into the text.
            Return Convert.ToInt64(Me.GetScalar(sql, New DataParameters(_dataBase), True))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Wraps a command from GetCommand, so an adapter inherits the checks, the transaction and the
    ''' timeout rules.
    ''' </summary>
    Protected Function GetDataAdapter(ByVal sql As String, Optional ByVal parameters As DataParameters = Nothing, Optional ByVal internal As Boolean = False) As SqlDataAdapter
        Dim oCommand As SqlCommand

        oCommand = Me.GetCommand(sql, parameters, internal)
        Return New SqlDataAdapter(oCommand)
    End Function
    ''' <summary>
    ''' Builds every command used here. The SQL is checked and rewritten first, then parameters are
    ''' bound, the timeout is set, and the connection is attached, which may open it. The command
    ''' joins the open transaction when there is one.
    ''' </summary>
    Protected Function GetCommand(ByVal sql As String, Optional ByVal parameters As DataParameters = Nothing, Optional ByVal internal As Boolean = False, Optional ByVal timeOut As Integer? = Nothing) As SqlCommand
        Dim command As SqlCommand
        Dim sqlParameter As Object
        Dim debugSql As StringBuilder

        command = New SqlCommand
        If Me.TransactionActive Then
            command.Transaction = _transaction
        End If
        command.CommandType = CommandType.Text
        ' CheckExpression can throw before the command has a connection. In non-internal mode it
        ' may also query sys.procedures, which opens the connection.
        command.CommandText = CheckExpression(sql, internal)
        debugSql = New StringBuilder(command.CommandText)

        If parameters IsNot Nothing AndAlso parameters.Count > 0 Then
            ' DataParameters is read by index 1 through Count, and each value is named by its
            ' position, so SQL text must refer to @1, @2 and so on in the same order.
            For i As Integer = 1 To parameters.Count
                sqlParameter = parameters(i)
                ' An ADO.NET parameter whose value is Nothing is not sent at all. DBNull makes the
                ' server receive an explicit NULL.
                If sqlParameter Is Nothing Then sqlParameter = Convert.DBNull
                command.Parameters.Add(New SqlParameter(String.Format("@{0}", i.ToString), sqlParameter))
                ' Only the log text changes here. For example, "SELECT * FROM T WHERE Id=@1" with
                ' value 5 is logged as "SELECT * FROM T WHERE Id=@1 @1 = 5".
                debugSql.Append(String.Format(" @{0} = {1}", i, sqlParameter))
            Next
        End If

        If timeOut.HasValue Then
            command.CommandTimeout = timeOut.Value
        Else
            ' The default of 300 seconds applies whenever the caller gives no timeout. Backup,
            ' restore and shrink pass their own longer values.
            command.CommandTimeout = 300    '5 minutos
        End If
        ' The transaction was assigned before this line. Reading Connection here may perform the
        ' first open, which also sets _guid for the log line below.
        command.Connection = Me.Connection
        DataHelper.SaveFileLog(_dataBase, debugSql.ToString(), _guid.ToString())

        Return command
    End Function
    ''' <summary>
    ''' Fills a table with no parameters. It is used for the internal metadata lookups made during
    ''' checks and restores.
    ''' </summary>
    Protected Function GetDataTable(ByVal sql As String, Optional ByVal internal As Boolean = False) As DataTable
        Dim dataTable As DataTable

        dataTable = New DataTable
        Me.GetDataAdapter(sql, internal:=internal).Fill(dataTable)
        Return dataTable
    End Function
    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the query returns no rows.
    ''' </summary>
    Protected Function GetScalar(ByVal sql As String, Optional ByVal parameters As DataParameters = Nothing, Optional ByVal internal As Boolean = False) As Object
        Dim oCommand As SqlCommand

        oCommand = Me.GetCommand(sql, parameters, internal)

        Return oCommand.ExecuteScalar()
    End Function
    ''' <summary>
    ''' Runs against "master" for the duration: _dataBase is swapped and then restored in Finally,
    ''' so log and error entries name master. The method deletes any existing target, writes a full
    ''' backup, encrypts it with licencyServer into a sibling file, deletes the plain backup and
    ''' returns the encrypted path.
    ''' </summary>
    Public Function BackupDatabase(ByVal database As String, ByVal backupFile As String, ByVal idServer As String, ByVal licencyServer As String, ByVal pathCertificates As String) As String Implements IDataStore.BackupDatabase
        Dim previousDatabase As String = _dataBase
        Dim sql As String = String.Empty

        Try
            _dataBase = "master"
            If Not IO.Directory.Exists(IO.Path.GetDirectoryName(backupFile)) Then
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(backupFile))
            End If
            If IO.File.Exists(backupFile) Then
                IO.File.Delete(backupFile)
            End If
            ' The database name goes into the text unquoted. The file path and the backup name are
            ' quoted by ToSQLString, and the date in the name uses the current culture format.
            sql = String.Format("BACKUP DATABASE {0} TO DISK={1} WITH FORMAT, INIT, NAME={2}", database, ToSQLString(backupFile), ToSQLString(String.Format("Backup Welvitia Server {0} {1}", database, DateTime.Now)))
            ' Internal mode is needed because BACKUP is neither a select, update, insert or delete
            ' statement nor a procedure name, so the sentence check would reject it. The timeout
            ' is 1800 seconds (30 minutes).
            Me.GetCommand(sql, internal:=True, timeOut:=1800).ExecuteNonQuery()

            ' For example, "D:\Copias\Emp1.bak" becomes "D:\Copias\Emp1.encrypted.bak", in the
            ' same folder as the original.
            Dim backupFileEncrypted As String = String.Format("{0}.encrypted{1}", IO.Path.GetFileNameWithoutExtension(backupFile), IO.Path.GetExtension(backupFile))
            backupFileEncrypted = IO.Path.Combine(IO.Path.GetDirectoryName(backupFile), backupFileEncrypted)
            DataHelper.EncryptFile(backupFile, backupFileEncrypted, licencyServer)
            IO.File.Delete(backupFile)
            backupFile = backupFileEncrypted

            Return backupFile
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "BackupDatabase", sql)
            Throw
        Finally
            _dataBase = previousDatabase
        End Try
    End Function
    ''' <summary>
    ''' Decrypts only when a key is given and the file name, without its extension, ends in
    ''' ".encrypted". It then reads the logical file names from the backup and restores with MOVE
    ''' and REPLACE, which overwrites an existing database of that name.
    ''' </summary>
    Public Sub RestoreDatabase(ByVal database As String, ByVal pathDatabase As String, ByVal backupFile As String, ByVal licencyServer As String) Implements IDataStore.RestoreDatabase
        Dim sql As String = String.Empty
        Try
            Dim backupFileDecrypted As String = backupFile
            Dim fileNameWithoutExtension As String = IO.Path.GetFileNameWithoutExtension(backupFile)
            If Not String.IsNullOrEmpty(licencyServer) AndAlso fileNameWithoutExtension.EndsWith(".encrypted", StringComparison.OrdinalIgnoreCase) Then
                ' For example, "Emp1.encrypted.bak" becomes "Emp1.encrypted.decrypted.bak" next to
                ' the source file.
                backupFileDecrypted = String.Format("{0}.decrypted{1}", fileNameWithoutExtension, IO.Path.GetExtension(backupFile))
                backupFileDecrypted = IO.Path.Combine(IO.Path.GetDirectoryName(backupFile), backupFileDecrypted)
                DataHelper.DecryptFile(backupFile, backupFileDecrypted, licencyServer)
            End If

            ' RESTORE FILELISTONLY returns one row per file in the backup. Type D marks data files
            ' and type L marks log files.
            Dim dataTable As DataTable = Me.GetDataTable($"RESTORE FILELISTONLY FROM DISK={ToSQLString(backupFileDecrypted, unicode:=True)}", internal:=True)
            Dim logicalNameData As String = String.Empty
            Dim logicalNameLog As String = String.Empty

            ' If there are several files of the same type, the last row read is the one used.
            For Each row As DataRow In dataTable.Rows
                Select Case Convert.ToString(row("Type")).ToUpper
                    Case "D"
                        logicalNameData = Convert.ToString(row("LogicalName"))
                    Case "L"
                        logicalNameLog = Convert.ToString(row("LogicalName"))
                End Select
            Next
            ' The data file is moved to "<pathDatabase>\<database>.mdf" and the log to
            ' "<pathDatabase>\<database>.ldf". Path.Combine supplies the separator.
            sql = $"RESTORE DATABASE [{database}] FROM DISK={ToSQLString(backupFileDecrypted, unicode:=True)} WITH RECOVERY, MOVE {ToSQLString(logicalNameData)} TO {ToSQLString(IO.Path.Combine(pathDatabase, $"{database}.mdf"))}, MOVE {ToSQLString(logicalNameLog)} TO {ToSQLString(IO.Path.Combine(pathDatabase, $"{database}.ldf"))}, REPLACE;"
            Me.GetCommand(sql, internal:=True).ExecuteNonQuery()
            ' Deletes only the temporary decrypted copy, never the file passed in. It is reached
            ' only when the restore succeeds.
            If Not String.Equals(backupFile, backupFileDecrypted) Then IO.File.Delete(backupFileDecrypted)
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "RestoreDatabase", sql)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Without a name, this shrinks the database the instance points to. The name is passed as an
    ''' N'...' string literal, and the command runs in internal mode with a 1200-second timeout.
    ''' </summary>
    Public Sub ReduceDatabase(Optional ByVal database As String = Nothing) Implements IDataStore.ReduceDatabase
        Dim sql As String

        If String.IsNullOrWhiteSpace(database) Then database = _dataBase
        sql = $"DBCC SHRINKDATABASE({ToSQLString(database, unicode:=True)})"
        Try
            GetCommand(sql, internal:=True, timeOut:=1200).ExecuteNonQuery()             'Puede tardar mucho dependiendo del tamaño...(20 min.)
        Catch ex As SqlException
            Throw ConvertToDataException(ex)
        Catch ex As Exception
            RegisterException(ex, "ReduceDatabase", sql)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether the connection can be opened. Assigning Me.Connection forces the open, and
    ''' any failure, such as a missing catalog or a refused login, gives False. On success the
    ''' connection stays open.
    ''' </summary>
    Public Function ExistsDatabase() As Boolean Implements IDataStore.ExistsDatabase
        Try
            Dim comando As New SqlCommand()

            comando.Connection = Me.Connection
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Name and path are concatenated as given, so the path must end with a separator. For example,
    ''' "D:\Data\" and "Emp5" produce "D:\Data\Emp5.mdf" and "D:\Data\Emp5_Log.ldf". The data file
    ''' starts at SIZE=100, which defaults to megabytes.
    ''' </summary>
    Public Sub CreateDatabase(ByVal database As String, ByVal path As String) Implements IDataStore.CreateDatabase
        Dim sql As String

        sql = $"CREATE DATABASE {database} ON (NAME={database}, FILENAME='{path}{database}.mdf', SIZE=100) LOG ON (NAME={database}_Log, FILENAME='{path}{database}_Log.ldf')"
        Try
            Me.GetCommand(sql, internal:=True).ExecuteNonQuery()
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "CreateDatabase", sql)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Matches the table name in any schema of the current database. With no match, ExecuteScalar
    ''' returns Nothing, ?.ToString stays Nothing and the result is False.
    ''' </summary>
    Public Function ExistsTable(table As String) As Boolean Implements IDataStore.ExistsTable
        Dim sql As String

        sql = $"SELECT TABLE_NAME as Tabla FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = {ToSQLString(table, unicode:=True)}"
        Try
            Return Not String.IsNullOrWhiteSpace(Me.GetCommand(sql, internal:=True).ExecuteScalar?.ToString)
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "ListTables", sql)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Creates the table with only an IDENTITY(1,1) clustered primary key named ID. Further columns
    ''' are added through CreateField.
    ''' </summary>
    Public Sub CreateTable(ByVal table As String) Implements IDataStore.CreateTable
        Dim sql As String

        sql = $"CREATE TABLE {table} (ID int IDENTITY (1, 1) NOT NULL PRIMARY KEY CLUSTERED);"
        Try
            Me.GetCommand(sql, internal:=True).ExecuteNonQuery()
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "CreateTable", sql)
            Throw
        End Try
    End Sub
    Public Sub DropTable(ByVal table As String) Implements IDataStore.DropTable
        Dim sql As String

        ' The table name is inserted as given, so qualified or bracketed names work.
        sql = $"DROP TABLE {table};"
        Try
            Me.GetCommand(sql, internal:=True).ExecuteNonQuery()
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "DropTable", sql)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Both names are placed between single quotes exactly as given.
    ''' </summary>
    Public Sub RenameTable(ByVal tableCurrent As String, ByVal tableNew As String) Implements IDataStore.RenameTable
        Dim sql As String

        sql = $"EXEC sp_rename '{tableCurrent}', '{tableNew}';"
        Try
            Me.GetCommand(sql, internal:=True).ExecuteNonQuery()
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "RenameTable", sql)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' SELECT INTO creates the target table under dbo in databaseTarget and copies the columns and
    ''' rows from the current database. It fails when the target table already exists.
    ''' </summary>
    Public Sub DuplicateTable(ByVal databaseTarget As String, ByVal table As String) Implements IDataStore.DuplicateTable
        Dim sql As String

        sql = $"SELECT * INTO [{databaseTarget}].[dbo].[{table}] FROM [{_dataBase}].[dbo].[{table}];"
        Try
            Me.GetCommand(sql, internal:=True).ExecuteNonQuery()
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "DuplicateTable", sql)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the other DDL helpers, this runs in non-internal mode, so it passes the sentence
    ''' check because the text starts with "delete". It runs inside the open transaction if there is
    ''' one. The identity counter is kept; ResetIDTable resets it.
    ''' </summary>
    Public Sub CleanTable(table As String) Implements IDataStore.CleanTable
        Dim sql As String

        sql = $"DELETE FROM {table};"
        Try
            Me.GetCommand(sql).ExecuteNonQuery()
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "CleanTable", sql)
            Throw
        End Try
    End Sub
    Public Sub ResetIDTable(table As String) Implements IDataStore.ResetIDTable
        Dim sql As String

        ' After all rows of a table that already had rows are deleted, RESEED 0 makes the next
        ' insert receive identity 1.
        sql = $"DBCC CHECKIDENT ({table}, RESEED, 0);"
        Try
            Me.GetCommand(sql, internal:=True).ExecuteNonQuery()
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "ResetIDTable", sql)
            Throw
        End Try
    End Sub

    Public Sub CreateField(ByVal table As String, ByVal field As String, ByVal dataType As String) Implements IDataStore.CreateField
        Dim sql As String

        ' dataType is raw T-SQL, for example "nvarchar(50) NULL". The same raw form is expected by
        ' AlterField.
        sql = $"ALTER TABLE {table} ADD {field} {dataType};"
        Try
            Me.GetCommand(sql, internal:=True).ExecuteNonQuery()
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "CreateField", sql)
            Throw
        End Try
    End Sub
    Public Sub AlterField(ByVal table As String, ByVal field As String, ByVal dataType As String) Implements IDataStore.AlterField
        Dim sql As String

        sql = $"ALTER TABLE {table} ALTER COLUMN {field} {dataType};"
        Try
            Me.GetCommand(sql, internal:=True).ExecuteNonQuery()
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "AlterField", sql)
            Throw
        End Try
    End Sub
    Public Sub DropField(ByVal table As String, ByVal field As String) Implements IDataStore.DropField
        Dim sql As String

        sql = $"ALTER TABLE {table} DROP {field};"
        Try
            Me.GetCommand(sql, internal:=True).ExecuteNonQuery()
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "DropField", sql)
            Throw
        End Try
    End Sub

    Public Sub CreateIndex(ByVal table As String, ByVal indexName As String, ByVal field As String) Implements IDataStore.CreateIndex
        Dim sql As String

        ' field may list several comma-separated columns, since it is placed directly inside the
        ' parentheses.
        sql = $"CREATE INDEX {indexName} ON {table} ({field});"
        Try
            Me.GetCommand(sql, internal:=True).ExecuteNonQuery()
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "CreateIndex", sql)
            Throw
        End Try
    End Sub
    Public Sub DropIndex(ByVal table As String, ByVal indexName As String) Implements IDataStore.DropIndex
        Dim sql As String

        sql = $"DROP INDEX {indexName} ON {table};"
        Try
            Me.GetCommand(sql, internal:=True).ExecuteNonQuery()
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "DropIndex", sql)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' FillSchema reads only column metadata and keys. The Rows.Clear call guarantees an empty
    ''' table is returned. The SQL is checked in non-internal mode.
    ''' </summary>
    Public Function SchemaSQL(sql As String) As DataTable Implements IDataStore.SchemaSQL
        Try
            Dim data As New DataTable(DataHelper.ToTableName("Schema"))

            Me.GetDataAdapter(sql).FillSchema(data, SchemaType.Mapped)
            data.Rows.Clear()
            Return data
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "SchemaSQL", sql)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Reads the column shape of the selected fields. CheckSchema then copies the server column
    ''' defaults into DataColumn.DefaultValue, so rows created from this table start with those
    ''' defaults.
    ''' </summary>
    Public Function SchemaTable(ByVal table As String, ByVal fields As String) As DataTable Implements IDataStore.SchemaTable
        Dim sql As String

        sql = $"SELECT TOP 1 {fields} FROM {table};"
        Try
            Dim data As New DataTable(DataHelper.ToTableName(table))

            Me.GetDataAdapter(sql).FillSchema(data, SchemaType.Mapped)
            Me.CheckSchema(data)
            data.Rows.Clear()
            Return data
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "SchemaTable", sql)
            Throw
        End Try
    End Function

    Protected Function ListTables() As DataTable Implements IDataStore.ListTables
        Dim data As DataTable
        Dim sql As String

        ' Each subquery counts the matching columns, and CONVERT to bit turns any non-zero count
        ' into 1. The two flags therefore say whether each table has that column.
        sql = "SELECT TABLE_NAME as Tabla
                            , Convert(bit, (select count(*) from INFORMATION_SCHEMA.COLUMNS as C where C.TABLE_NAME = T.TABLE_NAME and C.COLUMN_NAME='ExistenArchivos')) as ExistenArchivos
                            , Convert(bit, (select count(*) from INFORMATION_SCHEMA.COLUMNS as C where C.TABLE_NAME = T.TABLE_NAME and C.COLUMN_NAME='ExisteImagenPrincipal')) as ExisteImagenPrincipal
                            FROM INFORMATION_SCHEMA.TABLES as T"
        Try
            data = New DataTable(DataHelper.ToTableName("Tables"))
            Me.GetDataAdapter(sql, internal:=True).Fill(data)
            Return data
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "ListTables", sql)
            Throw
        End Try
    End Function
    Protected Function ListCompanysServer() As DataTable Implements IDataStore.ListCompanysServer
        Dim data As DataTable
        Dim sql As String

        ' Lists the databases whose names begin with "Emp", excluding "EmpSegur", in name order.
        sql = "SELECT Name FROM SysDatabases WHERE SubString(Name,1,3)='Emp' AND Name<>'EmpSegur' ORDER BY Name;"
        Try
            data = New DataTable(DataHelper.ToTableName("List_Companys"))
            Me.GetDataAdapter(sql, internal:=True).Fill(data)
            Return data
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "ListCompanysServer", sql)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Lists the tables and columns whose foreign keys reference the given table. The two flags
    ''' keep only keys whose referential action code is 0 (NO ACTION) for delete or update.
    ''' </summary>
    Private Function ForeignKeysTable(ByVal table As String, Optional ByVal excludeDeleteInCascade As Boolean = False, Optional ByVal excludeUpdateInCascade As Boolean = False) As DataTable Implements IDataStore.ForeignKeysTable
        Dim data As DataTable
        Dim sql As String

        sql = $"SELECT OBJECT_NAME(fk.parent_object_id) AS TablaEnlace, COL_NAME(fc.parent_object_id,fc.parent_column_id) AS ColumnaEnlace, COL_NAME(fc.referenced_object_id, fc.referenced_column_id) AS ColumnaReferencia
                              FROM sys.foreign_keys AS fk
                              INNER JOIN sys.foreign_key_columns AS fc ON fk.OBJECT_ID = fc.constraint_object_id
                              WHERE fk.referenced_object_id = OBJECT_ID({ToSQLString(table, unicode:=True)})"
        Try
            If excludeDeleteInCascade Then sql &= " AND fk.delete_referential_action=0"
            If excludeUpdateInCascade Then sql &= " AND fk.update_referential_action=0"
            data = New DataTable(DataHelper.ToTableName("ForeignKeys"))
            ' ORDER BY is added after the optional filters so that it stays the last clause.
            Me.GetDataAdapter($"{sql} ORDER BY fk.parent_object_id", internal:=True).Fill(data)
            Return data
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "ForeignKeysTable", sql)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Restricts both sides to the given set: the referencing table must be in linkedTables, and
    ''' the referenced table must be the given table or one of linkedTables. Each name is quoted by
    ''' ListToSQLString.
    ''' </summary>
    Public Function ForeignKeysTable(table As String, linkedTables As List(Of String)) As DataTable Implements IDataStore.ForeignKeysTable
        Dim data As DataTable
        Dim sql As String

        sql = $"SELECT tp.name As TablaOrigen, cp.name As CampoOrigen, tr.name As TablaDestino, cr.name AS CampoDestino
                              FROM sys.foreign_keys as fk
                              INNER JOIN sys.tables tp ON fk.parent_object_id = tp.object_id
                              INNER JOIN sys.tables tr ON fk.referenced_object_id = tr.object_id
                              INNER JOIN sys.foreign_key_columns fkc ON fkc.constraint_object_id = fk.object_id
                              INNER JOIN sys.columns cp ON fkc.parent_column_id = cp.column_id AND fkc.parent_object_id = cp.object_id
                              INNER JOIN sys.columns cr ON fkc.referenced_column_id = cr.column_id AND fkc.referenced_object_id = cr.object_id
                              WHERE tp.name in ({ListToSQLString(linkedTables)}) and tr.name in ({ToSQLString(table, unicode:=True)} ,{ListToSQLString(linkedTables)})"
        Try
            data = New DataTable(DataHelper.ToTableName("ForeignKeys"))
            Me.GetDataAdapter(sql, internal:=True).Fill(data)
            Return data
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "ForeignKeysTable", sql)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Nesting is not supported: while a transaction is active this returns False and starts
    ''' nothing. Opening the connection first lets BeginTransaction run on it, and the counter is
    ''' incremented only once the transaction exists.
    ''' </summary>
    Public Function TransactionBegin() As Boolean Implements IDataStore.TransactionBegin
        If Me.TransactionActive Then Return False
        Try
            _transaction = Me.Connection.BeginTransaction
            Me.TransactionActive = True
            DataHelper.SaveFileLog(_dataBase, "Begin transaction ...", _guid.ToString())
            SetValueInPerformanceCounter(TypeCounter.Transactions, 1)
            Return True
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "TransactionBegin")
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Does nothing without an active transaction. The Finally clears the state even when Commit
    ''' throws, so this instance no longer sees a transaction either way. The counter is decremented
    ''' only when the commit succeeds.
    ''' </summary>
    Public Sub TransactionEnd() Implements IDataStore.TransactionEnd
        If Not Me.TransactionActive Then Exit Sub
        Try
            _transaction.Commit()
            DataHelper.SaveFileLog(_dataBase, "Commit transaction ...", _guid.ToString())
            SetValueInPerformanceCounter(TypeCounter.Transactions, -1)
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "TransactionEnd")
            Throw
        Finally
            Me.TransactionActive = False
            _transaction = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors TransactionEnd, but with Rollback. CloseDatabase calls this to discard uncommitted
    ''' work.
    ''' </summary>
    Public Sub TransactionRollback() Implements IDataStore.TransactionRollback
        If Not Me.TransactionActive Then Exit Sub
        Try
            _transaction.Rollback()
            DataHelper.SaveFileLog(_dataBase, "Rollback transaction ...", _guid.ToString())
            SetValueInPerformanceCounter(TypeCounter.Transactions, -1)
        Catch ex As SqlException
            Throw ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "TransactionRollback")
            Throw
        Finally
            Me.TransactionActive = False
            _transaction = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' GenerateSQL with maxRecords 1 gives "SELECT TOP 1 field ...". The first column of that row
    ''' is returned, or Nothing when no row matches.
    ''' </summary>
    Protected Function SearchValue(ByVal field As String, ByVal table As String, ByVal condition As String, ByVal orderBy As String, ByVal groupBy As String) As Object Implements IDataStore.SearchValue
        Dim sql As String

        sql = Me.GenerateSQL(field, table, condition, orderBy, groupBy, 1)
        Try
            Return Me.GetScalar(sql)
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "SearchValue", sql)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Asks SearchData for at most one row with evaluate False and returns that row, or Nothing for
    ''' an empty result.
    ''' </summary>
    Protected Function SearchRow(ByVal fields As String, ByVal tables As String, ByVal condition As String, ByVal orderBy As String, ByVal groupBy As String) As DataRow Implements IDataStore.SearchRow
        Dim table As DataTable
        Dim row As DataRow

        table = Me.SearchData(fields, tables, condition, orderBy, 1, groupBy, False)
        If table.Rows.Count > 0 Then
            row = table.Rows.Item(0)
        Else
            row = Nothing
        End If
        Return row
    End Function

    ''' <summary>
    ''' With evaluate True, a non-SQL failure, such as a rejection by CheckExpression, is rethrown
    ''' without being logged. A SqlException is converted in either case.
    ''' </summary>
    Protected Function SearchData(sql As String, evaluate As Boolean) As DataTable Implements IDataStore.SearchData
        Try
            Dim dataTable As New DataTable(DataHelper.ToTableName(Nothing))
            Me.GetDataAdapter(sql.ToString).Fill(dataTable)
            Return dataTable
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            If Not evaluate Then
                Me.RegisterException(ex, "SearchData(1)", sql)
            End If
            Throw
        End Try
    End Function
    Protected Function SearchData(ByVal fields As String, ByVal table As String, ByVal condition As String, ByVal orderBy As String, ByVal maxRecords As Integer, ByVal groupBy As String, ByVal evaluate As Boolean) As DataTable Implements IDataStore.SearchData
        Dim dataTable As DataTable
        Dim sql As String

        ' An empty field list selects every column.
        If String.IsNullOrEmpty(fields) Then fields = "*"

        sql = Me.GenerateSQL(fields, table, condition, orderBy, groupBy, maxRecords)
        Try
            dataTable = New DataTable(DataHelper.ToTableName(table))
            Me.GetDataAdapter(sql.ToString).Fill(dataTable)
            Return dataTable
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            If Not evaluate Then
                Me.RegisterException(ex, "SearchData(2)", sql)
            End If
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Creates the DataSet when it is Nothing and hands it back through ByRef. The table name
    ''' defaults to the FROM text. An existing table with that name is reused, so Fill adds rows to
    ''' what it already holds.
    ''' </summary>
    Protected Sub SearchWithDataSet(ByRef data As DataSet, ByVal tableName As String, ByVal fields As String, ByVal tables As String, ByVal condition As String, ByVal orderBy As String, ByVal maxRecords As Integer, ByVal groupBy As String) Implements IDataStore.SearchWithDataSet
        Dim table As DataTable
        Dim sql As String = String.Empty

        Try
            If data Is Nothing Then data = New DataSet

            table = Nothing
            If String.IsNullOrEmpty(tableName) Then tableName = tables
            If data.Tables.Contains(tableName) Then
                table = data.Tables(tableName)
            Else
                table = data.Tables.Add(tableName)
            End If
            Me.SearchWithDataTable(table, fields, tables, condition, orderBy, maxRecords, groupBy)
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "SearchWithDataSet", sql)
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Passes Nothing for fields, so the select list is derived from the columns data already has.
    ''' </summary>
    Protected Sub SearchWithDataTable(ByRef data As DataTable, ByVal tables As String, ByVal condition As String, ByVal orderBy As String, ByVal maxRecords As Integer, ByVal groupBy As String)
        SearchWithDataTable(data, Nothing, tables, condition, orderBy, maxRecords, groupBy)
    End Sub
    ''' <summary>
    ''' Builds the select list from the explicit fields, else from the existing columns, else from
    ''' "*" or "Table.*". GenerateSQL completes the query, and the result is filled into data.
    ''' </summary>
    Protected Sub SearchWithDataTable(ByRef data As DataTable, ByVal fields As String, ByVal tables As String, ByVal condition As String, ByVal orderBy As String, ByVal maxRecords As Integer, ByVal groupBy As String)
        Dim sql As String = String.Empty
        Dim builder As StringBuilder

        Try
            builder = New StringBuilder
            If Not String.IsNullOrEmpty(fields) Then
                builder.Append(fields)
            ElseIf data.Columns.Count > 0 Then
                For Each field As DataColumn In data.Columns
                    ' A column named with a dot, such as "C.Nombre", is selected as "C.Nombre AS
                    ' [C.Nombre]", so the result column name matches the existing DataColumn. This
                    ' is the form GetAliasField produces by default.
                    If field.ColumnName.IndexOf(".") > -1 Then
                        builder.Append(String.Format("{0} AS [{0}],", field.ColumnName))
                    ElseIf String.IsNullOrEmpty(data.TableName) Then
                        builder.Append(String.Format("{0},", field.ColumnName))
                    Else
                        builder.Append(String.Format("{0}.{1},", data.TableName, field.ColumnName))
                    End If
                Next
                ' Removes the trailing comma left by the loop; for example, "T.Id,T.Nombre,"
                ' becomes "T.Id,T.Nombre".
                builder.Remove(builder.Length - 1, 1)
            ElseIf String.IsNullOrEmpty(data.TableName) Then
                builder.Append("*")
            Else
                builder.Append($"{data.TableName}.*")
            End If

            sql = Me.GenerateSQL(builder.ToString, tables, condition, orderBy, groupBy, maxRecords)
            Me.GetDataAdapter(sql).Fill(data)
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "SearchWithDataTable", sql)
            Throw
        End Try
    End Sub

    Protected Function SearchValueWithParameters(ByVal field As String, ByVal tables As String, ByVal condition As String, ByVal orderBy As String, ByVal groupBy As String, ByVal parameters As DataParameters) As Object Implements IDataStore.SearchValueWithParameters
        Dim sql As String

        sql = Me.GenerateSQL(field, tables, condition, orderBy, groupBy, 0)
        Try
            Return Me.GetScalar(sql, parameters)
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "SearchDataWithParameters(1)", sql)
            Throw
        End Try
    End Function
    Protected Function SearchRowWithParameters(ByVal fields As String, ByVal tables As String, ByVal condition As String, ByVal orderBy As String, ByVal groupBy As String, ByVal parameters As DataParameters) As DataRow Implements IDataStore.SearchRowWithParameters
        Dim table As DataTable
        Dim row As DataRow

        ' Limits the query to one row, then returns that row or Nothing.
        table = Me.SearchDataWithParameters(fields, tables, condition, orderBy, groupBy, 1, parameters)
        If table.Rows.Count > 0 Then
            row = table.Rows.Item(0)
        Else
            row = Nothing
        End If
        Return row
    End Function
    Protected Function SearchDataWithParameters(ByVal fields As String, ByVal tables As String, ByVal condition As String, ByVal orderBy As String, ByVal groupBy As String, ByVal maxRecords As Integer, ByVal parameters As DataParameters) As DataTable Implements IDataStore.SearchDataWithParameters
        Dim dataTable As DataTable
        Dim sql As String

        ' Uses IsNullOrWhiteSpace, so blank text also means "*", unlike SearchData, which tests
        ' only for empty.
        If String.IsNullOrWhiteSpace(fields) Then fields = "*"

        sql = Me.GenerateSQL(fields, tables, condition, orderBy, groupBy, maxRecords)
        Try
            dataTable = New DataTable(DataHelper.ToTableName(tables))
            Me.GetDataAdapter(sql.ToString, parameters).Fill(dataTable)
            Return dataTable
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "SearchDataWithParameters(2)", sql)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the affected-row count from the server. internal and timeOut are passed straight
    ''' through to GetCommand.
    ''' </summary>
    Protected Function ExecuteNonQuery(ByVal sql As String, Optional ByVal parameters As DataParameters = Nothing, Optional ByVal internal As Boolean = False, Optional ByVal timeOut As Integer? = Nothing) As Integer Implements IDataStore.ExecuteNonQuery
        Try
            Return Me.GetCommand(sql, parameters, internal:=internal, timeOut:=timeOut).ExecuteNonQuery
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "ExecuteNonQuery", sql)
            Throw
        End Try
    End Function
    Public Function ExecuteScalar(ByVal sql As String, Optional ByVal parameters As DataParameters = Nothing, Optional ByVal internal As Boolean = False, Optional ByVal timeOut As Integer? = Nothing) As Object Implements IDataStore.ExecuteScalar
        Try
            Return Me.GetCommand(sql, parameters, internal:=internal, timeOut:=timeOut).ExecuteScalar
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "ExecuteScalar", sql)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Inserts raw field and value lists, then reads SCOPE_IDENTITY in a second command. A NULL
    ''' result returns -1; otherwise the value is returned as Long.
    ''' </summary>
    Protected Function AddData(ByVal table As String, ByVal fields As String, ByVal values As String) As Long Implements IDataStore.AddData
        Dim sql As String = String.Empty
        Dim lastId As Object

        Try
            sql = $"INSERT INTO {table} ({fields}) VALUES ({values});"
            Me.GetCommand(sql).ExecuteNonQuery()

            lastId = Me.GetScalar("SELECT SCOPE_IDENTITY() AS IdAsignado")
            If lastId Is DBNull.Value Then Return -1
            Return Convert.ToInt64(lastId)
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "AddData(1)", sql)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Lists only the columns that are non-null and that FieldValue does not skip (auto-increment,
    ''' read-only, hidden or computed), so omitted columns take their server defaults. For example,
    ''' Id auto, Code "A1", Active True and Note null give "INSERT INTO T (Code, Active) VALUES
    ''' (N'A1', 1);".
    ''' </summary>
    Protected Function AddData(ByVal table As String, ByVal fields As DataColumnCollection, ByVal row As DataRow) As Long Implements IDataStore.AddData
        Dim sql As String = String.Empty
        Dim builderFields As StringBuilder
        Dim builderValues As StringBuilder

        Try
            builderFields = New StringBuilder
            builderValues = New StringBuilder
            For Each field As DataColumn In fields
                If Not row.IsNull(field.ColumnName) Then
                    Dim value As String
                    value = Me.FieldValue(field, row(field.ColumnName))
                    If Not String.IsNullOrEmpty(value) Then
                        If builderFields.Length > 0 Then builderFields.Append(", ")
                        If builderValues.Length > 0 Then builderValues.Append(", ")
                        builderFields.Append(field.ColumnName)
                        builderValues.Append(value)
                    End If
                End If
            Next

            sql = $"INSERT INTO {table} ({builderFields.ToString}) VALUES ({builderValues.ToString});"
            Me.GetCommand(sql).ExecuteNonQuery()
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "AddData(2)", sql)
            Throw
        End Try
        ' This call sits outside the Try because GetIDAutoIncrement converts and logs its own
        ' exceptions. It writes the new identity back into the row.
        Return Me.GetIDAutoIncrement(fields, row)
    End Function
    ''' <summary>
    ''' Each row becomes a separate INSERT. All-or-nothing behaviour comes only from a transaction
    ''' the caller has already begun, which GetCommand attaches.
    ''' </summary>
    Protected Sub AddData(ByVal data As DataSet) Implements IDataStore.AddData
        For Each table As DataTable In data.Tables
            Me.AddData(table)
        Next
    End Sub
    Protected Sub AddData(ByVal data As DataTable) Implements IDataStore.AddData
        For Each row As DataRow In data.Rows
            Me.AddData(data.TableName, data.Columns, row)
        Next
    End Sub

    Protected Function UpdateData(ByVal table As String, ByVal fieldAndValue As String, ByVal condition As String) As Integer Implements IDataStore.UpdateData
        Dim sql As String
        Dim number As Integer

        ' With an empty condition no WHERE clause is added, so every row of the table is updated.
        sql = $"UPDATE {table} SET {fieldAndValue}"
        If Not String.IsNullOrEmpty(condition) Then sql &= " WHERE " & condition
        Try
            number = Me.GetCommand(sql).ExecuteNonQuery
            Return number
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "UpdateData(1)", sql)
            Throw
        End Try
    End Function
    Protected Function UpdateData(ByVal table As String, ByVal tables As String, ByVal fieldsAndValues As String, ByVal condition As String) As Integer Implements IDataStore.UpdateData
        Dim sql As String
        Dim number As Integer

        ' The T-SQL UPDATE ... FROM form: table names the rows to change, and tables supplies the
        ' joins that condition can refer to.
        sql = $"UPDATE {table} SET {fieldsAndValues} FROM {tables}"
        If Not String.IsNullOrEmpty(condition) Then sql &= " WHERE " & condition
        Try
            number = Me.GetCommand(sql).ExecuteNonQuery
            Return number
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "UpdateData(2)", sql)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds "col = value" pairs for every column except keyField, which is matched
    ''' case-insensitively and becomes the WHERE clause. Unlike AddData, null values are written out
    ''' as NULL, or as '' for non-nullable columns. Returns 0 without running a query when there is
    ''' no updatable column.
    ''' </summary>
    Protected Function UpdateData(ByVal table As String, ByVal fields As DataColumnCollection, ByVal row As DataRow, ByVal keyField As String) As Integer Implements IDataStore.UpdateData
        Dim sql As String = String.Empty
        Dim builder As StringBuilder
        Dim condition As String = String.Empty

        Try
            builder = New StringBuilder
            For Each field As DataColumn In fields
                If String.Equals(keyField, field.ColumnName, StringComparison.OrdinalIgnoreCase) Then
                    'If key-field is Nothing (to local-server or web-server), add the sentence IS NULL
                    If row.IsNull(field.ColumnName) Then
                        condition = $"{keyField} IS NULL"
                    Else
                        ' The key is always quoted as a non-Unicode string, for example "Id =
                        ' '42'", and the server converts it to the column type.
                        condition = $"{keyField} = {ToSQLString(row(field.ColumnName).ToString)}"
                    End If
                Else
                    Dim value As String
                    value = Me.FieldValue(field, row(field.ColumnName))
                    If Not String.IsNullOrEmpty(value) Then
                        If builder.Length > 0 Then builder.Append(", ")
                        builder.Append(String.Format("{0} = {1}", field.ColumnName, value))
                    End If
                End If
            Next

            If builder.Length > 0 Then
                sql = $"UPDATE {table} SET {builder.ToString} WHERE {condition};"
                ' ExecuteNonQuery already turns a SqlException into a DataException. That
                ' exception then reaches the general Catch here, where it is logged as
                ' UpdateData(3) and rethrown.
                Return Me.ExecuteNonQuery(sql)
            End If

            Return 0
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "UpdateData(3)", sql)
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Sums the affected-row counts over all tables, using the same key column name for each.
    ''' </summary>
    Protected Function UpdateData(ByVal data As DataSet, ByVal keyField As String) As Integer Implements IDataStore.UpdateData
        Dim number As Integer = 0

        For Each table As DataTable In data.Tables
            number += Me.UpdateData(table, keyField)
        Next
        Return number
    End Function
    Protected Function UpdateData(ByVal data As DataTable, ByVal keyField As String) As Integer Implements IDataStore.UpdateData
        Return Me.UpdateData(data, data.Columns, keyField)
    End Function
    Protected Function UpdateData(ByVal data As DataTable, ByVal fields As DataColumnCollection, ByVal keyField As String) As Integer Implements IDataStore.UpdateData
        Dim count As Integer = 0

        For Each row As DataRow In data.Rows
            count += Me.UpdateData(data.TableName, fields, row, keyField)
        Next
        Return count
    End Function
    ''' <summary>
    ''' Passes delete=True so that a foreign-key conflict (547) is worded as related data blocking
    ''' the delete rather than as missing referenced values.
    ''' </summary>
    Protected Function DeleteData(ByVal table As String, ByVal condition As String) As Integer Implements IDataStore.DeleteData
        Dim sql As String
        Dim number As Integer

        sql = $"DELETE FROM {table} WHERE {condition};"
        Try
            number = Me.GetCommand(sql).ExecuteNonQuery
            Return number
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex, True)
        Catch ex As Exception
            Me.RegisterException(ex, "DeleteData(1)", sql)
            Throw
        End Try
    End Function
    Protected Function DeleteData(ByVal table As String, ByVal tables As String, ByVal condition As String) As Integer Implements IDataStore.DeleteData
        Dim sql As String
        Dim number As Integer

        ' The T-SQL DELETE ... FROM form: rows of table are removed where the joined tables match
        ' condition.
        sql = $"DELETE {table} FROM {tables} WHERE {condition};"
        Try
            number = Me.GetCommand(sql).ExecuteNonQuery
            Return number
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex, True)
        Catch ex As Exception
            Me.RegisterException(ex, "DeleteData(2)", sql)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one alternation regex and replaces every match through CheckExpressionContent.
    ''' Non-internal SQL first gets the sentence check and adds patterns for sys/master access, EXEC
    ''' and, optionally, cross-database access. All modes reject a second statement or a comment and
    ''' rewrite #...# date and time literals. Alternatives are tried in the order they are appended.
    ''' </summary>
    Private Function CheckExpression(ByVal expression As String, Optional ByVal internal As Boolean = False) As String
        Try
            'Check de sentencia SQL
            If Not internal Then
                Me.CheckSentenceInExpression(expression)
            End If

            'Armamos expresión regular
            Dim builder As New StringBuilder
            ' This alternative comes first, so a quoted literal is consumed whole at its opening
            ' quote. Any ';', '--', exec or # inside it reaches CheckExpressionContent as a string
            ' match and is returned unchanged.
            builder.Append("(?<string>'[^']*')")
            If Not internal Then
                ' Flags a FROM or any JOIN followed by a name that begins with "sys" or "master.",
                ' case-insensitively.
                builder.Append("|(?<sys>\s+(FROM|INNER\s+JOIN|LEFT\s+JOIN|RIGHT\s+JOIN|FULL\s+JOIN|CROSS\s+JOIN)\s+(sys.*|master\..*).*)")
                builder.Append("|(?<exec>(exec\s+))")
                builder.Append("|(?<exec>(execute\s+))")
                If Me.LockOutsideDatabase Then
                    ' Captures the word before ".dbo."; for example, "Emp2.dbo.Clientes" captures
                    ' Emp2 for the company-group check.
                    builder.Append("|((?<dbo>\w+)(\.dbo\.))")
                End If
            End If
            ' A ';' must be followed by at least one character to match, so one trailing ';', as
            ' in "DROP TABLE T;", passes. "...; DELETE FROM T" is rejected.
            builder.Append("|(?<expression>;.[^*]*)")
            builder.Append("|(?<comment>--.[^*]*)")

            ' Three date layouts are accepted: day/month/year, year-month-day and month.day.year,
            ' each with a two- or four-digit year. The groups share the names day, month and year,
            ' so the converter reads them the same way whichever layout matched.
            Dim dayMonthYear As String = "((?<day>(0?[1-9]|[12][0-9]|3[01]))[/](?<month>(0?[1-9]|1[012]))[/](?<year>([0-9]{4}|[0-9]{2}))"
            Dim yearMonthDay As String = "|(?<year>([0-9]{4}|[0-9]{2}))[-](?<month>(0?[1-9]|1[012]))[-](?<day>(0?[1-9]|[12][0-9]|3[01]))"
            Dim monthDayyear As String = "|(?<month>(0?[1-9]|1[012]))[.](?<day>(0?[1-9]|[12][0-9]|3[01]))[.](?<year>([0-9]{4}|[0-9]{2})))"
            Dim fecha As String = dayMonthYear & yearMonthDay & monthDayyear
            Dim tiempo As String = "(?<hour>([01]?[0-9]|[0-1][0-9]|2[0-3]))[:](?<minute>([0-5]?[0-9]|[0-5][0-9]))"
            Dim tiempoSegundos As String = "(?<hour>([01]?[0-9]|[0-1][0-9]|2[0-3]))[:](?<minute>([0-5]?[0-9]|[0-5][0-9]))[:](?<second>([0-5]?[0-9]|[0-5][0-9]))"
            ' Up to three characters other than ':' or '#' after the time, such as " PM"; the
            ' converter trims them and appends them.
            Dim modoHora As String = "(?<modehour>[^:#]{0,3})"
            ' An offset of the form +hh:mm or -hh:mm with hours from 0 to 14, as written by
            ' ToSQLDateTimeOffset's zzz format.
            Dim tiempoGMTMinutos As String = "(?<offset>[\+-](0?[0-9]|1[0-4])[:]([0-5]?[0-9]|[0-5][0-9]))"
            ' The time-only forms come first and then the date forms; each must be enclosed in
            ' '#'. Leading whitespace is part of the match, which is why the converter restores a
            ' single leading space.
            builder.Append("|(\s*#\b" & tiempo & modoHora & "#)")
            builder.Append("|(\s*#\b" & tiempoSegundos & modoHora & "#)")
            builder.Append("|(\s*#\b" & tiempo & modoHora & tiempoGMTMinutos & "#)")
            builder.Append("|(\s*#\b" & tiempoSegundos & modoHora & tiempoGMTMinutos & "#)")
            builder.Append("|(\s*#\b" & fecha & "\b#)")
            builder.Append("|(\s*#\b" & fecha & " " & tiempo & modoHora & "#)")
            builder.Append("|(\s*#\b" & fecha & " " & tiempoSegundos & modoHora & "#)")
            builder.Append("|(\s*#\b" & fecha & " " & tiempo & modoHora & tiempoGMTMinutos & "#)")
            builder.Append("|(\s*#\b" & fecha & " " & tiempoSegundos & modoHora & tiempoGMTMinutos & "#)")

            'Chequeamos expresión regular
            Dim regex As New Regex(builder.ToString, RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            'Check de todas las expresiones SQL
            Return regex.Replace(expression, AddressOf CheckExpressionContent)

        Catch ex As ArgumentException
            'Cannot parse the regular expression
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Accepts text that, after joining lines and trimming, starts with select, update, insert or
    ''' delete followed by a space. Otherwise its first word must equal the name of a user stored
    ''' procedure in the current database. Anything else, such as "EXEC X" or "WITH c AS ...",
    ''' throws "Access denied".
    ''' </summary>
    Private Sub CheckSentenceInExpression(ByVal expression As String)
        Dim data As DataTable
        Dim words As List(Of String)
        Dim corrected As String

        expression = expression.Replace(Environment.NewLine, " ").Trim
        words = {"select", "update", "insert", "delete"}.ToList
        For Each word As String In words
            If expression.StartsWith($"{word} ", StringComparison.OrdinalIgnoreCase) Then Return
        Next

        ' is_ms_shipped=0 limits the list to procedures that were not installed with SQL Server.
        ' The lookup runs in internal mode so it does not re-enter this check.
        data = Me.GetDataTable("SELECT name FROM sys.procedures WHERE is_ms_shipped=0", internal:=True)

        'Check si la expresión es un PROCEDURE o FROM ...
        corrected = expression
        ' The first word is taken up to the first space, so "MyProc @1, @2" is compared as
        ' "MyProc".
        If corrected.IndexOf(" ") > 0 Then corrected = corrected.Substring(0, corrected.IndexOf(" ")).Trim
        For Each dr As DataRow In data.Rows
            If dr("name").ToString.Equals(corrected, StringComparison.OrdinalIgnoreCase) Then Return
        Next
        Throw New Exception($"Access denied [{expression}]")
    End Sub
    ''' <summary>
    ''' Rejects matches in a fixed order: sys/master access, exec, extra statement, comment. It then
    ''' checks a cross-database prefix against the company group. Whatever passes goes to the
    ''' date/time converter, which returns the replacement text.
    ''' </summary>
    Private Function CheckExpressionContent(ByVal match As Match) As String
        If match.Groups("sys").Success Then
            'Has tried to access to a table of the system (sys or master)
            Throw New Exception("Access denied [...]")
        End If
        If match.Groups("exec").Success Then
            'Has tried to access with a EXECUTE sentence 
            Throw New Exception("Access denied [execute]")
        End If
        If match.Groups("expression").Success Then
            'Has tried to write more that one sentence
            Throw New Exception("Incorrect syntax [;]")
        End If
        If match.Groups("comment").Success Then
            'Has tried to write a comment (Danger to SQL-Injection)
            Throw New Exception("Incorrect syntax [--]")
        End If

        If match.Groups("dbo").Success Then
            Me.CheckCompanyGroupAccessInExpression(match.Groups("dbo").Value)
        End If
        Return Me.CheckDataTypeConvertionInExpression(match)
    End Function
    ''' <summary>
    ''' Databases with the same company id pass without a query. Otherwise a second instance on
    ''' "Configuraciones", using the same server and credentials, lists the companies in the current
    ''' company's group. The call returns if the target is among them and throws "Access denied" if
    ''' not.
    ''' </summary>
    Private Sub CheckCompanyGroupAccessInExpression(ByVal targetDatabase As String)
        Dim companyId1 As Integer
        Dim companyId2 As Integer
        Dim dataTable As DataTable

        companyId1 = DataHelper.ToCompanyId(_dataBase)
        companyId2 = DataHelper.ToCompanyId(targetDatabase)
        If companyId1 <> companyId2 Then
            'Instalación Configuraciones
            Using database = New DataMSSQLServer("Configuraciones", _server, _user, _password)
                ' companyId1 is an Integer, so it is interpolated as a plain number. Internal mode
                ' keeps this lookup out of the checks.
                dataTable = database.GetDataTable($"SELECT CompanyId FROM Licency_Company WHERE IdCompanyGroup = (SELECT IdCompanyGroup FROM Licency_Company WHERE CompanyId = {companyId1})", internal:=True)
                For Each row As DataRow In dataTable.Rows
                    If Convert.ToInt32(row("CompanyId")) = companyId2 Then
                        database.CloseDatabase()
                        Return
                    End If
                Next
                database.CloseDatabase()
            End Using
            Throw New Exception($"Access denied [{targetDatabase}]")
        End If
    End Sub
    ''' <summary>
    ''' Turns a date/time match into SQL text: a date, with or without a time, becomes
    ''' CONVERT(datetime or datetimeoffset, '...', 20); a time alone becomes a quoted string; any
    ''' other match, such as a string literal, is returned as is.
    ''' </summary>
    Private Function CheckDataTypeConvertionInExpression(ByVal match As Match) As String
        'Conversión Datetime
        Dim valueDate As String = String.Empty
        Dim valueTime As String = String.Empty
        Dim builder As StringBuilder

        'Construcción de fecha y tiempo
        If match.Groups("day").Success AndAlso match.Groups("month").Success AndAlso match.Groups("year").Success Then
            Dim year As String

            year = match.Groups("year").Value
            ' Two-digit years pivot at 50: 49 becomes 2049 and 50 becomes 1950.
            If year.Length = 2 Then
                'Less than 50: year 20xx
                'Greater or equal than 50: year 19xx
                If Convert.ToInt16(year) < 50 Then
                    year = "20" & year
                Else
                    year = "19" & year
                End If
            End If
            ' Parts are assembled as year-month-day in the order captured, whatever the source
            ' layout. Single-digit month and day stay unpadded.
            valueDate = String.Format("{0}-{1}-{2}", year, match.Groups("month").Value, match.Groups("day").Value)
        End If

        If match.Groups("hour").Success AndAlso match.Groups("minute").Success Then
            ' For example, "#9:05 PM#" gives hour 9, minute 05 and modehour " PM", so valueTime is
            ' "9:05PM" and the output is '9:05PM'.
            valueTime = String.Format("{0}:{1}", match.Groups("hour").Value, match.Groups("minute").Value)
            If match.Groups("second").Success Then
                valueTime &= String.Format(":{0}", match.Groups("second").Value)
            End If
            If match.Groups("modehour").Success Then
                valueTime &= match.Groups("modehour").Value.Trim
            End If
            If match.Groups("offset").Success Then
                valueTime &= match.Groups("offset").Value.Trim
            End If
        End If

        'Construcción de la expresión de fecha y tiempo
        builder = New StringBuilder
        'Add initial character
        If match.Value.StartsWith(" ") Then builder.Append(" ")

        If Not String.IsNullOrEmpty(valueDate) Then
            Dim culture As New Globalization.CultureInfo("es-es")
            ' The assembled date is parsed with the es-ES culture, and dates before year 1900 are
            ' rejected with an exception.
            If Convert.ToDateTime(valueDate, culture).Year > 0 Then
                If Convert.ToDateTime(valueDate, culture).Year < 1900 Then
                    Throw New Exception("No se pueden procesar fechas anteriores a 1900.")
                End If
            End If

            'Datetype
            Dim dataType As String = "datetime"
            If String.IsNullOrEmpty(valueTime) Then
                ' Style 20 is the ODBC canonical yyyy-mm-dd hh:mi:ss form, which reads the
                ' year-month-day text built above.
                builder.Append(String.Format("CONVERT({0}, '{1}', 20)", dataType, valueDate))
            Else
                ' A captured offset switches the target type to datetimeoffset so the offset is
                ' kept.
                If match.Groups("offset").Success Then dataType = "datetimeoffset"
                builder.Append(String.Format("CONVERT({0}, '{1} {2}', 20)", dataType, valueDate, valueTime))
            End If
        ElseIf Not String.IsNullOrEmpty(valueTime) Then
            builder.Append(String.Format("'{0}'", valueTime))
        Else
            builder.Append(match.ToString)
        End If

        Return builder.ToString
    End Function

    ''' <summary>
    ''' Reads the server default of each column of data.TableName and sets DataColumn.DefaultValue
    ''' for boolean, decimal, integer and string columns. SQL Server reports defaults wrapped in
    ''' parentheses, such as ((0)) or ('abc'), and the SubstringWith calls reduce that text before
    ''' parsing. Columns of other categories get no default.
    ''' </summary>
    Protected Sub CheckSchema(data As DataTable)
        Dim sql As String = Nothing

        Try
            sql = $"SELECT COLUMN_NAME, COLUMN_DEFAULT from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME = {ToSQLString(data.TableName)} and COLUMN_DEFAULT is not null"
            Dim result As New DataTable
            Me.GetDataAdapter(sql, internal:=True).Fill(result)

            For Each row As DataRow In result.Rows
                Dim columnName As String
                Dim columnDefault As String

                columnName = row("COLUMN_NAME").ToString
                If data.Columns.Contains(columnName) Then
                    columnDefault = row("COLUMN_DEFAULT").ToString

                    Select Case Me.ToCategoryData(data.Columns(columnName).DataType)
                        Case CategoryData.Boolean
                            columnDefault = DataHelper.SubstringWith(columnDefault, "(", ")")
                            columnDefault = DataHelper.SubstringWith(columnDefault, "(", ")")
                            Dim columnBool As Boolean
                            ' Accepts "true" or "false" text; otherwise only "1" yields True.
                            If Not Boolean.TryParse(columnDefault, columnBool) Then columnBool = (columnDefault = "1")
                            data.Columns(columnName).DefaultValue = columnBool
                        Case CategoryData.Decimal
                            columnDefault = DataHelper.SubstringWith(columnDefault, "(", ")")
                            columnDefault = DataHelper.SubstringWith(columnDefault, "(", ")")
                            Dim columnDecimal As Decimal
                            ' When parsing fails, the value stays 0, and 0 becomes the default.
                            ' The Long branch below works the same way.
                            Decimal.TryParse(columnDefault, columnDecimal)
                            data.Columns(columnName).DefaultValue = columnDecimal
                        Case CategoryData.Integer
                            columnDefault = DataHelper.SubstringWith(columnDefault, "(", ")")
                            columnDefault = DataHelper.SubstringWith(columnDefault, "(", ")")
                            Dim columnLong As Long
                            Long.TryParse(columnDefault, columnLong)
                            data.Columns(columnName).DefaultValue = columnLong
                        Case CategoryData.String
                            columnDefault = DataHelper.SubstringWith(columnDefault, "(", ")")
                            columnDefault = DataHelper.SubstringWith(columnDefault, "'", "'")
                            data.Columns(columnName).DefaultValue = columnDefault
                    End Select
                End If
            Next
        Catch ex As SqlException
            Throw ConvertToDataException(ex)
        Catch ex As Exception
            RegisterException(ex, "CheckSchema", sql)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns the table name, prefixed by database and .[dbo]. when a database is given. Leaving
    ''' aliasTable as Nothing aliases the table as its own name, while an empty string adds no
    ''' alias. Each name passes through DataHelper.AddBrackets.
    ''' </summary>
    Protected Function GetAliasTable(ByVal database As String, ByVal table As String, Optional ByVal aliasTable As String = Nothing) As String
        Dim sql As String

        sql = DataHelper.AddBrackets(table)
        If Not String.IsNullOrEmpty(database) Then sql = DataHelper.AddBrackets(database) & ".[dbo]." & sql
        If aliasTable Is Nothing Then
            sql &= " AS " & DataHelper.AddBrackets(table)
        ElseIf Not String.IsNullOrEmpty(aliasTable) Then
            sql &= " AS " & DataHelper.AddBrackets(aliasTable)
        End If
        Return sql
    End Function
    ''' <summary>
    ''' An empty field yields an empty string. The default alias is "table.field" with brackets
    ''' removed and then re-added as one name, which matches the dotted column form that
    ''' SearchWithDataTable selects. The database prefix affects only the column reference, not the
    ''' alias.
    ''' </summary>
    Protected Function GetAliasField(ByVal database As String, ByVal table As String, ByVal field As String, Optional ByVal aliasField As String = Nothing) As String
        Dim sql As String
        Dim fieldName, tableName As String

        If Not String.IsNullOrEmpty(field) Then
            fieldName = DataHelper.AddBrackets(field)
            tableName = DataHelper.AddBrackets(table)
            sql = tableName
            If Not String.IsNullOrEmpty(database) Then tableName = DataHelper.AddBrackets(database) & ".[dbo]." & tableName
            If Not String.IsNullOrEmpty(tableName) Then
                sql &= "." & fieldName
                fieldName = String.Format("{0}.{1}", tableName, fieldName)
            End If
            If aliasField Is Nothing Then
                fieldName &= " AS " & DataHelper.AddBrackets(DataHelper.RemoveBrackets(sql))
            ElseIf Not String.IsNullOrEmpty(aliasField) Then
                fieldName &= " AS " & DataHelper.AddBrackets(aliasField)
            End If
            Return fieldName
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Clauses come in T-SQL order: SELECT [TOP n], FROM, WHERE, GROUP BY, ORDER BY, and blank
    ''' parts are omitted. For example, fields "Id,Code", table "T", condition "Id&gt;5", order
    ''' "Code" and maxRecords 1 give "SELECT TOP 1 Id,Code FROM T WHERE Id&gt;5 ORDER BY Code".
    ''' </summary>
    Private Function GenerateSQL(ByVal fields As String, ByVal tables As String, ByVal condition As String, ByVal orderBy As String, ByVal groupBy As String, Optional ByVal maxRecords As Integer = 0) As String
        Dim builder As New StringBuilder

        If maxRecords > 0 Then
            builder.AppendFormat("SELECT TOP {0} {1}", maxRecords.ToString, fields)
        Else
            builder.AppendFormat("SELECT {0}", fields)
        End If
        If Not String.IsNullOrWhiteSpace(tables) Then builder.AppendFormat(" FROM {0}", tables)
        If Not String.IsNullOrWhiteSpace(condition) Then builder.AppendFormat(" WHERE {0}", condition)
        If Not String.IsNullOrWhiteSpace(groupBy) Then builder.AppendFormat(" GROUP BY {0}", groupBy)
        If Not String.IsNullOrWhiteSpace(orderBy) Then builder.AppendFormat(" ORDER BY {0}", orderBy)
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Splits at the last dot after dropping the dbo segment, and both outputs are upper-cased. For
    ''' example, "emp2.dbo.[clientes]" gives database EMP2 and table CLIENTES; a name without a dot
    ''' sets only table.
    ''' </summary>
    Private Sub GetValuesFromAliasTable(ByVal aliasTable As String, Optional ByRef database As String = "", Optional ByRef table As String = "")
        Dim value As String
        Dim position As Integer

        database = String.Empty
        table = String.Empty

        value = aliasTable.Trim.ToUpper
        value = value.Replace(".DBO.", ".")
        value = value.Replace(".[DBO].", ".")
        position = value.LastIndexOf(".")
        If position = -1 Then
            table = DataHelper.RemoveBrackets(value)
            Return
        End If
        database = DataHelper.RemoveBrackets(value.Substring(0, position))
        table = DataHelper.RemoveBrackets(value.Substring(position + 1))
    End Sub
    ''' <summary>
    ''' Acts only when the columns include an auto-increment "Id". It reads SCOPE_IDENTITY, writes
    ''' the value into the row with ReadOnly lifted for the assignment, and returns it. Otherwise it
    ''' returns 0.
    ''' </summary>
    Private Function GetIDAutoIncrement(ByVal fields As DataColumnCollection, ByVal row As DataRow) As Long
        Try
            If fields.Contains("Id") AndAlso fields("Id").AutoIncrement Then
                Dim id As Long
                id = Convert.ToInt64(Me.GetScalar("SELECT SCOPE_IDENTITY() AS IdAsignado"))
                If row.Table.Columns.Contains("Id") Then
                    Dim readOnly_ As Boolean = row.Table.Columns("Id").ReadOnly
                    row.Table.Columns("Id").ReadOnly = False
                    row("Id") = id
                    row.Table.Columns("Id").ReadOnly = readOnly_
                End If
                Return id
            End If
        Catch ex As SqlException
            Throw Me.ConvertToDataException(ex)
        Catch ex As Exception
            Me.RegisterException(ex, "GetIDAutoIncrement")
            Throw
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' An empty return means "leave this column out". Callers such as AddData and UpdateData skip
    ''' it, which also excludes auto-increment, read-only, hidden and computed columns.
    ''' </summary>
    Private Function FieldValue(ByVal field As DataColumn, ByVal value As Object) As String
        'No procesa campos AutoIncrement o ReadOnly
        If field.AutoIncrement Then Return String.Empty
        If field.ReadOnly Then Return String.Empty
        'Omitir los campos Hidden
        If field.ColumnMapping = MappingType.Hidden Then Return String.Empty
        'No processed expressions
        If Not String.IsNullOrEmpty(field.Expression) Then Return String.Empty

        Dim sentenceSQL As String = String.Empty

        If IsDBNull(value) Then
            'Valores nulos: Campos que si soportan un valor nulo "NULL"; de lo contrario, como valor Empty ""
            If field.AllowDBNull Then
                sentenceSQL = "NULL"
            Else
                ' A non-nullable column gets an empty string literal, which the server then
                ' converts to the column type.
                sentenceSQL = "''"
            End If

        Else
            Select Case Me.ToCategoryData(field.DataType)
                Case CategoryData.Boolean
                    If Convert.ToBoolean(value) Then
                        sentenceSQL = "1"
                    Else
                        sentenceSQL = "0"
                    End If
                Case CategoryData.DateTime
                    ' Produces a #...# literal that CheckExpression rewrites into CONVERT when the
                    ' command is built. That rewrite happens in both internal and non-internal
                    ' mode.
                    sentenceSQL = Me.ToSQLDateTime(Convert.ToDateTime(value))
                Case CategoryData.DateTimeOffset
                    sentenceSQL = Me.ToSQLDateTimeOffset(value)
                Case CategoryData.TimeSpan
                    sentenceSQL = Me.ToSQLTimeSpan(value)
                Case CategoryData.Integer, CategoryData.Decimal
                    sentenceSQL = Me.ToSQLNumber(value)
                Case Else
                    ' Undefined types, for example Guid, fall back to their ToString text as an
                    ' N'...' literal.
                    sentenceSQL = Me.ToSQLString(Convert.ToString(value), unicode:=True)
            End Select
        End If

        Return sentenceSQL
    End Function
    ''' <summary>
    ''' Types not listed, such as Guid, Char or byte arrays, map to Undefined and are treated as
    ''' strings by FieldValue.
    ''' </summary>
    Private Function ToCategoryData(ByVal dataType As Type) As CategoryData
        If dataType Is GetType(String) Then Return CategoryData.String
        If dataType Is GetType(Boolean) Then Return CategoryData.Boolean
        If dataType Is GetType(DateTime) OrElse dataType.ToString.Equals("System.Date", StringComparison.OrdinalIgnoreCase) Then Return CategoryData.DateTime
        If dataType Is GetType(Single) OrElse dataType Is GetType(Double) OrElse dataType Is GetType(Decimal) Then Return CategoryData.Decimal
        If dataType Is GetType(Int16) OrElse dataType Is GetType(Int32) OrElse dataType Is GetType(Int64) OrElse dataType Is GetType(UInt16) OrElse dataType Is GetType(UInt32) OrElse dataType Is GetType(UInt64) OrElse dataType Is GetType(Byte) OrElse dataType Is GetType(SByte) OrElse dataType.ToString.Equals("System.Long", StringComparison.OrdinalIgnoreCase) OrElse dataType.ToString.Equals("System.Integer", StringComparison.OrdinalIgnoreCase) OrElse dataType.ToString.Equals("System.Short", StringComparison.OrdinalIgnoreCase) Then Return CategoryData.Integer
        If dataType Is GetType(TimeSpan) Then Return CategoryData.TimeSpan
        If dataType Is GetType(System.DateTimeOffset) Then Return CategoryData.DateTimeOffset
        Return CategoryData.Undefined
    End Function
    ''' <summary>
    ''' Nothing becomes an unquoted NULL. Embedded quotes are doubled, and unicode adds an N prefix,
    ''' so "it's" becomes N'it''s'. With removeQuotes, one leading and one trailing quote are
    ''' stripped first.
    ''' </summary>
    Private Function ToSQLString(ByVal value As String, Optional removeQuotes As Boolean = False, Optional ByVal unicode As Boolean = False) As String
        If value Is Nothing Then Return "NULL"
        If removeQuotes Then
            If value.StartsWith("'") Then value = value.Remove(0, 1)
            If value.EndsWith("'") Then value = value.Remove(value.Length - 1, 1)
        End If
        value = $"'{value.Replace("'", "''")}'"
        If unicode Then
            Return String.Format("N{0}", value)
        Else
            Return value
        End If
    End Function
    Private Function ToSQLNumber(ByVal value As Object) As String
        If value Is Nothing Then Return "NULL"
        If IsDBNull(value) Then Return "NULL"

        ' Decimal "G" output has no group separators, and replacing ',' with '.' makes
        ' comma-decimal cultures produce valid SQL; for example, 1234,5 becomes 1234.5. Values
        ' outside the Decimal range throw OverflowException.
        Return Convert.ToDecimal(value).ToString("G").Replace(",", ".")
    End Function
    ''' <summary>
    ''' A value on day 1 of year 1 is written as time only, a value at midnight as date only, and
    ''' anything else as both. CheckExpression then converts each form.
    ''' </summary>
    Private Function ToSQLDateTime(ByVal value As DateTime) As String
        Dim format As String = "yyyy-MM-dd HH:mm:ss"
        If (value.Year = 1 AndAlso value.Month = 1 AndAlso value.Day = 1) Then
            format = "HH:mm:ss"
        ElseIf (value.Hour = 0 AndAlso value.Minute = 0 AndAlso value.Second = 0) Then
            format = "yyyy-MM-dd"
        End If

        Return $"#{value.ToString(format)}#"
    End Function
    Private Function ToSQLDateTimeOffset(ByVal value As Object) As String
        If value Is Nothing Then Return "NULL"
        If IsDBNull(value) Then Return "NULL"

        ' The value is re-parsed from its string form, and zzz writes the offset as +hh:mm, which
        ' CheckExpression's offset pattern recognises.
        Return $"#{DateTimeOffset.Parse(Convert.ToString(value)).ToString("yyyy-MM-dd HH:mm:ss zzz")}#"
    End Function
    Private Function ToSQLTimeSpan(ByVal value As Object) As String
        If value Is Nothing Then Return "NULL"
        If IsDBNull(value) Then Return "NULL"

        ' The "G" format always includes days and seven fractional digits; for example, 1 hour 30
        ' minutes gives '0:01:30:00.0000000'.
        Return String.Format("'{0}'", TimeSpan.Parse(Convert.ToString(value)).ToString("G"))
    End Function

    Private Sub RegisterException(ByVal ex As Exception, ByVal process As String, Optional sentenceSQL As String = Nothing, Optional parameters As String = Nothing)
        ' SQL text and parameters are joined with a space and trimmed, and the current database
        ' name is passed along.
        DataHelper.RegisterException(ex, process, $"{sentenceSQL} {parameters}".Trim, _dataBase)
    End Sub
    ''' <summary>
    ''' Opens a writable instance of the named counter. A value of 1 increments it, -1 decrements
    ''' it, and any other value sets the raw value. Every failure, such as a missing counter
    ''' category or insufficient rights, is ignored so transactions are never blocked by counters.
    ''' </summary>
    Private Sub SetValueInPerformanceCounter(ByVal typeCounter As TypeCounter, Optional value As Integer = 0)
        Dim nameCounter As String = String.Empty

        Select Case typeCounter
            Case TypeCounter.Transactions
                nameCounter = "ActiveTransactions"
        End Select

        Try
            If Not String.IsNullOrEmpty(nameCounter) Then
                Dim performanceCounter As New PerformanceCounter("Welvitia", nameCounter, False)
                If value = 1 Then
                    performanceCounter.Increment()
                ElseIf value = -1 Then
                    performanceCounter.Decrement()
                Else
                    performanceCounter.RawValue = value
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Maps SQL Server errors 547 (foreign-key conflict), 2601 (duplicate key in a unique index)
    ''' and 2627 (unique or primary-key constraint violation) to readable text built from metadata,
    ''' setting Converted. Other numbers, or an empty lookup result, keep the server message. If
    ''' this conversion itself fails, it logs the failure and returns the raw message unconverted.
    ''' </summary>
    Private Function ConvertToDataException(sqlEx As SqlException, Optional delete As Boolean = False) As DataException
        Dim message As String
        Dim converted As Boolean

        Try
            message = sqlEx.Message
            Select Case sqlEx.Number
                'System.Data.SqlClient.SqlException (0x80131904): 
                '   Instrucción UPDATE en conflicto con la restricción FOREIGN KEY "FK_Table_Tables". Aviso: Problema de tipo (Text Mode).
                Case 547
                    converted = True
                    ' In the 547 message the first quoted part is the constraint name and the
                    ' third is the table name; the second is the database name.
                    message = GetMessage547(GetKeyOfMessage(message, 1), GetKeyOfMessage(message, 3), delete)

                    'System.Data.SqlClient.SqlException (0x80131904): 
                    '   No se puede insertar una clave duplicada en objeto 'dbo.Table'. El valor de la clave duplicada es (168). Aviso: Problema de tipo (Text Mode).
                Case 2601
                    converted = True
                    ' In the 2601 message the second quoted part is the index name; the first is
                    ' the object name.
                    message = Me.GetMessage2601(GetKeyOfMessage(message, 2))

                    'System.Data.SqlClient.SqlException (0x80131904):
                    '   No se puede insertar una clave duplicada en un objeto 'dbo.Table'. El índice de clave duplicada es 'CI_Table_Field'. Aviso: Problema de tipo (Text Mode).
                Case 2627
                    converted = True
                    ' In the 2627 message the first quoted part is the constraint name.
                    message = Me.GetMessage2627(GetKeyOfMessage(message, 1))

            End Select
            If String.IsNullOrWhiteSpace(message) Then message = sqlEx.Message
            message = message?.Replace("dbo.", "")
            message = DataHelper.Unescape(message)

            Return New DataException(message, sqlEx) With {.Converted = converted}
        Catch ex As Exception
            RegisterException(ex, "ConvertToDataException")
            Return New DataException(sqlEx.Message, sqlEx)
        End Try
    End Function
    ''' <summary>
    ''' Reads the Spanish text of a server message number from sys.messages; it returns Nothing when
    ''' there is no such row.
    ''' </summary>
    Private Function TraslateMessage(ByVal number As Integer) As String
        Dim sql As String

        sql = "SELECT msg.text FROM sys.messages as msg" &
              " inner join sys.syslanguages as lang on lang.msglangid = msg.language_id" &
              " where lang.alias = @1 and message_id = @2"

        Return Me.GetScalar(sql, New DataParameters("Spanish", number), internal:=True)?.ToString
    End Function
    ''' <summary>
    ''' Finds the columns of the constraint and a readable table name. For a delete, the message
    ''' says related data in that table exists; otherwise it lists the columns and the table whose
    ''' values are missing.
    ''' </summary>
    Private Function GetMessage547(ByVal constraintName As String, ByVal tableTarget As String, ByVal delete As Boolean) As String
        Dim data As New DataTable
        Me.GetDataAdapter("select TABLE_NAME, COLUMN_NAME from INFORMATION_SCHEMA.CONSTRAINT_COLUMN_USAGE where CONSTRAINT_NAME = @1", New DataParameters(constraintName), internal:=True).Fill(data)
        tableTarget = Me.GetTextOfTable(tableTarget)

        Dim message As String
        If delete Then
            message = String.Format(My.Resources.Message_CannotDeleteExistRelatedData, ValueToString(tableTarget))
        Else
            Dim fields As List(Of String) = Me.GetTextOfFields(data, "TABLE_NAME", "COLUMN_NAME")
            message = String.Format(My.Resources.Message_CannotInsertNonExistentValues, Me.ListToString(fields), Me.ValueToString(tableTarget))
        End If
        Return message
    End Function
    ''' <summary>
    ''' Resolves the index to its table and columns. If the index is not found, the generic
    ''' duplicate-key message is used.
    ''' </summary>
    Private Function GetMessage2601(ByVal indexName As String) As String
        Dim data As New DataTable
        Me.GetDataAdapter("select t.name AS TableName, c.name as ColumnName" &
                          " from sys.tables t" &
                          " inner join sys.indexes i on i.object_id = t.object_id" &
                          " inner join sys.index_columns ic on ic.object_id = t.object_id and i.index_id = ic.index_id" &
                          " inner join sys.columns c on c.object_id = t.object_id and ic.column_id = c.column_id" &
                          " where i.name = @1", New DataParameters(indexName), internal:=True).Fill(data)

        Dim message As String
        Dim fields As List(Of String) = Me.GetTextOfFields(data, "TableName", "ColumnName")
        If fields.Count > 0 Then
            message = String.Format(My.Resources.Message_CannotInsertDuplicateValues, Me.ListToString(fields))
        Else
            message = My.Resources.Message_CannotInsertDuplicateKey
        End If
        Return message
    End Function
    ''' <summary>
    ''' Same as GetMessage2601, but the lookup is by constraint name in INFORMATION_SCHEMA.
    ''' </summary>
    Private Function GetMessage2627(ByVal constraintName As String) As String
        Dim data As New DataTable
        Me.GetDataAdapter("select TABLE_NAME, COLUMN_NAME from INFORMATION_SCHEMA.CONSTRAINT_COLUMN_USAGE where CONSTRAINT_NAME = @1", New DataParameters(constraintName), internal:=True).Fill(data)

        Dim message As String
        Dim fields As List(Of String) = Me.GetTextOfFields(data, "TABLE_NAME", "COLUMN_NAME")
        If fields.Count > 0 Then
            message = String.Format(My.Resources.Message_CannotInsertDuplicateValues, Me.ListToString(fields))
        Else
            message = My.Resources.Message_CannotInsertDuplicateKey
        End If
        Return message
    End Function

    ''' <summary>
    ''' Returns the text inside the position-th pair of quotes, where either quote character may
    ''' open or close a pair. For "Violation of PRIMARY KEY constraint 'PK_T'. Cannot insert
    ''' duplicate key in object 'dbo.T'.", position 1 gives PK_T and position 2 gives dbo.T. With
    ''' fewer pairs than position, it returns Nothing.
    ''' </summary>
    Private Function GetKeyOfMessage(ByVal message As String, ByVal position As Integer) As String
        Dim count As Integer
        Dim match As Match = Regex.Match(message, "([""'](?<keys>.*?)[""'])", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        While match.Success Or count >= position
            count += 1
            If count = position Then Return match.Groups("keys").Value
            match = match.NextMatch
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds one text per metadata row. In company databases GetTextOfField may supply a
    ''' descriptive name; otherwise, or when that lookup is blank, the plain column name is used.
    ''' </summary>
    Private Function GetTextOfFields(ByVal data As DataTable, ByVal columnTable As String, ByVal columnField As String) As List(Of String)
        Dim fields As List(Of String)
        Dim message As String

        fields = New List(Of String)
        For Each row As DataRow In data.Rows
            message = Nothing
            If DataHelper.IsCompanyDatabase(_dataBase) Then
                message = Me.GetTextOfField(row(columnTable), row(columnField))
            End If
            If String.IsNullOrWhiteSpace(message) Then
                message = row(columnField).ToString
            End If
            fields.Add(message)
        Next
        Return fields
    End Function
    ''' <summary>
    ''' Strips any "dbo." prefix. When the CFG_Tablas table exists, the description from
    ''' dbo.GetResource replaces the name if it is non-empty; otherwise the plain name is returned.
    ''' </summary>
    Private Function GetTextOfTable(table As Object) As String
        Dim sql As String

        table = Regex.Replace(table?.ToString, "dbo\.", "", RegexOptions.IgnoreCase)
        If ExistsTable("CFG_Tablas") Then
            sql = "select dbo.GetResource(RecursoDescripcion,null) from CFG_Tablas where Tabla = @1"
            Dim result As String
            ' This runs in non-internal mode, and the query passes the sentence check because it
            ' starts with "select".
            result = Me.GetScalar(sql, New DataParameters(table), internal:=False)?.ToString
            If Not String.IsNullOrEmpty(result) Then Return result
        End If
        Return table
    End Function
    ''' <summary>
    ''' Starts as "table.field", but when CFG_Tablas exists it is replaced by the query result,
    ''' which may be Nothing. GetTextOfFields then falls back to the column name.
    ''' </summary>
    Private Function GetTextOfField(ByVal table As Object, ByVal field As Object) As String
        Dim message As String
        Dim sql As String

        message = $"{table}.{field}"
        If Me.ExistsTable("CFG_Tablas") Then
            sql = "select dbo.GetResource(c.RecursoTexto, null)" &
                  " from CFG_Tablas As T inner join CFG_Tablas_Campos As C On C.IdTabla = T.Id" &
                  " where T.Tabla = @1 And C.Nombre = @2"
            message = Me.GetScalar(sql, New DataParameters(table, field), internal:=False)?.ToString
        End If
        Return message
    End Function

    Private Function ValueToString(ByVal value As String) As String
        ' Quotes for display in messages only, with no escaping of inner quotes.
        Return $"'{value}'"
    End Function
    Private Function ListToSQLString(ByVal list As List(Of String)) As String
        If list.Count = 0 Then Return Nothing

        ' Each name becomes an N'...' literal, and the names are joined by ", ". An empty list
        ' returns Nothing.
        Return String.Join(", ", list.Select(Function(value) ToSQLString(value, unicode:=True)))
    End Function
    Private Function ListToString(ByVal list As List(Of String)) As String
        If list.Count = 0 Then Return Nothing

        Dim builder As New StringBuilder
        For Each value As String In list
            builder.Append($", {ValueToString(value)}")
        Next
        ' Every value is prefixed with ", ", and Substring(2) removes the first separator, so
        ' ["Id","Code"] becomes "'Id', 'Code'".
        Return builder.ToString.Substring(2).Trim
    End Function

End Class
