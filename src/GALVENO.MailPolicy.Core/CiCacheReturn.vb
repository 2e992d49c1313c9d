''' <summary>
''' Carries the result of one cifilecache read: the content as a single string, as lines or as
''' bytes, and FromCache, which is True when the content came from the in-memory cache and False
''' after a fresh disk read.
''' </summary>
Public Class CiCacheReturn
  Private _contentString As String
  Private _contentStringArray As String()
  Private _contentByte As Byte()
  Private _fromCache As Boolean

  Public Property ContentString() As String
    Get
      Return _contentString
    End Get
    Set(value As String)
      _contentString = value
    End Set
  End Property
  Public Property ContentStringArray() As String()
    Get
      Return _contentStringArray
    End Get
    Set(value As String())
      _contentStringArray = value
    End Set
  End Property
  Public Property ContentByte() As Byte()
    Get
      Return _contentByte
    End Get
    Set(value As Byte())
      _contentByte = value
    End Set
  End Property

  Public Property FromCache() As Boolean
    Get
      Return _fromCache
    End Get
    Set(value As Boolean)
      _fromCache = value
    End Set
  End Property
End Class
