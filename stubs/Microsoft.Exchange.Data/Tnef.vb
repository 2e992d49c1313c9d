' Stand-in for Microsoft.Exchange.Data.ContentTypes.Tnef: reading hands on to MimeKit.Tnef; MimeKit has no TNEF writer, so TnefWriter writes the format (MS-OXTNEF) itself.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text

Namespace Microsoft.Exchange.Data.ContentTypes.Tnef

    Public Enum TnefAttributeLevel
        Message = 1
        Attachment = 2
    End Enum

    ' Type in the high word, id in the low word, as stored in the stream.
    Public Enum TnefAttributeTag
        Null = &H0
        From = &H8000
        Subject = &H18004
        MessageId = &H18009
        ParentId = &H1800A
        ConversationId = &H1800B
        AttachTitle = &H18010
        Body = &H2800C
        DateStart = &H30006
        DateEnd = &H30007
        DateSent = &H38005
        DateReceived = &H38006
        AttachCreateDate = &H38012
        AttachModifyDate = &H38013
        DateModified = &H38020
        RequestResponse = &H40009
        Priority = &H4800D
        AidOwner = &H50008
        Owner = &H60000
        SentFor = &H60001
        [Delegate] = &H60002
        MessageStatus = &H68007
        AttachData = &H6800F
        AttachMetaFile = &H68011
        AttachTransportFilename = &H69001
        AttachRenderData = &H69002
        MapiProperties = &H69003
        RecipientTable = &H69004
        Attachment = &H69005
        OemCodepage = &H69007
        OriginalMessageClass = &H70006
        MessageClass = &H78008
        TnefVersion = &H89006
    End Enum

    Public Enum TnefPropertyType
        Unspecified = &H0
        Null = &H1
        I2 = &H2
        [Long] = &H3
        R4 = &H4
        [Double] = &H5
        Currency = &H6
        AppTime = &H7
        [Error] = &HA
        [Boolean] = &HB
        [Object] = &HD
        I8 = &H14
        String8 = &H1E
        Unicode = &H1F
        SysTime = &H40
        ClassId = &H48
        Binary = &H102
        MultiValued = &H1000
    End Enum

    ' The MAPI property ids the project names; any other id is still carried as a number.
    Public Enum TnefPropertyId
        Importance = &H17
        MessageClass = &H1A
        Subject = &H37
        ClientSubmitTime = &H39
        SenderName = &HC1A
        SenderEmailAddress = &HC1F
        MessageDeliveryTime = &HE06
        MessageFlags = &HE07
        MessageSize = &HE08
        RtfInSync = &HE1F
        AttachSize = &HE20
        Body = &H1000
        RtfCompressed = &H1009
        BodyHtml = &H1013
        InternetMessageId = &H1035
        DisplayName = &H3001
        CreationTime = &H3007
        LastModificationTime = &H3008
        AttachData = &H3701
        AttachEncoding = &H3702
        AttachExtension = &H3703
        AttachFilename = &H3704
        AttachMethod = &H3705
        AttachLongFilename = &H3707
        AttachRendering = &H3709
        RenderingPosition = &H370B
        AttachMimeTag = &H370E
        AttachContentId = &H3712
        AttachContentLocation = &H3713
        AttachFlags = &H3714
        AttachDisposition = &H3716
        InternetCPID = &H3FDE
    End Enum

    Public Structure TnefPropertyTag
        Public Shared ReadOnly AttachDataBin As New TnefPropertyTag(TnefPropertyId.AttachData, TnefPropertyType.Binary)
        Public Shared ReadOnly AttachFilenameW As New TnefPropertyTag(TnefPropertyId.AttachFilename, TnefPropertyType.Unicode)
        Public Shared ReadOnly AttachLongFilenameW As New TnefPropertyTag(TnefPropertyId.AttachLongFilename, TnefPropertyType.Unicode)
        Public Shared ReadOnly AttachMimeTagW As New TnefPropertyTag(TnefPropertyId.AttachMimeTag, TnefPropertyType.Unicode)
        Public Shared ReadOnly AttachContentIdW As New TnefPropertyTag(TnefPropertyId.AttachContentId, TnefPropertyType.Unicode)
        Public Shared ReadOnly AttachContentLocationW As New TnefPropertyTag(TnefPropertyId.AttachContentLocation, TnefPropertyType.Unicode)
        Public Shared ReadOnly AttachDispositionW As New TnefPropertyTag(TnefPropertyId.AttachDisposition, TnefPropertyType.Unicode)
        Public Shared ReadOnly AttachMethod As New TnefPropertyTag(TnefPropertyId.AttachMethod, TnefPropertyType.Long)
        Public Shared ReadOnly AttachFlags As New TnefPropertyTag(TnefPropertyId.AttachFlags, TnefPropertyType.Long)
        Public Shared ReadOnly RenderingPosition As New TnefPropertyTag(TnefPropertyId.RenderingPosition, TnefPropertyType.Long)
        Public Shared ReadOnly SubjectW As New TnefPropertyTag(TnefPropertyId.Subject, TnefPropertyType.Unicode)
        Public Shared ReadOnly MessageClassW As New TnefPropertyTag(TnefPropertyId.MessageClass, TnefPropertyType.Unicode)
        Public Shared ReadOnly BodyW As New TnefPropertyTag(TnefPropertyId.Body, TnefPropertyType.Unicode)
        Public Shared ReadOnly BodyHtml As New TnefPropertyTag(TnefPropertyId.BodyHtml, TnefPropertyType.Binary)
        Public Shared ReadOnly RtfCompressed As New TnefPropertyTag(TnefPropertyId.RtfCompressed, TnefPropertyType.Binary)
        Public Shared ReadOnly InternetCPID As New TnefPropertyTag(TnefPropertyId.InternetCPID, TnefPropertyType.Long)

        Private ReadOnly _tag As Integer

        Public Sub New(tag As Integer)
            _tag = tag
        End Sub

        Public Sub New(id As TnefPropertyId, type As TnefPropertyType)
            _tag = (CInt(id) And &HFFFF) << 16 Or (CInt(type) And &HFFFF)
        End Sub

        Public ReadOnly Property Id As TnefPropertyId
            Get
                Return CType((_tag >> 16) And &HFFFF, TnefPropertyId)
            End Get
        End Property

        Public ReadOnly Property TnefType As TnefPropertyType
            Get
                Return CType(_tag And &HFFFF, TnefPropertyType)
            End Get
        End Property

        Public ReadOnly Property ValueTnefType As TnefPropertyType
            Get
                Return TnefType And Not TnefPropertyType.MultiValued
            End Get
        End Property

        Public ReadOnly Property IsMultiValued As Boolean
            Get
                Return (TnefType And TnefPropertyType.MultiValued) <> 0
            End Get
        End Property

        Public ReadOnly Property IsNamed As Boolean
            Get
                Return (_tag And &H80000000) <> 0
            End Get
        End Property

        Public Shared Widening Operator CType(tag As TnefPropertyTag) As Integer
            Return tag._tag
        End Operator

        Public Shared Widening Operator CType(tag As Integer) As TnefPropertyTag
            Return New TnefPropertyTag(tag)
        End Operator

        Public Shared Operator =(a As TnefPropertyTag, b As TnefPropertyTag) As Boolean
            Return a._tag = b._tag
        End Operator

        Public Shared Operator <>(a As TnefPropertyTag, b As TnefPropertyTag) As Boolean
            Return a._tag <> b._tag
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is TnefPropertyTag AndAlso DirectCast(obj, TnefPropertyTag)._tag = _tag
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _tag
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0} ({1})", Id, TnefType)
        End Function
    End Structure

    Public Enum TnefNameIdKind
        Id
        Name
    End Enum

    Public Structure TnefNameId
        Public Sub New(propertySetGuid As Guid, id As Integer)
            Me.PropertySetGuid = propertySetGuid
            Me.Id = id
            Kind = TnefNameIdKind.Id
        End Sub

        Public Sub New(propertySetGuid As Guid, name As String)
            Me.PropertySetGuid = propertySetGuid
            Me.Name = name
            Kind = TnefNameIdKind.Name
        End Sub

        Public ReadOnly Property PropertySetGuid As Guid
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Name As String
        Public ReadOnly Property Kind As TnefNameIdKind
    End Structure

    Public Class TnefReader
        Implements IDisposable

        Private ReadOnly _reader As MimeKit.Tnef.TnefReader

        Public Sub New(inputStream As Stream)
            _reader = New MimeKit.Tnef.TnefReader(inputStream, 0, MimeKit.Tnef.TnefComplianceMode.Loose)
            PropertyReader = New TnefPropertyReader(_reader)
        End Sub

        Public ReadOnly Property PropertyReader As TnefPropertyReader

        Public Function ReadNextAttribute() As Boolean
            PropertyReader.Reset()
            Return _reader.ReadNextAttribute()
        End Function

        Public ReadOnly Property AttributeTag As TnefAttributeTag
            Get
                Return CType(CInt(_reader.AttributeTag), TnefAttributeTag)
            End Get
        End Property

        Public ReadOnly Property AttributeLevel As TnefAttributeLevel
            Get
                Return CType(CInt(_reader.AttributeLevel), TnefAttributeLevel)
            End Get
        End Property

        Public ReadOnly Property StreamOffset As Integer
            Get
                Return _reader.StreamOffset
            End Get
        End Property

        Public ReadOnly Property AttachmentKey As Short
            Get
                Return _reader.AttachmentKey
            End Get
        End Property

        Public ReadOnly Property MessageCodepage As Integer
            Get
                Return _reader.MessageCodepage
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            _reader.Dispose()
        End Sub
    End Class

    ' The properties of the current attribute, or the rows of a recipient table and the properties of each row. An attribute from
    ' before MAPI gives one property: its data as AttachDataBin, AttachFilename or MessageClass, or else as raw bytes tagged Null.
    Public Class TnefPropertyReader
        Private ReadOnly _reader As MimeKit.Tnef.TnefReader
        Private _legacyState As Integer
        Private _legacyTag As TnefPropertyTag
        Private _legacyValue As Object

        Friend Sub New(reader As MimeKit.Tnef.TnefReader)
            _reader = reader
        End Sub

        Friend Sub Reset()
            _legacyState = 0
            _legacyValue = Nothing
        End Sub

        Private ReadOnly Property Inner As MimeKit.Tnef.TnefPropertyReader
            Get
                Return _reader.TnefPropertyReader
            End Get
        End Property

        Private ReadOnly Property IsLegacy As Boolean
            Get
                Dim tag = _reader.AttributeTag
                Return tag <> MimeKit.Tnef.TnefAttributeTag.MapiProperties AndAlso tag <> MimeKit.Tnef.TnefAttributeTag.Attachment AndAlso tag <> MimeKit.Tnef.TnefAttributeTag.RecipientTable
            End Get
        End Property

        Public Function ReadNextProperty() As Boolean
            If Not IsLegacy Then Return Inner.ReadNextProperty()
            _legacyState += 1
            If _legacyState > 1 Then Return False
            Dim raw(_reader.AttributeRawValueLength - 1) As Byte
            Dim done = 0
            While done < raw.Length
                Dim n = _reader.ReadAttributeRawValue(raw, done, raw.Length - done)
                If n <= 0 Then Exit While
                done += n
            End While
            Dim text = Function() Encoding.GetEncoding(If(_reader.MessageCodepage > 0, _reader.MessageCodepage, 1252)).GetString(raw).TrimEnd(ChrW(0))
            Select Case CType(CInt(_reader.AttributeTag), TnefAttributeTag)
                Case TnefAttributeTag.AttachData
                    _legacyTag = TnefPropertyTag.AttachDataBin
                    _legacyValue = raw
                Case TnefAttributeTag.AttachTitle
                    _legacyTag = New TnefPropertyTag(TnefPropertyId.AttachFilename, TnefPropertyType.String8)
                    _legacyValue = text()
                Case TnefAttributeTag.MessageClass
                    _legacyTag = New TnefPropertyTag(TnefPropertyId.MessageClass, TnefPropertyType.String8)
                    _legacyValue = text()
                Case Else
                    _legacyTag = New TnefPropertyTag(0, TnefPropertyType.Binary)
                    _legacyValue = raw
            End Select
            Return True
        End Function

        Public Function ReadNextRow() As Boolean
            Return Inner.ReadNextRow()
        End Function

        Public ReadOnly Property PropertyTag As TnefPropertyTag
            Get
                If _legacyState > 0 Then Return _legacyTag
                Dim tag = Inner.PropertyTag
                Return New TnefPropertyTag(CType(CInt(tag.Id) And &HFFFF, TnefPropertyId), CType(CInt(tag.TnefType), TnefPropertyType))
            End Get
        End Property

        Public ReadOnly Property PropertyNameId As TnefNameId
            Get
                Dim nameId = Inner.PropertyNameId
                Return If(nameId.Kind = MimeKit.Tnef.TnefNameIdKind.Name, New TnefNameId(nameId.PropertySetGuid, nameId.Name), New TnefNameId(nameId.PropertySetGuid, nameId.Id))
            End Get
        End Property

        Public ReadOnly Property IsNamedProperty As Boolean
            Get
                Return _legacyState = 0 AndAlso Inner.IsNamedProperty
            End Get
        End Property

        ' Sizes are worked out again by whoever writes the message, so they count as computed.
        Public ReadOnly Property IsComputedProperty As Boolean
            Get
                Dim id = PropertyTag.Id
                Return id = TnefPropertyId.AttachSize OrElse id = TnefPropertyId.MessageSize
            End Get
        End Property

        Public Function ReadValue() As Object
            Return If(_legacyState > 0, _legacyValue, Inner.ReadValue())
        End Function

        Public Function ReadValueAsString() As String
            Return If(_legacyState > 0, System.Convert.ToString(_legacyValue), Inner.ReadValueAsString())
        End Function

        Public Function ReadValueAsBytes() As Byte()
            Return If(_legacyState > 0, TryCast(_legacyValue, Byte()), Inner.ReadValueAsBytes())
        End Function

    End Class

    ' Attributes are gathered in memory and written with their length and checksum when the next one starts or on Close.
    Public Class TnefWriter
        Implements IDisposable

        Private Class PendingProperty
            Public Tag As TnefPropertyTag
            Public NameId As TnefNameId?
            Public ReadOnly Values As New List(Of Object)
        End Class

        Private ReadOnly _stream As Stream
        Private ReadOnly _codepage As Encoding
        Private _tag As TnefAttributeTag = TnefAttributeTag.Null
        Private _level As TnefAttributeLevel
        Private ReadOnly _rows As New List(Of List(Of PendingProperty))
        Private _inRows As Boolean

        Public Sub New(outputStream As Stream, attachmentKey As Short)
            Me.New(outputStream, attachmentKey, 1252)
        End Sub

        Public Sub New(outputStream As Stream, attachmentKey As Short, defaultMessageCodepage As Integer)
            _stream = outputStream
            Try
                _codepage = Encoding.GetEncoding(defaultMessageCodepage)
            Catch ex As Exception
                _codepage = Encoding.GetEncoding(28591)
            End Try
            _stream.Write(BitConverter.GetBytes(&H223E9F78), 0, 4)
            _stream.Write(BitConverter.GetBytes(attachmentKey), 0, 2)
        End Sub

        Public Sub StartAttribute(attributeTag As TnefAttributeTag, attributeLevel As TnefAttributeLevel)
            EndAttribute()
            _tag = attributeTag
            _level = attributeLevel
            _inRows = False
            _rows.Add(New List(Of PendingProperty))
        End Sub

        Public Sub StartRow()
            If _tag <> TnefAttributeTag.RecipientTable Then Throw New InvalidOperationException("Rows belong to a recipient table.")
            If Not _inRows Then _rows.Clear()
            _inRows = True
            _rows.Add(New List(Of PendingProperty))
        End Sub

        Public Sub StartProperty(propertyTag As TnefPropertyTag)
            If _tag = TnefAttributeTag.Null Then Throw New InvalidOperationException("StartAttribute must come first.")
            _rows.Last().Add(New PendingProperty With {.Tag = propertyTag})
        End Sub

        Public Sub StartProperty(propertyTag As TnefPropertyTag, propertySetGuid As Guid, namedPropertyId As Integer)
            StartProperty(propertyTag)
            _rows.Last().Last().NameId = New TnefNameId(propertySetGuid, namedPropertyId)
        End Sub

        Public Sub StartProperty(propertyTag As TnefPropertyTag, propertySetGuid As Guid, namedPropertyName As String)
            StartProperty(propertyTag)
            _rows.Last().Last().NameId = New TnefNameId(propertySetGuid, namedPropertyName)
        End Sub

        ' Call once per value of a multi-valued property, or pass an array.
        Public Sub WritePropertyValue(value As Object)
            Dim target = _rows.Last().Last().Values
            If TypeOf value Is Array AndAlso Not TypeOf value Is Byte() Then
                target.AddRange(DirectCast(value, Array).Cast(Of Object)())
            Else
                target.Add(value)
            End If
        End Sub

        Public Sub Close()
            EndAttribute()
            _stream.Flush()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Private Sub EndAttribute()
            If _tag = TnefAttributeTag.Null Then Return
            Dim data As Byte()
            Using body As New MemoryStream()
                Dim w As New BinaryWriter(body)
                If _tag = TnefAttributeTag.RecipientTable Then
                    w.Write(_rows.Count)
                    _rows.ForEach(Sub(row) WriteProperties(w, row))
                ElseIf _tag = TnefAttributeTag.MapiProperties OrElse _tag = TnefAttributeTag.Attachment Then
                    WriteProperties(w, _rows(0))
                Else
                    WriteLegacy(w, _rows(0))
                End If
                w.Flush()
                data = body.ToArray()
            End Using
            If data.Length > 0 OrElse _tag = TnefAttributeTag.MapiProperties OrElse _tag = TnefAttributeTag.Attachment OrElse _tag = TnefAttributeTag.RecipientTable Then WriteAttribute(data)
            _tag = TnefAttributeTag.Null
            _rows.Clear()
        End Sub

        Private Sub WriteAttribute(data As Byte())
            Dim header As New BinaryWriter(_stream)
            header.Write(CByte(_level))
            header.Write(CInt(_tag))
            header.Write(data.Length)
            header.Write(data)
            header.Write(CUShort(data.Sum(Function(b) CLng(b)) And &HFFFF))
            header.Flush()
        End Sub

        Private Sub WriteProperties(w As BinaryWriter, properties As List(Of PendingProperty))
            w.Write(properties.Count)
            For Each p In properties
                w.Write(CInt(p.Tag))
                If p.NameId.HasValue Then
                    Dim nameId = p.NameId.Value
                    w.Write(nameId.PropertySetGuid.ToByteArray())
                    w.Write(CInt(nameId.Kind))
                    If nameId.Kind = TnefNameIdKind.Id Then
                        w.Write(nameId.Id)
                    Else
                        WriteCounted(w, Encoding.Unicode.GetBytes(nameId.Name & vbNullChar))
                    End If
                End If
                Dim type = p.Tag.ValueTnefType
                Dim variable = type = TnefPropertyType.String8 OrElse type = TnefPropertyType.Unicode OrElse type = TnefPropertyType.Binary OrElse type = TnefPropertyType.Object
                If p.Tag.IsMultiValued OrElse variable Then w.Write(p.Values.Count)
                For Each value In p.Values
                    WriteValue(w, type, value)
                Next
            Next
        End Sub

        Private Sub WriteValue(w As BinaryWriter, type As TnefPropertyType, value As Object)
            Select Case type
                Case TnefPropertyType.I2, TnefPropertyType.Boolean
                    w.Write(If(type = TnefPropertyType.Boolean, If(System.Convert.ToBoolean(value), 1, 0), System.Convert.ToInt32(value)))
                Case TnefPropertyType.Long, TnefPropertyType.Error
                    w.Write(System.Convert.ToInt32(value))
                Case TnefPropertyType.R4
                    w.Write(System.Convert.ToSingle(value))
                Case TnefPropertyType.Double, TnefPropertyType.AppTime
                    w.Write(If(TypeOf value Is Date, DirectCast(value, Date).ToOADate(), System.Convert.ToDouble(value)))
                Case TnefPropertyType.Currency, TnefPropertyType.I8
                    w.Write(System.Convert.ToInt64(value))
                Case TnefPropertyType.SysTime
                    w.Write(System.Convert.ToDateTime(value).ToFileTimeUtc())
                Case TnefPropertyType.ClassId
                    w.Write(DirectCast(value, Guid).ToByteArray())
                Case TnefPropertyType.Unicode
                    WriteCounted(w, Encoding.Unicode.GetBytes(System.Convert.ToString(value) & vbNullChar))
                Case TnefPropertyType.String8
                    WriteCounted(w, _codepage.GetBytes(System.Convert.ToString(value) & vbNullChar))
                Case Else
                    WriteCounted(w, If(TryCast(value, Byte()), New Byte() {}))
            End Select
        End Sub

        Private Shared Sub WriteCounted(w As BinaryWriter, bytes As Byte())
            w.Write(bytes.Length)
            w.Write(bytes)
            w.Write(New Byte((4 - bytes.Length Mod 4) Mod 4 - 1) {})
        End Sub

        ' The attributes from before MAPI carry one value each: text ends with NUL, dates are seven 16-bit fields, numbers are sized by the type in the tag's high word.
        Private Sub WriteLegacy(w As BinaryWriter, properties As List(Of PendingProperty))
            Dim value = properties.SelectMany(Function(p) p.Values).FirstOrDefault()
            If TypeOf value Is Byte() Then
                w.Write(DirectCast(value, Byte()))
                Return
            End If
            Select Case _tag
                Case TnefAttributeTag.AttachRenderData
                    Dim position = properties.FirstOrDefault(Function(p) p.Tag.Id = TnefPropertyId.RenderingPosition)
                    w.Write(CShort(1))
                    w.Write(If(position Is Nothing OrElse position.Values.Count = 0, -1, System.Convert.ToInt32(position.Values(0))))
                    w.Write(New Byte(7) {})
                    Return
                Case TnefAttributeTag.OemCodepage
                    w.Write(If(value Is Nothing, _codepage.CodePage, System.Convert.ToInt32(value)))
                    w.Write(0)
                    Return
                Case TnefAttributeTag.TnefVersion
                    w.Write(If(value Is Nothing, &H10000, System.Convert.ToInt32(value)))
                    Return
            End Select
            If TypeOf value Is String Then
                w.Write(_codepage.GetBytes(DirectCast(value, String) & vbNullChar))
            ElseIf TypeOf value Is Date Then
                Dim d = DirectCast(value, Date)
                For Each part In {d.Year, d.Month, d.Day, d.Hour, d.Minute, d.Second, CInt(d.DayOfWeek)}
                    w.Write(CShort(part))
                Next
            ElseIf value IsNot Nothing Then
                Select Case (CInt(_tag) >> 16) And &HFFFF
                    Case 4, 7 : w.Write(System.Convert.ToInt16(value))
                    Case 6 : w.Write(System.Convert.ToByte(value))
                    Case Else : w.Write(System.Convert.ToInt32(value))
                End Select
            End If
        End Sub
    End Class
End Namespace
