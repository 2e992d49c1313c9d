''' <summary>
''' MIME type of a file from its extension; callers pass either the extension (".png") or a file name.
''' </summary>
Public Class MimeTable
    Public Shared Function GetMimeTagByExtension(extensionOrFileName As String) As String
        Return System.Web.MimeMapping.GetMimeMapping(If(extensionOrFileName.Contains("."), extensionOrFileName, "." & extensionOrFileName))
    End Function
End Class
