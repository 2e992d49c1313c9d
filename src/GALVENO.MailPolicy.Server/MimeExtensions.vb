' Extension methods that read a header value from a MIME part, looked up either by name or by
' header id. Both return the first matching header's value, or an empty string when no header
' matches. Both go through HeaderValue, which rebuilds an address header's text from its parsed
' addresses when the header has no plain value.
Imports Microsoft.Exchange.Data.Mime

Module MimeExtensions
    ''' <summary>
    ''' Names are compared ignoring case, and the first match in header order wins.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Function GetHeaderValue(mimePart As Microsoft.Exchange.Data.Mime.MimePart, headerName As String) As String
        For Each header As Microsoft.Exchange.Data.Mime.Header In mimePart.Headers
            If String.Compare(header.Name, headerName, True) <> 0 Then
            Else
                Return HeaderValue(header)
            End If
        Next
        Return String.Empty
    End Function

    <Runtime.CompilerServices.Extension()>
    Function GetHeaderValue(ByVal mimePart As Microsoft.Exchange.Data.Mime.MimePart, ByVal headerId As Microsoft.Exchange.Data.Mime.HeaderId) As String
        ' The loop returns on its first pass, so this gives the first header with this id, or an
        ' empty string when there is none.
        Dim headers() As Microsoft.Exchange.Data.Mime.Header = mimePart.Headers.FindAll(headerId)
        Dim i As Integer = 0
        While i < headers.Length
            Dim header As Microsoft.Exchange.Data.Mime.Header = headers(i)
            Return HeaderValue(header)
        End While
        Return String.Empty
    End Function

    ''' <summary>
    ''' The header's plain value. An address header without one is rebuilt from its parsed
    ''' addresses; any other header without one gives an empty string.
    ''' </summary>
    Private Function HeaderValue(header As Microsoft.Exchange.Data.Mime.Header) As String
        If header.Value IsNot Nothing Then
            Return header.Value
        End If
        If TypeOf header Is Microsoft.Exchange.Data.Mime.AddressHeader Then
            Return MimeMessage.ParseAddressHeader(DirectCast(header, Microsoft.Exchange.Data.Mime.AddressHeader))
        End If
        Return String.Empty
    End Function
End Module
