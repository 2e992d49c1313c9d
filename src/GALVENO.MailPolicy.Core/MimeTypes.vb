''' <summary>
''' Holds MIME content-type names as shared string constants: four text subtypes, plus the
''' disposition-notification and delivery-status message subtypes.
''' </summary>
Public Class MimeTypes
    Public Const TEXT_PLAIN As String = "text/plain"
    Public Const TEXT_HTML As String = "text/html"
    Public Const TEXT_RTF As String = "text/rtf"
    Public Const TEXT_CALENDAR As String = "text/calendar"

    Public Const MESSAGE_DISPOSITION_NOTIFICATION As String = "message/disposition-notification"
    Public Const MESSAGE_DELIVERY_STATUS As String = "message/delivery-status"
End Class
