''' <summary>
''' The SQL Server stand-in (stubs/SqlServer) for the store's tests, and stores opened on it as a caller opens them.
''' </summary>
Public Class SqlServerStandIn
    Inherits StandIn

    Public Const User As String = "sa"
    Public Const Password As String = "StandIn.1"

    Public Sub New()
        MyBase.New("stubs/SqlServer/start.sh", $"--user {User} --password {Password}")
    End Sub

    Public Function Open(database As String) As IDataStore
        Return New DataMSSQLServer(database, $"127.0.0.1,{Port}", User, Password)
    End Function

    ''' <summary>Creates the database in the stand-in's data folder (through master) and opens it.</summary>
    Public Function NewDatabase(database As String) As IDataStore
        Dim master = Open("master")
        master.CreateDatabase(database, DataFolder & Path.DirectorySeparatorChar)
        master.CloseDatabase()
        Return Open(database)
    End Function

End Class
