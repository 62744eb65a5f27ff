Imports SetupTPV

Public Class SqlTests
    Implements IClassFixture(Of SqlServerStandIn)

    Private ReadOnly _server As SqlServerStandIn

    Public Sub New(server As SqlServerStandIn)
        _server = server
    End Sub

    <Fact>
    Public Sub HelperSql_RunsStatementsScalarsAndTables()
        ' No database is given, so the connection goes to master.
        Dim conn = HelperSql.ConnectionString(_server.Server, SqlServerStandIn.User, SqlServerStandIn.Password)
        HelperSql.ExecuteNonQuery(conn, "CREATE TABLE TPV_VERSION (Nombre nvarchar(100) NULL, VersionBD nvarchar(3) NOT NULL)")
        ' ExecuteNonQuery returns the rows affected, so one insert and one update each give 1.
        Assert.Equal(1, HelperSql.ExecuteNonQuery(conn, "INSERT TPV_VERSION (Nombre, VersionBD) VALUES (NULL, '001')"))
        Assert.Equal(1, HelperSql.ExecuteNonQuery(conn, "UPDATE TPV_VERSION SET VersionBD='002' WHERE Nombre is null"))

        Assert.Equal("002", HelperSql.ExecuteScalar(conn, "SELECT VersionBD FROM TPV_VERSION WHERE Nombre is null"))
        ' With no matching row ExecuteScalar gives Nothing. With a row whose value is NULL it
        ' gives DBNull.Value.
        Assert.Null(HelperSql.ExecuteScalar(conn, "SELECT VersionBD FROM TPV_VERSION WHERE Nombre='Plugin'"))
        Assert.Equal(DBNull.Value, HelperSql.ExecuteScalar(conn, "SELECT Nombre FROM TPV_VERSION"))
        Assert.Contains("master", HelperSql.GetDataTable(conn, "select name from sys.databases").Rows.Cast(Of DataRow)().Select(Function(r) r("name").ToString()))
    End Sub

    <Fact>
    Public Sub HelperSql_WrongPasswordGetsTheLoginError()
        ' The wrong password fails at login. The server's login error text must reach the caller.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() HelperSql.ExecuteScalar(HelperSql.ConnectionString(_server.Server, SqlServerStandIn.User, "wrong"), "select @@version"))

        Assert.Contains("Login failed", ex.Message)
    End Sub

    <Fact>
    Public Sub Editor_OnlySelectFillsTheGrid_OtherStatementsReportRowsAffected_EmptyClears()
        ' Server, user and password are set before Show, since the form uses them once shown.
        Using frm As New frmEditorSql With {.Server = _server.Server, .User = SqlServerStandIn.User, .Password = SqlServerStandIn.Password}
            Dim tools = CType(frm.Controls.Find("tsOpciones", True)(0), ToolStrip)
            Dim databases = CType(tools.Items("cmbBaseDatos"), ToolStripComboBox)
            Dim sentence = CType(frm.Controls.Find("txtSentencia", True)(0), TextBox)
            Dim result = CType(frm.Controls.Find("txtResultado", True)(0), TextBox)
            Dim grid = CType(frm.Controls.Find("gridResultado", True)(0), DataGridView)
            Dim execute = tools.Items("tbtnEjecutar")
            frm.Show()
            ' DoEvents lets the form finish showing. The database list must then hold master.
            Application.DoEvents()
            Assert.Contains("master", databases.Items.Cast(Of String)())

            databases.Text = "master"
            ' The text holds five statements across a GO line: create, insert two rows, select,
            ' and update two rows.
            sentence.Text = "CREATE TABLE Editor (Id int, Name nvarchar(20));INSERT INTO Editor VALUES (1, N'a'), (2, N'b')" & vbCrLf & "GO" & vbCrLf & "SELECT Id, Name FROM Editor; UPDATE Editor SET Name = N'c'"
            execute.PerformClick()

            Assert.Equal(2, CType(grid.DataSource, DataTable).Rows.Count)
            ' One line is expected per statement except the select, which fills the grid with its
            ' two rows. CREATE reports -1, and the insert and update report 2 each.
            Assert.Equal({"(-1 filas afectadas)", "(2 filas afectadas)", "(2 filas afectadas)", "(2 filas afectadas)"}, result.Lines.Where(Function(l) l <> "").ToArray())

            sentence.Text = "SELECT" & vbCrLf & "Id FROM Editor"
            execute.PerformClick()
            ' A statement whose first line is just SELECT, with its fields on the next line, is
            ' expected to run without filling the grid and to report -1.
            Assert.Null(grid.DataSource)
            Assert.Equal("(-1 filas afectadas)", result.Lines(0))

            ' The Vaciar button empties both the statement box and the result box.
            tools.Items("tbtnVaciar").PerformClick()
            Assert.Equal(("", ""), (sentence.Text, result.Text))
        End Using
    End Sub

End Class
