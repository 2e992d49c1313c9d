Imports System.ServiceModel
Imports System.Xml

''' <summary>
''' WCF client of one of the server's services at net.pipe://localhost/GALVENO-MailPolicy/{name},
''' with the binding the server's ApiHost opens them with.
''' </summary>
Public Class NamedPipeServiceClient(Of T)
    Implements IDisposable

    ''' <summary>
    ''' The factory lives as long as this object and is closed in Dispose after the channel it
    ''' created.
    ''' </summary>
    Private ReadOnly _factory As ChannelFactory(Of T)

    Public Sub New(name As String)
        Dim binding As New NetNamedPipeBinding()
        ' Security None has to match the binding the server opens the service with, or the
        ' connection fails.
        binding.Security.Mode = NetNamedPipeSecurityMode.None
        ' These limits and the reader quotas below are raised to Int32.MaxValue so that large
        ' replies are not rejected by the binding's default limits.
        binding.MaxReceivedMessageSize = Int32.MaxValue
        binding.ReaderQuotas = New XmlDictionaryReaderQuotas With {.MaxStringContentLength = Int32.MaxValue, .MaxArrayLength = Int32.MaxValue, .MaxNameTableCharCount = Int32.MaxValue}
        _factory = New ChannelFactory(Of T)(binding, New EndpointAddress("net.pipe://localhost/GALVENO-MailPolicy/" & name))
        Client = _factory.CreateChannel()
    End Sub

    Public ReadOnly Property Client As T

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' If closing the channel or the factory throws, the catch falls back to Abort on the
            ' factory, so Dispose itself does not throw.
            CType(Client, ICommunicationObject).Close()
            _factory.Close()
        Catch ex As Exception
            _factory.Abort()
        End Try
    End Sub
End Class
