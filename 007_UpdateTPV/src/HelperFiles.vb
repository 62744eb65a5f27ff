Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports System.Windows.Forms
Imports System.Net
Imports System.IO
Imports System.Security.Principal
Imports System.Security.Cryptography

Public Class HelperFiles

#Region "Public functions"

    ''' <summary>
    ''' Gives Everyone full control, inherited by both subfolders and files. Unlike the registry
    ''' version, there is no Try here, so access errors reach the caller.
    ''' </summary>
    Public Shared Sub SetDirectoryTotalAccess(path As String)
        Dim everyone = New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing) _
                            .Translate(GetType(NTAccount))
        Dim dirSec As DirectorySecurity = Directory.GetAccessControl(path)
        dirSec.AddAccessRule(New FileSystemAccessRule(everyone, FileSystemRights.FullControl, InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow))
        Directory.SetAccessControl(path, dirSec)
    End Sub

    ''' <summary>
    ''' Blocks until the started process exits. The "runas" verb only takes effect when
    ''' UseShellExecute is True, which triggers the elevation prompt.
    ''' </summary>
    Public Shared Sub ExecuteFile(file As String, Optional arguments As String = Nothing, Optional windowStyle As ProcessWindowStyle = ProcessWindowStyle.Normal, Optional runAsAdmin As Boolean = False)
        ' Ejecutamos el instalador
        Using proc As New Process()
            If runAsAdmin Then
                proc.StartInfo.Verb = "runas"
                proc.StartInfo.UseShellExecute = True
            End If

            proc.StartInfo.FileName = file
            proc.StartInfo.Arguments = arguments
            proc.StartInfo.WindowStyle = windowStyle

            proc.Start()
            proc.WaitForExit()
        End Using
    End Sub

    ''' <summary>
    ''' Runs msiexec /i with the path in quotes so spaces survive; /quiet hides the installer UI and
    ''' /norestart suppresses a reboot. It is elevated through runas and waits for msiexec to
    ''' finish.
    ''' </summary>
    Public Shared Sub InstallFile(file As String)
        ' Ejecutamos el instalador
        Using proc As New Process()
            proc.StartInfo.FileName = "msiexec"
            proc.StartInfo.Arguments = $"/i ""{file}"" /quiet /norestart"
            proc.StartInfo.Verb = "runas"
            proc.StartInfo.UseShellExecute = True

            proc.Start()
            proc.WaitForExit()
        End Using
    End Sub

#Region "Download file functions"

    Public Shared Sub DownloadFile(source As String, destination As String)
        ' The download runs on a pool thread while this thread pumps window messages every 100 ms,
        ' so a UI caller stays responsive and still returns only once the task completes.
        Dim tWork = Task.Factory.StartNew(Sub() DownloadWeb(source, destination))

        While Not tWork.IsCompleted
            Application.DoEvents()
            tWork.Wait(100)
        End While
    End Sub

    Private Shared Sub DownloadWeb(source As String, destination As String)
        ' WebClient.DownloadFile writes the whole response to destination and blocks the pool
        ' thread until it is done.
        Using web As New WebClient()
            web.DownloadFile(source, destination)
        End Using
    End Sub

#End Region

#End Region

End Class
