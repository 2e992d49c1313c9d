' Stand-in for the EAGetMail mail parser: reads a message with MimeKit and gives the members the program calls.
Imports System.IO
Imports System.Linq
Imports MimeKit
Imports MimeKit.Cryptography
Imports MimeKit.Tnef

Public Class MailAddress
    Private ReadOnly _address As InternetAddress
    Friend Sub New(address As InternetAddress)
        _address = address
    End Sub
    Public Overrides Function ToString() As String
        Return _address.ToString()
    End Function
End Class

Public Class Attachment
    Friend Sub New(name As String)
        Me.Name = name
    End Sub
    Public ReadOnly Property Name As String
End Class

Public Class Mail
    Private _message As MimeMessage

    Public Sub New(licenseCode As String)
    End Sub

    Public Sub Load(data As Byte())
        _message = MimeMessage.Load(New MemoryStream(data))
    End Sub

    Public ReadOnly Property IsEncrypted As Boolean
        Get
            Return TypeOf _message.Body Is ApplicationPkcs7Mime AndAlso DirectCast(_message.Body, ApplicationPkcs7Mime).SecureMimeType = SecureMimeType.EnvelopedData
        End Get
    End Property

    Public ReadOnly Property IsSigned As Boolean
        Get
            Return TypeOf _message.Body Is MultipartSigned
        End Get
    End Property

    ''' <summary>
    ''' Always throws here, while EAGetMail decrypts the S/MIME message with the given certificate
    ''' and returns the decrypted mail.
    ''' </summary>
    Public Function Decrypt(certificate As Object) As Mail
        Throw New NotSupportedException("Decrypting S/MIME messages needs a certificate store.")
    End Function

    ''' <summary>
    ''' Always throws here, where EAGetMail checks the message's S/MIME signature.
    ''' </summary>
    Public Sub VerifySignature()
        Throw New NotSupportedException("Verifying S/MIME signatures needs a certificate store.")
    End Sub

    ''' <summary>
    ''' Replaces a winmail.dat attachment by the message it carries.
    ''' </summary>
    Public Sub DecodeTNEF()
        Dim tnef = _message.BodyParts.OfType(Of TnefPart)().FirstOrDefault()
        If tnef IsNot Nothing Then _message = tnef.ConvertToMessage()
    End Sub

    Public ReadOnly Property From As MailAddress
        Get
            Return New MailAddress(_message.From.FirstOrDefault())
        End Get
    End Property

    Public ReadOnly Property [To] As MailAddress()
        Get
            Return _message.To.Select(Function(a) New MailAddress(a)).ToArray()
        End Get
    End Property

    Public ReadOnly Property Cc As MailAddress()
        Get
            Return _message.Cc.Select(Function(a) New MailAddress(a)).ToArray()
        End Get
    End Property

    Public ReadOnly Property Subject As String
        Get
            Return _message.Subject
        End Get
    End Property

    Public ReadOnly Property TextBody As String
        Get
            Return _message.TextBody
        End Get
    End Property

    Public ReadOnly Property HtmlBody As String
        Get
            Return _message.HtmlBody
        End Get
    End Property

    Public ReadOnly Property Attachments As Attachment()
        Get
            Return _message.Attachments.Select(Function(a) New Attachment(If(TryCast(a, MimePart)?.FileName, a.ContentType.Name))).ToArray()
        End Get
    End Property

    Public Sub SaveAs(path As String, overwrite As Boolean)
        If Not overwrite AndAlso File.Exists(path) Then Throw New IOException(path & " exists.")
        _message.WriteTo(path)
    End Sub
End Class
