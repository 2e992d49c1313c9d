' Wraps one attachment from a TNEF stream as the list of attributes that belong to it, and exposes
' its data, names and content id through IAttachment by searching and editing the properties
' inside those attributes. An attachment is built in one of three ways: by reading a TnefReader
' from one AttachRenderData attribute up to the next, from an attribute list already gathered by a
' caller, or from another IAttachment by creating three attributes. Property setters delete the
' old value, write the new one into the Attachment attribute and mark the object dirty, so dirty
' state shows which attachments were changed. WriteTo then replays the attributes in list order to
' a TnefWriter.
Imports GALVENO.MailPolicy.Core
Imports GALVENO.MailPolicy.Core.Logging
Imports System.IO
Imports System.Collections.Generic
Imports Microsoft.Exchange.Data.ContentTypes.Tnef
Imports System.Linq
Imports System.Net.Mail

Friend Class TnefAttachment
    Implements IAttachment
    Implements IMutableDirty

    Private Shared Log As ILogger = LogManager.GetLogger("TnefAttachment")

    ''' <summary>
    ''' Bit value tested by IsInline on AttachFlags and written by the inline branch of
    ''' Create(IAttachment).
    ''' </summary>
    Public Const attRenderedInBody As Integer = &H4

    ''' <summary>
    ''' Adopts attributes already split out by a caller; the offset comes from the first attribute,
    ''' so an empty list leaves offset 0 and nothing to write.
    ''' </summary>
    Public Shared Function Create(attributes As List(Of TnefAttribute)) As TnefAttachment

        Dim attachment As New TnefAttachment
        For Each attribute In attributes
            attachment._attributes.Add(attribute)
        Next
        If attachment._attributes.Count > 0 Then
            attachment._originalOffset = attachment._attributes(0).OriginalOffset
        End If
        Return attachment
    End Function

    Public Shared Function Create(reader As TnefReader) As TnefAttachment

        Dim attachment As New TnefAttachment
        ' The reader must sit on an attachment-level AttachRenderData attribute, because that
        ' attribute marks where each attachment begins.
        If reader.AttributeLevel <> TnefAttributeLevel.Attachment OrElse _
                   reader.AttributeTag <> TnefAttributeTag.AttachRenderData Then

            Throw New ArgumentException("TnefReader is not positioned on attachment start", "reader")

        End If

        attachment._originalOffset = reader.StreamOffset

        ' Do...Loop While takes the starting AttachRenderData before any test, then keeps reading
        ' until the stream ends or the next attachment's AttachRenderData appears; the reader is
        ' left on that attribute so it can be passed straight to the next Create call.
        Do

            Dim attribute As TnefAttribute = TnefAttribute.Create(reader)
            attachment._attributes.Add(attribute)

        Loop While reader.ReadNextAttribute AndAlso reader.AttributeTag <> TnefAttributeTag.AttachRenderData

        Return attachment
    End Function

    Public Shared Function Create(attach As IAttachment) As TnefAttachment

        Dim attachment As New TnefAttachment
        ' The three attributes must exist before any SetProperty call, since SetProperty only
        ' writes into an existing attribute with a matching tag and drops the value otherwise.
        attachment.Attributes.Add(New TnefAttribute(TnefAttributeTag.AttachRenderData, TnefAttributeLevel.Attachment))
        attachment.Attributes.Add(New TnefAttribute(TnefAttributeTag.AttachData, TnefAttributeLevel.Attachment))
        attachment.Attributes.Add(New TnefAttribute(TnefAttributeTag.Attachment, TnefAttributeLevel.Attachment))

        attachment.SetProperty(TnefAttributeTag.AttachRenderData, TnefPropertyTag.RenderingPosition, -1)
        attachment.SetProperty(TnefAttributeTag.AttachData, TnefPropertyTag.AttachDataBin, attach.AttachData)
        If Not String.IsNullOrEmpty(attach.LongFilename) Then attachment.SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.AttachLongFilenameW, attach.LongFilename)
        If Not String.IsNullOrEmpty(attach.Filename) Then attachment.SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.AttachFilenameW, attach.Filename)
        If Not String.IsNullOrEmpty(attach.MimeTag) Then attachment.SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.AttachMimeTagW, attach.MimeTag)

        ' A content id makes the attachment inline: the display name becomes the content location,
        ' the short filename is blanked over any value set above, and AttachFlags gets
        ' attRenderedInBody, which is what IsInline looks for afterwards.
        If Not String.IsNullOrEmpty(attach.ContentId) Then
            attachment.SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.AttachContentIdW, attach.ContentId)
            attachment.SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.AttachContentLocationW, attach.DisplayName)
            attachment.SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.AttachFilenameW, String.Empty)
            attachment.SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.AttachMethod, 1)
            attachment.SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.RenderingPosition, -1)
            attachment.SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.AttachDispositionW, System.Net.Mime.DispositionTypeNames.Inline)
            attachment.SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.AttachFlags, attRenderedInBody)
            ' This tag is built from a raw id and the Boolean type rather than taken from a
            ' predefined TnefPropertyTag.
            Dim tagRenderMime As New Microsoft.Exchange.Data.ContentTypes.Tnef.TnefPropertyTag(CType(&H7FFE, TnefPropertyId), TnefPropertyType.Boolean)
            attachment.SetProperty(TnefAttributeTag.Attachment, tagRenderMime, True)
        End If

        ' The copy takes the source's dirty state; the SetProperty calls above never touch
        ' _isDirty themselves.
        If attach.IsDirty Then
            attachment.MakeDirty()
        Else
            attachment.MakeClean()
        End If

        Return attachment

    End Function

    Private Sub New()
    End Sub

    'Write the current attachment to the Tnef writer
    Public Sub WriteTo(writer As TnefWriter)

        ' Attributes are written in list order, so the render-data attribute that was read or
        ' added first stays first in the output.
        For Each attribute In Attributes
            attribute.WriteTo(writer)
        Next

    End Sub

    ''' <summary>
    ''' Owned by this attachment and handed out directly through Attributes; edits made through that
    ''' list do not change IsDirty.
    ''' </summary>
    Private _attributes As List(Of TnefAttribute) = New List(Of TnefAttribute)

    Public ReadOnly Property Attributes() As List(Of TnefAttribute)
        Get
            Return _attributes
        End Get
    End Property

    Public Property ContentId() As String Implements IAttachment.ContentId
        Get
            Dim propertyValue As Object

            ' GetProperty matches by id only, so a string or Unicode-string form of the content id
            ' in any attribute is found; the cast assumes a string value.
            propertyValue = GetProperty(TnefPropertyId.AttachContentId)

            If propertyValue IsNot Nothing Then
                Return CType(propertyValue, String)
            End If

            Return String.Empty

        End Get
        Set(ByVal value As String)
            ' Deleting first removes a value held in another attribute or under the other string
            ' type before the new Unicode property goes into the Attachment attribute; an empty
            ' value leaves the property absent, so the getter returns String.Empty.
            DeleteProperty(TnefPropertyId.AttachContentId)
            If Not String.IsNullOrEmpty(value) Then
                SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.AttachContentIdW, value)
            End If
            Me.MakeDirty()
        End Set
    End Property

    Public Property AttachSize() As Long Implements IAttachment.AttachSize
        Get
            ' Size is derived from the stored bytes on each read, 0 when there is no data
            ' property; the setter ignores its value, so the size always matches the data.
            Dim data As Byte() = Me.AttachData
            If data Is Nothing Then Return 0
            Return data.Length
        End Get
        Set(ByVal Value As Long)
            ' does nothing
        End Set
    End Property

    Public Property AttachData() As Byte() Implements IAttachment.AttachData
        Get
            Dim propertyValue As Object

            propertyValue = GetProperty(TnefPropertyId.AttachData)

            If propertyValue IsNot Nothing Then
                Return CType(propertyValue, Byte())
            End If

            Return Nothing
        End Get
        Set(ByVal value() As Byte)
            ' Passing Nothing clears the data: the property is re-added to the AttachData
            ' attribute only for a real array, and the getter then returns Nothing.
            DeleteProperty(TnefPropertyId.AttachData)
            If Not value Is Nothing Then
                SetProperty(TnefAttributeTag.AttachData, TnefPropertyTag.AttachDataBin, value)
            End If
            Me.MakeDirty()
        End Set
    End Property

    Public Property Filename() As String Implements IAttachment.Filename
        Get
            Dim propertyValue As Object

            propertyValue = GetProperty(TnefPropertyId.AttachFilename)

            If propertyValue IsNot Nothing Then
                Return CType(propertyValue, String)
            End If

            Return String.Empty

        End Get
        Set(ByVal value As String)
            DeleteProperty(TnefPropertyId.AttachFilename)
            If Not String.IsNullOrEmpty(value) Then
                SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.AttachFilenameW, value)
            End If
            Me.MakeDirty()
        End Set
    End Property

    ''' <summary>
    ''' Inline when any attribute holds an AttachFlags property with bit 4 set; for example flags 5
    ''' (4 Or 1) count as inline, flags 1 do not. The setter ignores its value, so inline state only
    ''' follows the flags.
    ''' </summary>
    Public Property IsInline() As Boolean Implements IAttachment.IsInline
        Get
            'Get all Tnef attributes
            Dim attributes As List(Of TnefAttribute) = Me.Attributes

            'Get all attachment flag properties marked as rendered in body
            Dim rows As List(Of TnefProperty) = (From rw As TnefAttribute In attributes From prop As TnefProperty In rw.Properties Where prop.PropertyTag.Id = TnefPropertyId.AttachFlags _
             AndAlso (CInt(prop.PropertyValue) And 4) = 4 Select prop).ToList

            Return rows.Any

        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Property LongFilename() As String Implements IAttachment.LongFilename
        Get
            Dim propertyValue As Object

            propertyValue = GetProperty(TnefPropertyId.AttachLongFilename)

            If propertyValue IsNot Nothing Then
                Return CType(propertyValue, String)
            End If

            Return String.Empty

        End Get
        Set(ByVal value As String)
            DeleteProperty(TnefPropertyId.AttachLongFilename)
            If Not String.IsNullOrEmpty(value) Then
                SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.AttachLongFilenameW, value)
            End If
            Me.MakeDirty()
        End Set
    End Property

    Public Property MimeTag() As String Implements IAttachment.MimeTag
        Get
            Dim propertyValue As Object

            propertyValue = GetProperty(TnefPropertyId.AttachMimeTag)

            If propertyValue IsNot Nothing Then
                Return CType(propertyValue, String)
            End If

            Return String.Empty

        End Get
        Set(ByVal value As String)
            DeleteProperty(TnefPropertyId.AttachMimeTag)
            If Not String.IsNullOrEmpty(value) Then
                SetProperty(TnefAttributeTag.Attachment, TnefPropertyTag.AttachMimeTagW, value)
            End If
            Me.MakeDirty()
        End Set
    End Property

    Public ReadOnly Property IsDirty() As Boolean Implements IDirty.IsDirty
        Get
            Return _isDirty
        End Get
    End Property

    ''' <summary>
    ''' Only the flag changes here; the attributes are left as they are.
    ''' </summary>
    Public Sub MakeClean() Implements IMutableDirty.MakeClean
        _isDirty = False
    End Sub

    Public Sub MakeDirty() Implements IMutableDirty.MakeDirty
        _isDirty = True
    End Sub

    ''' <summary>
    ''' Same id-only search as GetProperty across every attribute, but it reports presence instead
    ''' of the value, so a property holding Nothing still counts.
    ''' </summary>
    Private Function ContainsProperty(propertyId As TnefPropertyId) As Boolean
        For Each attribute As TnefAttribute In Me.Attributes
            For Each prop As TnefProperty In attribute.Properties
                If prop.PropertyTag.Id = propertyId Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the first match in attribute order, so if the id appears in several attributes the
    ''' earliest one wins.
    ''' </summary>
    Private Function GetProperty(propertyId As TnefPropertyId) As Object
        For Each attribute As TnefAttribute In Me.Attributes
            For Each prop As TnefProperty In attribute.Properties
                If prop.PropertyTag.Id = propertyId Then
                    Return prop.PropertyValue
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the first attribute whose tag matches is searched. An existing property with the same
    ''' id keeps its original tag and type and just takes the new value; otherwise the property is
    ''' appended. If no attribute has the tag, nothing is stored.
    ''' </summary>
    Private Sub SetProperty(attributeTag As TnefAttributeTag, propertyTag As TnefPropertyTag, value As Object)
        For Each attribute As TnefAttribute In Me.Attributes
            If attribute.AttributeTag = attributeTag Then
                For Each prop As TnefProperty In attribute.Properties
                    If prop.PropertyTag.Id = propertyTag.Id Then
                        prop.PropertyValue = value
                        Return
                    End If
                Next
                attribute.Properties.Add(New TnefProperty(propertyTag, value))
                ' Stops after the first matching attribute, so a repeated tag never receives a
                ' second copy.
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes at most one matching property from each attribute; the inner loop exits before
    ''' Remove, so the collection is not changed while it is being enumerated.
    ''' </summary>
    Private Sub DeleteProperty(propertyId As TnefPropertyId)
        For Each attribute As TnefAttribute In Me.Attributes
            Dim foundProp As TnefProperty = Nothing
            For Each prop As TnefProperty In attribute.Properties
                If prop.PropertyTag.Id = propertyId Then
                    foundProp = prop
                    Exit For
                End If
            Next
            If foundProp IsNot Nothing Then attribute.Properties.Remove(foundProp)
        Next
    End Sub

    ''' <summary>
    ''' Stream offset where the attachment began in the source TNEF; 0 for attachments built from an
    ''' IAttachment or from an empty list.
    ''' </summary>
    Public ReadOnly Property OriginalOffset() As Integer
        Get
            Return _originalOffset
        End Get
    End Property

    ''' <summary>
    ''' Dumps every attribute and property to the debug log; named properties are shown by their
    ''' name id and property-set GUID, the others by tag and id.
    ''' </summary>
    Friend Sub LogObject()

        Log.Debug("--- Tnef Attachment ---")

        For Each attribute As TnefAttribute In Me.Attributes

            Log.Debug(String.Format("Level: {0}", attribute.AttributeLevel))
            Log.Debug(String.Format("Tag  : {0}", attribute.AttributeTag))

            For Each prop As TnefProperty In attribute.Properties

                If Not prop.PropertyTag.IsNamed Then
                    Log.Debug(String.Format("       Tag: {0}", prop.PropertyTag))
                    Log.Debug(String.Format("        Id: {0}", prop.PropertyTag.Id))
                Else
                    Log.Debug(String.Format("        Id: {0}", prop.PropertyNameId.Id))
                    Log.Debug(String.Format("      Guid: {0}", prop.PropertyNameId.PropertySetGuid))
                End If

                Log.Debug(String.Format("  Computed: {0}", prop.IsComputedProperty))
                Log.Debug(String.Format("  Value   : {0}", prop.PropertyValue))
            Next
        Next

        Log.Debug("-----------------------")

    End Sub

    'Set /get the display name but not used for TnefAttachment
    Public Property DisplayName() As String Implements IAttachment.DisplayName
        Get
            ' Always empty, so Create called with another TnefAttachment as its source writes an
            ' empty content location.
            Return String.Empty
        End Get

        Set(value As String)
        End Set
    End Property

    'Set/get the MD5
    Public Property MD5() As String Implements IAttachment.MD5
        Get
            Return _md5
        End Get
        Set(value As String)
            _md5 = value
        End Set
    End Property

    Private _isDirty As Boolean = False
    Private _originalOffset As Integer = 0
    ''' <summary>
    ''' Starts empty and changes only through the MD5 setter; nothing in this class computes or
    ''' checks it.
    ''' </summary>
    Private _md5 As String = String.Empty

End Class
