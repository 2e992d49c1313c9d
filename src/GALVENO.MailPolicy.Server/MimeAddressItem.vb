' Adapts an Exchange MimeRecipient to IAddressItem. DisplayName, Email and SmtpAddress all read
' and write that one wrapped recipient, while the native address and its type live in separate
' fields. A shared helper turns a raw header value into a Core.AddressItem.
Imports Microsoft.Exchange.Data.Mime
Imports GALVENO.MailPolicy.Core

Friend Class MimeAddressItem
    Implements IAddressItem

    ''' <summary>
    ''' Parses value as a FROM header and returns the first recipient with a non-empty Email. Any
    ''' exception is swallowed, so malformed input and input without an email both give Nothing.
    ''' </summary>
    Public Shared Function ParseAddressItem(ByVal value As String) As Core.AddressItem
        Try
            Dim header As AddressHeader = AddressHeader.Parse("FROM", value, AddressParserFlags.IgnoreComments Or AddressParserFlags.AllowSquareBrackets)
            For Each recipient As MimeRecipient In header
                If String.IsNullOrEmpty(recipient.Email) = False Then
                    Return New Core.AddressItem(recipient.Email)
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

#Region " Constructors "

    Sub New(ByVal recipient As MimeRecipient)
        _mimeRecipient = recipient
    End Sub

    ''' <summary>
    ''' Delegates with an empty MimeRecipient, so this constructor never leaves _mimeRecipient
    ''' unset.
    ''' </summary>
    Sub New()
        Me.New(New MimeRecipient())
    End Sub

    Sub New(ByVal address As String)
        _mimeRecipient = MimeRecipient.Parse(address, AddressParserFlags.None)
    End Sub

#End Region

#Region " Members "

    Private _mimeRecipient As MimeRecipient
    Private _nativeAddress As String
    Private _nativeAddressType As String

    Public Property DisplayName As String Implements IAddressItem.DisplayName
        Get
            Return _mimeRecipient.DisplayName
        End Get
        Set(ByVal value As String)
            _mimeRecipient.DisplayName = value
        End Set
    End Property

    Public Property Email As String Implements IAddressItem.Email
        Get
            Return _mimeRecipient.Email
        End Get
        Set(ByVal value As String)
            _mimeRecipient.Email = value
        End Set
    End Property

    Public Property SmtpAddress As String Implements IAddressItem.SmtpAddress
        Get
            Using memoryStream As New IO.MemoryStream()
                Me._mimeRecipient.WriteTo(memoryStream)
                ' WriteTo leaves the stream at its end, so it must be rewound or the reader
                ' returns an empty string.
                memoryStream.Position = 0
                Using streamReader As New IO.StreamReader(memoryStream)
                    Return streamReader.ReadToEnd()
                End Using
            End Using
        End Get
        Set(ByVal value As String)
            ' Parsing builds a new recipient, replacing any DisplayName or Email set earlier.
            Me._mimeRecipient = MimeRecipient.Parse(value, AddressParserFlags.None)
        End Set
    End Property

    Public Function Equals(ByVal other As IAddressItem) As Boolean Implements IAddressItem.Equals
        ' Case-sensitive, since ignoreCase is False, so addresses differing only in letter case
        ' are unequal.
        Return (String.Compare(other.Email, Me.Email, False) = 0)
    End Function

    Public Property NativeAddress As String Implements IAddressItem.NativeAddress
        Get
            Return _nativeAddress
        End Get
        Set(ByVal value As String)
            _nativeAddress = value
        End Set
    End Property

    Public Property NativeAddressType As String Implements IAddressItem.NativeAddressType
        Get
            Return _nativeAddressType
        End Get
        Set(ByVal value As String)
            _nativeAddressType = value
        End Set
    End Property

#End Region

End Class
