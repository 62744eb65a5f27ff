Imports System.IO
Imports Ionic.Zip
Imports Microsoft.Win32

''' <summary>
''' The Registry collection keeps this test from running alongside others that write the same
''' registry key.
''' </summary>
<Collection("Registry")>
Public Class UpdateTests
    Implements IClassFixture(Of SqlServerStandIn), IClassFixture(Of WebApiStandIn)

    Private ReadOnly _sql As SqlServerStandIn
    Private ReadOnly _api As WebApiStandIn

    Public Sub New(sql As SqlServerStandIn, api As WebApiStandIn)
        _sql = sql
        _api = api
    End Sub

    ''' <summary>
    ''' This builds a zip archive whose entries are text files, each mapping an entry name to its
    ''' content.
    ''' </summary>
    Private Shared Sub Zip(file As String, entries As Dictionary(Of String, String))
        Using archive As New ZipFile()
            For Each entry In entries
                archive.AddEntry(entry.Key, entry.Value)
            Next
            archive.Save(file)
        End Using
    End Sub

    <Fact>
    Public Sub Update_CopiesTheApplicationRunsTheDatabaseScriptsAndUnpacksFolders()
        ' The TPV's installation: UpdateTPV beside WelvitiaTPV.exe (5.0.0.1), its database at version 001
        ' and its registry key; the WebApi stand-in offers 5.0.0.2 with script version 003.
        Dim install = Path.Combine(_api.DataFolder, "tpv")
        ' The install folder lives inside the WebApi fixture's data folder, so it is removed along
        ' with that fixture.
        Directory.CreateDirectory(install)
        ' The test output, including UpdateTPV.exe, is copied so that the updater runs from its
        ' own installation folder.
        For Each file In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            IO.File.Copy(file, Path.Combine(install, Path.GetFileName(file)))
        Next
        Dim master = HelperSql.ConnectionString(_sql.Server, SqlServerStandIn.User, SqlServerStandIn.Password)
        HelperSql.ExecuteNonQuery(master, "CREATE DATABASE TPVUpdate")
        Dim database = HelperSql.ConnectionString(_sql.Server, SqlServerStandIn.User, SqlServerStandIn.Password, "TPVUpdate")
        For Each sentence In HelperSql.SplitSentences(IO.File.ReadAllText(Path.Combine(StandIn.RepositoryRoot(), "005_SetupTPV", "src", "Data", "TPV.sql")))
            HelperSql.ExecuteNonQuery(database, sentence)
        Next
        ' The registry points the updater at TPVUpdate and at the WebApi URL and key. The
        ' connection parameters are then saved encrypted.
        Using key = Registry.LocalMachine.CreateSubKey(Helper.GetRegistryWelvitiaTpvKey())
            key.SetValue(HelperSql.KEY_DATABASE, "TPVUpdate")
            key.SetValue(HelperWebApi.KEY_URI, _api.Url)
            key.SetValue(HelperWebApi.KEY_TOKEN, WebApiStandIn.ApiKey)
        End Using
        HelperSql.SetRegistryParameters(_sql.Server, SqlServerStandIn.User, SqlServerStandIn.Password)

        Dim downloads = Path.Combine(_api.DataFolder, "downloads")
        Directory.CreateDirectory(downloads)
        ' The downloads folder holds the application package and database scripts 002 and 003.
        ' Script 002 splits on a GO line.
        Zip(Path.Combine(downloads, "tpv.5.0.0.2.zip"), New Dictionary(Of String, String) From {{"LEEME.txt", "5.0.0.2"}})
        Zip(Path.Combine(downloads, "tpv.bd.002.zip"), New Dictionary(Of String, String) From {{"articulos.sql", "CREATE TABLE Articulos (Codigo nvarchar(20) NOT NULL);" & vbCrLf & "GO" & vbCrLf & "INSERT INTO Articulos (Codigo) VALUES (N'A1')"}})
        Zip(Path.Combine(downloads, "tpv.bd.003.zip"), New Dictionary(Of String, String) From {{"precios.sql", "ALTER TABLE Articulos ADD Precio decimal(18,2) NULL"}})
        Dim informes = Path.Combine(install, "Informes.zip")
        Zip(informes, New Dictionary(Of String, String) From {{"ventas.rpt", "ventas"}})
        ' A plugin script whose second statement fails leaves the plugin at its old version.
        Dim datafonos = Path.Combine(install, "Datafonos.zip")
        Zip(datafonos, New Dictionary(Of String, String) From {{"Datafonos.002.sql", "CREATE TABLE Datafonos (Id int);" & vbCrLf & "INSERT INTO TablaQueNoExiste VALUES (1)"}})

        ' Mono runs the updater with /q and the two local zips as further arguments.
        Dim start As New ProcessStartInfo("mono", $"""{Path.Combine(install, "UpdateTPV.exe")}"" /q ""{informes}"" ""{datafonos}""") With {.UseShellExecute = False}
        ' http_proxy sends HTTP requests to other hosts through the WebApi fixture. no_proxy keeps
        ' loopback requests direct.
        start.EnvironmentVariables("http_proxy") = _api.Url
        start.EnvironmentVariables("no_proxy") = "127.0.0.1,localhost"
        ' MONO_IOMAP=all lets Mono ignore case and path-separator differences in file names.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using update = Process.Start(start)
            ' The test waits up to 180,000 ms, three minutes, for the updater to exit.
            Assert.True(update.WaitForExit(180000))
        End Using

        Assert.Equal("5.0.0.2", IO.File.ReadAllText(Path.Combine(install, "LEEME.txt")))
        ' Scripts 002 and 003 both ran, taking the database from 001 to 003.
        Assert.Equal("003", HelperSql.ExecuteScalar(database, "SELECT VersionBD FROM TPV_VERSION WHERE Nombre is null"))
        ' The single row inserted by 002 exists, and its Precio is NULL because 003 added the
        ' column afterwards.
        Assert.Equal(1, Convert.ToInt32(HelperSql.ExecuteScalar(database, "SELECT COUNT(*) FROM Articulos WHERE Precio IS NULL")))
        Assert.True(IO.File.Exists(Path.Combine(install, "Data", "Backup", "Update_TPVUpdate.bak")))
        ' Informes.zip is unpacked into a folder named after the archive.
        Assert.Equal("ventas", IO.File.ReadAllText(Path.Combine(install, "Informes", "ventas.rpt")))
        Assert.Equal("000", HelperSql.ExecuteScalar(database, "SELECT VersionBD FROM TPV_VERSION WHERE Nombre='Datafonos'"))
    End Sub

End Class
