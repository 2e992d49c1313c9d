''' <summary>
''' Declares no members; cached file reads are in cifilecache.
''' </summary>
Public Class FileCache

End Class
