Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports GALVENO.MailPolicy.Core.Logging

<ComVisible(False)>
Public Class Functions
    Private Const versionInfoRegExPattern As String = ".*?\s\d\d\.\d\d\.\d{4}\z"

    Private Shared Log As ILogger = LogManager.GetLogger("InternalHelper")

    Public Shared Function GetKnownTypes(Of T)() As IEnumerable(Of Type)
        Dim assignedType = GetType(T)
        Dim types As New List(Of Type)

        'We cannot say exactly which types are needs, so we check all exported types from loaded assemblies
        For Each loadedAssembly In AppDomain.CurrentDomain.GetAssemblies()
            Try
                types.AddRange(loadedAssembly.GetExportedTypes())
            Catch ex As Exception
                'NOP for protect against bad assemblies
            End Try
        Next

        Dim matchingTypes As New List(Of Type)
        For Each t In types
            If assignedType.IsAssignableFrom(t) AndAlso Not t.IsGenericType AndAlso t.IsClass Then
                matchingTypes.Add(t)
            End If
        Next

        Return matchingTypes
    End Function

    Public Shared Function GetUniqueFilename(format As String, ByVal ParamArray args() As Object) As String
        Dim fullName As String = String.Format(format, args)
        Dim dirPath As String = EnsureDirectoryExist(Path.GetDirectoryName(fullName))
        Dim counter As Integer = 0
        Dim name As String = Path.GetFileName(fullName)
        fullName = dirPath & "\" & name
        While File.Exists(fullName)
            counter += 1
            fullName = String.Format("{0}\{1}-{2}{3}", dirPath, Path.GetFileNameWithoutExtension(name), counter, Path.GetExtension(name))
        End While
        Return fullName
    End Function

    Public Shared Function RunHidden(filename As String, arguments As String, output As Action(Of String)) As Integer
        Using p As Process = Process.Start(New ProcessStartInfo(filename, arguments) With {.RedirectStandardOutput = True, .UseShellExecute = False, .WindowStyle = ProcessWindowStyle.Hidden, .CreateNoWindow = True, .ErrorDialog = False})
            Dim stdOut As String = p.StandardOutput.ReadToEnd
            p.WaitForExit()
            If output IsNot Nothing Then
                output.Invoke(stdOut)
            End If
            Return p.ExitCode
        End Using
    End Function

    Public Shared Function EnsureDirectoryExist(format As String, ByVal ParamArray args() As Object) As String
        Dim fullName As String = String.Format(format, args)
        If Not Directory.Exists(fullName) Then
            Directory.CreateDirectory(fullName)
        End If
        Return fullName
    End Function

    Public Shared Function IsGeneratedMessage(messageID As String, mailPolicyHeader As String) As Boolean
        Dim header() As String = mailPolicyHeader.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        If header.Length <> 3 Then
            Return False
        Else
            Return GenerateMailPolicyHeader(messageID, header(1), Environment.MachineName) = mailPolicyHeader
        End If
    End Function

    Public Shared Function GenerateMailPolicyHeader(messageID As String, messageTag As String, serverName As String) As String
        Dim guid As String = GetMd5Hash("MP" & messageID & messageTag & serverName)

        Return String.Format("{0};{1};{2}", guid, messageTag, serverName)
    End Function

    Private Shared Function GenerateMessageID(originalMessageID As String, messageIndex As Integer, timePart As UInt16) As String
        If String.IsNullOrEmpty(originalMessageID) Then
            Return String.Empty
        Else
            Dim cleanedMessageID As String = String.Empty

            For Each c As Char In originalMessageID.ToCharArray
                If Char.IsLetterOrDigit(c) Then
                    cleanedMessageID += c
                End If
            Next

            cleanedMessageID = cleanedMessageID.ToLower(System.Globalization.CultureInfo.InvariantCulture)
            Dim skipIndex As Integer = 0
            For Each c As Char In originalMessageID.ToCharArray
                If Char.IsLetterOrDigit(c) Then Exit For
                skipIndex += 1
            Next

            Dim stringMessageIndex As String = String.Format("{0:X8}", Math.Abs(cleanedMessageID.GetHashCode()))
            Dim stringTimePart As String = messageIndex.ToString("X2")
            Dim stringUshort As String = timePart.ToString("X4")

            Return originalMessageID.Insert(skipIndex, String.Format("MP{0}{1}{2}", stringMessageIndex, stringTimePart, stringUshort))
        End If
    End Function

    Public Shared Function GenerateMessageID(originalMessageID As String, messageIndex As Integer) As String
        'To make UnSubscribe reply we should generate message-id in the same way 
        'so we use timestamp
        Dim time As UInt32 = Convert.ToUInt16(Math.Abs(Date.Now.ToBinary Mod 65535))
        Return GenerateMessageID(originalMessageID, messageIndex, time)
    End Function

    Public Shared Function GenerateMailPolicyKey(originalMessageID As String) As String
        Return GetMd5Hash(originalMessageID & "GALVENO-MP")
    End Function

    Public Shared Function GetMd5Hash(input As String) As String
        Dim hash As Byte() = MD5.Create().ComputeHash(Encoding.Default.GetBytes(input))

        Dim sb As New StringBuilder

        For i As Integer = 0 To hash.Length - 1
            sb.Append(hash(i).ToString("x2"))
        Next

        Return sb.ToString()
    End Function

    Public Shared Function SimpleTextEncrypt(text As String, password As String) As String
        Try
            Using RijndaelAlg As Rijndael = Rijndael.Create()
                RijndaelAlg.BlockSize = 128
                RijndaelAlg.Key = Encoding.ASCII.GetBytes(GetMd5Hash(password))
                Dim pd As Byte() = Encoding.ASCII.GetBytes(GetMd5Hash(password))

                Using inmem As New System.IO.MemoryStream()
                    Do While inmem.Length < RijndaelAlg.IV.Length
                        inmem.Write(pd, 0, pd.Length)
                    Loop

                    Dim iv() As Byte = Array.CreateInstance(GetType(Byte), RijndaelAlg.IV.Length)
                    Array.Copy(inmem.ToArray(), iv, RijndaelAlg.IV.Length)

                    RijndaelAlg.IV = iv
                End Using

                Using ms As New MemoryStream
                    Using cs As New CryptoStream(ms, RijndaelAlg.CreateEncryptor(), CryptoStreamMode.Write)
                        Dim data As Byte() = Encoding.Unicode.GetBytes(text)
                        cs.Write(data, 0, data.Length)
                    End Using
                    Return Convert.ToBase64String(ms.ToArray())
                End Using
            End Using
        Catch ex As Exception
            Log.Error(ex, "")
            Throw
        End Try
    End Function

    Public Shared Function SimpleTextDecrypt(text As String, password As String) As String
        Try
            If text Is Nothing Then
                Log.Debug("STDecrypt-1a")
            Else
                If String.IsNullOrEmpty(text) Then
                    Log.Debug("STDecrypt-1b")
                Else
                    Log.Debug("STDecrypt-1c")
                End If
            End If

            Using RijndaelAlg As Rijndael = Rijndael.Create()
                RijndaelAlg.BlockSize = 128
                RijndaelAlg.Key = Encoding.ASCII.GetBytes(GetMd5Hash(password))
                Dim pd As Byte() = Encoding.ASCII.GetBytes(GetMd5Hash(password))

                Using inmem As New System.IO.MemoryStream()
                    Do While inmem.Length < RijndaelAlg.IV.Length
                        inmem.Write(pd, 0, pd.Length)
                    Loop

                    Dim iv() As Byte = Array.CreateInstance(GetType(Byte), RijndaelAlg.IV.Length)
                    Array.Copy(inmem.ToArray(), iv, RijndaelAlg.IV.Length)

                    RijndaelAlg.IV = iv
                End Using

                Using ms As New MemoryStream
                    Using cs As New CryptoStream(ms, RijndaelAlg.CreateDecryptor(), CryptoStreamMode.Write)
                        Dim data As Byte() = Convert.FromBase64String(text)
                        cs.Write(data, 0, data.Length)
                    End Using
                    Return Encoding.Unicode.GetString(ms.ToArray())
                End Using
            End Using
        Catch ex As Exception
            Log.Error(ex, "")
            Throw
        End Try
    End Function

    Public Shared Function GetVersion(versionInfo As String) As String
        If String.IsNullOrEmpty(versionInfo) Then Return String.Empty

        Dim m As Match = Regex.Match(EncDec.Decrypt(versionInfo, ""), versionInfoRegExPattern)
        If m.Success Then
            Return m.ToString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)(0)
        Else
            Return String.Empty
        End If
    End Function

    Public Shared Function GetVersionInstallDate(versionInfo As String) As DateTime
        If String.IsNullOrEmpty(versionInfo) Then Return DateTime.MinValue

        Dim m As Match = Regex.Match(EncDec.Decrypt(versionInfo, ""), versionInfoRegExPattern)
        If m.Success Then
            Try
                Return Date.ParseExact(m.ToString.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)(1), "dd.MM.yyyy", Nothing)
            Catch ex As Exception
                Return Date.MinValue
            End Try
        Else
            Return Date.MinValue
        End If
    End Function

    Public Shared Function GetEncryptedVersionInfo(version As String, installDate As Date) As String
        Return EncDec.Encrypt(String.Format("{0} {1}", version, installDate.ToString("dd.MM.yyyy")), "")
    End Function

    Public Class EncDec

        ''' <summary>
        ''' Encrypts the ClearData array according to the Key and IV
        ''' </summary>
        ''' <param name="clearData">A Byte array of the data to be encrypted</param>
        ''' <param name="Key">The symetric encryption key to be used</param>
        ''' <param name="IV">The encryption initialization vector</param>
        ''' <returns>A Byte array containing the encrypted data</returns>
        Public Shared Function Encrypt(clearData() As Byte, Key() As Byte, IV() As Byte) As Byte()

            Dim ms As New MemoryStream()
            Dim reader As Rijndael = Rijndael.Create()
            reader.Key = Key
            reader.IV = IV

            Dim cs As New CryptoStream(ms, reader.CreateEncryptor(), CryptoStreamMode.Write)

            cs.Write(clearData, 0, clearData.Length)
            cs.Close()

            Return ms.ToArray()

        End Function

        ''' <summary>
        ''' Encrypts a string using the Rijndael Algorithm using Password to generate
        ''' the Key and the IV
        ''' </summary>
        ''' <param name="clearText">The string to be encrypted</param>
        ''' <param name="Password">The secret password to be used</param>
        ''' <returns>The encrytped string</returns>
        Public Shared Function Encrypt(clearText As String, Password As String) As String

            Dim clearData As Byte() = Encoding.Unicode.GetBytes(clearText)

            Dim pdb As New PasswordDeriveBytes(Password, New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0})

            Dim data As String = Convert.ToBase64String(Encrypt(clearData, pdb.GetBytes(32), pdb.GetBytes(16)))

            Return data

        End Function

        ''' <summary>
        ''' Encrypts the ClearData using the Password
        ''' </summary>
        ''' <param name="clearData">A Byte array of the data to be encrypted</param>
        ''' <param name="Password">The password to be used</param>
        ''' <returns>A Byte array containing the encrypted data</returns>
        Public Shared Function Encrypt(clearData() As Byte, Password As String) As Byte()

            Dim pdb As New PasswordDeriveBytes(Password, New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0})

            Return Encrypt(clearData, pdb.GetBytes(32), pdb.GetBytes(16))

        End Function

        ''' <summary>
        ''' Encrypts a File using the Rijndael Algorithm
        ''' </summary>
        ''' <param name="fileIn">The name of the File to be encrypted</param>
        ''' <param name="fileOut">The name of the output File</param>
        ''' <param name="Password">The password to be used to generate Key and IV</param>
        Public Shared Sub Encrypt(fileIn As String, fileOut As String, Password As String)

            'First we need to turn the input strings into a byte array. 
            Dim reader As New FileStream(fileIn, FileMode.Open, FileAccess.Read)
            Dim writer As New FileStream(fileOut, FileMode.Create, FileAccess.Write)

            'Then, we need to turn the password into Key and IV 
            'We are using salt to make it harder to guess our key.
            '
            Dim pdb As New PasswordDeriveBytes(Password, New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0})

            ' Now get the key/IV and do the encryption using the crypto stream 
            ' to automatically encrypt as it writes to the file.
            Dim alg As Rijndael = Rijndael.Create()

            alg.Key = pdb.GetBytes(32)
            alg.IV = pdb.GetBytes(16)

            Dim cs As New CryptoStream(writer, alg.CreateEncryptor, CryptoStreamMode.Write)

            Dim bufferLen As Integer = 4096
            Dim buffer(bufferLen - 1) As Byte
            Dim bytesRead As Integer

            Do
                bytesRead = reader.Read(buffer, 0, bufferLen)

                'Write the bytes to the File
                cs.Write(buffer, 0, bytesRead)
            Loop While bytesRead <> 0

            'Close the New file and underlying file
            cs.Close()
            reader.Close()

        End Sub

        ''' <summary>
        ''' Decrypts the CipherData using the Key and IV
        ''' </summary>
        ''' <param name="cipherData">A Byte array of the data to be decrypted</param>
        ''' <param name="Key">The symetric key to be used</param>
        ''' <param name="IV">The initialization vector</param>
        ''' <returns>A Byte array containing the decrypted data</returns>
        Public Shared Function Decrypt(cipherData() As Byte, Key() As Byte, IV() As Byte) As Byte()

            Dim ms As New MemoryStream()
            Dim alg As Rijndael = Rijndael.Create()

            alg.Key = Key
            alg.IV = IV

            Dim cs As New CryptoStream(ms, alg.CreateDecryptor(), CryptoStreamMode.Write)

            cs.Write(cipherData, 0, cipherData.Length)
            cs.Close()

            Return ms.ToArray()

        End Function

        ''' <summary>
        ''' Decrypts the cipherText string using the password
        ''' </summary>
        ''' <param name="cipherText">A Base64 encoded string to be decrypted</param>
        ''' <param name="Password">The password to be used for decryption</param>
        ''' <returns>The decrypted string</returns>
        Public Shared Function Decrypt(cipherText As String, Password As String) As String

            Dim cipherData As Byte() = Convert.FromBase64String(cipherText)

            Dim pdb As New PasswordDeriveBytes(Password, New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0})

            Dim decryptedData() As Byte = Decrypt(cipherData, pdb.GetBytes(32), pdb.GetBytes(16))

            Return Encoding.Unicode.GetString(decryptedData)

        End Function

        ''' <summary>
        ''' Decrypts the cipherData using password
        ''' </summary>
        ''' <param name="cipherData">A Byte array of the data to be decrypted</param>
        ''' <param name="Password">The password to be used for decryption</param>
        ''' <returns>A Byte array containing the decrypted data</returns>
        Public Shared Function Decrypt(cipherData() As Byte, Password As String) As Byte()

            Dim pdb As New PasswordDeriveBytes(Password, New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0})

            Return Decrypt(cipherData, pdb.GetBytes(32), pdb.GetBytes(16))

        End Function

        ''' <summary>
        ''' Decrypts a file using Rijndael algorithm
        ''' </summary>
        ''' <param name="fileIn">The name of the file to be decrypted</param>
        ''' <param name="fileOut">The name of the output file</param>
        ''' <param name="Password">The password to be used for decryption</param>
        Public Shared Sub Decrypt(fileIn As String, fileOut As String, Password As String)

            'First we need to turn the input strings into a byte array.
            Dim reader As New FileStream(fileIn, FileMode.Open, FileAccess.Read)
            Dim writer As New FileStream(fileOut, FileMode.Create, FileAccess.Write)

            'Then, we need to turn the password into Key and IV 
            'We are using salt to make it harder to guess our key
            '
            Dim pdb As New PasswordDeriveBytes(Password, New Byte() {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0})

            'Now get the key/IV and do the Decryption using the crypto Stream 
            'to automatically Decrypt as it Writes To the File
            Dim alg As Rijndael = Rijndael.Create()

            alg.Key = pdb.GetBytes(32)
            alg.IV = pdb.GetBytes(16)

            Dim cs As New CryptoStream(writer, alg.CreateDecryptor, CryptoStreamMode.Write)

            Dim bufferLen As Integer = 4096
            Dim buffer(bufferLen - 1) As Byte
            Dim bytesRead As Integer

            Do
                bytesRead = reader.Read(buffer, 0, bufferLen)

                'Write the bytes To the File
                cs.Write(buffer, 0, bytesRead)
            Loop While bytesRead <> 0

            'Close the New file and underlying file
            cs.Close()
            reader.Close()
        End Sub

    End Class
End Class
