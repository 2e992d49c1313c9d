' Exposes an Exchange MIME part through the IAttachment interface so that policy code can read and
' change an attachment's bytes and metadata. One Create wraps an existing part, and the other
' builds a new part from any IAttachment, setting its content type, transfer encoding, name,
' Content-ID and disposition. Each property maps onto a header or header parameter. MimeTag is the
' Content-Type value, DisplayName is its "name" parameter, and LongFilename and Filename are the
' Content-Disposition "filename" parameter. Content bytes are read once and cached; setting
' AttachData writes to the part at once, and OriginalMimePart writes the cache back before handing
' out the part.
Imports GALVENO.MailPolicy.Core
Imports System.IO

Public Class MimeAttachment
    Implements IAttachment, IMutableDirty

    ''' <summary>
    ''' Keeps a reference to the given part, so every property change alters that part directly.
    ''' </summary>
    Public Shared Function Create(part As Microsoft.Exchange.Data.Mime.MimePart) As MimeAttachment
        Return New MimeAttachment(part)
    End Function

    ''' <summary>
    ''' Only message/rfc822 gets quoted-printable, compared after lowering the case, so
    ''' "Message/RFC822" matches. Any other tag, including null or empty, gets base64.
    ''' </summary>
    Public Shared Function SelectTransportEncoding(mimeTag As String) As Microsoft.Exchange.Data.Mime.ContentTransferEncoding
        If String.IsNullOrEmpty(mimeTag) Then
            Return Microsoft.Exchange.Data.Mime.ContentTransferEncoding.Base64
        End If
        Select Case mimeTag.ToLower()
            Case "message/rfc822"
                Return Microsoft.Exchange.Data.Mime.ContentTransferEncoding.QuotedPrintable
            Case Else
                Return Microsoft.Exchange.Data.Mime.ContentTransferEncoding.Base64
        End Select
    End Function

    Public Shared Function Create(attach As IAttachment) As MimeAttachment
        ' An empty MimeTag becomes application/octet-stream for the part, while the encoding
        ' choice sees the original tag and so gets base64. Null data gives an empty content
        ' stream.
        Dim part As New Microsoft.Exchange.Data.Mime.MimePart(If(String.IsNullOrEmpty(attach.MimeTag), "application/octet-stream", attach.MimeTag),
            SelectTransportEncoding(attach.MimeTag),
            If(attach.AttachData Is Nothing, New System.IO.MemoryStream(), New System.IO.MemoryStream(attach.AttachData)),
            Microsoft.Exchange.Data.Mime.CachingMode.Copy)
        ' FindFirst here relies on the Content-Type header that the MimePart constructor has just
        ' created.
        If Not String.IsNullOrEmpty(attach.DisplayName) Then
            part.Headers.FindFirst(Microsoft.Exchange.Data.Mime.HeaderId.ContentType).AppendChild(New Microsoft.Exchange.Data.Mime.MimeParameter("name", attach.DisplayName))
        End If
        ' A Content-ID makes the new part inline: it adds Content-ID, a Content-Description
        ' carrying the display name, and an "inline" disposition. Without a Content-ID the
        ' disposition is "attachment". In both cases a filename parameter is added only when
        ' LongFilename is non-empty.
        If Not String.IsNullOrEmpty(attach.ContentId) Then
            Dim contentIdHeader As Microsoft.Exchange.Data.Mime.Header = Microsoft.Exchange.Data.Mime.Header.Create(Microsoft.Exchange.Data.Mime.HeaderId.ContentId)
            contentIdHeader.Value = attach.ContentId
            part.Headers.AppendChild(contentIdHeader)

            contentIdHeader = Microsoft.Exchange.Data.Mime.Header.Create(Microsoft.Exchange.Data.Mime.HeaderId.ContentDescription)
            contentIdHeader.Value = attach.DisplayName
            part.Headers.AppendChild(contentIdHeader)

            Dim disposition As New Microsoft.Exchange.Data.Mime.ContentDispositionHeader()
            disposition.Value = "inline"
            If Not String.IsNullOrEmpty(attach.LongFilename) Then
                disposition.AppendChild(New Microsoft.Exchange.Data.Mime.MimeParameter("filename", attach.LongFilename))
            End If
            part.Headers.AppendChild(disposition)
        Else
            Dim disposition As New Microsoft.Exchange.Data.Mime.ContentDispositionHeader()
            disposition.Value = "attachment"
            If Not String.IsNullOrEmpty(attach.LongFilename) Then
                disposition.AppendChild(New Microsoft.Exchange.Data.Mime.MimeParameter("filename", attach.LongFilename))
            End If
            part.Headers.AppendChild(disposition)
        End If
        Return New MimeAttachment(part)
    End Function

    Private Sub New(part As Microsoft.Exchange.Data.Mime.MimePart)
        _part = part
    End Sub

    Private _part As Microsoft.Exchange.Data.Mime.MimePart
    ''' <summary>
    ''' A value of Nothing means the content has not been read or set yet. Once it is filled, the
    ''' getter no longer reads the part, so later changes made to the part elsewhere are not seen.
    ''' </summary>
    Private _attachData As Byte() = Nothing
    Private _isDirty As Boolean = False
    ''' <summary>
    ''' Holds only what callers assign; nothing in this class computes it.
    ''' </summary>
    Private _md5 As String = String.Empty

    Property ContentId As String Implements IAttachment.ContentId
        Get
            Return GetHeaderValue(Microsoft.Exchange.Data.Mime.HeaderId.ContentId)
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                DeleteHeader(Microsoft.Exchange.Data.Mime.HeaderId.ContentId)
            Else
                SetHeaderValue(Microsoft.Exchange.Data.Mime.HeaderId.ContentId, value)
            End If
        End Set
    End Property

    Property AttachSize As Long Implements IAttachment.AttachSize
        Get
            ' Reading the size loads and caches the full content through AttachData.
            Return AttachData.Length
        End Get
        Private Set
        End Set
    End Property

    Property AttachData As Byte() Implements IAttachment.AttachData
        Get
            ' On the first read, the part's content stream is copied into memory through Utils and
            ' kept as a byte array. Later reads return that same array.
            If _attachData Is Nothing Then
                Using attachStream As System.IO.MemoryStream = Utils.CopyToMemoryStream(_part.GetContentReadStream(), 32768)
                    _attachData = attachStream.ToArray()
                End Using
            End If
            Return _attachData
        End Get
        Set(value As Byte())
            ' A null value is turned into an empty array, so the part's content is emptied rather
            ' than the write failing. The write reuses the part's current transfer encoding.
            If value Is Nothing Then
                value = New Byte() {}
            End If
            _attachData = value
            Using attachStream As System.IO.Stream = _part.GetContentWriteStream(_part.ContentTransferEncoding)
                attachStream.Write(value, 0, value.Length)
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Alias for LongFilename in both directions.
    ''' </summary>
    Property Filename As String Implements IAttachment.Filename
        Get
            Return LongFilename
        End Get
        Set(value As String)
            LongFilename = value
        End Set
    End Property

    Property LongFilename As String Implements IAttachment.LongFilename
        Get
            ' Prefers the disposition "filename" and falls back to the Content-Type "name". For
            ' example, with no filename parameter and name="a.pdf", the result is "a.pdf", even
            ' right after the setter cleared the filename.
            Dim filename As String = GetHeaderParameter(Microsoft.Exchange.Data.Mime.HeaderId.ContentDisposition, "filename")
            If Not String.IsNullOrEmpty(filename) Then
                Return filename
            End If
            filename = GetHeaderParameter(Microsoft.Exchange.Data.Mime.HeaderId.ContentType, "name")
            Return filename
        End Get
        Set(value As String)
            ' The setter touches only the disposition "filename", never the Content-Type "name".
            If String.IsNullOrEmpty(value) Then
                DeleteHeaderParameter(Microsoft.Exchange.Data.Mime.HeaderId.ContentDisposition, "filename")
            Else
                SetHeaderParameter(Microsoft.Exchange.Data.Mime.HeaderId.ContentDisposition, "filename", value)
            End If
        End Set
    End Property

    Property DisplayName As String Implements IAttachment.DisplayName
        Get
            Return GetHeaderParameter(Microsoft.Exchange.Data.Mime.HeaderId.ContentType, "name")
        End Get
        Set(value As String)
            If String.IsNullOrEmpty(value) Then
                DeleteHeaderParameter(Microsoft.Exchange.Data.Mime.HeaderId.ContentType, "name")
            Else
                SetHeaderParameter(Microsoft.Exchange.Data.Mime.HeaderId.ContentType, "name", value)
            End If
        End Set
    End Property

    Property MimeTag As String Implements IAttachment.MimeTag
        Get
            Return GetHeaderValue(Microsoft.Exchange.Data.Mime.HeaderId.ContentType)
        End Get
        Set(value As String)
            ' An empty value resets the type to application/octet-stream instead of removing the
            ' header, matching what Create does.
            If String.IsNullOrEmpty(value) Then
                SetHeaderValue(Microsoft.Exchange.Data.Mime.HeaderId.ContentType, "application/octet-stream")
            Else
                SetHeaderValue(Microsoft.Exchange.Data.Mime.HeaderId.ContentType, value)
            End If
        End Set
    End Property

    ReadOnly Property OriginalMimePart As Microsoft.Exchange.Data.Mime.MimePart
        Get
            ' Rewrites any cached bytes into the part so that it reflects AttachData. If the
            ' content was never read or set, the part is returned as it is. Each access with a
            ' cache re-encodes the content.
            If _attachData IsNot Nothing Then
                AttachData = _attachData
            End If
            Return _part
        End Get
    End Property

    Property IsInline As Boolean Implements IAttachment.IsInline
        Get
            Dim disposition As Microsoft.Exchange.Data.Mime.ContentDispositionHeader = _part.Headers.FindFirst(Microsoft.Exchange.Data.Mime.HeaderId.ContentDisposition)
            ' A missing Content-Disposition counts as inline.
            If disposition Is Nothing Then
                Return True
            End If
            ' Any other disposition is inline unless its value contains "attachment" anywhere,
            ' ignoring case, so "Attachment" gives False.
            Return disposition.Value.IndexOf("attachment", StringComparison.OrdinalIgnoreCase) < 0
        End Get
        Private Set(value As Boolean)
            Throw New NotSupportedException("You can change it.")
        End Set
    End Property

    ''' <summary>
    ''' Returns the first matching header's value, or an empty string when the header is missing.
    ''' </summary>
    Private Function GetHeaderValue(headerId As Microsoft.Exchange.Data.Mime.HeaderId) As String
        Dim header As Microsoft.Exchange.Data.Mime.Header = _part.Headers.FindFirst(headerId)
        If header IsNot Nothing Then
            Return header.Value
        End If
        Return String.Empty
    End Function

    Private Function GetHeaderParameter(headerId As Microsoft.Exchange.Data.Mime.HeaderId, parameter As String) As String
        ' Walks every header with this id in order and returns the first parameter whose name
        ' equals the given one. Each header is cast to ComplexHeader, so the id must name a header
        ' that carries parameters. It returns an empty string when nothing matches.
        Dim headers() As Microsoft.Exchange.Data.Mime.Header = _part.Headers.FindAll(headerId)
        Dim i As Integer = 0
        While i < headers.Length
            Dim header As Microsoft.Exchange.Data.Mime.ComplexHeader = DirectCast(headers(i), Global.Microsoft.Exchange.Data.Mime.ComplexHeader)
            For Each param As Microsoft.Exchange.Data.Mime.MimeParameter In header
                If param.Name = parameter Then
                    Return param.Value
                End If
            Next
            i += 1
        End While
        Return String.Empty
    End Function

    ''' <summary>
    ''' Updates the first header with this id; if there is none, it creates a header of that id and
    ''' appends it.
    ''' </summary>
    Private Sub SetHeaderValue(headerId As Microsoft.Exchange.Data.Mime.HeaderId, value As String)
        Dim header As Microsoft.Exchange.Data.Mime.Header = _part.Headers.FindFirst(headerId)
        If header IsNot Nothing Then
            header.Value = value
        Else
            Dim newHeader As Microsoft.Exchange.Data.Mime.Header = Nothing
            Select Case headerId
                Case Else
                    newHeader = Microsoft.Exchange.Data.Mime.Header.Create(headerId)
            End Select
            newHeader.Value = value
            _part.Headers.AppendChild(newHeader)
        End If
    End Sub

    ''' <summary>
    ''' Removes only the first header with this id.
    ''' </summary>
    Private Sub DeleteHeader(headerId As Microsoft.Exchange.Data.Mime.HeaderId)
        Dim header As Microsoft.Exchange.Data.Mime.Header = _part.Headers.FindFirst(headerId)
        If header IsNot Nothing Then
            _part.Headers.RemoveChild(header)
        End If
    End Sub

    ''' <summary>
    ''' Works only on the first header with this id. It stops right after removing the first
    ''' matching parameter, so the loop does not continue over the changed children.
    ''' </summary>
    Private Sub DeleteHeaderParameter(headerId As Microsoft.Exchange.Data.Mime.HeaderId, parameter As String)
        Dim header As Microsoft.Exchange.Data.Mime.Header = _part.Headers.FindFirst(headerId)
        If header Is Nothing Then
            Return
        End If
        For Each node As Microsoft.Exchange.Data.Mime.MimeParameter In header
            If node.Name = parameter Then
                header.RemoveChild(node)
                Return
            End If
        Next
    End Sub

    Private Sub SetHeaderParameter(headerId As Microsoft.Exchange.Data.Mime.HeaderId, parameter As String, value As String)
        ' Makes sure the header exists, creating it with an empty value if it is missing. For
        ' example, setting filename "r.txt" with no Content-Disposition yields an empty-valued
        ' header with that parameter.
        If String.IsNullOrEmpty(GetHeaderValue(headerId)) Then
            SetHeaderValue(headerId, String.Empty)
        End If
        Dim header As Microsoft.Exchange.Data.Mime.Header = _part.Headers.FindFirst(headerId)
        ' Updates an existing parameter in place; otherwise the parameter is appended through
        ' MimeNode.
        For Each node As Microsoft.Exchange.Data.Mime.MimeParameter In header
            If node.Name = parameter Then
                node.Value = value
                Return
            End If
        Next
        CType(header, Microsoft.Exchange.Data.Mime.MimeNode).AppendChild(New Microsoft.Exchange.Data.Mime.MimeParameter(parameter, value))
    End Sub

    ''' <summary>
    ''' Within this class the flag changes only through MakeDirty and MakeClean; the property
    ''' setters do not set it.
    ''' </summary>
    ReadOnly Property IsDirty As Boolean Implements IMutableDirty.IsDirty
        Get
            Return _isDirty
        End Get
    End Property

    Sub MakeClean() Implements IMutableDirty.MakeClean
        _isDirty = False
    End Sub
    Sub MakeDirty() Implements IMutableDirty.MakeDirty
        _isDirty = True
    End Sub

    Property MD5 As String Implements IAttachment.MD5
        Get
            Return _md5
        End Get
        Set(value As String)
            _md5 = value
        End Set
    End Property
End Class
