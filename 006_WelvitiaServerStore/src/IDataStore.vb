' Declares the operations a data store must provide, grouped by the section comments: maintaining
' the database, changing tables, fields and indexes, schema and listing queries, transactions,
' reads, raw commands, inserts, updates and deletes. Most queries take their clauses as separate
' strings for fields, tables, condition, order and grouping. Each ...WithParameters variant adds a
' DataParameters argument to the same clauses. Results come back as a DataTable, a DataRow, a
' single Object, or an Integer or Long, so the caller picks a member by the shape of result it
' needs.
Imports System.Data.SqlClient

Public Interface IDataStore

    Property LockOutsideDatabase As Boolean

    Sub CloseDatabase()
    Function BackupDatabase(database As String, backupFile As String, idServer As String, licencyServer As String, pathCertificates As String) As String
    Sub RestoreDatabase(database As String, pathDatabase As String, backupFile As String, licencyServer As String)
    ''' <summary>
    ''' The database argument is optional and defaults to Nothing, so implementations must accept a
    ''' call that names no database.
    ''' </summary>
    Sub ReduceDatabase(Optional database As String = Nothing)

    ''' <summary>
    ''' Unlike CreateDatabase, these two members take no database name.
    ''' </summary>
    Function ExistsDatabase() As Boolean
    Function SizeDatabase() As Long
    Sub CreateDatabase(database As String, path As String)

    ' Table

    Function ExistsTable(table As String) As Boolean
    Sub CreateTable(table As String)
    Sub DropTable(table As String)
    Sub RenameTable(tableCurrent As String, tableNew As String)
    Sub DuplicateTable(databaseTarget As String, table As String)
    Sub CleanTable(table As String)
    Sub ResetIDTable(table As String)

    ' Field

    Sub CreateField(table As String, field As String, dataType As String)
    Sub AlterField(table As String, field As String, dataType As String)
    Sub DropField(table As String, field As String)

    ' Index

    Sub CreateIndex(table As String, indexName As String, field As String)
    Sub DropIndex(table As String, indexName As String)

    ' Schema

    Function SchemaSQL(sql As String) As DataTable
    Function SchemaTable(table As String, fields As String) As DataTable

    ' Tables

    Function ListTables() As DataTable
    Function ListCompanysServer() As DataTable
    ''' <summary>
    ''' These overloads differ in their second argument. Passing only a table name binds to this
    ''' one, with both cascade flags False; a List(Of String) of linked tables selects the other.
    ''' </summary>
    Function ForeignKeysTable(table As String, Optional excludeDeleteInCascade As Boolean = False, Optional excludeUpdateInCascade As Boolean = False) As DataTable
    Function ForeignKeysTable(table As String, linkedTables As List(Of String)) As DataTable

    ' Transaction

    Function TransactionBegin() As Boolean
    Sub TransactionEnd()
    Sub TransactionRollback()

    ' Select

    Function SearchValue(field As String, tables As String, condition As String, orderBy As String, groupBy As String) As Object
    Function SearchValueWithParameters(field As String, tables As String, condition As String, orderBy As String, groupBy As String, parameters As DataParameters) As Object

    ''' <summary>
    ''' These return a single DataRow rather than a table.
    ''' </summary>
    Function SearchRow(fields As String, tables As String, condition As String, orderBy As String, groupBy As String) As DataRow
    Function SearchRowWithParameters(fields As String, tables As String, condition As String, orderBy As String, groupBy As String, parameters As DataParameters) As DataRow

    Function SearchData(sql As String, evaluate As Boolean) As DataTable
    ''' <summary>
    ''' In this overload maxRecords comes before groupBy, but SearchDataWithParameters takes groupBy
    ''' before maxRecords, so positional calls must follow each signature.
    ''' </summary>
    Function SearchData(fields As String, tables As String, condition As String, orderBy As String, maxRecords As Integer, groupBy As String, evaluate As Boolean) As DataTable
    Function SearchDataWithParameters(fields As String, tables As String, condition As String, orderBy As String, groupBy As String, maxRecords As Integer, parameters As DataParameters) As DataTable

    ''' <summary>
    ''' The DataSet is passed ByRef, so an implementation may replace the caller's instance and not
    ''' only fill it.
    ''' </summary>
    Sub SearchWithDataSet(ByRef data As DataSet, tableName As String, fields As String, table As String, condition As String, orderBy As String, maxRecords As Integer, groupBy As String)

    ' NonQuery

    Function ExecuteNonQuery(sql As String, Optional parameters As DataParameters = Nothing, Optional [internal] As Boolean = False, Optional timeOut As Integer? = Nothing) As Integer

    Function ExecuteScalar(sql As String, Optional parameters As DataParameters = Nothing, Optional [internal] As Boolean = False, Optional timeOut As Integer? = Nothing) As Object

    ' Insert

    Function AddData(table As String, fields As String, values As String) As Long
    Function AddData(table As String, fields As DataColumnCollection, row As DataRow) As Long
    Sub AddData(data As DataSet)
    Sub AddData(data As DataTable)

    ' Update

    Function UpdateData(table As String, fieldsAndValues As String, condition As String) As Integer
    Function UpdateData(table As String, tables As String, fieldsAndValues As String, condition As String) As Integer
    ''' <summary>
    ''' The DataSet and DataTable forms take a key field name beside the data, and the row form
    ''' takes both the column collection and the key.
    ''' </summary>
    Function UpdateData(data As DataSet, keyField As String) As Integer
    Function UpdateData(data As DataTable, keyField As String) As Integer
    Function UpdateData(data As DataTable, fields As DataColumnCollection, keyField As String) As Integer
    Function UpdateData(table As String, fields As DataColumnCollection, row As DataRow, keyField As String) As Integer

    ' Remove

    Function DeleteData(table As String, condition As String) As Integer
    ''' <summary>
    ''' This overload takes an extra tables string next to the target table and the condition.
    ''' </summary>
    Function DeleteData(table As String, tables As String, condition As String) As Integer

End Interface
