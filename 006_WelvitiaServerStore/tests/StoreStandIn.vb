''' <summary>
''' The SQL Server stand-in (stubs/SqlServer) for the store's tests, and stores opened on it as a caller opens them.
''' </summary>
Public Class StoreStandIn
    Inherits SqlServerStandIn

    Public Function Open(database As String) As IDataStore
        Return New DataMSSQLServer(database, Server, User, Password)
    End Function

    ''' <summary>Creates the database in the stand-in's data folder (through master) and opens it.</summary>
    Public Function NewDatabase(database As String) As IDataStore
        Dim master = Open("master")
        master.CreateDatabase(database, DataFolder & Path.DirectorySeparatorChar)
        master.CloseDatabase()
        Return Open(database)
    End Function

End Class
