Imports System.IO
Imports SetupTPV

<Collection("Registry")>
Public Class InstallTests
    Implements IClassFixture(Of SqlServerStandIn)

    Private ReadOnly _sql As SqlServerStandIn

    Public Sub New(sql As SqlServerStandIn)
        _sql = sql
    End Sub

    <Fact>
    Public Sub Install_SavesTheConnectionAndAttachesTheDatabaseOfTheDataFolder()
        ' The database SetupTPV ships, Data\TPVSetup.MDF and its log, made from TPV.sql.
        Dim data = Path.Combine(Application.StartupPath, "Data")
        Directory.CreateDirectory(data)
        Dim master = HelperSql.ConnectionString(_sql.Server, SqlServerStandIn.User, SqlServerStandIn.Password)
        ' TPVSeed is built from TPV.sql one statement at a time. BACKUP DATABASE then writes it
        ' into the file named TPVSetup.MDF, and the install is expected to produce database
        ' TPVSetup from that file.
        HelperSql.ExecuteNonQuery(master, "CREATE DATABASE TPVSeed")
        For Each sentence In HelperSql.SplitSentences(File.ReadAllText(Path.Combine(StandIn.RepositoryRoot(), "005_SetupTPV", "src", "Data", "TPV.sql")))
            HelperSql.ExecuteNonQuery(HelperSql.ConnectionString(_sql.Server, SqlServerStandIn.User, SqlServerStandIn.Password, "TPVSeed"), sentence)
        Next
        HelperSql.ExecuteNonQuery(master, $"BACKUP DATABASE [TPVSeed] TO DISK ='{Path.Combine(data, "TPVSetup.MDF")}' WITH INIT")
        ' The log file only has to exist. It is written empty.
        File.WriteAllText(Path.Combine(data, "TPVSetup_Log.LDF"), "")
        Helper.GetRegistryKey(Helper.GetRegistryWelvitiaTpvKey(), True).Close()
        ' The registry holds server and user but an empty password. The form must prefill the
        ' server, and the test types the password.
        HelperSql.SetRegistryParameters(_sql.Server, SqlServerStandIn.User, "")

        Try
            Using frm As New frmSetup()
                frm.Show()
                Application.DoEvents()
                Dim password = CType(frm.Controls.Find("txtSqlClave", True)(0), TextBox)
                Assert.Equal(_sql.Server, frm.Controls.Find("CmbSqlServidor", True)(0).Text)
                password.Text = SqlServerStandIn.Password

                CType(frm.Controls.Find("btnInstalar", True)(0), Button).PerformClick()

                Dim steps = CType(frm.Controls.Find("flxInstalar", True)(0), DataGridView)
                ' The second and third step rows of the grid are expected to have empty tooltips
                ' after the install.
                Assert.Equal({"", ""}, {steps.Rows(1).Cells(0).ToolTipText, steps.Rows(2).Cells(0).ToolTipText})
            End Using
            ' After the install the registry holds the password typed into the form.
            Assert.Equal((_sql.Server, SqlServerStandIn.User, SqlServerStandIn.Password), HelperSql.GetRegistryParameters())
            Assert.Equal("001", HelperSql.ExecuteScalar(HelperSql.ConnectionString(_sql.Server, SqlServerStandIn.User, SqlServerStandIn.Password, "TPVSetup"), "SELECT VersionBD FROM TPV_VERSION WHERE Nombre is null"))
        Finally
            ' The Data folder lives beside the executable, so it is removed even when an assertion
            ' fails.
            Directory.Delete(data, True)
        End Try
    End Sub

End Class
