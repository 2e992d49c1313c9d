Namespace RegEv
''' <summary>
''' Reads and changes the SMTP service's event bindings through the Server Extension Objects
''' (late bound, by ProgId), following the documented SMTP binding registration steps.
''' </summary>
Public Class RegEv
    ''' <summary>
    ''' Source type id under which Event.Manager keeps the SMTP service's sources; GetBindings looks
    ''' it up in SourceTypes.
    ''' </summary>
    Private Const GUID_SmtpSourceType As String = "{fb65c4dc-e468-11d1-aa67-00c04fa345f6}"
    ''' <summary>
    ''' Base id that Event.Util's GetIndexedGUID combines with an instance number to name that
    ''' instance's source.
    ''' </summary>
    Private Const GUID_SmtpSvcSourceBase As String = "{1b3c0666-e470-11d1-aa67-00c04fa345f6}"

    ''' <summary>
    ''' Late-bound COM objects created once per RegEv; every method goes through them.
    ''' </summary>
    Private ReadOnly _manager As Object
    Private ReadOnly _util As Object

    Public Sub New()
        ' CreateObject throws when the ProgId is not registered, so no RegEv can be built without
        ' these objects.
        _manager = CreateObject("Event.Manager")
        _util = CreateObject("Event.Util")
    End Sub

    ''' <summary>
    ''' Walks every source type, its event types and its sources, and collects each source's
    ''' bindings per event type into one tree of plain objects.
    ''' </summary>
    Public Function GetInstalledSinksInfo() As List(Of SourceType)
        Dim result As New List(Of SourceType)()
        For Each st As Object In _manager.SourceTypes
            Dim srcType As New SourceType(CStr(st.DisplayName), CStr(st.ID))
            For Each et As Object In st.EventTypes
                srcType.EventTypes.Add(New EventType(CStr(et.DisplayName), CStr(et.ID)))
            Next
            For Each s As Object In st.Sources
                Dim src As New Source(CStr(s.DisplayName), CStr(s.ID))
                Dim bindingManager As Object = s.GetBindingManager()
                For Each et As EventType In srcType.EventTypes
                    For Each b As Object In bindingManager.Bindings(et.ID)
                        ' Enabled is kept as text through CStr, e.g. "True".
                        src.Bindings.Add(New BindingSource(CStr(b.DisplayName), CStr(b.ID), et.Name, CStr(b.SinkClass), CStr(b.Enabled)))
                    Next
                Next
                srcType.Sources.Add(src)
            Next
            result.Add(srcType)
        Next
        Return result
    End Function

    Public Sub SetSinkEnabled(ByVal instance As String, ByVal eventName As String, ByVal displayName As String, ByVal bindingGuid As String, ByVal enabled As String)
        Dim binding As Object = FindBinding(GetBindings(instance, eventName), displayName, bindingGuid)
        If binding Is Nothing Then Throw New ArgumentException("No binding named " & displayName & " for " & eventName & " on instance " & instance)
        ' CBool takes "True", "False" or a number ("0" disables); other text throws before the
        ' binding changes.
        binding.Enabled = CBool(enabled)
        binding.Save()
    End Sub

    ''' <summary>
    ''' A binding with the same name is updated; otherwise a new one is added (an empty GUID lets
    ''' the binding manager make one).
    ''' </summary>
    Public Sub RegisterSink(ByVal instance As String, ByVal eventName As String, ByVal displayName As String, ByVal bindingGuid As String, ByVal sinkClass As String, ByVal rule As String, ByVal priority As String)
        Dim bindings As Object = GetBindings(instance, eventName)
        Dim binding As Object = FindBinding(bindings, displayName, bindingGuid)
        ' Add gets the given GUID, which may be empty.
        If binding Is Nothing Then binding = bindings.Add(bindingGuid)
        binding.DisplayName = displayName
        binding.SinkClass = sinkClass
        binding.Enabled = True
        ' Source properties are added only when given, so an empty rule or priority adds nothing.
        If rule <> "" Then binding.SourceProperties.Add("Rule", rule)
        If priority <> "" Then binding.SourceProperties.Add("priority", priority)
        binding.Save()
    End Sub

    ''' <summary>
    ''' Removing a binding that isn't there is not an error.
    ''' </summary>
    Public Sub UnregisterSink(ByVal instance As String, ByVal eventName As String, ByVal displayName As String, ByVal bindingGuid As String)
        Dim bindings As Object = GetBindings(instance, eventName)
        Dim binding As Object = FindBinding(bindings, displayName, bindingGuid)
        If binding IsNot Nothing Then bindings.Remove(binding.ID)
    End Sub

    Private Function GetBindings(ByVal instance As String, ByVal eventName As String) As Object
        Dim st As Object = _manager.SourceTypes(GUID_SmtpSourceType)
        ' CInt needs a numeric instance such as "1"; other text throws before any lookup.
        Dim src As Object = st.Sources(_util.GetIndexedGUID(GUID_SmtpSvcSourceBase, CInt(instance)))
        If src Is Nothing Then Throw New ArgumentException("No SMTP instance " & instance)
        ' The event may be given by name (OnArrival) or by its GUID.
        For Each et As Object In st.EventTypes
            If String.Equals(CStr(et.DisplayName), eventName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(CStr(et.ID), eventName, StringComparison.OrdinalIgnoreCase) Then
                Return src.GetBindingManager().Bindings(et.ID)
            End If
        Next
        Throw New ArgumentException("Unknown event " & eventName)
    End Function

    Private Function FindBinding(ByVal bindings As Object, ByVal displayName As String, ByVal bindingGuid As String) As Object
        For Each b As Object In bindings
            ' A non-empty GUID matches by id only, ignoring case and ignoring the display name. An
            ' empty GUID matches the display name exactly. The first match wins.
            If If(bindingGuid <> "", String.Equals(CStr(b.ID), bindingGuid, StringComparison.OrdinalIgnoreCase), CStr(b.DisplayName) = displayName) Then Return b
        Next
        Return Nothing
    End Function
End Class
End Namespace
