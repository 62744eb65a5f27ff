' Finds SQL Server instances, stores connection settings and runs SQL text against a server. Local
' instance names come from the installed-instances registry value, and LocalDB names come from the
' output of SqlLocalDB "info", each prefixed with "(local)" or "(localdb)". The server, user and
' encrypted password are saved under the application's registry key. The parameterless
' ConnectionString reads them back, and the Execute overloads that take only SQL build on it, so
' SetRegistryParameters has to run first. Each execute method opens its own connection for one
' command and disposes it afterwards.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32

Public Class HelperSql

#Region " Constants "

    ''' <summary>
    ''' Prefix for instance names from the registry. The default instance MSSQLSERVER becomes
    ''' "(local)\", with a trailing backslash and no name.
    ''' </summary>
    Public Const INSTANCE_LOCAL As String = "(local)"
    ''' <summary>
    ''' Prefix for each LocalDB instance name printed by SqlLocalDB "info".
    ''' </summary>
    Public Const INSTANCE_LOCALDB As String = "(localdb)"

#End Region

#Region " Constants "

    '''<summary>Cadena de encriptación que se usa a la hora de guardar la contraseña en el registro</summary>
    Public Const KEY_CRYPTO As String = "sql<-TPV->"

    '''<summary>Propiedad servidor de base de datos en el resigstro</summary>
    Public Const KEY_SERVER As String = "SqlServer"

    '''<summary>Propiedad usuario de base de datos en el resigstro</summary>
    Public Const KEY_USER As String = "SqlUser"

    '''<summary>Propiedad password de base de datos en el resigstro</summary>
    Public Const KEY_PASSWORD As String = "SqlKey"

    '''<summary>Propiedad catalogo de base de datos en el resigstro</summary>
    Public Const KEY_DATABASE As String = "SqlDatabase"

#End Region

#Region " Collection instances "

    ''' <summary>
    ''' Returns an empty list if the key or the InstalledInstances value is missing. The failed
    ''' lookup raises an exception, which the empty Catch swallows.
    ''' </summary>
    Public Shared Function GetInstancesLocal() As List(Of String)
        Dim result As New List(Of String)
        Try
            Using registryBase As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server")
                Dim ls As List(Of String) = TryCast(registryBase.GetValue("InstalledInstances"), String())?.ToList()
                For Each i As String In ls
                    If (i.Equals("MSSQLSERVER", StringComparison.OrdinalIgnoreCase)) Then
                        result.Add($"{INSTANCE_LOCAL}\")
                    Else
                        result.Add($"{INSTANCE_LOCAL}\{i}")
                    End If
                Next
            End Using
        Catch ex As Exception
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Tries "sqllocaldb" from the PATH first, then each SqlLocalDB.exe found under Program Files.
    ''' It stops at the first executable that lists at least one instance, so instances are never
    ''' merged from two versions.
    ''' </summary>
    Public Shared Function GetInstancesLocalDB() As List(Of String)
        Dim result As New List(Of String)
        Try
            Dim lstSqlLocalDBPath As New List(Of String)
            lstSqlLocalDBPath.Add("sqllocaldb")
            lstSqlLocalDBPath.AddRange(SearchSqlLocalDBInFolders())

            ' An executable that fails to start only triggers the inner Catch, and the loop moves
            ' on to the next candidate path.
            For Each itmSqlLocalDBPath As String In lstSqlLocalDBPath
                Try
                    Using process As New Process()
                        process.StartInfo.UseShellExecute = False
                        process.StartInfo.FileName = itmSqlLocalDBPath
                        process.StartInfo.Arguments = "info"
                        process.StartInfo.RedirectStandardOutput = True
                        process.StartInfo.CreateNoWindow = False
                        process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden

                        process.Start()
                        Dim instance As String = process.StandardOutput.ReadLine()
                        ' Each output line is one instance name, and reading stops at the first
                        ' empty line or end of output. For example, output "MSSQLLocalDB" gives
                        ' "(localdb)\MSSQLLocalDB".
                        While Not String.IsNullOrEmpty(instance)
                            result.Add($"{INSTANCE_LOCALDB}\{instance}")
                            instance = process.StandardOutput.ReadLine()
                        End While
                        ' The process is only waited for after its output has been read to the
                        ' end.
                        process.WaitForExit()
                    End Using
                Catch ex As Exception
                End Try

                If (result.Any()) Then
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns only the paths that exist, in the listed order. It can be empty, which leaves just
    ''' the PATH lookup.
    ''' </summary>
    Private Shared Function SearchSqlLocalDBInFolders() As List(Of String)
        Dim versions As String() = {"140", "150", "160"} ' Versiones 2017, 2019 y 2022

        Dim lstSqlLocalDBPath As New List(Of String)
        For Each version As String In versions
            Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Microsoft SQL Server", version, "Tools\Binn\SqlLocalDB.exe")
            If IO.File.Exists(path) Then
                lstSqlLocalDBPath.Add(path)
            End If
        Next

        Return lstSqlLocalDBPath
    End Function

#End Region

#Region " Sentences "

    Public Shared Function SplitSentences(ByVal sentences As String) As List(Of String)
        ' The capture group makes Regex.Split return each ";" or "GO" as its own element.
        ' ExcludeLine removes those elements, along with blank pieces. The lookahead splits only
        ' where an even number of quotes follows, so a ";" or "GO" inside a string literal stays.
        Dim listSentences As List(Of String) = Regex.Split(sentences, "(;|\bGO\b)(?=(?:[^']*'[^']*')*[^']*\z)", RegexOptions.Multiline Or RegexOptions.IgnoreCase)?.ToList()
        ' The pieces are not trimmed, so the surrounding spaces and line breaks stay. Example: "a;
        ' b GO c" splits into "a", ";", " b ", "GO", " c", and the result is "a", " b ", " c".
        listSentences.RemoveAll(Function(s As String) ExcludeLine(s))

        Return listSentences
    End Function

    ''' <summary>
    ''' Trims only a copy for the test. A piece is dropped when, after turning line breaks into
    ''' spaces, it is blank, a lone ";" or a lone "GO" in any letter case.
    ''' </summary>
    Private Shared Function ExcludeLine(ByVal sentence As String) As Boolean
        sentence = sentence.Replace(Environment.NewLine, " ").Trim()

        If (String.IsNullOrWhiteSpace(sentence)) Then
            Return True
        ElseIf (sentence.Equals(";")) Then
            Return True
        ElseIf (sentence.Equals("GO", StringComparison.OrdinalIgnoreCase)) Then
            Return True
        End If

        Return False
    End Function

#End Region

#Region " Registry "

    ''' <summary>Guarda los datos de conexión a servidor Sql</summary>
    Public Shared Sub SetRegistryParameters(ByVal server As String, ByVal user As String, ByVal password As String)
        ' The key is opened writable under HKLM. The values are written to the key path that
        ' Helper returns.
        Using registryBase As RegistryKey = Registry.LocalMachine.OpenSubKey(Helper.GetRegistryWelvitiaTpvKey(), True)
            Helper.SetRegistryKeyAccessFull(registryBase)

            registryBase.SetValue(HelperSql.KEY_SERVER, Helper.NullToEmpty(server))
            registryBase.SetValue(HelperSql.KEY_USER, Helper.NullToEmpty(user))
            ' The password is stored only in the form returned by Helper.Encrypt with KEY_CRYPTO.
            ' GetRegistryParameters must decrypt it with the same key.
            registryBase.SetValue(HelperSql.KEY_PASSWORD, Helper.NullToEmpty(Helper.Encrypt(HelperSql.KEY_CRYPTO, password)))

            registryBase.Close()
        End Using
    End Sub

    ''' <summary>Obtiene los datos de conexión a servidor Sql</summary>
    Public Shared Function GetRegistryParameters() As (String, String, String)
        ' Item1 is the server, Item2 the user and Item3 the decrypted password. ConnectionString
        ' relies on this order.
        Dim regServer As String = Helper.GetRegistryWelvitiaTpvKeyValue(HelperSql.KEY_SERVER)?.ToString()
        Dim regUser As String = Helper.GetRegistryWelvitiaTpvKeyValue(HelperSql.KEY_USER)?.ToString()
        Dim regPassword As String = Helper.Decrypt(HelperSql.KEY_CRYPTO, Helper.GetRegistryWelvitiaTpvKeyValue(HelperSql.KEY_PASSWORD)?.ToString())

        Return (regServer, regUser, regPassword)
    End Function

#End Region

#Region " Connection String "

    Public Shared Function ConnectionString(Optional ByVal database As String = "master") As String
        Dim regParams As (String, String, String) = GetRegistryParameters()
        ' With no stored server the result is Nothing. Every single-argument execute call then
        ' receives Nothing as its connection string.
        If (String.IsNullOrWhiteSpace(regParams.Item1)) Then
            Return Nothing
        End If

        Return ConnectionString(regParams.Item1, regParams.Item2, regParams.Item3, database)
    End Function

    Public Shared Function ConnectionString(ByVal server As String, ByVal user As String, ByVal password As String, Optional ByVal database As String = "master") As String
        ' A blank user selects Windows authentication and ignores the password. For example,
        ' server "(local)\" with no user gives "Data Source=(local)\;Initial
        ' Catalog=master;Integrated Security=True;".
        If (String.IsNullOrWhiteSpace(user)) Then
            Return $"Data Source={server};Initial Catalog={database};Integrated Security=True;"
        Else
            ' A user or password holding a semicolon, quote or equals sign is quoted.
            Dim text As New Text.StringBuilder($"Data Source={server};Initial Catalog={database};")
            Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(text, "User Id", user)
            Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(text, "Password", password)
            Return text.Append(";").ToString()
        End If
    End Function

#End Region

#Region " Execute Commands "

    ''' <summary>
    ''' Uses the registry settings and the master database. With no declared return type, the row
    ''' count comes back as Object.
    ''' </summary>
    Public Shared Function ExecuteNonQuery(ByVal sql As String)
        Return ExecuteNonQuery(ConnectionString(), sql)
    End Function

    Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal sql As String) As Integer
        Dim affectedRows As Integer
        Using conn As New SqlConnection(connectionString)
            conn.Open()
            Using cmd As New SqlCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = sql
                cmd.Connection = conn

                ' Holds the rows affected by the statement, or -1 for statements that change no
                ' rows.
                affectedRows = cmd.ExecuteNonQuery()
            End Using
            conn.Close()
        End Using

        Return affectedRows
    End Function

    ''' <summary>
    ''' Runs against master using the registry settings. Use the two-argument overload for another
    ''' catalog.
    ''' </summary>
    Public Shared Function ExecuteScalar(ByVal sql As String)
        Return ExecuteScalar(ConnectionString(), sql)
    End Function

    Public Shared Function ExecuteScalar(ByVal connectionString As String, ByVal sql As String)
        Dim result
        Using conn As New SqlConnection(connectionString)
            conn.Open()
            Using cmd As New SqlCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = sql
                cmd.Connection = conn

                ' Holds the first column of the first row, Nothing when there are no rows, and
                ' DBNull when that cell is NULL.
                result = cmd.ExecuteScalar()
            End Using
            conn.Close()
        End Using

        Return result
    End Function

#End Region

#Region " Data Table "

    ''' <summary>
    ''' Has no registry-based overload, so the caller must supply the connection string.
    ''' </summary>
    Public Shared Function GetDataTable(ByVal connectionString As String, ByVal sql As String) As DataTable
        Dim table As New DataTable("Table")
        Using conection As New SqlConnection(connectionString)
            conection.Open()
            Using command As New SqlCommand
                command.CommandType = CommandType.Text
                command.CommandText = sql
                command.Connection = conection

                Using sqlDataAdapter As New SqlDataAdapter(command)
                    ' Adds columns and rows from the query's result set into the table named
                    ' "Table". The explicit Open above means Fill reuses that connection.
                    sqlDataAdapter.Fill(table)
                End Using
            End Using
            conection.Close()
        End Using

        Return table
    End Function

#End Region

End Class
