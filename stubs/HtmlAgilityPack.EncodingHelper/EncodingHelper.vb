' Stand-in for HtmlAgilityPack's EncodingHelper: the text encoding for a charset name, from the framework's table.
Namespace HtmlAgilityPack
    Public Module EncodingHelper
        Public Function GetEncoding(charset As String) As System.Text.Encoding
            Return System.Text.Encoding.GetEncoding(charset.Trim(""""c, " "c))
        End Function
    End Module
End Namespace
