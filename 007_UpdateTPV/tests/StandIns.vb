Public Class WebApiStandIn
    Inherits StandIn

    Public Const ApiKey As String = "tests-key"

    Public Sub New()
        MyBase.New("stubs/WebApi/start.sh", $"--key {ApiKey} --tpv-version 5.0.0.2 --tpv-version-script 3")
    End Sub

    Public ReadOnly Property Url As String
        Get
            Return $"http://127.0.0.1:{Port}"
        End Get
    End Property

End Class

Public Class SqlServerStandIn
    Inherits StandIn

    Public Const User As String = "sa"
    Public Const Password As String = "StandIn.1"

    Public Sub New()
        MyBase.New("stubs/SqlServer/start.sh", $"--user {User} --password {Password}")
    End Sub

    Public ReadOnly Property Server As String
        Get
            Return $"127.0.0.1,{Port}"
        End Get
    End Property

    Public Function ConnectionString(Optional database As String = "master") As String
        Return HelperSql.ConnectionString(Server, User, Password, database)
    End Function

End Class
