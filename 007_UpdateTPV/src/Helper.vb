Imports Microsoft.Win32
Imports System.Data
Imports System.Security.AccessControl
Imports System.Windows.Forms
Imports System.IO
Imports System.Security.Principal
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

''' <summary>
''' Shared helpers for text escaping, registry access under HKEY_LOCAL_MACHINE, string encryption,
''' blocking on async work and event-log source setup; no state is kept between calls.
''' </summary>
Public Class Helper

#Region "Public functions"

    ''' <summary>
    ''' Returns String.Empty only for Nothing; any other value, including an empty or whitespace
    ''' string, comes back unchanged.
    ''' </summary>
    Public Shared Function NullToEmpty(text As String) As String
        If text Is Nothing Then
            Return String.Empty
        Else
            Return text
        End If
    End Function

    ''' <summary>
    ''' VB string literals do not process escapes, so "\n" here is the two characters backslash and
    ''' n; for example "a\nb" becomes "a", Environment.NewLine, "b". Passing Nothing throws, because
    ''' Replace is called on the instance.
    ''' </summary>
    Public Shared Function UnEscapeNewLine(text As String) As String
        Return text.Replace("\n", Environment.NewLine)
    End Function

    ''' <summary>
    ''' Does the reverse of UnEscapeNewLine, but it matches only the whole Environment.NewLine
    ''' sequence, so on Windows a lone line feed without a carriage return is left as it is.
    ''' </summary>
    Public Shared Function EscapeNewLine(text As String) As String
        Return text.Replace(Environment.NewLine, "\n")
    End Function

#Region "Register functions"

    Public Shared Function GetRegistryWelvitiaKey() As String
        ' IntPtr.Size is 4 in a 32-bit process and 8 in a 64-bit one; the 64-bit branch goes
        ' through Wow6432Node so that both bitnesses read and write the same 32-bit registry view.
        If IntPtr.Size <> 8 Then
            Return "Software\Welvitia"
        Else
            Return "Software\Wow6432Node\Welvitia"
        End If
    End Function

    Public Shared Function GetRegistryWelvitiaTpvKey() As String
        ' Adds the TPV subkey under whichever base path GetRegistryWelvitiaKey picked, so it
        ' follows the same 32/64-bit rule.
        Return String.Format("{0}\TPV 5", GetRegistryWelvitiaKey)
    End Function

    Public Shared Function GetRegistryWelvitiaKeyValue(name As String) As Object
        Return GetRegistryKeyValue(GetRegistryWelvitiaKey, name)
    End Function
    Public Shared Function GetRegistryWelvitiaTpvKeyValue(name As String) As Object
        Return GetRegistryKeyValue(GetRegistryWelvitiaTpvKey, name)
    End Function

    ''' <summary>
    ''' Opens the key writable under HKEY_LOCAL_MACHINE and, when it is missing and create is True,
    ''' creates it; with create False, a missing key returns Nothing. The caller owns the returned
    ''' key and must dispose it.
    ''' </summary>
    Public Shared Function GetRegistryKey(key As String, Optional create As Boolean = True) As RegistryKey
        Dim regKey As RegistryKey
        regKey = Registry.LocalMachine.OpenSubKey(key, True)
        If regKey Is Nothing And create Then
            regKey = Registry.LocalMachine.CreateSubKey(key)
        End If
        Return regKey
    End Function

    ''' <summary>
    ''' Opens the key by path with write access and disposes it once the rule has been applied.
    ''' </summary>
    Public Shared Sub SetRegistryKeyAccessFull(name As String)
        Using theKey As RegistryKey = Registry.LocalMachine.OpenSubKey(name, True)
            SetRegistryKeyAccessFull(theKey)
        End Using
    End Sub

    Public Shared Sub SetRegistryKeyAccessFull(key As RegistryKey)
        ' Agregamos el acceso total a todos los usuarios
        Try
            ' WorldSid is the Everyone group; translating it to an NTAccount gives the rule the
            ' account name Windows uses locally.
            Dim everyone = New SecurityIdentifier(WellKnownSidType.WorldSid, Nothing) _
                            .Translate(GetType(NTAccount))
            Dim rs As RegistrySecurity = key.GetAccessControl()
            ' The new rule is merged with the existing ones, and ContainerInherit makes it flow
            ' down to subkeys.
            rs.AddAccessRule(New RegistryAccessRule(everyone, RegistryRights.FullControl, InheritanceFlags.ContainerInherit, PropagationFlags.None, AccessControlType.Allow))
            key.SetAccessControl(rs)
        Catch ex As Exception
            ' Por si no tuviéramos permisos de administrador
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the key does not exist (the null key throws inside the Try), when the
    ''' value is absent, or on any other error. Otherwise it returns the raw registry object, such
    ''' as a String or an Integer for a DWORD.
    ''' </summary>
    Public Shared Function GetRegistryKeyValue(key As String, name As String) As Object
        Try
            Using theKey As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, False)
                Dim theValue As Object = theKey.GetValue(name, Nothing)
                theKey.Close()
                Return theValue
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "Cypher functions"

    ''' <summary>
    ''' The key string is hashed with MD5 into 16 bytes, which serve as a two-key TripleDES key, and
    ''' the cipher bytes come back as Base64. Decrypt must be given the same key string. A 5-byte
    ''' text pads to one 8-byte block, giving 12 Base64 characters; an 8-byte text pads to 16 bytes,
    ''' giving 24. Nothing or empty text returns Nothing.
    ''' </summary>
    Public Shared Function Encrypt(key As String, text As String) As String
        If String.IsNullOrEmpty(text) Then Return Nothing

        Dim bytesText As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
        Dim bytesKey As Byte() = Nothing
        ' Hash the key 
        Using hashMD5 As New MD5CryptoServiceProvider()
            bytesKey = hashMD5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(key))
            hashMD5.Clear()
        End Using

        Using tripleDES As New TripleDESCryptoServiceProvider()
            ' Set the secret key for the tripleDES algorithm 
            tripleDES.Key = bytesKey
            ' Mode of operation. There are other 4 modes. 
            ' We choose ECB(Electronic code Book) 
            tripleDES.Mode = CipherMode.ECB
            ' Padding mode(if any extra byte added) 
            tripleDES.Padding = PaddingMode.PKCS7

            Using cTransform As ICryptoTransform = tripleDES.CreateEncryptor()
                ' Transform the specified region of bytesText array 
                bytesKey = cTransform.TransformFinalBlock(bytesText, 0, bytesText.Length)
            End Using

            tripleDES.Clear()
        End Using
        ' Convert the encrypted byte array to string 
        Return Convert.ToBase64String(bytesKey, 0, bytesKey.Length)
    End Function

    ''' <summary>
    ''' Mirrors Encrypt: it decodes the Base64, derives the same MD5 key and strips the PKCS7
    ''' padding. Text that is not valid Base64 throws FormatException, and a different key usually
    ''' fails the padding check with a CryptographicException.
    ''' </summary>
    Public Shared Function Decrypt(key As String, text As String) As String
        If String.IsNullOrEmpty(text) Then Return Nothing

        Dim bytesText As Byte() = Convert.FromBase64String(text)
        Dim bytesKey As Byte() = Nothing
        ' Hash the key 
        Using hashMD5 As New MD5CryptoServiceProvider()
            bytesKey = hashMD5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(key))
            hashMD5.Clear()
        End Using

        Using tripleDES As New TripleDESCryptoServiceProvider()
            ' Set the secret key for the tripleDES algorithm 
            tripleDES.Key = bytesKey
            ' Mode of operation. There are other 4 modes. 
            ' We choose ECB(Electronic code Book) 
            tripleDES.Mode = CipherMode.ECB
            ' Padding mode(if any extra byte added) 
            tripleDES.Padding = PaddingMode.PKCS7
            Using cTransform As ICryptoTransform = tripleDES.CreateDecryptor()
                Dim resultArray As Byte() = cTransform.TransformFinalBlock(bytesText, 0, bytesText.Length)

                bytesKey = resultArray
            End Using

            tripleDES.Clear()
        End Using

        Return Encoding.UTF8.GetString(bytesKey)
    End Function

#End Region

#Region "Task functions"

    ''' <summary>
    ''' Starts func on TaskScheduler.Current (the thread pool when no task scheduler is active) and
    ''' Unwrap turns the Task(Of Task(Of TResult)) into the inner task. GetAwaiter().GetResult()
    ''' blocks the caller until that task ends and throws its first exception directly, not wrapped
    ''' in an AggregateException.
    ''' </summary>
    Public Shared Function SyncTaskRun(Of TResult)(func As Func(Of Task(Of TResult))) As TResult
        Try
            Return Task.Factory.StartNew(func, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Current).Unwrap().GetAwaiter().GetResult()
        Catch ae As AggregateException
            Throw ae.Flatten().InnerException
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same blocking pattern as the generic overload, for async work that returns no value.
    ''' </summary>
    Public Shared Sub SyncTaskRun(func As Func(Of Task))
        Try
            Task.Factory.StartNew(func, CancellationToken.None, TaskCreationOptions.None, TaskScheduler.Current).Unwrap().GetAwaiter().GetResult()
        Catch ae As AggregateException
            Throw ae.Flatten().InnerException
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#Region "EventLog functions"

    ''' <summary>
    ''' Registers the source in a log of the same name only if it is not registered yet, so calling
    ''' it again does nothing; creating the source needs administrative rights.
    ''' </summary>
    Public Shared Sub CheckSourceInEventLog()
        ' Para manejar los EventLog con Source 'Welvitia TPV'
        If Not EventLog.SourceExists("Welvitia TPV") Then
            EventLog.CreateEventSource("Welvitia TPV", "Welvitia TPV")
        End If
    End Sub

#End Region

#End Region

End Class
