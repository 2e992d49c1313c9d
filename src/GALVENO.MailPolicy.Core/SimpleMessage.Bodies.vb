''' <summary>
''' The body flags and plain-text views of IMessage: a body counts as present when it is not empty.
''' </summary>
<Serializable()>
Partial Public Class SimpleMessage

    Public ReadOnly Property ContainsRtfBody As Boolean Implements IMessage.ContainsRtfBody
        Get
            Return Not String.IsNullOrEmpty(RtfBody)
        End Get
    End Property

    Public ReadOnly Property ContainsHtmlBody As Boolean Implements IMessage.ContainsHtmlBody
        Get
            Return Not String.IsNullOrEmpty(HtmlBody)
        End Get
    End Property

    Public ReadOnly Property ContainsTxtBody As Boolean Implements IMessage.ContainsTxtBody
        Get
            Return Not String.IsNullOrEmpty(TxtBody)
        End Get
    End Property

    Public ReadOnly Property RtfBodyText As String Implements IMessage.RtfBodyText
        Get
            ' MessageHelper is only called for a non-empty RTF body, so it never receives Nothing
            ' or String.Empty. With no RTF body the property returns String.Empty without calling
            ' it.
            Return If(ContainsRtfBody, MessageHelper.GetRtfBodyText(RtfBody), String.Empty)
        End Get
    End Property

    Public ReadOnly Property HtmlBodyText As String Implements IMessage.HtmlBodyText
        Get
            ' The HTML view uses the same guard. A Nothing or empty HtmlBody returns String.Empty
            ' and skips the helper.
            Return If(ContainsHtmlBody, MessageHelper.GetHtmlBodyText(HtmlBody), String.Empty)
        End Get
    End Property
End Class
