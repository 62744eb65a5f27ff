Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports Ionic.Zip


''' <summary>
''' Updater form that, on load, reads the installed TPV version and database version, asks a web API
''' for the newest ones, and then in turn updates the executable files, runs numbered database
''' scripts and unpacks folder archives given on the command line, before closing itself through
''' timerClosed. All work runs on the UI thread, and Application.DoEvents calls keep the label,
''' progress bar and tray icon repainting between blocking steps.
''' </summary>
Public Class frmUpdate

#Region "Constantes"

    ''' <summary>
    ''' Base address for every download: the application package is fetched as tpv.{version}.zip and
    ''' each database step as the file name built from PREFIJO_SCRIPT_BD below.
    ''' </summary>
    Const URL_DOWNLOAD = "http://download.posvendor.example/updatetpv"
    ''' <summary>
    ''' Database step archives are named prefix + three-digit version + ".zip", so version 6 gives
    ''' "tpv.bd.006.zip".
    ''' </summary>
    Const PREFIJO_SCRIPT_BD = "tpv.bd."

#End Region

#Region "Propiedades"

    ''' <summary>
    ''' File version read from the TPV executable in CargarParametros and compared as text against
    ''' VersionNuevaTPV.
    ''' </summary>
    Public Property VersionActualTPV As String
    Public Property VersionNuevaTPV As String
    Public Property BaseDatos As String
    ''' <summary>
    ''' Set by CargarParametros through VersionBaseDatosAEntero, so after that call it always holds
    ''' a value, 0 when the TPV_VERSION row is missing or not numeric.
    ''' </summary>
    Public Property VersionActualBD As Integer?
    ''' <summary>
    ''' Filled from the VersionScript column by BuscarVersionesNuevas and stays Nothing until then.
    ''' </summary>
    Public Property VersionNuevaBD As Integer?
    Public Property WebApiUri As String
    Public Property WebApiToken As String
    ''' <summary>
    ''' Archive paths taken from the command line; each one becomes one folder update in
    ''' ChequearActualizarCarpetas.
    ''' </summary>
    Public Property DescomprimirArchivos As New List(Of String)
    ''' <summary>
    ''' Raised by whichever update step starts work; BuscarActualizaciones reports completion and
    ''' may relaunch the TPV executable only when it is true.
    ''' </summary>
    Public Property ExisteActualizacion As Boolean
    ''' <summary>
    ''' Marks a step that failed without throwing, either a failed download or a failed folder
    ''' update, which turns the completion balloon into a warning.
    ''' </summary>
    Public Property ExistenIncidencias As Boolean

#End Region

#Region "Formulario"

    ''' <summary>
    ''' The whole update runs synchronously inside Load, so the form only responds to input during
    ''' the DoEvents calls made along the way.
    ''' </summary>
    Private Sub frmUpdate_Load(sender As Object, e As EventArgs) Handles Me.Load
        IniciarActualizacion()
    End Sub

    ''' <summary>
    ''' Minimizing hides the window entirely; the tray icon click handler below brings it back.
    ''' </summary>
    Private Sub frmUpdate_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If WindowState = FormWindowState.Minimized Then
            Me.Hide()
        End If
    End Sub

    Private Sub notifyIcon_Click(sender As Object, e As EventArgs) Handles notifyIcon.Click
        WindowState = FormWindowState.Normal
        Me.Show()
    End Sub

    ''' <summary>
    ''' Enabled at the end of BuscarActualizaciones, so the first tick after that ends the process.
    ''' </summary>
    Private Sub timerClosed_Tick(sender As Object, e As EventArgs) Handles timerClosed.Tick
        CerrarAplicacion()
    End Sub

    ''' <summary>
    ''' Cycles the bar from Minimum up to Maximum and back as a busy indicator, since no step
    ''' reports real progress.
    ''' </summary>
    Private Sub timerWait_Tick(sender As Object, e As EventArgs) Handles timerWait.Tick
        If progressBar.Value = progressBar.Maximum Then
            progressBar.Value = progressBar.Minimum
        Else
            progressBar.Value += progressBar.Step
        End If
        Application.DoEvents()
    End Sub

#End Region

#Region "Implementación Actualización"

    ''' <summary>
    ''' Iniciar el proceso de actualización
    ''' </summary>
    Private Sub IniciarActualizacion()
        Try
            Application.DoEvents()
            MostrarMensaje("Iniciando...")
            ' UBound of the process array is its count minus one, so a value above 0 means at
            ' least one other process shares this updater's name besides the current one.
            If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0 Then
                RegistrarArchivoLog($"Se cierra porque existe otra sesión abierta: {Process.GetCurrentProcess.ProcessName.ToString()}")
                ' CerrarAplicacion ends with End, so the process stops here and the steps below
                ' never run for a second instance.
                CerrarAplicacion()
            End If
            ' Command-line arguments are read first so "/q" hides the form before parameters are
            ' loaded.
            CargarParametrosLineaComandos()
            CargarParametros()
            ' CargarParametros rethrows when the file version cannot be read, so this branch is
            ' reached only when the executable reports an empty version.
            If String.IsNullOrEmpty(VersionActualTPV) Then
                CerrarAplicacion()
            Else
                RegistrarArchivoLog($"Carpeta de actualización: {DirectorioDescarga()}")
                ' The download folder must exist before any zip is saved or extracted into it.
                ComprobarDirectorio(DirectorioDescarga())
                BuscarActualizaciones()
            End If
        Catch ex As Exception
            MostrarNotificacion("Problema de actualización", "Contacte con su administrador, no ha sido posible la conexión.", ToolTipIcon.Error)
            RegistrarExcepcion(ex)
            Application.DoEvents()
            ' Adds a further pause after the error balloon before End terminates the process.
            Thread.Sleep(3000)
            CerrarAplicacion()
        End Try
    End Sub

    ''' <summary>
    ''' Busca actualizaciones y en caso de haberlas ejecuta el proceso
    ''' </summary>
    Private Sub BuscarActualizaciones()
        Try
            MostrarMensaje("Conectando...")
            RegistrarArchivoLog($"Solicitando versión en: {WebApiUri} [{If(String.IsNullOrEmpty(WebApiToken), "", "****")}]")
            ' Must run first: it fills VersionNuevaTPV and VersionNuevaBD, which the checks after
            ' it compare against the current values, and it throws when the API returns no rows,
            ' skipping every update.
            BuscarVersionesNuevas()
            ' The three steps run in this order; an exception from one skips the rest and lands in
            ' the catch below, while a failed download or folder error is recorded in
            ' ExistenIncidencias and the next step still runs.
            ChequearActualizarWelvitiaTPV()
            ChequearActualizarBaseDatos()
            ChequearActualizarCarpetas()
            timerWait.Enabled = False
            If ExisteActualizacion Then
                progressBar.Value = progressBar.Maximum
                MostrarMensaje("Actualización completada")
                If ExistenIncidencias Then
                    MostrarNotificacion("Actualización completada", "Se ha completado la actualización con incidencias, ya puede iniciar el programa.", ToolTipIcon.Warning)
                Else
                    MostrarNotificacion("Actualización completada", "Se ha completado la actualización, ya puede iniciar el programa.", ToolTipIcon.Info)
                End If
                ' The TPV executable is started only if the file exists and no TPV process is
                ' already running.
                If File.Exists(ArchivoWelvitiaTPV()) Then
                    If Not ExisteProcesoWelvitiaTPV() Then
                        Process.Start(ArchivoWelvitiaTPV())
                    End If
                End If
            End If
        Catch ex As Exception
            MostrarNotificacion("Problemas en la actualización", "No ha sido posible la actualización, contacte con su administrador.", ToolTipIcon.Error)
            Application.DoEvents()
            RegistrarExcepcion(ex)
        End Try
        ' Reached on success and on failure alike, so the updater always schedules its own exit.
        timerClosed.Enabled = True
    End Sub

#End Region

#Region "Util"

    ''' <summary>
    ''' Cargar parámetros de configuración
    ''' </summary>
    Private Sub CargarParametros()
        MostrarMensaje("Recopilando parámetros...")
        Dim archivo = ArchivoWelvitiaTPV()
        Try
            ' Throws when the executable is missing; the rethrow aborts IniciarActualizacion,
            ' which shows the error balloon and closes the updater.
            VersionActualTPV = FileVersionInfo.GetVersionInfo(archivo).FileVersion
            RegistrarArchivoLog($"Parámetro {NameOf(VersionActualTPV)}: {VersionActualTPV}")
        Catch ex As Exception
            RegistrarArchivoLog($"Error al obtener el parámetro {NameOf(VersionActualTPV)} de {archivo}: {ex.Message}")
            Throw ex
        End Try
        Try
            ' Database name comes from the registry helper; a missing value leaves BaseDatos
            ' Nothing through the null-conditional.
            BaseDatos = UpdateTPV.Helper.GetRegistryWelvitiaTpvKeyValue("SqlDatabase")?.ToString
            RegistrarArchivoLog($"Parámetro {NameOf(BaseDatos)}: {BaseDatos}")
        Catch ex As Exception
            RegistrarArchivoLog($"Error al obtener el parámetro {NameOf(BaseDatos)}: {ex.Message}")
            Throw ex
        End Try
        Try
            ' The core row of TPV_VERSION is the one with a null Nombre; plugin rows carry their
            ' own name and are handled in EjecutarScriptCarpetaPlugin.
            Dim versionActualBasedatosTexto As String = HelperSql.ExecuteScalar(HelperSql.ConnectionString(BaseDatos), "SELECT VersionBD FROM TPV_VERSION WHERE Nombre is null")?.ToString
            VersionActualBD = VersionBaseDatosAEntero(versionActualBasedatosTexto)
            RegistrarArchivoLog($"Parámetro {NameOf(VersionActualBD)}: {VersionActualBD}")
        Catch ex As Exception
            RegistrarArchivoLog($"Error al obtener el parámetro {NameOf(VersionActualBD)}: {ex.Message}")
            Throw ex
        End Try
        Try
            WebApiUri = UpdateTPV.Helper.GetRegistryWelvitiaTpvKeyValue("ApiUri")?.ToString
            RegistrarArchivoLog($"Parámetro {NameOf(WebApiUri)}: {WebApiUri}")
        Catch ex As Exception
            RegistrarArchivoLog($"Error al obtener el parámetro {NameOf(WebApiUri)}: {ex.Message}")
            Throw ex
        End Try
        Try
            WebApiToken = UpdateTPV.Helper.GetRegistryWelvitiaTpvKeyValue("ApiKey")?.ToString
            ' The token is only ever logged as a mask, "****" when present and empty otherwise.
            RegistrarArchivoLog($"Parámetro {NameOf(WebApiToken)}: {If(String.IsNullOrEmpty(WebApiToken), "", "****")}")
        Catch ex As Exception
            RegistrarArchivoLog($"Error al obtener el parámetro {NameOf(WebApiToken)}: {ex.Message}")
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Cargar los parámetros de línea de comandos
    ''' </summary>
    Private Sub CargarParametrosLineaComandos()
        Dim args As String() = Environment.GetCommandLineArgs
        ' Skip(1) drops the executable path that GetCommandLineArgs returns as its first element.
        For Each arg As String In args.Skip(1)
            If String.IsNullOrWhiteSpace(arg) Then
                Continue For
            End If
            arg = arg.Trim()
            Select Case arg.ToLower()
                ' "/q" is matched case-insensitively and is never added to the archive list.
                Case "/q"
                    Me.Visible = False
                    Continue For
            End Select
            ' Quitar comillas
            If arg.StartsWith("""") AndAlso arg.EndsWith("""") Then
                ' Strips one pair of surrounding double quotes and trims again, so a quoted path
                ' keeps only the text between the quotes.
                arg = arg.Substring(1, arg.Length - 2).Trim
            End If
            ' Every other argument is treated as a path to a zip archive, with no check here that
            ' the file exists.
            DescomprimirArchivos.Add(arg)
        Next
    End Sub

    Private Sub CerrarAplicacion()
        MostrarMensaje($"Cerrando aplicación")
        ' End terminates the process immediately after Close, so no code after a call to this
        ' method runs.
        Me.Close()
        End
    End Sub

    ''' <summary>
    ''' Brings the window to the front before blocking, so the user sees why the update is paused.
    ''' </summary>
    Private Sub EsperandoCierraWelvitiaTPV(mensaje As String)
        MostrarMensaje("Actualizando...")
        Me.Show()
        WindowState = FormWindowState.Normal
        Application.DoEvents()
        EsperaActualizar(mensaje)
    End Sub

    ''' <summary>
    ''' Función que espera hasta que liberen TPV.
    ''' </summary>
    ''' <param name="mensaje">Mensaje informativo</param>
    Private Sub EsperaActualizar(mensaje As String)
        ' Only the first pass changes the label; later passes just repeat the balloon.
        Dim esperar As Boolean = True
        Dim exiteProcesoWelvitiaTPV As Boolean = True
        ' Loops with no timeout until no TPV process is found; each pass waits about six seconds,
        ' three inside MostrarNotificacion and three here.
        While exiteProcesoWelvitiaTPV
            exiteProcesoWelvitiaTPV = ExisteProcesoWelvitiaTPV()
            If exiteProcesoWelvitiaTPV Then
                If esperar Then
                    MostrarMensaje("A la espera para actualizar...")
                    esperar = False
                End If
                ' \n is not an escape in VB strings, so these are literal characters handed on to
                ' UnEscapeNewLine inside MostrarNotificacion.
                MostrarNotificacion("Actualización disponible", $"{mensaje}\n\nEs necesario cerrar la aplicación Welvitia TPV para completar la actualización...", ToolTipIcon.Info)
                Application.DoEvents()
                Thread.Sleep(3000)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Comprueba si existe algún proceso de Welvitia TPV corriendo
    ''' </summary>
    ''' <returns>Existe Proceso Welvitia TPV</returns>
    Private Function ExisteProcesoWelvitiaTPV() As Boolean
        For Each p As Process In Process.GetProcesses()
            ' Reading ProcessName can throw for a process that exits during enumeration; such
            ' processes are skipped rather than failing the check.
            Try
                ' Matches the name case-insensitively and without the .exe suffix, which
                ' Process.ProcessName does not include.
                If String.Equals(p.ProcessName, "WelvitiaTPV", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Catch ex As Exception
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Muestra un mensaje en la interfaz gráfica
    ''' </summary>
    ''' <param name="mensaje">Mensaje</param>
    Private Sub MostrarMensaje(mensaje As String)
        RegistrarArchivoLog(mensaje)
        ' The same text goes to the tray icon tooltip and the form label, and is also logged when
        ' file logging is on.
        notifyIcon.Text = UpdateTPV.Helper.UnEscapeNewLine(mensaje)
        lblMessages.Text = UpdateTPV.Helper.UnEscapeNewLine(mensaje)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Muestra una notificación en el sistema
    ''' </summary>
    ''' <param name="titulo">Título</param>
    ''' <param name="mensaje">Mensaje</param>
    ''' <param name="icono">Icono</param>
    Private Sub MostrarNotificacion(titulo As String, mensaje As String, Optional icono As ToolTipIcon = ToolTipIcon.Info)
        notifyIcon.BalloonTipTitle = UpdateTPV.Helper.UnEscapeNewLine(titulo)
        notifyIcon.BalloonTipText = UpdateTPV.Helper.UnEscapeNewLine(mensaje)
        notifyIcon.BalloonTipIcon = icono
        ' Sleeping for the balloon duration blocks the UI thread for three seconds on every
        ' notification, which also paces the waiting loops.
        notifyIcon.ShowBalloonTip(3000)
        Thread.Sleep(3000)
    End Sub

    ''' <summary>
    ''' Registra una excepción
    ''' </summary>
    ''' <param name="ex">Excepción</param>
    Private Sub RegistrarExcepcion(ex As Exception)
        Try
            RegistrarArchivoLog($"Excepción {ex.Source}: {ex.Message}\n")
            ' Creating an event source needs administrative rights; any failure here, including
            ' that one, is swallowed so logging never stops the update.
            If Not EventLog.SourceExists("UpdateTPV") Then EventLog.CreateEventSource("UpdateTPV", "Welvitia TPV")
            Using myLog As EventLog = New EventLog()
                myLog.Log = "Welvitia TPV"
                myLog.Source = "UpdateTPV"
                Dim error_WelvitiaTPV As String = $"UpdateTPV\nSource: {ex.Source}\nMessage: {ex.Message}\n\nStackTrace: {ex.StackTrace}"
                myLog.WriteEntry(UpdateTPV.Helper.UnEscapeNewLine(error_WelvitiaTPV), EventLogEntryType.Error)
            End Using
        Catch ex2 As Exception
        End Try
    End Sub

    Private Sub RegistrarArchivoLog(mensaje As String)
        ' Escribir fichero log
        Try
            Dim log = Environment.GetEnvironmentVariable("Welvitia_Log")
            ' Nothing is written unless the environment variable equals exactly "1"; empty or
            ' whitespace messages are skipped as well.
            If log <> "1" OrElse String.IsNullOrWhiteSpace(mensaje) Then
                Exit Sub
            End If
            ' Opens in append mode next to the executable, one timestamped line per message; write
            ' errors such as a read-only folder are ignored.
            Using sw As StreamWriter = New StreamWriter(Path.Combine(Application.StartupPath, "updateTPV.log"), True)
                sw.WriteLine($"{Now().ToString}: {UpdateTPV.Helper.UnEscapeNewLine(mensaje)}")
                sw.Close()
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Archivo a actualizar de Welvitia TPV
    ''' </summary>
    ''' <returns>Devuelve el archivo de actualización</returns>
    Private Function ArchivoWelvitiaTPV() As String
        Return Path.Combine(Application.StartupPath, "WelvitiaTPV.exe")
    End Function

    ''' <summary>
    ''' Directoria de descarga de actualizaciones
    ''' </summary>
    ''' <returns>Devuelve el directorio de descargas</returns>
    Private Function DirectorioDescarga() As String
        Return Path.Combine(Application.StartupPath, "Update")
    End Function

    ''' <summary>
    ''' En caso de no existir un directorio lo crea
    ''' </summary>
    ''' <param name="directorio">Directorio a comprobar</param>
    Private Sub ComprobarDirectorio(directorio As String)
        Try
            ' Resolving to a full path first means relative paths are created under the current
            ' directory.
            directorio = Path.GetFullPath(directorio)
            If Not Directory.Exists(directorio) Then
                RegistrarArchivoLog($"Creando directorio: {directorio}")
                Directory.CreateDirectory(directorio)
            End If
        Catch ex As IOException
            RegistrarArchivoLog($"Error comprobando directorio [{directorio}]: {ex.Message}")
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Descarga un archivo remoto en local.
    ''' </summary>
    ''' <param name="archivoDescarga">Archivo a descargar</param>
    ''' <param name="archivoLocal">Archivo de destino</param>
    ''' <returns>Devuelve si realiza correctamente la descarga</returns>
    Private Function DescargarFichero(archivoDescarga As String, archivoLocal As String) As Boolean
        Try
            RegistrarArchivoLog($"Descargando archivo {archivoDescarga} en: {archivoLocal}")
            ' Any failure, such as a missing remote file, becomes a False result so callers can
            ' record an incident instead of aborting.
            HelperFiles.DownloadFile(archivoDescarga, archivoLocal)
            Return True
        Catch ex As Exception
            ' The original exception is kept as InnerException of the wrapper written to the event
            ' log.
            RegistrarExcepcion(New Exception($"{ex.Message}\n(descargando archivo: {archivoDescarga})", ex))
            RegistrarArchivoLog($"Error descargando archivo: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ejecuta un archivo de órdenes y lo borra.
    ''' </summary>
    ''' <param name="archivo">Archivo de órdenes</param>
    Private Sub EjecutarArchivo(archivo As String, Optional borrar As Boolean = True)
        Try
            ' A missing script is only logged, so packages without before.bat or after.bat still
            ' go through.
            If File.Exists(archivo) Then
                RegistrarArchivoLog($"Ejecutando el archivo: {archivo}")
                HelperFiles.ExecuteFile(archivo, Nothing, ProcessWindowStyle.Hidden, False)
                ' The script is deleted right after HelperFiles.ExecuteFile returns; failures in
                ' running or deleting are logged and swallowed.
                If borrar Then File.Delete(archivo)
            Else
                RegistrarArchivoLog($"No se ha encontrado el archivo a ejecutar: {archivo}")
            End If
        Catch ex As Exception
            RegistrarArchivoLog($"Problema de ejecución del archivo: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Copiar carpetas recursivamente.
    ''' </summary>
    ''' <param name="origen">Carpeta origen</param>
    ''' <param name="destino">Carpeta destino</param>
    Private Sub CopiarCarpetas(origen As String, destino As String, Optional excluirArchivos As List(Of String) = Nothing)
        Try
            RegistrarArchivoLog($"Copiando carpeta {origen} en: {destino}")
            ' Files directly in origen are copied with the exclusion list; subfolders are copied
            ' below without it, so excluded names only apply at the top level.
            CopiarArchivosDeCarpetas(origen, destino, excluirArchivos)
            Dim carpetas As List(Of String) = Directory.GetDirectories(origen).ToList
            ' Copiar subcarpetas
            For Each carpeta In carpetas
                carpeta = carpeta.Substring(origen.Length + 1)
                RegistrarArchivoLog($"Copiando subcarpeta: {carpeta}")
                ComprobarDirectorio(Path.Combine(destino, carpeta))
                CopiarArchivosDeCarpetas(Path.Combine(origen, carpeta), Path.Combine(destino, carpeta))
                ' Recursion handles deeper levels; each subfolder's own files are copied on the
                ' line above and again at the start of the recursive call, overwriting the same
                ' targets.
                CopiarCarpetas(Path.Combine(origen, carpeta), Path.Combine(destino, carpeta))
                Application.DoEvents()
            Next
        Catch ex As Exception
            RegistrarArchivoLog($"Error copiando carpetas: {ex.Message}")
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Copiar archivos de carpeta.
    ''' </summary>
    ''' <param name="origen">Carpeta origen</param>
    ''' <param name="destino">Carpeta destino</param>
    Private Sub CopiarArchivosDeCarpetas(origen As String, destino As String, Optional excluirArchivos As List(Of String) = Nothing)
        Try
            RegistrarArchivoLog($"Copiando archivos de {origen} en: {destino}")
            ComprobarDirectorio(destino)
            ' Non-recursive listing, so only files directly in origen are returned.
            Dim archivos As List(Of String) = Directory.GetFiles(origen & "\").ToList
            For Each archivo In archivos
                Dim nombreArchivo As String = Path.GetFileName(archivo)

                ' Exclusions compare bare file names ignoring case, so "ionic.zip.reduced.dll"
                ' matches the listed entry.
                If excluirArchivos IsNot Nothing AndAlso excluirArchivos.Contains(nombreArchivo, StringComparer.OrdinalIgnoreCase) Then
                    RegistrarArchivoLog($"Omitiendo archivo: {archivo}")
                    Continue For
                End If

                RegistrarArchivoLog($"Copiando archivo: {archivo}")

                ' The overwrite flag replaces existing files; a locked target throws, which is
                ' logged and rethrown to the caller.
                File.Copy(Path.Combine(origen, nombreArchivo),
                          Path.Combine(destino, nombreArchivo),
                          True)
            Next
        Catch ex As Exception
            RegistrarArchivoLog($"Error copiando archivos: {ex.Message}")
            Throw ex
        End Try
    End Sub

    Private Sub BorrarCarpeta(carpeta As String)
        Try
            RegistrarArchivoLog($"Borrando carpeta: {carpeta}")
            ' Recursive delete; a failure only leaves the temporary folder behind and is logged.
            Directory.Delete(carpeta, True)
        Catch ex As Exception
            RegistrarArchivoLog($"Error borrando carpeta: {ex.Message}")
        End Try
    End Sub

    Private Sub BorrarArchivo(archivo As String)
        Try
            RegistrarArchivoLog($"Borrando archivo: {archivo}")
            File.Delete(archivo)
        Catch ex As Exception
            RegistrarArchivoLog($"Error borrando archivo: {ex.Message}")
        End Try
    End Sub

    Private Sub DescomprimirArchivoEnCarpeta(archivo As String, carpeta As String)
        ' Extracts everything into the target folder; Using disposes the archive so the zip can be
        ' deleted afterwards.
        Using zip As ZipFile = ZipFile.Read(archivo)
            zip.ExtractAll(carpeta)
        End Using
    End Sub

    Private Function VersionBaseDatosATexto(version As Integer) As String
        ' Zero-pads to three digits, e.g. 7 becomes "007" and 123 stays "123"; values of 1000 and
        ' above print in full.
        Return version.ToString("000")
    End Function

    Private Function VersionBaseDatosAEntero(version As String) As Integer
        Dim resultado As Integer
        ' The TryParse result is ignored: Nothing, empty or non-numeric text yields 0, e.g. "abc"
        ' gives 0 and "012" gives 12.
        Integer.TryParse(version, resultado)
        Return resultado
    End Function

#End Region

#Region "Actualización aplicación"

    ''' <summary>
    ''' Chequear actualización de la propia aplicación
    ''' </summary>
    Private Sub ChequearActualizarWelvitiaTPV()
        Try
            ' Without either version the application step is skipped and the database step still
            ' runs.
            If String.IsNullOrEmpty(VersionActualTPV) OrElse String.IsNullOrEmpty(VersionNuevaTPV) Then
                RegistrarArchivoLog($"No se han encontrado las versiones de la aplicación.")
                Exit Sub
            End If
            ' Versions are compared for equality only, so any difference, higher or lower,
            ' triggers the download of VersionNuevaTPV.
            If String.Equals(VersionActualTPV, VersionNuevaTPV, StringComparison.OrdinalIgnoreCase) Then
                RegistrarArchivoLog($"No se ha encontrado actualización de aplicación")
                Exit Sub
            End If
            ExisteActualizacion = True
            ' Becomes visible even when started with "/q", because an actual update may wait on
            ' the user.
            Me.Visible = True
            RegistrarArchivoLog($"Actualizando aplicación a la versión [{VersionNuevaTPV}]")
            MostrarNotificacion("Nueva actualización", "Se ha encontrado una nueva actualización, descargando...", ToolTipIcon.Info)

            Dim archivoActualizacion = $"{URL_DOWNLOAD}/tpv.{VersionNuevaTPV}.zip"
            ' The timestamp names both the zip and its extraction folder, so both can be removed
            ' together afterwards.
            Dim archivoActualizacionDestino As String = $"update_{Format(Now(), "yyyyMMddhhmmss")}"
            Dim directorioActualizacionDestino As String = Path.Combine(DirectorioDescarga(), archivoActualizacionDestino)
            Dim archivoActualizacionZIP As String = Path.Combine(DirectorioDescarga(), $"{archivoActualizacionDestino}.zip")

            If DescargarFichero(archivoActualizacion, archivoActualizacionZIP) Then
                Try
                    MostrarMensaje("Descomprimiendo...")
                    RegistrarArchivoLog($"Descomprimiendo: {archivoActualizacionZIP}")
                    DescomprimirArchivoEnCarpeta(archivoActualizacionZIP, directorioActualizacionDestino)

                    ' Blocks until the TPV executable has exited, so its files can be overwritten.
                    EsperandoCierraWelvitiaTPV("Se ha descargado una versión actualizada de Welvitia TPV.")

                    MostrarMensaje("Ejecutando...")
                    ' before.bat from the package runs before the copy; after.bat runs after it.
                    EjecutarArchivo(Path.Combine(directorioActualizacionDestino, "before.bat"))

                    MostrarMensaje("Actualizando...")
                    MostrarNotificacion("Actualizando...", "Se esta procediendo a la actualización del programa.\n\nLe rogamos no ejecute el software Welvitia TPV, hasta que este proceso no haya finalizado.", ToolTipIcon.Warning)
                    ' Copies the extracted package over the install folder; the zip library file
                    ' is left out so the copy used by this running updater is not replaced.
                    CopiarCarpetas(directorioActualizacionDestino, Application.StartupPath, New List(Of String) From {"Ionic.Zip.Reduced.dll"})

                    MostrarMensaje("Ejecutando...")
                    EjecutarArchivo(Path.Combine(directorioActualizacionDestino, "after.bat"))
                    ' Cleanup errors must not fail the update, so this catch is empty;
                    ' BorrarCarpeta and BorrarArchivo also swallow their own errors.
                    Try
                        MostrarMensaje("Borrando carpetas de actualización...")
                        BorrarCarpeta(directorioActualizacionDestino)
                        BorrarArchivo(archivoActualizacionZIP)
                    Catch ex As Exception
                    End Try

                Catch ex As Exception
                    Throw ex
                Finally
                    MostrarMensaje("Continuando actualización...")
                End Try
            Else
                ' A failed download is not fatal: it is recorded as an incident and control
                ' returns to BuscarActualizaciones for the database and folder steps.
                ExistenIncidencias = True
                MostrarNotificacion("Aviso Importante", "Se han encontrado problemas al iniciar la actualización.\n\nRevise los privilegios de escritura en la carpeta de instalación.", ToolTipIcon.Warning)
                RegistrarArchivoLog($"No se ha podido descargar el archivo: {archivoActualizacion}")
                Thread.Sleep(3000)
            End If
        Catch ex As Exception
            RegistrarArchivoLog($"Error actualizando Welvitia TPV: {ex.Message}")
            Throw ex
        End Try
    End Sub

#End Region

#Region "Actualziación base de datos"

    ''' <summary>
    ''' Procesa si es necesario una actualización de base de datos
    ''' </summary>
    Private Sub ChequearActualizarBaseDatos()
        Try
            RegistrarArchivoLog($"Chequear actualización base de datos...")
            MostrarMensaje($"Recopilando información...")

            ' This mainly guards VersionNuevaBD, since CargarParametros always leaves
            ' VersionActualBD set.
            If Not VersionActualBD.HasValue OrElse Not VersionNuevaBD.HasValue Then
                RegistrarArchivoLog($"No se han encontrado las versiones de la base de datos.")
                Exit Sub
            End If

            ' Only equality ends the step; when the current version is higher, the loop below runs
            ' zero times, yet a backup is still taken and ExisteActualizacion is set.
            If VersionActualBD.Value = VersionNuevaBD.Value Then
                RegistrarArchivoLog($"No se ha encontrado actualización de la base de datos.")
                Exit Sub
            End If
            Try
                ExisteActualizacion = True
                Me.Visible = True
                RegistrarArchivoLog($"Actualizando la base de datos a la versión [{VersionNuevaBD}]")

                ' Backup
                RealizarCopiaSeguridadBaseDatos()

                ' Applies each following version in ascending order, e.g. from 5 to 8 it fetches
                ' tpv.bd.006.zip, tpv.bd.007.zip and tpv.bd.008.zip.
                For version As Integer = VersionActualBD.Value + 1 To VersionNuevaBD.Value
                    Dim archivoScriptZIP = $"{PREFIJO_SCRIPT_BD}{VersionBaseDatosATexto(version)}.zip"
                    ' A failed download stops the loop, so versions after it are not attempted; an
                    ' exception from a script propagates instead of returning False.
                    If Not ActualizarBaseDatos(version, archivoScriptZIP) Then
                        ExistenIncidencias = True
                        Exit For
                    End If
                Next
            Catch ex As Exception
                Throw ex
            Finally
                MostrarMensaje($"Continuando actualización...")
            End Try
        Catch ex As Exception
            RegistrarArchivoLog($"Error actualizando base de datos: {ex.Message}")
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Actualizar base de datos
    ''' </summary>
    ''' <param name="version">Versión de datos</param>
    ''' <param name="archivo">Archivo de actualización</param>
    ''' <returns>Devuelve si realiza Ok o debe continuar</returns>
    Private Function ActualizarBaseDatos(version As Integer, archivo As String) As Boolean
        ' The step archive name already carries the version, so only the base address is
        ' prepended.
        Dim archivoActualizacion = $"{URL_DOWNLOAD}/{archivo}"
        ' The timestamp in seconds names both the zip and its folder for this step.
        Dim archivoActualizacionDestino As String = $"update_sql_{Format(Now(), "yyyyMMddhhmmss")}"
        Dim directorioActualizacionDestino As String = Path.Combine(DirectorioDescarga(), archivoActualizacionDestino)
        Dim archivoActualizacionZIP As String = Path.Combine(DirectorioDescarga(), $"{archivoActualizacionDestino}.zip")

        MostrarMensaje($"Descargando archivo (v.{version})...")

        If DescargarFichero(archivoActualizacion, archivoActualizacionZIP) Then
            Try
                MostrarMensaje($"Descomprimiendo (v.{version})...")
                RegistrarArchivoLog($"Descomprimiendo: {archivoActualizacionZIP}")
                DescomprimirArchivoEnCarpeta(archivoActualizacionZIP, directorioActualizacionDestino)
                EsperandoCierraWelvitiaTPV($"Se ha descargado una versión actualizada para la base de datos de Welvitia TPV.")
                MostrarMensaje($"Actualizando (v.{version})...")
                MostrarNotificacion("Actualizando...", "Se esta procediendo a la actualización de la base de datos.\n\nLe rogamos no ejecute el software Welvitia TPV, hasta que este proceso no haya finalizado.", ToolTipIcon.Warning)
                RegistrarArchivoLog($"Ejecutando archivos script de carpeta: {directorioActualizacionDestino}")
                ' Runs every .sql file in the extracted folder; a failing statement throws out of
                ' here before the version row is updated.
                EjecutarScriptCarpeta(directorioActualizacionDestino)
                ' Recording each version right after its scripts means a later failure leaves
                ' TPV_VERSION at the last version fully applied, and the next run starts from
                ' there.
                HelperSql.ExecuteScalar(HelperSql.ConnectionString(BaseDatos), $"UPDATE TPV_VERSION SET VersionBD='{VersionBaseDatosATexto(version)}' WHERE Nombre is null")
                Try
                    MostrarMensaje("Borrando carpetas de actualización...")
                    BorrarCarpeta(directorioActualizacionDestino)
                    BorrarArchivo(archivoActualizacionZIP)
                Catch ex As Exception
                End Try
                ' True only after the scripts ran and the version row was written; script errors
                ' never return False, they propagate.
                Return True
            Catch ex As Exception
                Throw ex
            Finally
                MostrarMensaje($"Continuando actualización...")
            End Try
        Else
            MostrarNotificacion("Aviso Importante", "Se han encontrado problemas al iniciar la actualización de la base de datos.\n\nRevise los privilegios de escritura en la carpeta de instalación.", ToolTipIcon.Warning)
            RegistrarArchivoLog($"No se ha podido descargar el archivo: {archivoActualizacion}")
            Thread.Sleep(3000)
            ' False is returned only for a failed download.
            Return False
        End If
    End Function

#Region "Scripts"

    ''' <summary>
    ''' Realiza la copia de seguridad de la base de datos
    ''' </summary>
    Private Sub RealizarCopiaSeguridadBaseDatos()
        Try
            RegistrarArchivoLog("Realizar copia de seguridad antes de actualizar...")
            MostrarMensaje("Copia de seguridad...")
            ' Backups go to Data\Backup under the install folder, one file per database name.
            Dim backupFolder = Path.Combine(Application.StartupPath, "Data\Backup")
            Dim backupFile = Path.Combine(backupFolder, $"Update_{BaseDatos}.bak")
            ComprobarDirectorio(backupFolder)
            ' Closing brackets are doubled so the name fits inside a bracketed identifier, and
            ' single quotes in the path are doubled for the string literal.
            Dim nombreBaseDatosSql As String = BaseDatos?.Replace("]", "]]")
            Dim backupFileSql As String = backupFile.Replace("'", "''")
            ' INIT overwrites any earlier backup in the same file, so only the copy from the
            ' latest update is kept.
            Dim backupQuery = $"BACKUP DATABASE [{nombreBaseDatosSql}] TO DISK ='{backupFileSql}' WITH NOFORMAT, INIT, DESCRIPTION='Backup actualización de versión {VersionActualBD}';"
            RegistrarArchivoLog($"Ejecutando script backup: {backupQuery}")
            HelperSql.ExecuteNonQuery(backupQuery)
        Catch ex As Exception
            ' Backup failures are only logged; the database update continues without a backup.
            RegistrarArchivoLog($"Error ejecutando script backup: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Ejecutar scripts SQL de una carpeta.
    ''' </summary>
    ''' <param name="carpeta">Carpeta con los archivos sql</param>
    Private Sub EjecutarScriptCarpeta(carpeta As String)
        ' Only top-level .sql files run, in the order Directory.GetFiles returns them.
        Dim archivos As String() = Directory.GetFiles($"{carpeta}", "*.sql")
        For Each archivo In archivos
            ' Directory.GetFiles returns paths already joined with carpeta, and Path.Combine
            ' returns a rooted second argument unchanged, so this is the file path itself.
            EjecutarScriptArchivo(Path.Combine(carpeta, archivo))
        Next
    End Sub

    ''' <summary>
    ''' Ejecutar scripts SQL para plugins a través del nombre del archivo.
    ''' </summary>
    ''' <param name="carpeta">Carpeta a explorar los archivos sql</param>
    Private Sub EjecutarScriptCarpetaPlugin(carpeta As String)
        ' Sorted by path so scripts of one plugin run in ascending version order; this matches
        ' numeric order only while version parts have the same width, e.g. 009 before 010.
        Dim archivos As List(Of String) = Directory.GetFiles($"{carpeta}", "*.sql")?.OrderBy(Function(f) f).ToList
        For Each archivo In archivos
            ' The file name supplies both the plugin key and the script version, e.g.
            ' "Datafonos.003.sql" gives ("Datafonos", 3).
            Dim versionInfo = PluginVersionInfo(archivo)
            Dim nombreSql As String = versionInfo.Nombre.Replace("'", "''")
            Dim versionActualBasedatosTexto As String = HelperSql.ExecuteScalar(HelperSql.ConnectionString(BaseDatos), $"SELECT VersionBD FROM TPV_VERSION WHERE Nombre='{nombreSql}'")?.ToString
            If String.IsNullOrEmpty(versionActualBasedatosTexto) Then
                ' A plugin with no row is registered at "000", so any of its scripts with a
                ' version above 0 will run.
                HelperSql.ExecuteScalar(HelperSql.ConnectionString(BaseDatos), $"INSERT TPV_VERSION (Nombre, VersionBD) VALUES ('{nombreSql}', '000')")
            End If
            ' A missing stored version converts to 0; only scripts newer than the stored one run,
            ' e.g. stored 002 with files .001, .002 and .003 runs only .003.
            If versionInfo.VersionBD > VersionBaseDatosAEntero(versionActualBasedatosTexto) Then
                EjecutarScriptArchivo(Path.Combine(carpeta, archivo))
                ' The row is raised after each script, so a later failure keeps the versions
                ' already applied.
                HelperSql.ExecuteScalar(HelperSql.ConnectionString(BaseDatos), $"UPDATE TPV_VERSION SET VersionBD='{VersionBaseDatosATexto(versionInfo.VersionBD)}' WHERE Nombre='{nombreSql}'")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Obtener el nombre de un plugin y la versión a partir del nombre del script
    ''' </summary>
    Private Function PluginVersionInfo(archivo As String) As (Nombre As String, VersionBD As Integer)
        archivo = Path.GetFileNameWithoutExtension(archivo)
        ' Everything before the last dot is the plugin name; a name with no dot makes LastIndexOf
        ' return -1 and Substring throw.
        Dim plugin As String = archivo.Substring(0, archivo.LastIndexOf(".")).Trim
        ' Non-numeric text after the last dot converts to version 0, which never exceeds a stored
        ' version.
        Dim version As String = archivo.Substring(archivo.LastIndexOf(".") + 1).Trim
        Return (plugin, VersionBaseDatosAEntero(version))
    End Function

    ''' <summary>
    ''' Leer y ejecutar scripts SQL de un archivo.
    ''' </summary>
    ''' <param name="archivo">Archivo con las sentencias sql</param>
    Private Sub EjecutarScriptArchivo(archivo As String)
        Try
            RegistrarArchivoLog($"Ejecutando archivo script: {archivo}")
            Dim scriptSql As String
            Using streamReader As New StreamReader(archivo)
                ' The whole file is read at once with StreamReader's default encoding, UTF-8 with
                ' byte-order-mark detection.
                scriptSql = streamReader.ReadToEnd()
                streamReader.Close()
            End Using
            ' HelperSql.SplitSentences breaks the script into statements that are executed one at
            ' a time.
            Dim sentences As List(Of String) = HelperSql.SplitSentences(scriptSql)
            For Each sentence As String In sentences
                Try
                    RegistrarArchivoLog($"Ejecutando sentencia sql:\n{sentence}\n")
                    ' No transaction is opened here, so statements that ran before a failing one
                    ' stay applied.
                    HelperSql.ExecuteNonQuery(HelperSql.ConnectionString(BaseDatos), sentence)
                Catch ex2 As Exception
                    RegistrarArchivoLog($"Error ejecutando sentencia sql:{ex2.Message}")
                    ' Throw without an argument keeps the original stack trace for the caller.
                    Throw
                End Try
            Next
        Catch ex As Exception
            RegistrarArchivoLog($"Error ejecutando script: {ex.Message}")
            Throw
        End Try
    End Sub

#End Region

#End Region

#Region "Complementos aplicación"

    ''' <summary>
    ''' Chequear si existen actualizaciones de carpetas con complementos
    ''' </summary>
    Private Sub ChequearActualizarCarpetas()
        Try
            RegistrarArchivoLog($"Chequear actualización de carpetas...")
            MostrarMensaje($"Recopilando información de carpetas...")

            ' Sin archivos a descomprimir
            If DescomprimirArchivos.Count = 0 Then
                ' With no archive arguments the folder step ends without touching
                ' ExisteActualizacion.
                RegistrarArchivoLog($"No se ha encontrado carpetas para actualizar.")
                Exit Sub
            End If

            ExisteActualizacion = True
            Me.Visible = True
            For Each archivo In DescomprimirArchivos
                ' The target folder is taken from the archive file name without its extension.
                Dim carpeta = Path.GetFileNameWithoutExtension(archivo)  ' Informes, Imagenes, Plugin.Datafonos
                Dim buscarScripts As Boolean = False
                ' Compared in lower case: "Imagenes" and "Informes" update folders of the same
                ' name under the install folder with no scripts, while any other name, e.g.
                ' "Datafonos.zip", goes to Plugin\Datafonos and has its SQL scripts run.
                Select Case carpeta.ToLower
                    ' Excluimos carpetas comunes y buscar scripts, las demás se actualizan con la ruta "Plugin\"
                    Case "imagenes", "informes"
                    Case Else
                        carpeta = $"Plugin\{carpeta}"
                        buscarScripts = True
                End Select

                ' Chequeamos versión actual
                Dim fechaActual As Date = DateTime.MinValue
                If File.Exists(Path.Combine(DirectorioDescarga(), archivo)) Then
                    fechaActual = File.GetLastWriteTime(Path.Combine(DirectorioDescarga(), archivo))
                End If

                ' A failing folder only marks an incident; the loop carries on with the next
                ' archive.
                If Not ActualizarCarpeta(carpeta, archivo, buscarScripts) Then
                    ExistenIncidencias = True
                End If
            Next
            MostrarMensaje($"Continuando actualización...")
        Catch ex As Exception
            RegistrarArchivoLog($"Error actualizando las carpetas: {ex.Message}")
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Actualiza una carpeta
    ''' </summary>
    ''' <param name="carpeta">Nombre de la carpeta</param>
    ''' <param name="archivo">Archivo de actualización</param>
    ''' <param name="buscarScript">Buscar scripts</param>
    Private Function ActualizarCarpeta(carpeta As String, archivo As String, buscarScript As Boolean) As Boolean
        Try
            MostrarMensaje($"Descomprimiendo ({carpeta})...")
            RegistrarArchivoLog($"Descomprimiendo: {archivo}")
            ' Folder name plus timestamp, so a plugin lands in Update\Plugin\<name>_<timestamp>.
            Dim carpetaTemporal = Path.Combine(DirectorioDescarga(), $"{carpeta}_{Format(Now(), "yyyyMMddhhmmss")}")
            ' archivo is used as given on the command line, so a relative path resolves against
            ' the current directory.
            DescomprimirArchivoEnCarpeta(archivo, carpetaTemporal)
            EsperandoCierraWelvitiaTPV($"Se ha descargado una versión actualizada de la carpeta '{carpeta}' de Welvitia TPV.")
            MostrarMensaje($"Actualizando ({carpeta})...")
            MostrarNotificacion("Actualizando...", $"Se esta procediendo a la actualización de la carpeta '{carpeta}'.\n\nLe rogamos no ejecute el software Welvitia TPV, hasta que este proceso no haya finalizado.", ToolTipIcon.Warning)
            ' Files are copied into the matching folder under the install folder before any plugin
            ' script runs.
            CopiarCarpetas(carpetaTemporal, Path.Combine(Application.StartupPath, carpeta))
            If buscarScript Then
                ' Scripts run from the extracted copy, and the plugin rows in TPV_VERSION decide
                ' which of them are new.
                EjecutarScriptCarpetaPlugin(carpetaTemporal)
            End If
            Try
                MostrarMensaje("Borrando carpetas de actualización...")
                BorrarCarpeta(carpetaTemporal)
            Catch ex As Exception
            End Try
            Return True
        Catch ex As Exception
            RegistrarArchivoLog($"Error actualizando la carpeta [{carpeta}]: {ex.Message}")
            MostrarNotificacion("Aviso Importante", $"Se han encontrado problemas al actualizar la carpeta '{carpeta}'.", ToolTipIcon.Warning)
            Try
                ' On any failure the source archive given on the command line is deleted; errors
                ' from that delete are ignored.
                File.Delete(archivo)
            Catch ex2 As Exception
            End Try
            Return False
        End Try
    End Function

#End Region

#Region "WebApi"

    ''' <summary>
    ''' Buscar las versiones más recientes a través de la WebApi
    ''' </summary>
    Private Sub BuscarVersionesNuevas()
        Try
            ' SyncTaskRun waits on the async web API query from this synchronous code path.
            Dim updateAppSQL = UpdateTPV.Helper.SyncTaskRun(Of DataTable)(
                    Async Function()
                        Dim query As String =
                            "SELECT Version, VersionScript FROM CFG_Version " &
                            "WHERE Interno='TPV'"
                        Return Await HelperWebApi.GetQueryAsync(WebApiUri, WebApiToken, query)
                    End Function)
            ' Only the first row is used; a Nothing table or no rows throw, which aborts every
            ' update step in BuscarActualizaciones.
            If updateAppSQL IsNot Nothing AndAlso updateAppSQL.Rows.Count > 0 Then
                VersionNuevaTPV = updateAppSQL.Rows(0)("Version").ToString()
                ' Integer.Parse throws on a non-numeric VersionScript, with the same effect as an
                ' empty result.
                VersionNuevaBD = Integer.Parse(updateAppSQL.Rows(0)("VersionScript").ToString())
            Else
                Throw New Exception("No se ha encontrado información de versiones a través de la webapi.")
            End If
        Catch ex As Exception
            RegistrarArchivoLog($"Buscando versiones: {ex.Message}")
            Throw ex
        End Try
    End Sub

#End Region

End Class
