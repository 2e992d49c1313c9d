' Stand-in for the SMTP service's Server Extension Objects (Event.Manager, Event.Util): source types, sources and bindings kept in an XML file.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

<ComVisible(True), ProgId("Event.Manager")>
Public Class EventManager
    Private ReadOnly _root As XElement = Store.Load().Root

    Public ReadOnly Property SourceTypes As SeoCollection
        Get
            Return New SeoCollection(_root.Elements("SourceType"), Function(e) New SeoSourceType(e))
        End Get
    End Property
End Class

<ComVisible(True), ProgId("Event.Util")>
Public Class EventUtil
    ''' <summary>
    ''' The base GUID with the index added to its first field (the source GUID of instance n).
    ''' </summary>
    Public Function GetIndexedGUID(ByVal baseGuid As String, ByVal index As Integer) As String
        Dim bytes As Byte() = New Guid(baseGuid).ToByteArray()
        Dim first As Integer = BitConverter.ToInt32(bytes, 0) + index
        BitConverter.GetBytes(first).CopyTo(bytes, 0)
        Return New Guid(bytes).ToString("B")
    End Function
End Class

Friend Module Store
    Private Function FilePath() As String
        Dim path As String = Environment.GetEnvironmentVariable("EVENTSINK_STORE")
        Return If(String.IsNullOrEmpty(path), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "eventbindings.xml"), path)
    End Function

    Public Function Load() As XDocument
        If File.Exists(FilePath()) Then Return XDocument.Load(FilePath())
        Return New XDocument(
            <EventBindings>
                <SourceType ID="{fb65c4dc-e468-11d1-aa67-00c04fa345f6}" DisplayName="SMTP Service">
                    <EventType ID="{ff3caa23-00b9-11d2-9dfb-00c04fa322ba}" DisplayName="OnArrival"/>
                    <Source ID=<%= New EventUtil().GetIndexedGUID("{1b3c0666-e470-11d1-aa67-00c04fa345f6}", 1) %> DisplayName="smtpsvc 1"/>
                </SourceType>
            </EventBindings>)
    End Function

    Public Sub Save(ByVal doc As XDocument)
        doc.Save(FilePath())
    End Sub
End Module
