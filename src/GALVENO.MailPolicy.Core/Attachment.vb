' Builds and holds one mail attachment. Create reads a file from disk into an Attachment, filling
' its names, MIME tag, optional content ID and raw bytes, then clears the dirty flag so the new
' object starts out unmodified. The setters of the string, byte and flag properties other than MD5
' mark the instance dirty, and the string and byte setters also replace null with an empty value.
' IsDirty stays true until MakeClean is called. AttachSize is taken from the byte array whenever
' one exists. LogAttachment writes any IAttachment's fields to the debug log.
Imports System.IO
Imports GALVENO.MailPolicy.Core.Logging

''' <summary>
''' 附件类，表示每一个邮件附件
''' </summary>
<Serializable()>
Public Class Attachment
    Implements IAttachment, IMutableDirty

    Private Shared ReadOnly Log As ILogger = LogManager.GetLogger("Attachment")

    ''' <summary>
    ''' Throws FileNotFoundException at once when the path does not exist. Otherwise the fields are
    ''' filled from the file, and both Filename and LongFilename get the bare file name without its
    ''' directory.
    ''' </summary>
    Public Shared Function Create(filename As String, Optional generateContentID As Boolean = False) As Attachment
        Dim sourceFile As New FileInfo(filename)
        If Not sourceFile.Exists Then
            Throw New FileNotFoundException("Attachment file not found", filename)
        End If

        Dim newAttachment As New Attachment
        newAttachment.LongFilename = sourceFile.Name
        newAttachment.Filename = sourceFile.Name
        newAttachment.MimeTag = MimeTable.GetMimeTagByExtension(sourceFile.Name)
        If generateContentID Then
            ' The content ID is the name without its extension, then "@", then the last write time
            ' as a file-time number, so report.pdf (Name length 10, Extension ".pdf" length 4)
            ' yields "report@" followed by that number. A file with no extension keeps its whole
            ' name.
            newAttachment.ContentId = String.Format("{0}@{1}", sourceFile.Name.Substring(0, sourceFile.Name.Length - sourceFile.Extension.Length),
                                                 sourceFile.LastWriteTimeUtc.ToFileTime)
        End If
        newAttachment.DisplayName = sourceFile.Name
        Using sourceStream As IO.FileStream = IO.File.OpenRead(filename)
            ' The whole file is read through Utils.CopyToMemoryStream. ToArray then copies the
            ' stream's contents into a new array, so the file's bytes are held twice in memory
            ' until the Using blocks close.
            Using destStream As IO.MemoryStream = Utils.CopyToMemoryStream(sourceStream, 32768)
                newAttachment.AttachData = destStream.ToArray
            End Using
        End Using

        ' Each setter called above ran MakeDirty, so this reset is what makes a freshly loaded
        ' attachment report itself as unchanged.
        newAttachment.MakeClean()

        Return newAttachment
    End Function

    Public Property ContentId As String Implements IAttachment.ContentId
        Set(value As String)
            ' Null and empty are both stored as String.Empty, so reads give an empty string rather
            ' than Nothing. Filename, LongFilename, MimeTag and DisplayName follow the same rule.
            If (String.IsNullOrEmpty(value)) Then value = String.Empty
            _contentId = value
            MakeDirty()
        End Set
        Get
            Return _contentId
        End Get
    End Property
    Private _contentId As String = String.Empty

    Public Property AttachData As Byte() Implements IAttachment.AttachData
        Set(value As Byte())
            ' Nothing is stored as an empty array. The getter also fills an unset field with one,
            ' so callers receive a zero-length array instead of Nothing.
            If (value Is Nothing) Then value = New Byte() {}
            _attachData = value
            MakeDirty()
        End Set
        Get
            If (_attachData Is Nothing) Then
                _attachData = {}
            End If
            Return _attachData
        End Get
    End Property
    Private _attachData() As Byte

    Public Property AttachSize As Long Implements IAttachment.AttachSize
        Set(value As Long)
            _attachSize = value
            MakeDirty()
        End Set
        Get
            ' Once _attachData is non-null, whether set directly or created by reading AttachData,
            ' the byte count wins and any stored _attachSize is ignored. For example, setting
            ' AttachSize to 500 on a new instance and then reading AttachData makes this return 0.
            If (_attachData IsNot Nothing) Then
                Return _attachData.Length
            Else
                Return _attachSize
            End If
        End Get
    End Property
    Private _attachSize As Long = 0

    Public Property Filename As String Implements IAttachment.Filename
        Set(value As String)
            If (String.IsNullOrEmpty(value)) Then value = String.Empty
            _filename = value
            MakeDirty()
        End Set
        Get
            Return _filename
        End Get
    End Property
    Private _filename As String = String.Empty

    Public Property LongFilename As String Implements IAttachment.LongFilename
        Set(value As String)
            If (String.IsNullOrEmpty(value)) Then value = String.Empty
            _longFilename = value
            MakeDirty()
        End Set
        Get
            Return _longFilename
        End Get
    End Property
    Private _longFilename As String = String.Empty

    Public Property MimeTag As String Implements IAttachment.MimeTag
        Set(value As String)
            If (String.IsNullOrEmpty(value)) Then value = String.Empty
            _mimeTag = value
            MakeDirty()
        End Set
        Get
            Return _mimeTag
        End Get
    End Property
    Private _mimeTag As String = String.Empty

    Public Property IsInline As Boolean Implements IAttachment.IsInline
        Set(value As Boolean)
            _isInline = value
            MakeDirty()
        End Set
        Get
            Return _isInline
        End Get
    End Property
    Private _isInline As Boolean = False

    Public Property DisplayName As String Implements IAttachment.DisplayName
        Set(value As String)
            If (String.IsNullOrEmpty(value)) Then value = String.Empty
            _displayName = value
            MakeDirty()
        End Set
        Get
            Return _displayName
        End Get
    End Property
    Private _displayName As String = String.Empty

    ''' <summary>
    ''' Set by the setters that call MakeDirty and cleared only by MakeClean. Reading properties
    ''' leaves it unchanged, even when the AttachData getter creates the empty array.
    ''' </summary>
    Public ReadOnly Property IsDirty As Boolean Implements IDirty.IsDirty
        Get
            Return _isDirty
        End Get
    End Property
    Private _isDirty As Boolean = False

    Public Sub MakeClean() Implements IMutableDirty.MakeClean
        _isDirty = False
    End Sub

    Public Sub MakeDirty() Implements IMutableDirty.MakeDirty
        _isDirty = True
    End Sub

    ''' <summary>
    ''' Any exception raised while writing is caught and logged as an error rather than passed to
    ''' the caller, including the NullReferenceException from a Nothing argument.
    ''' </summary>
    Public Shared Sub LogAttachment(attach As IAttachment)
        Try
            Log.Debug($"*************************************************")
            Log.Debug($"Attach info")
            Log.Debug($"Attach ContentId:{attach.ContentId}")
            Log.Debug($"Attach DisplayName:{attach.DisplayName}")
            Log.Debug($"Attach Filename:{attach.Filename}")
            Log.Debug($"Attach IsDirty:{attach.IsDirty}")
            Log.Debug($"Attach LongFilename:{attach.LongFilename}")
            Log.Debug($"Attach MimeTag:{attach.MimeTag}")
            Log.Debug($"*************************************************")

        Catch ex As Exception
            Log.Error(ex, "Failed to log message")
        End Try
    End Sub


    Private _md5 As String = String.Empty

    ''' <summary>
    ''' Unlike the other properties, this setter stores Nothing as given and does not mark the
    ''' attachment dirty.
    ''' </summary>
    Public Property MD5 As String Implements IAttachment.MD5
        Get
            Return _md5
        End Get
        Set(value As String)
            _md5 = value
        End Set
    End Property
End Class
