Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GALVENO.MailPolicy.Server.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property __intern() As String
            Get
                Return ResourceManager.GetString("__intern", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property __intern1() As String
            Get
                Return ResourceManager.GetString("__intern1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property __intern2() As String
            Get
                Return ResourceManager.GetString("__intern2", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ChannelNotUnregistered() As String
            Get
                Return ResourceManager.GetString("ChannelNotUnregistered", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ChannelRegistrationCompleted() As String
            Get
                Return ResourceManager.GetString("ChannelRegistrationCompleted", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ChannelRegistrationFailed() As String
            Get
                Return ResourceManager.GetString("ChannelRegistrationFailed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ChannelUnregistered() As String
            Get
                Return ResourceManager.GetString("ChannelUnregistered", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property checks() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("checks", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property cisolution() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cisolution", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property bralaria() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bralaria", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property delete() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("delete", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property DisableTransportAgentFailed() As String
            Get
                Return ResourceManager.GetString("DisableTransportAgentFailed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Disclaimer() As String
            Get
                Return ResourceManager.GetString("Disclaimer", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Disclaimer1() As String
            Get
                Return ResourceManager.GetString("Disclaimer1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Disclaimer2() As String
            Get
                Return ResourceManager.GetString("Disclaimer2", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property EnableTransportAgentFailed() As String
            Get
                Return ResourceManager.GetString("EnableTransportAgentFailed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property exchange64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("exchange64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property GenerateMessageReportFailed() As String
            Get
                Return ResourceManager.GetString("GenerateMessageReportFailed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property GetTransportAgentStateFailed() As String
            Get
                Return ResourceManager.GetString("GetTransportAgentStateFailed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property information() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("information", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property MailProcessorChangeState() As String
            Get
                Return ResourceManager.GetString("MailProcessorChangeState", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MailProcessorStartFailed() As String
            Get
                Return ResourceManager.GetString("MailProcessorStartFailed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MailProcessorStartTestState() As String
            Get
                Return ResourceManager.GetString("MailProcessorStartTestState", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MailProcessorStartTestStateFailed() As String
            Get
                Return ResourceManager.GetString("MailProcessorStartTestStateFailed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MailProcessorStartTestStateSuccessful() As String
            Get
                Return ResourceManager.GetString("MailProcessorStartTestStateSuccessful", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MessageReportStatus_Error() As String
            Get
                Return ResourceManager.GetString("MessageReportStatus_Error", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MessageReportStatus_Success() As String
            Get
                Return ResourceManager.GetString("MessageReportStatus_Success", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MessageReportStatus_Warning() As String
            Get
                Return ResourceManager.GetString("MessageReportStatus_Warning", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MessageUpdaterFound() As String
            Get
                Return ResourceManager.GetString("MessageUpdaterFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property MessageUpdaterNotFound() As String
            Get
                Return ResourceManager.GetString("MessageUpdaterNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property office_icon64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("office-icon64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ParseMailFailed() As String
            Get
                Return ResourceManager.GetString("ParseMailFailed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property ProcessMessageStartFailed() As String
            Get
                Return ResourceManager.GetString("ProcessMessageStartFailed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property StateRunning() As String
            Get
                Return ResourceManager.GetString("StateRunning", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property StateStopped() As String
            Get
                Return ResourceManager.GetString("StateStopped", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SubmitGeneratedMessagesFailed() As String
            Get
                Return ResourceManager.GetString("SubmitGeneratedMessagesFailed", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TransportAgentManagerAssembly() As String
            Get
                Return ResourceManager.GetString("TransportAgentManagerAssembly", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TransportAgentManagerFound() As String
            Get
                Return ResourceManager.GetString("TransportAgentManagerFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TransportAgentManagerNotFound() As String
            Get
                Return ResourceManager.GetString("TransportAgentManagerNotFound", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property TrialExpired() As String
            Get
                Return ResourceManager.GetString("TrialExpired", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property user_find() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user_find", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property user_gearwheel() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("user_gearwheel", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
