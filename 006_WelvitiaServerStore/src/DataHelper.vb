' Shared helpers for the server data layer. They recognise company databases by a three-letter
' prefix plus a number, normalise table names and bracketed identifiers, log failures, read
' settings from the local-machine registry, and encrypt or decrypt whole files with AES.
' RegisterException first writes to the file log through SaveFileLog and then to the Windows event
' log. SaveFileLog writes only when a registry setting, read through the registry helpers at the
' end of the settings section, turns it on. Log text marks line breaks with a literal backslash-n
' that Unescape turns into real ones. EncryptFile and DecryptFile share one key derivation and one
' file layout, so a file decrypts only with the same key string.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' As a Module, every member is shared and callable without qualification; the Friend members are
''' visible only inside this assembly.
''' </summary>
Public Module DataHelper

    Friend Property ActiveConnections As Integer

    Friend Function IsCompanyDatabase(database As String) As Boolean
        ' The prefix test ignores case, and it is called directly on the argument, so a Nothing
        ' database name throws here instead of returning False.
        Return database.StartsWith("EMP", StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Function ToCompanyId(database As String) As Integer
        If Not IsCompanyDatabase(database) Then Throw New Exception($"Incorrect company database [{database}]")
        Try
            ' Everything after the three-character prefix is parsed, so "EMP0042" gives 42; a
            ' suffix such as "EMPX", or one too large for Integer, fails in Convert and is
            ' rethrown with the same message as the prefix check.
            Return Convert.ToInt32(database.Substring(3))
        Catch ex As Exception
            Throw New Exception($"Incorrect company database [{database}]")
        End Try
    End Function

    Friend Function ToTableName(table As String) As String

        table = table?.Trim
        ' Keeps only the first word, so " Clients c " trims to "Clients c" and then becomes
        ' "Clients"; for Nothing the null-conditional yields no value, which If treats as False.
        If table?.Contains(" ") Then table = table.Substring(0, table.IndexOf(" "))

        ' Nothing, empty or blank input falls back to the fixed name "Table".
        If String.IsNullOrWhiteSpace(table) Then table = "Table"

        Return table

    End Function

    Friend Function Unescape(text As String) As String
        ' VB string literals have no escapes, so "\n" here and in the log messages is a
        ' two-character marker; this is where it becomes a real line break.
        Return text?.Replace("\n", Environment.NewLine)
    End Function

    Friend Function AddBrackets(text As String) As String

        text = text?.Trim
        If String.IsNullOrEmpty(text) Then Return text

        ' Wraps only when the text has neither bracket, so " Name " becomes "[Name]".
        If (Not text.StartsWith("[")) AndAlso (Not text.EndsWith("]")) Then text = $"[{text}]"

        Return text

    End Function

    Friend Function RemoveBrackets(text As String) As String
        Return SubstringWith(text, "[", "]")
    End Function

    Friend Function SubstringWith(text As String, startsWith As String, endsWith As String) As String

        text = text?.Trim
        If String.IsNullOrEmpty(text) Then Return text

        ' Both delimiters must be present, compared ignoring case, before either is cut; "[Name]"
        ' gives "Name", while "[Name" is returned only trimmed.
        If text.StartsWith(startsWith, StringComparison.OrdinalIgnoreCase) AndAlso text.EndsWith(endsWith, StringComparison.OrdinalIgnoreCase) Then
            text = text.Substring(startsWith.Length)
            text = text.Substring(0, text.Length - endsWith.Length)
        End If

        Return text

    End Function

    Public Sub RegisterException(exception As Exception, process As String, sentenceSQL As String, dataBaseName As String)

        Try

            ' The file log gets the process and the stack trace before anything else, so this
            ' entry exists even if the event-log write below fails.
            SaveFileLog(dataBaseName, $"{process}\n{exception.StackTrace}")

            Dim message As New Text.StringBuilder
            message.Append($"DataBase: {dataBaseName}")
            message.Append($"\n\nProcess: {process}")
            message.Append($"\n\nMessage: {exception.Message}")
            If (Not String.IsNullOrEmpty(sentenceSQL)) Then message.Append($"\n\nSQL: {sentenceSQL}")
            message.Append($"\n\nStackTrace: {exception.StackTrace}")
            message.Append($"\n\nEnvironment: {Environment.StackTrace}")

            Using eventLog As New EventLog("Welvitia Software")
                eventLog.Source = "ALQ.Data"
                Dim eventID As Integer
                ' The event ID is the numeric part after the first three characters, with no
                ' prefix check; "EMP12" gives 12, and anything else leaves 0.
                If dataBaseName IsNot Nothing AndAlso dataBaseName.Length > 3 AndAlso IsNumeric(dataBaseName.Substring(3)) Then eventID = Convert.ToInt32(dataBaseName.Substring(3))
                eventLog.WriteEntry(Unescape(message.ToString), EventLogEntryType.Error, eventID)
            End Using

        Catch ex As Exception
            ' Any failure while writing the event entry is itself recorded in the file log and not
            ' rethrown, so callers never get an exception from logging.
            SaveFileLog(dataBaseName, "Grabar suceso: " & ex.Message)
        End Try

    End Sub

    Friend Sub SaveFileLog(dataBaseName As String, message As String, Optional guid As String = Nothing)

        ' The setting is read with a default of "0", so a missing value or subkey keeps logging
        ' off; only a value that parses to 1 turns it on.
        If Convert.ToInt64(ReadWelvitiaValue("LogEngine", "0")) <> 1 Then Return ' Para no hundir el disco duro.

        Try

            Dim pathLogData As String = "c:\tmp.net"
            ' The folder is never created; if it is absent, logging is silently skipped.
            If Not Directory.Exists(pathLogData) Then Return

            ' Opens in append mode, giving one growing file per database name.
            Using file As New Global.System.IO.StreamWriter(Path.Combine(pathLogData, $"Welvitia.Server.{dataBaseName}.log"), True)
                ' Each line is timestamp·guid: message, with the guid part empty when it is not
                ' passed.
                file.WriteLine($"{DateTime.Now.ToString}·{guid}: {Unescape(message)}")
                file.Close()
            End Using

        Catch ex As Exception
            ' No hacemos nada
        End Try

    End Sub

    Private Function RegistryKeyWelvitia() As String
        If Not Environment.Is64BitOperatingSystem Then
            Return "Software\Welvitia"
        Else
            ' On a 64-bit OS, the 32-bit registry view is read through the Wow6432Node path.
            Return "Software\Wow6432Node\Welvitia"
        End If
    End Function

    Private Function ReadWelvitiaValue(name As String, Optional defaultValue As String = "") As String
        Return ReadWelvitiaValue(Global.Microsoft.Win32.Registry.LocalMachine, name, defaultValue)
    End Function

    Private Function ReadWelvitiaValue(registryKey As Microsoft.Win32.RegistryKey, name As String, Optional defaultValue As String = "") As String
        Try
            ' Checking the subkey first avoids the Nothing case in Read, and any other error also
            ' yields the default, so callers always get a string back.
            If Not ExistsSubKey(registryKey, RegistryKeyWelvitia()) Then Return defaultValue
            Return Read(registryKey, RegistryKeyWelvitia(), name, defaultValue)?.ToString
        Catch
            Return defaultValue
        End Try
    End Function

    Private Function Read(registryKey As Microsoft.Win32.RegistryKey, subkey As String, name As String, Optional defaultValue As String = "") As Object
        Try

            ' Needs an existing subkey, otherwise OpenSubKey returns Nothing. ReadWelvitiaValue
            ' checks this with ExistsSubKey first.
            Dim subregistrykey As Microsoft.Win32.RegistryKey = registryKey.OpenSubKey(subkey, False)
            Dim value As Object = subregistrykey.GetValue(name, defaultValue)
            subregistrykey.Close()

            Return value

        Catch ex As Exception
            ' Rethrown to the caller; ReadWelvitiaValue catches it and returns its default.
            Throw ex
        End Try
    End Function

    Private Function ExistsSubKey(registryKey As Microsoft.Win32.RegistryKey, subkey As String) As Boolean
        ' The key is opened read-only just to test that it exists, and Using releases it at once.
        Using value As Microsoft.Win32.RegistryKey = registryKey.OpenSubKey(subkey, False)
            Return value IsNot Nothing
        End Using
    End Function

    Public Sub EncryptFile(inputFile As String, outputFile As String, key As String)
        ' Crea una nueva instancia de la clase Aes e inicializa el vector (IV).
        Using myAes As Aes = Aes.Create()


            Dim b() As Byte = System.Text.Encoding.UTF8.GetBytes(key)
            ' The UTF-8 bytes of the key are cut or zero-extended to the default AES key length,
            ' 32 bytes; a 10-character ASCII key gives 10 bytes plus 22 zeros. DecryptFile repeats
            ' this exactly.
            Array.Resize(Of Byte)(b, myAes.Key.Length)
            myAes.Key = b


            ' A fresh random IV is made on every call, so encrypting the same input twice gives
            ' different files.
            myAes.GenerateIV()
            ' Crea el archivo a partir del FileStream.
            Using fsCrypt As New FileStream(outputFile, FileMode.Create)

                ' Almacena al principio del archivo el vector de inicio (IV).
                ' Está se empleará para la desencriptación.
                fsCrypt.Write(myAes.IV, 0, myAes.IV.Length)

                ' Establece la creación del CryptoStream usando el método CreateEncryptor de la clase Aes
                ' cuyo objetivo es convertir otro Stream en un stream cifrado.
                Using csEncrypt = New CryptoStream(fsCrypt,
                                    myAes.CreateEncryptor(),
                                    CryptoStreamMode.Write)


                    ' Abrir el archivo que desea cifrar.
                    Using fsIn = New FileStream(inputFile, FileMode.Open)

                        ' Encriptar
                        Dim buffer(1024 * 1024 - 1) As Byte
                        Dim read As Integer

                        ' Copies the input in 1 MiB chunks until Read returns 0; the last padded
                        ' block is written when the CryptoStream is disposed, before the outer
                        ' FileStream closes, so the nesting order of the Using blocks matters.
                        Do
                            read = fsIn.Read(buffer, 0, buffer.Length)
                            If read > 0 Then
                                csEncrypt.Write(buffer, 0, read)
                            End If
                        Loop While (read > 0)

                    End Using
                End Using
            End Using
        End Using
    End Sub

    Public Sub DecryptFile(inputFile As String, outputFile As String, key As String)
        ' Abre el archivo que se desea desencriptar.
        Using fsInput As New FileStream(inputFile, FileMode.Open)

            ' Crea una nueva instancia de la clase Aes.
            Using myAes As Aes = Aes.Create()

                Dim b() As Byte = System.Text.Encoding.UTF8.GetBytes(key)
                ' This must match the derivation in EncryptFile, or the blocks will not decrypt.
                Array.Resize(Of Byte)(b, myAes.Key.Length)
                myAes.Key = b

                ' Lee del archivo origen el vector de inicio (IV) 
                ' y lo emplea para decifrarlo.
                Dim iv(0 To myAes.IV.Length - 1) As Byte
                ' The first IV-length bytes (16 for AES) are the IV written by EncryptFile, which
                ' leaves the stream at the start of the ciphertext for the CryptoStream.
                fsInput.Read(iv, 0, iv.Length)
                myAes.IV = iv

                ' Establece la creación del CryptoStream usando el método CreateDecryptor de la clase Aes.
                Using cryptoStream = New CryptoStream(fsInput,
                                        myAes.CreateDecryptor(),
                                        CryptoStreamMode.Read)

                    ' Crear el archivo de texto plano desencriptado.
                    Using fsOutput As FileStream = New FileStream(outputFile, FileMode.Create)

                        Dim buffer(1024 * 1024 - 1) As Byte
                        Dim readCrypted As Integer

                        Do
                            ' The CryptoStream reads and decrypts from the current position, and
                            ' the padding is removed when the last block is reached.
                            readCrypted = cryptoStream.Read(buffer, 0, buffer.Length)
                            If readCrypted > 0 Then
                                fsOutput.Write(buffer, 0, readCrypted)
                            End If
                        Loop While (readCrypted > 0)

                    End Using
                End Using
            End Using
        End Using

    End Sub

End Module
