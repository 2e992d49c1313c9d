' Stand-in for Microsoft.Exchange.Data.TextConverters: HTML to text over MimeKit's HTML tokenizer, and a small RTF to text reader.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports MimeKit.Text

Namespace Microsoft.Exchange.Data.TextConverters

    Public Enum TextExtractionMode
        NormalConversion
        ExtractText
    End Enum

    Public MustInherit Class TextConverter
        Friend MustOverride Function ToText(input As String) As String

        Protected MustOverride ReadOnly Property InputEncoding As Encoding

        Public Sub Convert(sourceReader As TextReader, destinationWriter As TextWriter)
            destinationWriter.Write(ToText(sourceReader.ReadToEnd()))
            destinationWriter.Flush()
        End Sub

        ' The destination is left open; the text is written as UTF-8 without a byte order mark.
        Public Sub Convert(sourceStream As Stream, destinationStream As Stream)
            Dim text = ToText(New StreamReader(sourceStream, InputEncoding).ReadToEnd())
            Dim bytes = New UTF8Encoding(False).GetBytes(text)
            destinationStream.Write(bytes, 0, bytes.Length)
            destinationStream.Flush()
        End Sub

        ' Ends lines with CRLF, trims trailing blanks and keeps at most one empty line between paragraphs.
        Protected Shared Function Tidy(text As String) As String
            text = Regex.Replace(text, "[ \t]+(?=\r?\n)|(?<=\n)[ ]+", "")
            text = Regex.Replace(text, "\r?\n", vbCrLf)
            Return Regex.Replace(text, "(\r\n){3,}", vbCrLf & vbCrLf).Trim(ControlChars.Cr, ControlChars.Lf)
        End Function
    End Class

    Public Class HtmlToText
        Inherits TextConverter

        Private Shared ReadOnly Hidden As New HashSet(Of String)({"script", "style", "title", "head"})
        Private Shared ReadOnly Blocks As New HashSet(Of String)({"p", "div", "tr", "li", "ul", "ol", "table", "h1", "h2", "h3", "h4", "h5", "h6", "blockquote", "pre", "hr", "dl", "dt", "dd", "address", "center", "form"})

        ''' <summary>
        ''' The mode is ignored in this stub, so ExtractText gives the same output as
        ''' NormalConversion; the real converter acts on the mode it is given.
        ''' </summary>
        Public Sub New(Optional mode As TextExtractionMode = TextExtractionMode.NormalConversion)
        End Sub

        ''' <summary>
        ''' This stub always reads HTML input as UTF-8; in the real HtmlToText the input encoding is
        ''' a property the caller can set.
        ''' </summary>
        Protected Overrides ReadOnly Property InputEncoding As Encoding
            Get
                Return Encoding.UTF8
            End Get
        End Property

        Friend Overrides Function ToText(input As String) As String
            Dim text As New StringBuilder()
            Dim hiddenTag As String = Nothing
            Dim tokenizer As New HtmlTokenizer(New StringReader(input)) With {.DecodeCharacterReferences = True}
            Dim token As HtmlToken = Nothing
            While tokenizer.ReadNextToken(token)
                If token.Kind = HtmlTokenKind.Tag Then
                    Dim tag = DirectCast(token, HtmlTagToken)
                    Dim name = tag.Name.ToLowerInvariant()
                    If hiddenTag IsNot Nothing Then
                        If tag.IsEndTag AndAlso name = hiddenTag Then hiddenTag = Nothing
                    ElseIf Hidden.Contains(name) AndAlso Not tag.IsEndTag AndAlso Not tag.IsEmptyElement Then
                        hiddenTag = name
                    ElseIf name = "br" Then
                        text.Append(vbLf)
                    ElseIf Blocks.Contains(name) Then
                        If text.Length > 0 AndAlso text(text.Length - 1) <> ControlChars.Lf Then text.Append(vbLf)
                    ElseIf (name = "td" OrElse name = "th") AndAlso Not tag.IsEndTag AndAlso text.Length > 0 AndAlso text(text.Length - 1) <> ControlChars.Lf Then
                        text.Append(vbTab)
                    End If
                ElseIf hiddenTag Is Nothing AndAlso (token.Kind = HtmlTokenKind.Data OrElse token.Kind = HtmlTokenKind.CData) Then
                    Dim data = Regex.Replace(DirectCast(token, HtmlDataToken).Data, "\s+", " ")
                    If text.Length = 0 OrElse text(text.Length - 1) = ControlChars.Lf OrElse text(text.Length - 1) = " "c Then data = data.TrimStart()
                    text.Append(data.Replace(ChrW(160), " "c))
                End If
            End While
            Return Tidy(text.ToString())
        End Function
    End Class

    ' Reads the text of an RTF document: groups marked \* and the tables and pictures are skipped; \par, \tab, \'hh and \u are honoured.
    Public Class RtfToText
        Inherits TextConverter

        Private Shared ReadOnly Skipped As New HashSet(Of String)({"fonttbl", "colortbl", "stylesheet", "info", "pict", "object", "header", "footer",
            "headerl", "headerr", "footerl", "footerr", "listtable", "listoverridetable", "rsidtbl", "generator", "themedata", "colorschememapping",
            "latentstyles", "datastore", "xmlnstbl", "filetbl", "revtbl", "fldinst", "mmathPr", "pgdsctbl"})
        Private Shared ReadOnly Tokens As New Regex("\\'([0-9a-fA-F]{2})|\\([a-zA-Z]+)(-?\d+)? ?|\\([^a-zA-Z])|[{}]|[\r\n]+|[^\\{}\r\n]+")

        ''' <summary>
        ''' As with HtmlToText, the mode argument is ignored here, while the real converter takes it
        ''' as its extraction mode.
        ''' </summary>
        Public Sub New(Optional mode As TextExtractionMode = TextExtractionMode.NormalConversion)
        End Sub

        Protected Overrides ReadOnly Property InputEncoding As Encoding
            Get
                Return Encoding.GetEncoding(28591)
            End Get
        End Property

        Friend Overrides Function ToText(input As String) As String
            Dim text As New StringBuilder()
            Dim bytes As New List(Of Byte)
            Dim codepage = Encoding.GetEncoding(28591)
            Dim groups As New Stack(Of Tuple(Of Boolean, Integer))
            Dim skip = False, unicodeSkip = 1, pending = 0
            For Each m As Match In Tokens.Matches(input)
                If m.Groups(1).Success Then
                    If pending > 0 Then
                        pending -= 1
                    ElseIf Not skip Then
                        bytes.Add(System.Convert.ToByte(m.Groups(1).Value, 16))
                    End If
                    Continue For
                End If
                text.Append(codepage.GetString(bytes.ToArray()))
                bytes.Clear()
                Dim run As String = Nothing
                Dim word = m.Groups(2).Value
                Dim param = If(m.Groups(3).Success, Integer.Parse(m.Groups(3).Value), 0)
                Select Case If(m.Groups(2).Success, word, If(m.Groups(4).Success, "\" & m.Groups(4).Value, If(m.Length = 1 AndAlso "{}".Contains(m.Value), m.Value, "#")))
                    Case "par", "line", "row", "\" & vbCr, "\" & vbLf : run = vbLf
                    Case "tab", "cell" : run = vbTab
                    Case "uc" : unicodeSkip = param
                    Case "u" : run = ChrW(If(param < 0, param + 65536, param))
                    Case "ansicpg"
                        Try
                            codepage = Encoding.GetEncoding(param)
                        Catch ex As Exception
                        End Try
                    Case "\*" : skip = True
                    Case "\~" : run = " "
                    Case "\{", "\}", "\\" : run = m.Groups(4).Value
                    Case "{" : groups.Push(Tuple.Create(skip, unicodeSkip))
                    Case "}"
                        If groups.Count > 0 Then
                            skip = groups.Peek().Item1
                            unicodeSkip = groups.Pop().Item2
                        End If
                    Case Else
                        If m.Groups(2).Success Then
                            skip = skip OrElse Skipped.Contains(word)
                        ElseIf Not m.Groups(4).Success AndAlso Not m.Value.StartsWith(vbCr) AndAlso Not m.Value.StartsWith(vbLf) Then
                            Dim dropped = Math.Min(pending, m.Value.Length)
                            run = m.Value.Substring(dropped)
                            pending -= dropped
                        End If
                End Select
                If run IsNot Nothing AndAlso Not skip Then text.Append(run)
                If word = "u" Then pending = unicodeSkip
            Next
            text.Append(codepage.GetString(bytes.ToArray()))
            Return Tidy(text.ToString())
        End Function
    End Class
End Namespace
