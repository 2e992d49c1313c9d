' Turns header text containing encoded words of the form =?charset?Q?text?= or =?charset?B?text?=
' into plain strings. DecodeHeader splits the header into text tokens and single-whitespace tokens
' with SplitHeader. It decodes each encoded token through the quoted-printable or base64 byte
' decoder, converts the bytes with the charset named inside the word, and joins the tokens back
' together. The byte-level decoders can also be used on their own with a caller-supplied Encoding.
Imports System.Text

Public Class MimeHelper

    ''' <summary>
    ''' Decode base64 or quoted-printable text
    ''' </summary>
    ''' <param name="header">Input text like subject or attachment's name</param>
    ''' <param name="charset">Charset</param>
    ''' <returns>Return decoded text</returns>
    ''' <remarks></remarks>
    Friend Shared Function DecodeHeader(header As String, charset As String) As String

        ' This also catches the empty string, because VB's = treats Nothing and an empty string as
        ' equal, so empty input comes back as Nothing.
        If header = Nothing Then Return Nothing

        ' The quick exits return the header unchanged when either marker is missing or when the
        ' first ?= comes before the first =?. For example, a?= =?x?Q?y?= is returned as is.
        Dim posStart As Integer = header.IndexOf("=?")

        If posStart = -1 Then Return header

        ' find endding position
        Dim posEnd As Integer = header.IndexOf("?=")

        If posEnd = -1 Then
            Return header
        End If

        If posEnd < posStart Then Return header

        ' Each space- or tab-separated piece is decoded on its own. Whitespace between two
        ' encoded words is dropped at the end of the loop; other whitespace between pieces is kept.
        Dim headers As String() = SplitHeader(header)

        Dim result As String = ""
        Dim spaces As String = ""
        Dim lastEncoded As Boolean = False

        Dim pos1 As Integer = -1
        Dim pos2 As Integer = -1

        Dim i As Integer = 0
        While i < headers.Length
            Dim isEncoded As Boolean = False

            ' skip quote mark
            headers(i) = headers(i).Trim(New Char() {""""c})

            ' Quotes have just been stripped from both ends of every token, encoded or not, so a
            ' quoted display name loses them. A token counts as encoded only if it contains both
            ' =? and ?=.
            If headers(i).IndexOf("=?") > -1 AndAlso headers(i).IndexOf("?=") > -1 Then

                ' Assumes the token starts with =?: the charset is read from index 2 up to the
                ' next ?, and the single letter after that selects Q or B. For =?utf-8?Q?a_b?=
                ' this gives pos1 7 and pos2 9, charset utf-8 and type Q.
                pos1 = headers(i).IndexOf("?", 2)
                pos2 = headers(i).IndexOf("?", pos1 + 1)

                If pos2 <> -1 Then
                    charset = headers(i).Substring(2, pos1 - 2) ' charset
                    Dim encodingType As String = headers(i).Substring(pos1 + 1, 1) ' encoding

                    ' The payload runs from just after pos2 up to the last ?= in the token. In the
                    ' example above that is index 10 up to 13, the text a_b.
                    pos1 = headers(i).LastIndexOf("?=")

                    Dim stringEncode As String = ""

                    If pos1 > -1 Then
                        stringEncode = headers(i).Substring(pos2 + 1, pos1 - pos2 - 1)
                    Else
                        stringEncode = headers(i).Substring(pos2 + 1, headers(i).Length - pos2 - 3)
                    End If

                    If encodingType = "Q" OrElse encodingType = "q" Then
                        Dim enc1 As Encoding = Nothing

                        Try
                            ' If the charset lookup throws, the word is read as UTF-8.
                            enc1 = EncodingUtils.GetEncoding(charset)
                        Catch
                            enc1 = Encoding.UTF8
                        End Try

                        ' In this form an underscore stands for a space, so a_b becomes a b, and a
                        ' literal underscore has to arrive hex-escaped.
                        stringEncode = stringEncode.Replace("_", " ")
                        Dim strDecoded As String = DecodeQuotedPrintable(stringEncode, enc1)

                        ' Any text after the closing ?= in the same token, such as a comma, is
                        ' appended undecoded.
                        If pos1 > -1 AndAlso headers(i).Length > pos1 + 2 Then
                            strDecoded += headers(i).Substring(pos1 + 2)
                        End If

                        headers(i) = strDecoded
                        isEncoded = True

                    ElseIf encodingType = "B" OrElse encodingType = "b" Then
                        Dim enc2 As Encoding = Nothing

                        Try
                            enc2 = EncodingUtils.GetEncoding(charset)
                        Catch
                            enc2 = Encoding.UTF8
                        End Try

                        Dim strDecoded As String = DecodeBase64(stringEncode, enc2)

                        If pos1 > -1 AndAlso headers(i).Length > pos1 + 2 Then
                            strDecoded += headers(i).Substring(pos1 + 2)
                        End If

                        headers(i) = strDecoded
                        isEncoded = True
                    End If
                End If
            End If

            ' A token whose encoding letter is neither Q nor B is kept unchanged and counts as
            ' plain text. Blank tokens are held in spaces, and leading ones are dropped because
            ' result is still empty.
            If Not isEncoded AndAlso headers(i).Trim().Length = 0 Then

                If result.Length > 0 Then spaces &= headers(i)

            Else

                ' Held whitespace is written before the next kept token, unless it sits between
                ' two encoded words. So =?utf-8?Q?a?= =?utf-8?Q?b?= yields ab, while x
                ' =?utf-8?Q?b?= keeps the space. Trailing whitespace is never written.
                If Not (isEncoded AndAlso lastEncoded) Then result &= spaces
                spaces = ""
                result &= headers(i)
                lastEncoded = isEncoded

            End If

            ' Advances i by one. The result of Math.Max is discarded.
            Math.Max(System.Threading.Interlocked.Increment(i), i - 1)
        End While

        Return result
    End Function

    ''' <summary>
    ''' Splits on spaces and tabs and emits each separator character as its own token between the
    ''' text pieces. a b gives a, space, b, and two spaces in a row give two space tokens with no
    ''' empty string between them.
    ''' </summary>
    Friend Shared Function SplitHeader(header As String) As String()

        Const WHITESPACE As String = " "
        Const TAB_STRING As String = ControlChars.Tab

        Dim start As Integer = header.IndexOf(WHITESPACE)
        Dim tabStart As Integer = header.IndexOf(TAB_STRING)

        If start = -1 AndAlso tabStart = -1 Then
            Return New String() {header}
        End If

        Dim temp As ArrayList = New ArrayList()
        Dim previous As Integer = 0

        Dim isTabCharacter As Boolean = False

        While True

            Dim current As Integer = start

            ' Takes whichever comes first, the next space or the next tab.
            If start = -1 OrElse (tabStart > -1 AndAlso tabStart < start) Then
                current = tabStart
                isTabCharacter = True
            Else
                isTabCharacter = False
            End If

            ' add header
            Dim str As String = header.Substring(previous, current - previous)
            If str.Length > 0 Then
                temp.Add(str)
            End If

            If isTabCharacter Then

                If str <> TAB_STRING Then
                    temp.Add(TAB_STRING)
                End If

            Else
                If str <> WHITESPACE Then
                    temp.Add(WHITESPACE)
                End If
            End If

            ' end while
            If current > header.Length - 2 Then Exit While

            ' get next one
            start = header.IndexOf(WHITESPACE, current + 1)
            ' The scan has already stopped if the separator was the last character, since nothing
            ' can follow it. Otherwise the next space and tab are searched for after it.
            tabStart = header.IndexOf(TAB_STRING, current + 1)

            ' When no separator remains, the rest of the header becomes the final text token.
            If start = -1 AndAlso tabStart = -1 Then
                str = header.Substring(current + 1)

                If str.Length > 0 Then
                    temp.Add(str)
                End If

                Exit While
            End If

            previous = current + 1
        End While

        Dim values As String() = New String(temp.Count - 1) {}
        Dim index As Integer = 0

        While index < temp.Count
            values(index) = DirectCast(temp(index), String)
            Math.Max(System.Threading.Interlocked.Increment(index), index - 1)
        End While

        Return values
    End Function

    ''' <summary>
    ''' Decode quoted-printable text
    ''' </summary>
    ''' <param name="encodedText">Text to decode</param>
    ''' <param name="encoding">Encoding</param>
    ''' <returns></returns>
    ''' <remarks>Refernce: http://www.w3.org/Protocols/rfc2047/rfc2047.html, No.4.2 </remarks>
    Friend Shared Function DecodeQuotedPrintable(encodedText As String, encoding As Encoding) As String
        ' Decodes to bytes, then converts them with the given Encoding.
        Dim b As Byte() = DecodeQuotedPrintable(encodedText)
        Return encoding.GetString(b, 0, b.Length)
    End Function

    ''' <summary>
    ''' Decode quoted-printable text
    ''' </summary>
    ''' <param name="encodedText">Text to decode</param>
    ''' <returns></returns>
    ''' <remarks>Refernce: http://www.w3.org/Protocols/rfc2047/rfc2047.html, No.4.2 </remarks>
    Friend Shared Function DecodeQuotedPrintable(encodedText As String) As Byte()
        ' Replaces the tab and space escapes first and removes soft line breaks (= before CRLF).
        ' The remaining escapes of = followed by two hex digits are then decoded byte by byte.
        ' Empty input gives an empty array.
        Dim decodedData As Byte() = Nothing

        Try
            encodedText = encodedText.Replace("=09", vbTab)
            encodedText = encodedText.Replace("=20", " ")
            ' Soft CRLF - remove it 
            encodedText = encodedText.Replace("=" & vbCrLf, "")

            ' Encoding.ASCII turns characters outside ASCII into ?, so only ASCII input survives
            ' intact.
            Dim asciiData As Byte() = Encoding.ASCII.GetBytes(encodedText)

            ' Each input byte produces at most one output byte, so a buffer one longer than the
            ' input cannot overflow. It is trimmed to inLoc at the end.
            Dim inData As Byte() = New Byte(asciiData.Length) {}
            Dim inLoc As Integer = 0
            Dim lineEndLoc As Integer = 0
            Dim lineLoc As Integer = 0
            Dim lineData As Byte() = Nothing

            Dim i As Integer = 0
            ' Walks forward to each CRLF, or to the last byte, and decodes the slice since the
            ' previous cut. The CR and LF bytes themselves are copied to the output like ordinary
            ' bytes.
            While i < asciiData.Length
                If asciiData(i) = 13 Then
                    If asciiData(i + 1) = 10 Then
                        lineEndLoc = i + 2
                    End If
                ElseIf i < asciiData.Length - 1 Then
                    Math.Max(System.Threading.Interlocked.Increment(i), i - 1)
                    Continue While
                Else
                    lineEndLoc = asciiData.Length
                End If

                ' get one line
                If lineEndLoc > 1 Then
                    lineData = New Byte(lineEndLoc - lineLoc - 1) {}
                    Array.Copy(asciiData, lineLoc, lineData, 0, lineEndLoc - lineLoc)
                    lineLoc = lineEndLoc
                Else
                    ' get all left data
                    lineData = New Byte(asciiData.Length - lineLoc - 1) {}
                    Array.Copy(asciiData, lineLoc, lineData, 0, asciiData.Length - lineLoc)
                    lineLoc = asciiData.Length
                End If

                ' Loop to read this line
                Dim j As Integer = 0

                While j < lineData.Length
                    Select Case lineData(j)
                        Case 61
                            ' An = needs two more bytes in the same slice, and both must be hex
                            ' digits. =41 becomes byte 65 and j skips past the digits, while a
                            ' lone or malformed = is dropped.
                            If j < lineData.Length - 2 Then
                                ' This means we should find 2 bytes, which are hex numbers
                                Dim b1 As Integer = lineData(j + 1)
                                Dim b2 As Integer = lineData(j + 2)
                                If Uri.IsHexDigit(ChrW(b1)) AndAlso Uri.IsHexDigit(ChrW(b2)) Then
                                    Dim encodedByte As Byte = Byte.Parse(Convert.ToString(ChrW(b1)) & Char.ToString(ChrW(b2)), System.Globalization.NumberStyles.HexNumber)
                                    inData(System.Threading.Interlocked.Increment(inLoc) - 1) = encodedByte
                                    j = j + 2
                                End If
                            End If

                        ' Bytes above 126 are discarded.
                        Case Is > 126

                        Case Else
                            inData(System.Threading.Interlocked.Increment(inLoc) - 1) = lineData(j)
                    End Select

                    Math.Max(System.Threading.Interlocked.Increment(j), j - 1)

                End While

                Math.Max(System.Threading.Interlocked.Increment(i), i - 1)
            End While

            decodedData = New Byte(inLoc - 1) {}
            Array.Copy(inData, 0, decodedData, 0, inLoc)

        Catch ex As Exception
            Throw
        End Try
        Return decodedData
    End Function

    ''' <summary>
    ''' Decode base64 text
    ''' </summary>
    ''' <param name="encodedText">Text to decode</param>
    ''' <param name="encoding">Encoding</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function DecodeBase64(encodedText As String, encoding As Encoding) As String
        ' Decodes base64 to bytes, then converts them with the given Encoding.
        Dim b As Byte() = DecodeBase64(encodedText)
        Return encoding.GetString(b, 0, b.Length)
    End Function

    ''' <summary>
    ''' Decode base64 text
    ''' </summary>
    ''' <param name="encodedText">Text to decode</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function DecodeBase64(encodedText As String) As Byte()
        'remove newlines
        encodedText = encodedText.Replace(vbCrLf, String.Empty)
        ' CRLFs and trailing dots are removed before a strict decode is tried. If that fails,
        ' spaces are removed and the text is padded toward a multiple of four before a second try.
        encodedText = encodedText.TrimEnd(New Char() {"."c})

        Dim data As Byte() = New Byte(0) {}

        Try
            data = Convert.FromBase64String(encodedText)
        Catch
            ' if exception happens, convert it again
            encodedText = encodedText.Replace(" ", String.Empty)

            ' Only remainders of 2 or 3 are padded, so abc becomes abc=. A remainder of 1 is left
            ' alone, and the second decode then fails.
            If encodedText.Length Mod 4 = 3 Then
                encodedText &= "="
            ElseIf encodedText.Length Mod 4 = 2 Then
                encodedText &= "=="
            End If

        End Try

        Try
            ' Runs even after a successful first decode and repeats it on the same text. If this
            ' attempt throws, the function returns the earlier result or the one-element array
            ' created before both attempts.
            data = Convert.FromBase64String(encodedText)
        Catch ex As Exception
        End Try

        Return data
    End Function
End Class
