''' <summary>
''' xUnit tests that send SQL through HelperWebApi.GetQueryAsync to a shared WebApiStandIn server: a
''' valid key must return the single TPV version row, and a wrong key must surface a 401 status in
''' the exception message.
''' </summary>
Public Class WebApiTests
    Implements IClassFixture(Of WebApiStandIn)

    Private ReadOnly _server As WebApiStandIn

    ''' <summary>
    ''' xUnit builds one WebApiStandIn for the whole class through IClassFixture and injects it
    ''' here, so every test shares that server.
    ''' </summary>
    Public Sub New(server As WebApiStandIn)
        _server = server
    End Sub

    <Fact>
    Public Sub GetQuery_ReturnsTheVersionRows()
        Dim table = Helper.SyncTaskRun(Function() HelperWebApi.GetQueryAsync(_server.Url, WebApiStandIn.ApiKey, "SELECT Version, VersionScript FROM CFG_Version WHERE Interno='TPV'"))

        Assert.Equal(1, table.Rows.Count)
        Assert.Equal("5.0.0.2", table.Rows(0)("Version").ToString())
        ' The value goes through ToString and Integer.Parse, so the check holds whatever numeric
        ' type the column arrives as.
        Assert.Equal(3, Integer.Parse(table.Rows(0)("VersionScript").ToString()))
    End Sub

    <Fact>
    Public Sub GetQuery_WrongKeyRaisesTheServersMessage()
        Dim ex = Assert.ThrowsAny(Of Exception)(Sub() Helper.SyncTaskRun(Function() HelperWebApi.GetQueryAsync(_server.Url, "wrong", "SELECT Version FROM CFG_Version")))

        ' Spaces are removed so both "StatusCode": 401 and "StatusCode":401 match.
        Assert.Contains("""StatusCode"":401", ex.Message.Replace(" ", ""))
    End Sub

End Class
