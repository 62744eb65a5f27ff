Imports System.IO.Path

''' <summary>
''' Form that gathers SQL Server connection data, tests it, and then runs the installation steps
''' shown in the flxInstalar grid.
''' </summary>
Public Class frmSetup

#Region "Enums"
    ''' <summary>
    ''' The values are used as indexes into imageList by EstadoProcesoFila (Pendiente 0, EnProceso
    ''' 1, Correcto 2, Errores 3), so the image list must keep this same order.
    ''' </summary>
    Private Enum EstadoProceso
        Pendiente   ' Tarea pendiente de ejecutar.
        EnProceso   ' Ejecutando.
        Correcto    ' Ejecutado correctamente.
        Errores     ' Error durante la ejecución.
    End Enum
#End Region

    ''' <summary>
    ''' Setup runs on Shown rather than Load, so the window is already displayed before the instance
    ''' scan and the possible LocalDB prompt.
    ''' </summary>
    Private Sub frmSetup_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ConfiguracionInicial()
    End Sub

    ''' <summary>
    ''' Each time the selected server changes, the code rechecks whether the user and password
    ''' fields apply to it.
    ''' </summary>
    Private Sub CmbServidorSql_SelectedValueChanged(sender As Object, e As EventArgs) Handles CmbSqlServidor.SelectedValueChanged
        RevisarSeleccionInstanciaSql()
    End Sub

    Private Sub btnSqlActServer_Click(sender As Object, e As EventArgs) Handles btnSqlActServer.Click
        CargarInstanciasSql()
    End Sub
    ''' <summary>
    ''' Passing True makes a successful test also show the server version string.
    ''' </summary>
    Private Sub btnSqlTest_Click(sender As Object, e As EventArgs) Handles btnSqlTest.Click
        TestConexion(True)
    End Sub

    Private Sub btnSqlEditor_Click(sender As Object, e As EventArgs) Handles btnSqlEditor.Click
        ' The test runs with False, so only failures are reported, and the editor opens only when
        ' the connection works.
        If TestConexion(False) Then
            MostrarEditorSql()
        End If
    End Sub

    Private Sub btnInstalar_Click(sender As Object, e As EventArgs) Handles btnInstalar.Click
        ' The same connection check gates installation, so the values later saved in
        ' RegistrarConexionBaseDatos are ones that just connected.
        If TestConexion(False) Then
            IniciarPanelInstalacion()
        End If
    End Sub

    Private Sub btnCerrar_Click(sender As Object, e As EventArgs) Handles btnCerrar.Click
        End
    End Sub

#Region "Inicios"
    ''' <summary>
    ''' Order matters: the event log source comes first, then the localized captions, then the SQL
    ''' panel, which may scan instances and prompt the user.
    ''' </summary>
    Private Sub ConfiguracionInicial()
        ' Si no se ha creado el origen del registro de evento se crea aquí pues requiere acceso de administrador.
        Try
            ' Any exception is swallowed so setup continues even when the source cannot be
            ' created.
            Helper.CheckSourceInEventLog()
        Catch ex As Exception

        End Try

        ConfigurarIdioma()
        IniciarPanelSql()
    End Sub

    ''' <summary>
    ''' Copies every caption and column header from the resource strings so the form follows the
    ''' resource language.
    ''' </summary>
    Private Sub ConfigurarIdioma()
        Me.Text = My.Resources.Title_App
        Me.lblSqlInfo.Text = My.Resources.Message_AccessDatabase
        Me.lblSqlServidor.Text = My.Resources.Server
        Me.lblSqlUsuario.Text = My.Resources.User
        Me.lblSqlClave.Text = My.Resources.Password
        Me.btnSqlEditor.Text = My.Resources.Editor
        Me.btnSqlTest.Text = My.Resources.TestConnection
        Me.btnInstalar.Text = My.Resources.Install
        Me.lblInstalarInfo.Text = My.Resources.Message_Completing

        Me.flxColEstado.HeaderText = My.Resources.Status
        Me.flxColProceso.HeaderText = My.Resources.Process
        Me.btnCerrar.Text = My.Resources.Close
    End Sub

    ''' <summary>
    ''' The enum value selects the status icon in column 0, and the message becomes its tooltip
    ''' (empty by default). DoEvents repaints the grid because the steps run on the UI thread.
    ''' </summary>
    Private Sub EstadoProcesoFila(filaProceso As Integer, estado As EstadoProceso, Optional mensaje As String = "")
        flxInstalar.Rows(filaProceso).Cells(0).Value = imageList.Images(estado)
        flxInstalar.Rows(filaProceso).Cells(0).ToolTipText = mensaje
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' When no title is given, the form caption is used. Stored messages pass through
    ''' UnEscapeNewLine before they are shown.
    ''' </summary>
    Private Sub MostrarMensaje(mensaje As String, icon As MessageBoxIcon, Optional titulo As String = "")
        If String.IsNullOrWhiteSpace(titulo) Then
            titulo = Text
        End If
        MessageBox.Show(Helper.UnEscapeNewLine(mensaje), titulo, MessageBoxButtons.OK, icon)
    End Sub

    ''' <summary>
    ''' DoEvents forces the overlay to paint before the blocking work that follows.
    ''' </summary>
    Private Sub ActivarPanelProceso(mensaje As String)
        lblProceso.Text = mensaje
        pnlProceso.Visible = True
        Application.DoEvents()
    End Sub

    Private Sub DesactivarPanelProceso()
        pnlProceso.Visible = False
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' A failure hides the panel and shows a warning but raises nothing, so callers must check
    ''' whether destino exists to know if the download worked.
    ''' </summary>
    Private Sub DescagarArchivo(fuente As String, destino As String, titulo As String)
        Try
            ActivarPanelProceso(String.Format(My.Resources.Message_Downloading, titulo))
            HelperFiles.DownloadFile(fuente, destino)
            DesactivarPanelProceso()
        Catch ex As Exception
            DesactivarPanelProceso()
            MostrarMensaje(String.Format(My.Resources.Exception_Download, titulo, ex.Message), MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' An installer failure is only reported as a warning. The caller carries on regardless.
    ''' </summary>
    Private Sub InstalacionArchivo(archivo As String, titulo As String, Optional arguments As String = Nothing, Optional runAsAdmin As Boolean = False)
        Try
            HelperFiles.ExecuteFile(archivo, arguments, ProcessWindowStyle.Normal, runAsAdmin)
        Catch ex As Exception
            MostrarMensaje(String.Format(My.Resources.Exception_Setup, titulo, ex.Message), MessageBoxIcon.Warning)
        End Try
    End Sub
#End Region

#Region "Base de Datos"
    ''' <summary>
    ''' The form is topmost only while instances are scanned. Saved parameters are applied after the
    ''' list is filled, so the stored server text overrides the list. LocalDB installation is
    ''' offered only when there is no saved server and no instance was found.
    ''' </summary>
    Private Sub IniciarPanelSql()
        PanelSql.Visible = True
        Me.TopMost = True
        CargarInstanciasSql()
        Me.TopMost = False
        CargarParametrosSql()
        If String.IsNullOrWhiteSpace(CmbSqlServidor.Text) AndAlso CmbSqlServidor.Items.Count = 0 Then
            InstalacionInstanciaSqlLocalDB()
        End If
        Activate()
    End Sub

    ''' <summary>
    ''' The list is cleared first so repeated refreshes do not duplicate entries. Local instances
    ''' are added before LocalDB ones, and then the credential fields are re-evaluated.
    ''' </summary>
    Private Sub CargarInstanciasSql()
        CmbSqlServidor.Items.Clear()
        Dim list = HelperSql.GetInstancesLocal()
        For Each item In list
            CmbSqlServidor.Items.Add(item)
        Next

        list = HelperSql.GetInstancesLocalDB()
        For Each item In list
            CmbSqlServidor.Items.Add(item)
        Next

        RevisarSeleccionInstanciaSql()
    End Sub

    ''' <summary>
    ''' Example: "  (LocalDB)\MSSQLLocalDB" gives True, because of the trim and the case-insensitive
    ''' prefix comparison.
    ''' </summary>
    Private Function EsInstanciaLocalDB(servidor As String) As Boolean
        Return servidor.Trim().StartsWith("(localdb)", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' For LocalDB the user and password are cleared and locked, so empty values reach
    ''' ConnectionString and the registry. Other servers re-enable the fields without restoring
    ''' earlier values.
    ''' </summary>
    Private Sub RevisarSeleccionInstanciaSql()
        If EsInstanciaLocalDB(CmbSqlServidor.Text) Then
            txtSqlUsuario.Text = String.Empty
            txtSqlClave.Text = String.Empty
            txtSqlUsuario.Enabled = False
            txtSqlClave.Enabled = False
        Else
            txtSqlUsuario.Enabled = True
            txtSqlClave.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The tuple's items are the server, the user and the password, in that order.
    ''' </summary>
    Private Sub CargarParametrosSql()
        Dim parameters = HelperSql.GetRegistryParameters()
        CmbSqlServidor.Text = parameters.Item1
        txtSqlUsuario.Text = parameters.Item2
        txtSqlClave.Text = parameters.Item3
    End Sub

    ''' <summary>
    ''' Runs only when the user answers Yes. The installer is cached in the temp folder under the
    ''' file name taken from the URL, and it is downloaded only when it is not already there.
    ''' </summary>
    Private Sub InstalacionInstanciaSqlLocalDB()
        If MessageBox.Show(Helper.UnEscapeNewLine(My.Resources.Message_SetupLocalDB), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
            Dim descripcion = "SQL Express LocalDB"
            Dim uri = "https://download.vendor.example/files/SqlLocalDB2017.msi"
            Dim archivo = Combine(GetTempPath(), GetFileName(uri))
            If Not System.IO.File.Exists(archivo) Then
                DescagarArchivo(uri, archivo, descripcion)
            End If
            ' This second existence check is what detects a failed download, since DescagarArchivo
            ' swallows its errors. Instances are then reloaded to pick up the new one.
            If System.IO.File.Exists(archivo) Then
                InstalacionArchivo(archivo, descripcion)
                CargarInstanciasSql()
            End If
        End If
    End Sub

    Private Function TestConexion(mostrarVersion As Boolean) As Boolean
        Try
            ActivarPanelProceso(My.Resources.Message_TestConnection)
            Dim connstring = HelperSql.ConnectionString(CmbSqlServidor.Text, txtSqlUsuario.Text, txtSqlClave.Text, "master")
            Dim version = HelperSql.ExecuteScalar(connstring, "select @@version")?.ToString()
            DesactivarPanelProceso()
            If mostrarVersion Then
                MostrarMensaje(String.Format(My.Resources.Message_TestOk, version), MessageBoxIcon.Information)
            End If
            Return True
        Catch ex As Exception
            DesactivarPanelProceso()
            MostrarMensaje(String.Format(My.Resources.Exception_Test, ex.Message), MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The current connection values are handed over and the editor opens modelessly, so this form
    ''' stays usable.
    ''' </summary>
    Private Sub MostrarEditorSql()
        Dim frm As New frmEditorSql()
        frm.Server = CmbSqlServidor.Text
        frm.User = txtSqlUsuario.Text
        frm.Password = txtSqlClave.Text
        frm.Show()
    End Sub
#End Region


#Region "Procesos de configuración"

    ''' <summary>
    ''' The steps run in sequence with fixed rows 0, 1 and 2, matching ConfigurarPanelInstalacion.
    ''' Each step catches its own errors and marks its row, so a failing step does not stop the
    ''' later ones. The outer catch handles errors raised outside those steps. The Close button
    ''' appears whatever the outcome.
    ''' </summary>
    Private Sub IniciarPanelInstalacion()
        Try
            ' Configurar flex de instalación.
            ConfigurarPanelInstalacion()

            ' Configurar permisos de la carpeta de la aplicación y de las claves del registro.
            PermisosCarpeta(0, Application.StartupPath)

            ' Registrar cadena de conexión con la base de datos.
            RegistrarConexionBaseDatos(1)

            ' Instalar la base de datos en el servidor.
            InstalarBaseDatos(2, Combine(Application.StartupPath, "Data"))

            ' Panel de instalación terminado.
            btnCerrar.Visible = True
        Catch ex As Exception
            MostrarMensaje(ex.Message, MessageBoxIcon.Error, My.Resources.Title_Completing)
        End Try
    End Sub

    Private Sub ConfigurarPanelInstalacion()
        ' The row count must cover every row index used by the steps below.
        flxInstalar.RowCount = 3
        flxInstalar.Rows(0).Cells(1).Value = My.Resources.Steps_DirectorySecurity
        flxInstalar.Rows(1).Cells(1).Value = My.Resources.Steps_RecordingDatabase
        flxInstalar.Rows(2).Cells(1).Value = My.Resources.Steps_AttachingDatabase

        EstadoProcesoFila(0, EstadoProceso.Pendiente)
        EstadoProcesoFila(1, EstadoProceso.Pendiente)
        EstadoProcesoFila(2, EstadoProceso.Pendiente)

        ' Hiding the SQL panel and the install button also prevents starting the installation a
        ' second time from this form.
        PanelSql.Visible = False
        btnInstalar.Visible = False

        PanelInstalar.Visible = True
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Grants full access to the folder and then to two registry keys opened for writing. The first
    ''' failure marks the row with its message and skips the remaining grants.
    ''' </summary>
    Private Sub PermisosCarpeta(filaProceso As Integer, path As String)
        Try
            EstadoProcesoFila(filaProceso, EstadoProceso.EnProceso)

            HelperFiles.SetDirectoryTotalAccess(path)

            Using registryWelvitia = Helper.GetRegistryKey(Helper.GetRegistryWelvitiaKey(), True)
                Helper.SetRegistryKeyAccessFull(registryWelvitia)
                registryWelvitia.Close()
            End Using

            Using registryWelvitiaTPV = Helper.GetRegistryKey(Helper.GetRegistryWelvitiaTpvKey(), True)
                Helper.SetRegistryKeyAccessFull(registryWelvitiaTPV)
                registryWelvitiaTPV.Close()
            End Using

            EstadoProcesoFila(filaProceso, EstadoProceso.Correcto)
        Catch ex As Exception
            EstadoProcesoFila(filaProceso, EstadoProceso.Errores, ex.Message)
        End Try
    End Sub

    Private Sub RegistrarConexionBaseDatos(filaProceso As Integer)
        Try
            EstadoProcesoFila(filaProceso, EstadoProceso.EnProceso)
            ' Saves the same values that TestConexion has just validated.
            HelperSql.SetRegistryParameters(CmbSqlServidor.Text, txtSqlUsuario.Text, txtSqlClave.Text)
            EstadoProcesoFila(filaProceso, EstadoProceso.Correcto)
        Catch ex As Exception
            EstadoProcesoFila(filaProceso, EstadoProceso.Errores, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the first MDF found and derives the database name from it. The log file must be named
    ''' "&lt;name&gt;_Log.LDF". For example, Data\Tpv.MDF gives the database Tpv, with the files
    ''' Data\Tpv.MDF and Data\Tpv_Log.LDF.
    ''' </summary>
    Private Sub InstalarBaseDatos(filaProceso As Integer, path As String)
        Try
            EstadoProcesoFila(filaProceso, EstadoProceso.EnProceso)

            ' Comprobar que existen los archivos de la base de datos.
            Dim files = IO.Directory.GetFiles(path, "*.MDF")
            If files.Length = 0 Then Throw New Exception(My.Resources.Exception_NotFoundDataBase)

            ' El nombre del esquema de la base de datos.
            Dim database = GetFileNameWithoutExtension(files(0))
            Dim mdf = Combine(path, String.Format("{0}.MDF", database))
            Dim ldf = Combine(path, String.Format("{0}_Log.LDF", database))
            If Not System.IO.File.Exists(mdf) Then Throw New Exception(String.Format(My.Resources.Exception_NotFoundDataBase, mdf))
            If Not System.IO.File.Exists(ldf) Then Throw New Exception(String.Format(My.Resources.Exception_NotFoundDataBase, ldf))

            ' Single quotes are doubled so that names containing ' stay valid inside the N'...'
            ' literals.
            HelperSql.ExecuteNonQuery(String.Format("EXEC sp_attach_db @dbname = N'{0}', @filename1 = N'{1}', @filename2 = N'{2}'", database.Replace("'", "''"), mdf.Replace("'", "''"), ldf.Replace("'", "''")))

            EstadoProcesoFila(filaProceso, EstadoProceso.Correcto)
        Catch ex As Exception
            EstadoProcesoFila(filaProceso, EstadoProceso.Errores, ex.Message)
        End Try
    End Sub
#End Region

End Class
