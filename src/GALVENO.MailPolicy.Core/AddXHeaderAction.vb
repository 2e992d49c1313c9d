' Sets a single message header whose name is fixed in the configuration and whose value may
' contain macros. PerformAction expands HeaderValue through the context's MacroStringBuilder,
' writes the header, and reports the expanded value, while HeaderName is used exactly as stored.
Imports System.Runtime.Serialization
Imports GALVENO.MailPolicy.Core.Logging

<Serializable()> <DataContract()>
Public Class AddXHeaderAction
    Inherits Action

    Private Shared Log As ILogger = LogManager.GetLogger("AddXHeaderAction")
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The non-empty defaults mean a newly created action is not IsEmpty until one of the fields is
    ''' cleared.
    ''' </summary>
    Private _headerName As String = "HeaderName"
    <DataMember()>
    Public Property HeaderName() As String
        Get
            Return _headerName
        End Get
        Set(ByVal value As String)
            _headerName = value
        End Set
    End Property


    Private _headerValue As String = "myHeaderValue"
    <DataMember()>
    Public Property HeaderValue() As String
        Get
            Return _headerValue
        End Get
        Set(ByVal value As String)
            _headerValue = value
        End Set
    End Property

    Public Overrides ReadOnly Property IsContentRelated As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property IsRecipientRelated() As Boolean
        Get
            Return False
        End Get
    End Property
    Public Overrides Function PerformAction(ByVal context As IRuleContext) As ActionResult
        If context.ReadOnly Then Return ActionResult.Nothing
        Dim value = context.MacroStringBuilder.BuildTextString(HeaderValue)
        context.Message.SetHeaderValue(HeaderName, value)
        context.MessageReport.Info("X-Header added Name: {0} Value: {1}", HeaderName, value)
        ' Every writable run is reported as a change, whatever value the header had before.
        Return ActionResult.MessageChanged
    End Function

    Public Overrides ReadOnly Property IsEmpty As Boolean
        Get
            ' Both a name and a value are needed, so either one being null or empty makes the
            ' action empty.
            Return String.IsNullOrEmpty(HeaderName) Or String.IsNullOrEmpty(HeaderValue)
        End Get
    End Property

    Protected Overrides Function GetDescription() As String
        Return String.Format(My.Resources.Resources.Action_AddxHeader_Description, HeaderName)
    End Function
End Class
