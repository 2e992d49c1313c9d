' Implements IMessage as a plain holder for text, RTF and HTML bodies, a message class, headers
' and attachments, with no serialized message format of its own. Bodies and the message class sit
' in one property container. Headers sit in a second container that is created on the first header
' write. Clone deep-copies through a binary serialization round trip, and WriteTo always throws
' NotSupportedException. Dirty state comes only from the attachment collection.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Simple message doesn't have own format.
''' It's just wrapper for txt, html bodies and attachments.
''' </summary>
Partial Public Class SimpleMessage
    Implements IMessage, IMutableDirty
    Private ReadOnly _attachments As New IDirtyCollection(Of IAttachment)
    Private ReadOnly _propContainer As New PropertyContainer
    ''' <summary>
    ''' Stays Nothing until SetHeaderValue first runs, so every reader checks for Nothing and treats
    ''' that case as having no headers.
    ''' </summary>
    Private _headerPropContainer As PropertyContainer
    Private Shared ReadOnly _serializer As New BinaryFormatter()

    ''' <summary>
    ''' Keys into the property containers. MessageId is a header name, so the MessageId property is
    ''' stored among the headers rather than in _propContainer.
    ''' </summary>
    Private Class Properties
        Public Const TxtBody As String = "TxtBody"
        Public Const RtfBody As String = "RtfBody"
        Public Const HtmlBody As String = "HtmlBody"
        Public Const MessageId As String = "Message-Id"
        Public Const MessageCodepage As String = "MessageCodepage"
        Public Const MessageClass As String = "MessageClass"
    End Class

    Public ReadOnly Property Attachments As ICollection(Of IAttachment) Implements IMessage.Attachments
        Get
            Return _attachments
        End Get
    End Property

    ''' <summary>
    ''' The copy shares nothing with the original: attachments and both containers are rebuilt from
    ''' the serialized stream, which is rewound before reading.
    ''' </summary>
    Public Function Clone() As IMessage Implements IMessage.Clone
        Using memStream = New MemoryStream()
            _serializer.Serialize(memStream, Me)
            memStream.Position = 0
            Return DirectCast(_serializer.Deserialize(memStream), IMessage)
        End Using
    End Function

    ''' <summary>
    ''' Get header value
    ''' </summary>
    ''' <param name="header">Header name</param>
    ''' <returns>Corresponding header value</returns>
    ''' <remarks>If header isn't present then empty string will be returned.</remarks>
    Public Function GetHeaderValue(header As String) As String Implements IMessage.GetHeaderValue
        ' With no headers ever set, for example GetHeaderValue("Subject") on a new message, the
        ' Nothing check short-circuits and String.Empty is returned.
        If _headerPropContainer IsNot Nothing AndAlso _headerPropContainer.ContainsProperty(header, False) Then
            Return _headerPropContainer.GetStringProperty(header, False)
        End If
        Return String.Empty
    End Function

    Public Property HtmlBody As String Implements IMessage.HtmlBody
        Get
            Return _propContainer.GetStringProperty(Properties.HtmlBody, False)
        End Get
        Set
            _propContainer.UpdateStringProperty(Properties.HtmlBody, Value)
        End Set
    End Property

    Public Property MessageId As String Implements IMessage.MessageId
        Get
            Return GetHeaderValue(Properties.MessageId)
        End Get
        Set
            SetHeaderValue(Properties.MessageId, Value)
        End Set
    End Property

    Public Property RtfBody As String Implements IMessage.RtfBody
        Get
            Return _propContainer.GetStringProperty(Properties.RtfBody, False)
        End Get

        Set
            _propContainer.UpdateStringProperty(Properties.RtfBody, Value)
        End Set
    End Property

    Public Sub SetHeaderValue(header As String, value As String) Implements IMessage.SetHeaderValue
        ' The header container is created here on first use; later calls reuse it.
        If _headerPropContainer Is Nothing Then
            _headerPropContainer = New PropertyContainer(False, True)
        End If
        _headerPropContainer.UpdateStringProperty(header, value)
    End Sub

    Public Property TxtBody As String Implements IMessage.TxtBody
        Get
            Return _propContainer.GetStringProperty(Properties.TxtBody, False)
        End Get
        Set
            _propContainer.UpdateStringProperty(Properties.TxtBody, Value)
        End Set
    End Property

    Public Sub WriteTo(stream As System.IO.Stream) Implements IMessage.WriteTo
        Throw New NotSupportedException("Simple message doesn't have own format")
    End Sub

    ''' <summary>
    ''' Only attachment changes count. Changes to bodies or headers through the containers do not
    ''' make the message dirty.
    ''' </summary>
    Public ReadOnly Property IsDirty As Boolean Implements IDirty.IsDirty
        Get
            Return _attachments.IsDirty
        End Get
    End Property

    Public Sub MakeClean() Implements IMutableDirty.MakeClean
    End Sub

    Public Sub MakeDirty() Implements IMutableDirty.MakeDirty
    End Sub

    Public ReadOnly Property MessageClass As String Implements IMessage.MessageClass
        Get
            Return _propContainer.GetStringProperty(Properties.MessageClass, False)
        End Get
    End Property

    ''' <summary>
    ''' MessageClass is read-only through IMessage, and this is the only member shown that assigns
    ''' it.
    ''' </summary>
    Public Sub SetMessageClass(messageClass As String)
        _propContainer.SetStringProperty(Properties.MessageClass, messageClass)
    End Sub

    Public ReadOnly Property DigitalSignature As Boolean Implements IMessage.DigitalSignature
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns a new list, so a caller can change it without altering the stored headers; with no
    ''' header container the list is empty.
    ''' </summary>
    Public Function GetHeaders() As List(Of String) Implements IMessage.GetHeaders
        If _headerPropContainer Is Nothing Then
            Return New List(Of String)()
        End If
        Return New List(Of String)(_headerPropContainer.PropertyNames)
    End Function

    Public Property ReadReceiptRequested As Boolean Implements IMessage.ReadReceiptRequested
        Get
            Return False
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Reachable only through IMessage.Properties. It returns the same container that backs the
    ''' body properties, so writes through it change HtmlBody, TxtBody, RtfBody and MessageClass.
    ''' </summary>
    Private ReadOnly Property MessageProperties As PropertyContainer Implements IMessage.Properties
        Get
            Return _propContainer
        End Get
    End Property

    Public Property DeliveryReportRequested As Boolean Implements IMessage.DeliveryReportRequested
        Get
            ' Nothing converted to Boolean is False, so this always reports False and the setter
            ' keeps no value.
            Return Nothing
        End Get
        Set(value As Boolean)

        End Set
    End Property
End Class
