' Stand-in for Microsoft.Exchange.Data.Mime: header, parameter and address nodes, parsed and encoded (RFC 2047/2231, RFC 5322) by MimeKit.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Microsoft.Exchange.Data.Mime

    Public MustInherit Class Header
        Inherits MimeNode

        ''' <summary>
        ''' Only these seven names carry a header id here. Any other name, Subject or From included,
        ''' gets the enum's default value from IdOf, whereas Exchange's library gives such headers
        ''' ids of their own.
        ''' </summary>
        Private Shared ReadOnly Ids As New Dictionary(Of String, HeaderId)(StringComparer.OrdinalIgnoreCase) From {
            {"Message-ID", HeaderId.MessageId}, {"Content-Type", HeaderId.ContentType}, {"Content-Disposition", HeaderId.ContentDisposition},
            {"Content-Transfer-Encoding", HeaderId.ContentTransferEncoding}, {"Content-ID", HeaderId.ContentId},
            {"Content-Description", HeaderId.ContentDescription}, {"MIME-Version", HeaderId.MimeVersion}}

        Private Shared ReadOnly AddressNames As New HashSet(Of String)({"From", "Sender", "Reply-To", "To", "Cc", "Bcc", "Resent-From",
            "Resent-Sender", "Resent-Reply-To", "Resent-To", "Resent-Cc", "Resent-Bcc", "Disposition-Notification-To"}, StringComparer.OrdinalIgnoreCase)

        ' The value as it stood in the source (after the colon, folded, with its line end), kept until the header changes.
        Private _source As Byte()

        Protected Sub New(name As String)
            If String.IsNullOrEmpty(name) OrElse name.Any(Function(c) c <= " "c OrElse c = ":"c) Then Throw New ArgumentException("Invalid header name.", NameOf(name))
            Me.Name = name
            HeaderId = IdOf(name)
        End Sub

        Friend Shared Function IdOf(name As String) As HeaderId
            Dim id As HeaderId
            Ids.TryGetValue(name, id)
            Return id
        End Function

        Public ReadOnly Property Name As String
        Public ReadOnly Property HeaderId As HeaderId
        Public MustOverride Property Value As String

        ' The header value as RFC 5322 text before encoding.
        Friend MustOverride Function ToText() As String

        Public Shared Function Create(headerId As HeaderId) As Header
            Dim name = Ids.FirstOrDefault(Function(p) p.Value = headerId).Key
            ' Create(HeaderId) likewise accepts only the seven ids in the table above and throws
            ' for the rest, which Exchange's library can create.
            If name Is Nothing Then Throw New ArgumentException("Unknown header id.", NameOf(headerId))
            Return Create(name)
        End Function

        Friend Shared Function Create(name As String) As Header
            If AddressNames.Contains(name) Then Return New AddressHeader(name)
            Select Case IdOf(name)
                Case HeaderId.ContentType : Return New ContentTypeHeader()
                Case HeaderId.ContentDisposition : Return New ContentDispositionHeader()
            End Select
            Return TextHeader.Empty(name)
        End Function

        Friend Shared Function FromSource(source As MimeKit.Header) As Header
            Dim h = Create(source.Field)
            h.Load(source)
            h._source = source.RawValue
            Return h
        End Function

        Friend MustOverride Sub Load(source As MimeKit.Header)

        Friend Overrides Sub Invalidate()
            _source = Nothing
        End Sub

        Friend Function GetBytes(charset As Encoding) As Byte()
            Dim value = If(_source, New MimeKit.Header(charset, Name, If(ToText(), "")).RawValue)
            Dim result = Encoding.ASCII.GetBytes(Name & ":").Concat(value).ToList()
            If result.Last() <> 10 Then result.Add(10)
            Return Transfer.Crlf(result.ToArray(), result.Count)
        End Function

        Public Sub WriteTo(stream As Stream)
            Dim bytes = GetBytes(Encoding.UTF8)
            stream.Write(bytes, 0, bytes.Length)
        End Sub

        Public Sub WriteTo(writer As MimeWriter)
            writer.WriteHeader(Me)
        End Sub

        Protected Function CopySourceTo(Of T As Header)(target As T) As T
            target._source = _source
            Return target
        End Function
    End Class

    Public Class TextHeader
        Inherits Header

        Private _value As String = ""

        ' Like Exchange, a name that has a header type of its own (an address or Content-Type header) is refused.
        Public Sub New(name As String, value As String)
            MyBase.New(name)
            If Not TypeOf Create(name) Is TextHeader Then Throw New ArgumentException(String.Format("{0} is not a text header.", name), NameOf(name))
            Me.Value = value
        End Sub

        Private Sub New(name As String)
            MyBase.New(name)
        End Sub

        Public Overrides Property Value As String
            Get
                Return _value
            End Get
            Set(value As String)
                _value = If(value, "").Trim()
                Invalidate()
            End Set
        End Property

        Friend Overrides Function ToText() As String
            Return _value
        End Function

        Friend Overrides Sub Load(source As MimeKit.Header)
            _value = source.Value.Trim()
        End Sub

        Friend Shared Function Empty(name As String) As TextHeader
            Return New TextHeader(name)
        End Function

        Public Overrides Function Clone() As MimeNode
            Return CopySourceTo(New TextHeader(Name) With {._value = _value})
        End Function
    End Class

    Public MustInherit Class ComplexHeader
        Inherits Header

        Private _value As String = ""

        Protected Sub New(name As String, value As String)
            MyBase.New(name)
            Me.Value = value
        End Sub

        ' Lower case, like the parsed values; a value with parameters adds or replaces those parameters.
        Public Overrides Property Value As String
            Get
                Return _value
            End Get
            Set(value As String)
                Dim text = If(value, "").Trim()
                Dim semicolon = text.IndexOf(";"c)
                _value = If(semicolon < 0, text, text.Substring(0, semicolon).Trim()).ToLowerInvariant()
                If semicolon >= 0 Then
                    Dim parsed As MimeKit.ContentType = Nothing
                    If MimeKit.ContentType.TryParse("x/x" & text.Substring(semicolon), parsed) Then
                        For Each p In parsed.Parameters
                            Dim existing = FindParameter(p.Name)
                            If existing Is Nothing Then AppendChild(New MimeParameter(p.Name, p.Value)) Else existing.Value = p.Value
                        Next
                    End If
                End If
                Invalidate()
            End Set
        End Property

        Public Shadows Function GetEnumerator() As IEnumerator(Of MimeParameter)
            Return Snapshot(Of MimeParameter)()
        End Function

        Friend Function FindParameter(name As String) As MimeParameter
            Return Children.Cast(Of MimeParameter)().FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Protected Overrides Function CanHold(node As MimeNode) As Boolean
            Return TypeOf node Is MimeParameter
        End Function

        Protected Sub LoadParameters(parameters As MimeKit.ParameterList)
            For Each p In parameters
                AppendChild(New MimeParameter(p.Name, p.Value))
            Next
        End Sub

        Protected Sub AddParametersTo(parameters As MimeKit.ParameterList)
            For Each p As MimeParameter In Me
                parameters.Add(p.Name, If(p.Value, ""))
            Next
        End Sub

        ' "Content-Type: text/plain; ..." with the parameters encoded by MimeKit, less the field name.
        Protected Shared Function WithoutField(serialized As String) As String
            Return serialized.Substring(serialized.IndexOf(":"c) + 1).Trim()
        End Function
    End Class

    Public Class ContentTypeHeader
        Inherits ComplexHeader

        Public Sub New()
            MyBase.New("Content-Type", "")
        End Sub

        Public Sub New(value As String)
            MyBase.New("Content-Type", value)
        End Sub

        Public Property MediaType As String
            Get
                Return Value.Split("/"c)(0)
            End Get
            Set(value As String)
                Me.Value = value & "/" & SubType
            End Set
        End Property

        Public Property SubType As String
            Get
                Dim i = Value.IndexOf("/"c)
                Return If(i < 0, "", Value.Substring(i + 1))
            End Get
            Set(value As String)
                Me.Value = MediaType & "/" & value
            End Set
        End Property

        Friend Overrides Sub Load(source As MimeKit.Header)
            Dim parsed As MimeKit.ContentType = Nothing
            If MimeKit.ContentType.TryParse(source.RawValue, parsed) Then
                Value = parsed.MimeType
                LoadParameters(parsed.Parameters)
            End If
        End Sub

        Friend Overrides Function ToText() As String
            Dim type As MimeKit.ContentType
            Try
                type = New MimeKit.ContentType(MediaType, SubType)
            Catch ex As ArgumentException
                type = New MimeKit.ContentType("text", "plain")
            End Try
            AddParametersTo(type.Parameters)
            Return WithoutField(type.ToString(Transfer.DosFormat, Encoding.UTF8, True))
        End Function

        Public Overrides Function Clone() As MimeNode
            Return CopySourceTo(CloneChildren(New ContentTypeHeader(Value)))
        End Function
    End Class

    Public Class ContentDispositionHeader
        Inherits ComplexHeader

        Public Sub New()
            MyBase.New("Content-Disposition", "")
        End Sub

        Public Sub New(value As String)
            MyBase.New("Content-Disposition", value)
        End Sub

        Friend Overrides Sub Load(source As MimeKit.Header)
            Dim parsed As MimeKit.ContentDisposition = Nothing
            If MimeKit.ContentDisposition.TryParse(source.RawValue, parsed) Then
                Value = parsed.Disposition
                LoadParameters(parsed.Parameters)
            End If
        End Sub

        ' An empty disposition, as made before a filename is added, is written as "attachment".
        Friend Overrides Function ToText() As String
            Dim disposition As New MimeKit.ContentDisposition(If(String.IsNullOrEmpty(Value), "attachment", Value))
            AddParametersTo(disposition.Parameters)
            Return WithoutField(disposition.ToString(Transfer.DosFormat, Encoding.UTF8, True))
        End Function

        Public Overrides Function Clone() As MimeNode
            Return CopySourceTo(CloneChildren(New ContentDispositionHeader(Value)))
        End Function
    End Class

    Public Class MimeParameter
        Inherits MimeNode

        Private _value As String

        Public Sub New(name As String)
            Me.New(name, "")
        End Sub

        Public Sub New(name As String, value As String)
            Me.Name = name
            _value = value
        End Sub

        Public ReadOnly Property Name As String

        Public Property Value As String
            Get
                Return _value
            End Get
            Set(value As String)
                _value = value
                Invalidate()
            End Set
        End Property

        Public Overrides Function Clone() As MimeNode
            Return New MimeParameter(Name, _value)
        End Function
    End Class

    ' An address header's Value is Nothing; its addresses are the child nodes.
    Public Class AddressHeader
        Inherits Header

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        Public Shared Function Parse(name As String, value As String, flags As AddressParserFlags) As AddressHeader
            Dim header As New AddressHeader(name)
            For Each item In Addresses.Parse(value, flags)
                header.AppendChild(item)
            Next
            Return header
        End Function

        Public Overrides Property Value As String
            Get
                Return Nothing
            End Get
            Set(value As String)
                RemoveAll()
                For Each item In Addresses.Parse(value, AddressParserFlags.None)
                    AppendChild(item)
                Next
            End Set
        End Property

        Public Shadows Function GetEnumerator() As IEnumerator(Of AddressItem)
            Return Snapshot(Of AddressItem)()
        End Function

        Protected Overrides Function CanHold(node As MimeNode) As Boolean
            Return TypeOf node Is AddressItem
        End Function

        Friend Overrides Sub Load(source As MimeKit.Header)
            Dim list As MimeKit.InternetAddressList = Nothing
            If MimeKit.InternetAddressList.TryParse(source.RawValue, list) Then
                For Each item In Addresses.FromList(list, False)
                    AppendChild(item)
                Next
            End If
        End Sub

        Friend Overrides Function ToText() As String
            Return String.Join(", ", Children.Cast(Of AddressItem)().Select(Function(a) a.ToAddress().ToString()))
        End Function

        Public Overrides Function Clone() As MimeNode
            Return CopySourceTo(CloneChildren(New AddressHeader(Name)))
        End Function
    End Class

    Public MustInherit Class AddressItem
        Inherits MimeNode

        Private _displayName As String = ""

        Public Property DisplayName As String
            Get
                Return _displayName
            End Get
            Set(value As String)
                _displayName = If(value, "")
                Invalidate()
            End Set
        End Property

        Friend MustOverride Function ToAddress() As MimeKit.InternetAddress
    End Class

    Public Class MimeRecipient
        Inherits AddressItem

        Private _email As String = ""

        Public Sub New()
        End Sub

        Public Sub New(displayName As String, email As String)
            Me.DisplayName = displayName
            Me.Email = email
        End Sub

        ' Angle brackets around the address are dropped: "<a@b>" is stored as "a@b".
        Public Property Email As String
            Get
                Return _email
            End Get
            Set(value As String)
                _email = If(value, "").Trim().TrimStart("<"c).TrimEnd(">"c).Trim()
                Invalidate()
            End Set
        End Property

        Public Shared Function Parse(address As String, flags As AddressParserFlags) As MimeRecipient
            Return If(Addresses.Parse(address, flags Or AddressParserFlags.MailboxOnly).OfType(Of MimeRecipient)().FirstOrDefault(), New MimeRecipient())
        End Function

        ' Writes the recipient as it stands in a header, the display name RFC 2047 encoded where needed.
        Public Sub WriteTo(stream As Stream)
            Dim text = If(String.IsNullOrEmpty(_email), Encoding.ASCII.GetString(MimeKit.Utils.Rfc2047.EncodePhrase(Encoding.UTF8, DisplayName)), ToAddress().ToString(Transfer.DosFormat, True))
            Dim bytes = Encoding.ASCII.GetBytes(text)
            stream.Write(bytes, 0, bytes.Length)
        End Sub

        Friend Overrides Function ToAddress() As MimeKit.InternetAddress
            Return New MimeKit.MailboxAddress(Encoding.UTF8, DisplayName, _email)
        End Function

        Public Overrides Function Clone() As MimeNode
            Return New MimeRecipient(DisplayName, _email)
        End Function
    End Class

    Public Class MimeGroup
        Inherits AddressItem

        Public Sub New()
        End Sub

        Public Sub New(displayName As String)
            Me.DisplayName = displayName
        End Sub

        Public Shadows Function GetEnumerator() As IEnumerator(Of MimeRecipient)
            Return Snapshot(Of MimeRecipient)()
        End Function

        Protected Overrides Function CanHold(node As MimeNode) As Boolean
            Return TypeOf node Is MimeRecipient
        End Function

        Friend Overrides Function ToAddress() As MimeKit.InternetAddress
            Return New MimeKit.GroupAddress(Encoding.UTF8, DisplayName, Children.Cast(Of AddressItem)().Select(Function(r) r.ToAddress()))
        End Function

        Public Overrides Function Clone() As MimeNode
            Return CloneChildren(New MimeGroup(DisplayName))
        End Function
    End Class

    Friend Module Addresses
        Private ReadOnly SquareBracketed As New Regex("\[([^\[\]\s@]+@[^\[\]\s]+)\]")

        ' Lenient like a mail client: "," or ";" separate addresses, and a token that is no address becomes a recipient with only a display name.
        Friend Function Parse(value As String, flags As AddressParserFlags) As List(Of AddressItem)
            Dim result As New List(Of AddressItem)
            If String.IsNullOrWhiteSpace(value) Then Return result
            If (flags And AddressParserFlags.AllowSquareBrackets) <> 0 Then value = SquareBracketed.Replace(value, "<$1>")
            Dim mailboxOnly = (flags And AddressParserFlags.MailboxOnly) <> 0
            Dim list As MimeKit.InternetAddressList = Nothing
            If Not HasGroup(value) Then
                For Each token In Split(value)
                    Dim mailbox As MimeKit.MailboxAddress = Nothing
                    If MimeKit.MailboxAddress.TryParse(token, mailbox) Then
                        result.Add(New MimeRecipient(mailbox.Name, mailbox.Address))
                    Else
                        result.Add(New MimeRecipient(token.Trim(), ""))
                    End If
                Next
            ElseIf MimeKit.InternetAddressList.TryParse(value, list) Then
                result.AddRange(FromList(list, mailboxOnly))
            End If
            Return result
        End Function

        Friend Function FromList(list As IEnumerable(Of MimeKit.InternetAddress), flatten As Boolean) As List(Of AddressItem)
            Dim result As New List(Of AddressItem)
            For Each address In list
                If TypeOf address Is MimeKit.MailboxAddress Then
                    Dim mailbox = DirectCast(address, MimeKit.MailboxAddress)
                    result.Add(New MimeRecipient(mailbox.Name, mailbox.Address))
                ElseIf flatten Then
                    result.AddRange(FromList(DirectCast(address, MimeKit.GroupAddress).Members, True))
                Else
                    Dim group As New MimeGroup(address.Name)
                    For Each member In FromList(DirectCast(address, MimeKit.GroupAddress).Members, True)
                        group.AppendChild(member)
                    Next
                    result.Add(group)
                End If
            Next
            Return result
        End Function

        ' Splits at "," and ";" outside quotes, angle brackets and comments.
        Private Function Split(value As String) As List(Of String)
            Dim tokens As New List(Of String)
            Dim start = 0, depth = 0, quoted = False
            For i = 0 To value.Length - 1
                Dim c = value(i)
                If c = "\"c Then
                    i += 1
                ElseIf c = """"c Then
                    quoted = Not quoted
                ElseIf Not quoted AndAlso (c = "<"c OrElse c = "("c) Then
                    depth += 1
                ElseIf Not quoted AndAlso (c = ">"c OrElse c = ")"c) Then
                    depth = Math.Max(0, depth - 1)
                ElseIf Not quoted AndAlso depth = 0 AndAlso (c = ","c OrElse c = ";"c) Then
                    tokens.Add(value.Substring(start, i - start))
                    start = i + 1
                End If
            Next
            tokens.Add(value.Substring(start))
            Return tokens.Where(Function(t) Not String.IsNullOrWhiteSpace(t)).ToList()
        End Function

        ' A group ("name: a@b, c@d;") has a colon outside quotes, angle brackets and comments.
        Private Function HasGroup(value As String) As Boolean
            Dim depth = 0, quoted = False
            For i = 0 To value.Length - 1
                Dim c = value(i)
                If c = "\"c Then
                    i += 1
                ElseIf c = """"c Then
                    quoted = Not quoted
                ElseIf Not quoted AndAlso (c = "<"c OrElse c = "("c) Then
                    depth += 1
                ElseIf Not quoted AndAlso (c = ">"c OrElse c = ")"c) Then
                    depth = Math.Max(0, depth - 1)
                ElseIf Not quoted AndAlso depth = 0 AndAlso c = ":"c Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Module
End Namespace
