Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Starts a stand-in of stubs/ (through its start.sh) on a free 127.0.0.1 port with a data folder
''' of its own, and stops it and removes that folder when the tests that share it are done.
''' </summary>
Public MustInherit Class StandIn
    Implements IDisposable

    Public ReadOnly Port As Integer
    Public ReadOnly DataFolder As String
    Private ReadOnly _script As String

    Protected Sub New(script As String, arguments As String)
        ' Port 0 makes the system choose a free loopback port. It is read back and the listener
        ' stopped so the script can bind the same port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' A new GUID folder per instance keeps the data of separate fixtures apart.
        DataFolder = Path.Combine(Path.GetTempPath(), $"welvitia-{Guid.NewGuid():N}")
        _script = Path.Combine(RepositoryRoot(), script)
        ' The constructor blocks until the start script exits, and throws if it failed.
        Run($"--port {Port} --data ""{DataFolder}"" {arguments}")
    End Sub

    Public Shared Function RepositoryRoot() As String
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        ' The loop climbs parent folders from the test binaries until one contains Welvitia.slnx.
        While Not File.Exists(Path.Combine(folder, "Welvitia.slnx"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function

    Private Sub Run(arguments As String)
        Using process As Process = Process.Start(New ProcessStartInfo("bash", $"""{_script}"" {arguments}") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            ' Standard output and standard error are both read so that a failing exit can report
            ' what the script printed.
            Dim output = process.StandardOutput.ReadToEnd() & process.StandardError.ReadToEnd()
            process.WaitForExit()
            ' A non-zero exit code becomes an exception carrying the script path, its arguments
            ' and the output.
            If process.ExitCode <> 0 Then Throw New InvalidOperationException($"{_script} {arguments}: {output}")
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The script is asked to stop the process using this data folder before the folder is
        ' deleted.
        Run($"stop --data ""{DataFolder}""")
        Directory.Delete(DataFolder, True)
    End Sub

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
            ' This gives the host,port form that SQL Server connection strings accept as a data
            ' source.
            Return $"127.0.0.1,{Port}"
        End Get
    End Property

End Class
