Imports System.IO
Imports System.Text
Module modForEWS

    ''' <summary>
    ''' Creates cWServiceMailbox lazily and returns the result of InitServiceMailbox. Once the
    ''' instance exists, later calls return True without calling InitServiceMailbox again.
    ''' </summary>
    Public Function EWSServiceInitComplete() As Boolean
        Dim mReturn As Boolean = True
        If cWServiceMailbox Is Nothing Then
            mReturn = False
            ' Each EWS setting is stored encrypted and decrypted here; an empty setting stays
            ' empty.
            Dim mEXUrl As String = PassWordEnCrypt(INI_EWSServerUrl)
            Dim mAuth As String = PassWordEnCrypt(INI_EWSuser)
            Dim mPass As String = PassWordEnCrypt(INI_EWSpassword)
            Dim mDomain As String = PassWordEnCrypt(INI_EWSdomain)
            Dim mMail As String = PassWordEnCrypt(INI_EWSMail)

            cWServiceMailbox = New clsServiceMailbox(DebugMode, mEXUrl, INI_EWSUseSSL, mMail, mAuth, mPass, mDomain, INI_FixExchangeVersion)
            If Not cWServiceMailbox Is Nothing Then
                mReturn = cWServiceMailbox.InitServiceMailbox
            End If
        End If
        If Not cWServiceMailbox Is Nothing Then
            If mReturn = True Then
                Return True
            End If
        End If
        Return False
    End Function



    ''' <summary>
    ''' Reads the whole file using Encoding.Default, the system ANSI code page. For names ending in
    ''' ".htm" it normalises break tags and turns German umlauts and ß into HTML entities. Other
    ''' extensions, including ".html", are returned unchanged. A missing file is logged as
    ''' Information and yields an empty string.
    ''' </summary>
    Public Function OpenFile(ByVal sFilenameOpen As String) As String

        If System.IO.File.Exists(sFilenameOpen) Then

            Dim sFilenameRead As String
            Using sFilenameReadIn As New StreamReader(sFilenameOpen, Encoding.Default)
                sFilenameRead = sFilenameReadIn.ReadToEnd()
            End Using
            Dim mSignPre As String = sFilenameRead
            If sFilenameOpen.ToLower.EndsWith(".htm") Then
                If DebugMode Then WriteToEventLog("OPENFILE Replacement for HTM")
                ' Replace is case-sensitive, so "<BR>" and "<br />" become "<br>" while "<Br>" and
                ' "<br/>" stay as they are.
                mSignPre = mSignPre.Replace("<BR>", "<br>")
                mSignPre = mSignPre.Replace("<br />", "<br>")
                mSignPre = mSignPre.Replace("ä", "&auml;")
                mSignPre = mSignPre.Replace("Ä", "&Auml;")
                mSignPre = mSignPre.Replace("ö", "&ouml;")
                mSignPre = mSignPre.Replace("Ö", "&Ouml;")
                mSignPre = mSignPre.Replace("ü", "&uuml;")
                mSignPre = mSignPre.Replace("Ü", "&Uuml;")
                mSignPre = mSignPre.Replace("ß", "&szlig;")
            ElseIf sFilenameOpen.ToLower.EndsWith(".txt") Then
                If DebugMode Then WriteToEventLog("OPENFILE No Replacement for RTF/TXT")
            End If
            Return mSignPre
        Else
            Dim retval As String = String.Empty
            WriteToEventLog("Template File " & sFilenameOpen & " not found.")
            Return retval
        End If
    End Function

    ''' <summary>
    ''' Serialises the image in the given format into memory and returns those bytes as Base64.
    ''' </summary>
    Public Function ImageToBase64(ByVal image As System.Drawing.Image, ByVal format As System.Drawing.Imaging.ImageFormat) As String
        Using ms As New System.IO.MemoryStream()
            image.Save(ms, format)
            Dim imageBytes As Byte() = ms.ToArray()
            Return Convert.ToBase64String(imageBytes)
        End Using
    End Function

    Public Function Base64ToImage(ByVal base64String As String) As System.Drawing.Image
        Dim imageBytes As Byte() = Convert.FromBase64String(base64String)
        ' The stream is not disposed, because Image.FromStream needs it to stay open for the
        ' lifetime of the returned image.
        Dim ms As New System.IO.MemoryStream(imageBytes, 0, imageBytes.Length)
        ms.Write(imageBytes, 0, imageBytes.Length)
        Return Image.FromStream(ms, True)
    End Function

    ''' <summary>
    ''' Decrypts a Base64 value laid out as a 16-byte IV followed by AES ciphertext, the layout
    ''' PassWordCrypt produces. The key is the 16-byte MD5 hash of a fixed passphrase, and
    ''' INI_Version below 6 selects the older passphrase. On any failure it logs an error and
    ''' retries with PassWordEnCryptOld.
    ''' </summary>
    Public Function PassWordEnCrypt(ByVal PassCrypted As String) As String
        If PassCrypted = String.Empty Then
            Return String.Empty
        End If
        Try

            Dim aes As New System.Security.Cryptography.RijndaelManaged()
            Dim saltSize As Integer = 16
            Dim hash As Byte()
            Dim newClearData As Byte()
            Dim DecrypToReturn As Integer
            Dim Str As Byte()
            Dim IV As Byte()
            Dim st As System.IO.MemoryStream
            Dim hashMd5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
            If INI_Version < 6 Then
                hash = hashMd5.ComputeHash(System.Text.Encoding.UTF8.GetBytes("<LEGACY_ENCRYPTION_KEY>"))
            Else
                hash = hashMd5.ComputeHash(System.Text.Encoding.UTF8.GetBytes("<ENCRYPTION_KEY>"))
            End If

            hashMd5.Clear()

            Str = Convert.FromBase64String(PassCrypted)
            st = New System.IO.MemoryStream(Str)
            IV = New Byte(0 To 15) {}
            ' The first 16 bytes are the IV, which leaves the stream positioned at the start of
            ' the ciphertext for the CryptoStream.
            st.Read(IV, 0, saltSize)
            aes.IV = IV
            aes.Key = hash
            Dim cs = New System.Security.Cryptography.CryptoStream(st, aes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Read)
            ' A VB upper bound gives st.Length - 15 bytes. For example, 48 input bytes mean 32
            ' ciphertext bytes and a 33-byte buffer, and DecrypToReturn trims the result to the
            ' bytes actually read.
            newClearData = New Byte(0 To CInt(st.Length - saltSize)) {}
            DecrypToReturn = cs.Read(newClearData, 0, newClearData.Length)

            '----- Return Decrypted BaseString as UTF-8 String -----
            PassWordEnCrypt = System.Text.Encoding.UTF8.GetString(newClearData, 0, DecrypToReturn)
            cs.Close()
            aes.Clear()
        Catch CryEx As Exception
            WriteToEventLog("PassWordEnCrypt - TRY to use Old... " & "  " & "Save GALVENO-Sign Configuration in New Version!" & CryEx.ToString, Application.ProductName, EventLogEntryType.Error, "Application")
            Return PassWordEnCryptOld(PassCrypted)

        End Try
    End Function

    ''' <summary>
    ''' Uses the same layout but always the older passphrase. On failure it logs an error and
    ''' returns an empty string, with no further fallback.
    ''' </summary>
    Public Function PassWordEnCryptOld(ByVal PassCrypted As String) As String
        If PassCrypted = String.Empty Then
            Return String.Empty
        End If
        Try

            Dim aes As New System.Security.Cryptography.RijndaelManaged()
            Dim saltSize As Integer = 16
            Dim hash As Byte()
            Dim newClearData As Byte()
            Dim DecrypToReturn As Integer
            Dim Str As Byte()
            Dim IV As Byte()
            Dim st As System.IO.MemoryStream
            Dim hashMd5 As New System.Security.Cryptography.MD5CryptoServiceProvider()

            hash = hashMd5.ComputeHash(System.Text.Encoding.UTF8.GetBytes("<LEGACY_ENCRYPTION_KEY>"))

            hashMd5.Clear()

            Str = Convert.FromBase64String(PassCrypted)
            st = New System.IO.MemoryStream(Str)
            IV = New Byte(0 To 15) {}
            st.Read(IV, 0, saltSize)
            aes.IV = IV
            aes.Key = hash
            Dim cs = New System.Security.Cryptography.CryptoStream(st, aes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Read)
            newClearData = New Byte(0 To CInt(st.Length - saltSize)) {}
            DecrypToReturn = cs.Read(newClearData, 0, newClearData.Length)

            '----- Return Decrypted BaseString as UTF-8 String -----
            PassWordEnCryptOld = System.Text.Encoding.UTF8.GetString(newClearData, 0, DecrypToReturn)
            cs.Close()
            aes.Clear()
        Catch CryEx As Exception
            PassWordEnCryptOld = String.Empty
            WriteToEventLog("ERROR PassWordEnCryptOLD - Save GALVENO-Sign Configuration in New Version!" & CryEx.ToString, Application.ProductName, EventLogEntryType.Error, "Application")

        End Try
    End Function

    ''' <summary>
    ''' Encrypts with the current passphrase key and a fresh random IV, so equal inputs give
    ''' different outputs. The result is Base64 of the IV followed by the ciphertext; e.g. 5 UTF-8
    ''' bytes pad to one 16-byte block, giving 32 bytes or 44 Base64 characters.
    ''' </summary>
    Public Function PassWordCrypt(ByVal PassEnCrypted As String) As String
        'Rijndael Managed
        Dim EnCrypted As String = ""
        Dim aes As New System.Security.Cryptography.RijndaelManaged()
        'Hash and IV
        Dim hashMd5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim HashString As Byte() = hashMd5.ComputeHash(System.Text.Encoding.UTF8.GetBytes("<ENCRYPTION_KEY>"))
        Dim TheIV As Byte()
        hashMd5.Clear()
        aes.Key = HashString
        aes.GenerateIV()
        TheIV = aes.IV

        Dim st As New System.IO.MemoryStream()
        st.Write(TheIV, 0, TheIV.Length)
        Dim cs = New System.Security.Cryptography.CryptoStream(st, aes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
        Dim resultToEncryted As Byte() = System.Text.Encoding.UTF8.GetBytes(PassEnCrypted)
        cs.Write(resultToEncryted, 0, resultToEncryted.Length)
        ' Writes the final padded block; without it the ciphertext would be cut short. It must
        ' come before st.ToArray.
        cs.FlushFinalBlock()
        Dim newByteEncrypted As Byte() = st.ToArray()
        EnCrypted = Convert.ToBase64String(newByteEncrypted)
        cs.Close()
        aes.Clear()


        Return EnCrypted
    End Function

End Module
