Option Explicit On
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Web

Public Class HtmlHelper

    ''' <summary>
    ''' These three fields carry the context that ImgSourceEvaluatorProc reads during a replace;
    ''' they are assigned only inside the SyncLock in ReplaceImageSourcesWithAttachments.
    ''' </summary>
    Private Shared _currentMessage As IMessage
    Private Shared _attachDict As Dictionary(Of String, String)
    Private Shared _basePath As String

    ''' <summary>
    ''' Captures only the URL inside an img tag's quoted src attribute: the lookbehind needs
    ''' "&lt;img", then any characters lazily up to src= and a single or double quote. Because the
    ''' lookarounds are zero-width, Replace swaps just the URL, and Singleline lets the tag span
    ''' line breaks. For example, &lt;img class="x" src="img/a.png"&gt; matches img/a.png.
    ''' </summary>
    Private Shared ReadOnly _htmlImageSrcPattern As New Regex("(?<=<img.*?src\=[\x27\x22])(?<Url>[^\x27\x22]*)(?=[\x27\x22])",
        RegexOptions.Compiled Or RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    Private Sub New()
        ' empty
    End Sub

    Public Shared Function ReplaceImageSources(ByVal html As String, ByVal evaluator As MatchEvaluator) As String
        Return _htmlImageSrcPattern.Replace(html, evaluator)
    End Function

    Public Shared Function GetImageSourceMatches(ByVal html As String) As MatchCollection
        Return _htmlImageSrcPattern.Matches(html)
    End Function

    ''' <summary>
    ''' Group 1 takes the charset value up to a semicolon or quote. For example, &lt;meta
    ''' charset="utf-8"&gt; gives utf-8, and content="text/html; charset=windows-1251" gives
    ''' windows-1251.
    ''' </summary>
    Private Shared ReadOnly _htmlMetaCharset As New Regex("<meta[^>]*charset=[""']?([^;""']*)[^>]*(/)?>",
        RegexOptions.Compiled Or RegexOptions.IgnoreCase)
    ''' <summary>
    ''' Returns Nothing when there is no charset meta tag or when the encoding lookup throws for the
    ''' captured name.
    ''' </summary>
    Public Shared Function GetHtmlCharsetEncoding(html As String) As Encoding
        Dim sourceMatch As Match = _htmlMetaCharset.Match(html)
        If sourceMatch.Success Then
            Try
                Return EncodingUtils.GetEncoding(sourceMatch.Groups(1).Value)
            Catch ex As Exception
            End Try
        End If
        Return Nothing
    End Function
    Public Shared Function ChangeHtmlCharsetEncoding(html As String, newEncoding As String) As String
        Dim sourceMatch As Match = _htmlMetaCharset.Match(html)
        If sourceMatch.Success Then
            ' Splices in only the captured charset characters and leaves the rest of the tag
            ' intact; with the text 'charset="utf-8"', passing windows-1251 yields
            ' 'charset="windows-1251"'.
            Return String.Concat(html.Substring(0, sourceMatch.Groups(1).Index), newEncoding, html.Substring(sourceMatch.Groups(1).Index + sourceMatch.Groups(1).Length))
        Else
            Return html
        End If
    End Function

    Private Shared ReadOnly _replaceImageSourcesWithAttachmentsSyncRoot As New Object()
    ''' <summary>
    ''' The lock serializes calls because the evaluator reads shared fields. A fresh dictionary for
    ''' each call means an image referenced several times in one message becomes a single
    ''' attachment.
    ''' </summary>
    Public Shared Sub ReplaceImageSourcesWithAttachments(ByVal message As IMessage, ByVal basePath As String)
        SyncLock _replaceImageSourcesWithAttachmentsSyncRoot
            Try
                _currentMessage = message
                _attachDict = New Dictionary(Of String, String)
                _basePath = basePath
                _currentMessage.HtmlBody = ReplaceImageSources(_currentMessage.HtmlBody, AddressOf ImgSourceEvaluatorProc)
            Finally
                ' Clearing the message makes any later evaluator call return matches unchanged;
                ' _attachDict and _basePath keep their last values.
                _currentMessage = Nothing
            End Try
        End SyncLock
    End Sub

    Private Shared Function ImgSourceEvaluatorProc(ByVal match As Match) As String
        If _basePath Is Nothing OrElse _currentMessage Is Nothing OrElse _attachDict Is Nothing Then
            Return match.Value
        End If

        Dim imageFile As FileInfo
        Try
            ' Resolves the URL relative to basePath with backslashes. For example, basePath C:\tpl
            ' and img/a.png give C:\tpl\img\a.png. Absolute URLs such as http links produce a
            ' missing file or an invalid path, so the src is left untouched.
            imageFile = (New FileInfo(_basePath & "\" & match.Value.Replace("/", "\")))
            If Not imageFile.Exists Then Return match.Value
        Catch ex As Exception
            Return match.Value
        End Try

        If imageFile.Exists Then
            ' The same file already embedded in this message reuses its content ID instead of
            ' adding a second attachment.
            If _attachDict.ContainsKey(imageFile.FullName) Then
                Return String.Format("cid:{0}", _attachDict(imageFile.FullName))
            Else
                Dim newAttach = New Attachment
                Dim uniqueFileName = MessageHelper.GetUniqueAttachmentName(_currentMessage, imageFile.Name)
                newAttach.Filename = uniqueFileName
                newAttach.LongFilename = uniqueFileName
                ' The content ID is derived from the unique file name and the attachment count
                ' plus one, taken before this attachment is added.
                newAttach.ContentId = MessageHelper.GetUniqueContentID(newAttach.LongFilename, _currentMessage.Attachments.Count + 1)
                newAttach.MimeTag = MimeTable.GetMimeTagByExtension(Path.GetExtension(uniqueFileName))
                Dim cacheResult As CiCacheReturn = cifilecache.ReadAllBytesFromCache(imageFile.FullName)
                newAttach.AttachData = cacheResult.ContentByte
                newAttach.DisplayName = uniqueFileName
                _attachDict.Add(imageFile.FullName, newAttach.ContentId)
                _currentMessage.Attachments.Add(newAttach)
                ' The src becomes a cid: reference to the new attachment.
                Return String.Format("cid:{0}", newAttach.ContentId)
            End If
        Else
            Return match.Value
        End If
    End Function

    ''' <summary>
    ''' Check to determine if a given string contains HTML body tags.
    ''' </summary>
    ''' <param name="value">Content to examine</param>
    ''' <returns>Flag indicating whether body tags were found</returns>
    Public Shared Function IsHtml(ByVal value As String)
        Return _bodyExpr.Matches(value).Count > 0
    End Function

    ''' <summary>
    ''' Matches either an opening &lt;body ...&gt; tag (attributes allowed) or a closing
    ''' &lt;/body&gt; tag, with optional whitespace.
    ''' </summary>
    Private Shared ReadOnly _bodyExpr As New Regex("(<\s*body[^>]*>)|(<\s*/\s*body\s*\>)", 
        RegexOptions.Compiled Or RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    ''' <summary>
    ''' Returns the text between the end of the first body-tag match and the start of the last one.
    ''' For "&lt;html&gt;&lt;body&gt;Hi&lt;/body&gt;&lt;/html&gt;", the first match sits at index 6
    ''' with length 6, so the start is 12; the last match is at 14, giving "Hi". A single match
    ''' throws.
    ''' </summary>
    Public Shared Function GetBody(ByVal sourceHtml As String) As String
        Try
            Dim matches As MatchCollection = _bodyExpr.Matches(sourceHtml)
            If matches.Count = 0 Then
                Throw New ArgumentException("source html doesnt contain <body> tags", "sourceHtml")
            ElseIf matches.Count >= 2 Then
                Dim startIndex As Integer = matches(0).Index + matches(0).Length
                Dim lastIndex As Integer = matches(matches.Count - 1).Index
                Return sourceHtml.Substring(startIndex, lastIndex - startIndex)
            Else
                Throw New ArgumentException("source html doesnt contain valid <body> tags", "sourceHtml")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Shared Function ReplaceBody(ByVal sourceHtml As String, ByVal newBody As String) As String
        Dim matches As MatchCollection = _bodyExpr.Matches(sourceHtml)
        If matches.Count = 0 Then
            Throw New ArgumentException("source html doesnt contain <body> tags", "sourceHtml")
        ElseIf matches.Count >= 2 Then
            Dim startIndex As Integer = matches(0).Index + matches(0).Length
            Dim lastIndex As Integer = matches(matches.Count - 1).Index
            ' Keeps both body tags and everything outside them, replacing only the text between
            ' them.
            Return sourceHtml.Substring(0, startIndex) & newBody & sourceHtml.Substring(lastIndex)
        Else
            Throw New ArgumentException("source html doesnt contain valid <body> tags", "sourceHtml")
        End If
    End Function

End Class
