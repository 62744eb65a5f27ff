''' <summary>
''' Helper and HelperSql are tested in pure functions and in two registry-based features. The pure
''' functions are statement splitting, connection string building and string encryption. The
''' registry features are the saved connection parameters and the list of installed local SQL Server
''' instances. The Registry collection makes xUnit run these tests one at a time with the other
''' classes in that collection, since they all write the same registry keys.
''' </summary>
<Collection("Registry")>
Public Class HelperTests

    <Fact>
    Public Sub SplitSentences_SeparatesOnSemicolonAndGo_DropsBlankPieces()
        ' Both ; and a GO line split the text, in either case. The double ;; and the
        ' whitespace-only line give blank pieces that are dropped, so three statements remain.
        Dim sentences = HelperSql.SplitSentences("CREATE TABLE A (Id int);" & vbCrLf & "GO" & vbCrLf & "INSERT INTO A VALUES (1);;" & vbCrLf & "  " & vbCrLf & "go" & vbCrLf & "SELECT * FROM A")

        Assert.Equal({"CREATE TABLE A (Id int)", "INSERT INTO A VALUES (1)", "SELECT * FROM A"}, sentences.Select(Function(s) s.Trim()).ToArray())
        ' A ";" or "go" inside a string literal does not split the statement.
        Assert.Equal({"INSERT INTO A VALUES ('a;b go')", "SELECT 1"}, HelperSql.SplitSentences("INSERT INTO A VALUES ('a;b go');SELECT 1").ToArray())
    End Sub

    <Fact>
    Public Sub ConnectionString_BlankUserGivesIntegratedSecurity_ElseSqlLogin()
        ' A user made only of whitespace counts as blank. This gives Integrated Security and
        ' ignores the password.
        Assert.Equal("Data Source=(local)\;Initial Catalog=master;Integrated Security=True;", HelperSql.ConnectionString("(local)\", " ", "secret"))
        Assert.Equal("Data Source=srv;Initial Catalog=TPV;User Id=sa;Password=pw;", HelperSql.ConnectionString("srv", "sa", "pw", "TPV"))
        ' Reading the string back through SqlConnectionStringBuilder shows that a password
        ' containing ; and = is quoted and keeps its value.
        Dim quoted As New Data.SqlClient.SqlConnectionStringBuilder(HelperSql.ConnectionString("srv", "sa", "p;w=1", "TPV"))
        Assert.Equal({"sa", "p;w=1"}, {quoted.UserID, quoted.Password})
    End Sub

    <Fact>
    Public Sub EncryptDecrypt_RoundTrip_AndEmptyGivesNothing()
        Dim cipher = Helper.Encrypt(HelperSql.KEY_CRYPTO, "clave ñ")

        Assert.NotEqual("clave ñ", cipher)
        Assert.Equal("clave ñ", Helper.Decrypt(HelperSql.KEY_CRYPTO, cipher))
        ' An empty input gives Nothing instead of a cipher text.
        Assert.Null(Helper.Encrypt(HelperSql.KEY_CRYPTO, ""))
    End Sub

    <Fact>
    Public Sub RegistryParameters_RoundTripThroughRegistry()
        ' The key is created if absent so the read below has something to open. The saved values
        ' are put back in Finally.
        Helper.GetRegistryKey(Helper.GetRegistryWelvitiaTpvKey(), True).Close()
        Dim saved = HelperSql.GetRegistryParameters()
        Try
            HelperSql.SetRegistryParameters("127.0.0.1,1433", "tpv", "pw;1")

            Assert.Equal(("127.0.0.1,1433", "tpv", "pw;1"), HelperSql.GetRegistryParameters())
            ' The raw registry value differs from the password, so it is stored encrypted while
            ' GetRegistryParameters returns it decrypted.
            Assert.NotEqual("pw;1", Helper.GetRegistryWelvitiaTpvKeyValue(HelperSql.KEY_PASSWORD))
        Finally
            HelperSql.SetRegistryParameters(saved.Item1, saved.Item2, saved.Item3)
        End Try
    End Sub

    <Fact>
    Public Sub GetInstancesLocal_ListsTheInstalledInstances_DefaultInstanceWithoutName()
        Const path = "SOFTWARE\Microsoft\Microsoft SQL Server"
        ' The test remembers whether the key existed so that Finally deletes only a key this test
        ' created.
        Dim made = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(path) Is Nothing
        Dim key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(path)
        Dim saved = key.GetValue("InstalledInstances")
        Try
            key.SetValue("InstalledInstances", {"MSSQLSERVER", "SQLEXPRESS"}, Microsoft.Win32.RegistryValueKind.MultiString)

            ' MSSQLSERVER, the default instance, maps to (local)\ with nothing after the
            ' backslash. A named instance is appended after it.
            Assert.Equal({"(local)\", "(local)\SQLEXPRESS"}, HelperSql.GetInstancesLocal())
        Finally
            ' The previous value is restored, or removed if there was none.
            If saved Is Nothing Then key.DeleteValue("InstalledInstances") Else key.SetValue("InstalledInstances", saved, Microsoft.Win32.RegistryValueKind.MultiString)
            key.Close()
            If made Then Microsoft.Win32.Registry.LocalMachine.DeleteSubKey(path)
        End Try
    End Sub

End Class
