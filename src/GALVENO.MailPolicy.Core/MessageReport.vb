' Records how mail policy was applied as an XML tree rooted at Report and renders it through an
' XSLT transform. Recipient elements hold Rule elements, and Rule elements hold Condition and
' Action elements. Document-level sections are created on first use, so their order in the XML
' follows the order in which they were first written. A cursor node decides where item
' descriptions, results and logged messages land, and the Start methods move it, so StartRecipient
' must come before StartRule, and StartRule before StartCondition or StartAction. As an ILogger it
' turns logged messages into report entries, echoes them to a shared logger and raises HasWarnings
' or HasErrors.
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl
Imports GALVENO.MailPolicy.Core.Logging

Public Class MessageReport
    Implements ILogger

    ''' <summary>
    ''' The report tree is never replaced after construction, so every node created below belongs to
    ''' it and can be appended without importing.
    ''' </summary>
    Private ReadOnly _xmlDoc As XmlDocument
    ''' <summary>
    ''' One logger is shared by all instances, and every write is echoed to it, mostly at Debug
    ''' level.
    ''' </summary>
    Private Shared _log As ILogger = LogManager.GetLogger("MessageReport")

    ''' <summary>
    ''' ILogger message
    ''' </summary>
    ''' <remarks>
    ''' If set to True it will log the messages to the General tab rather than 
    ''' the default Warning/Error/Info depending on the log level.
    ''' </remarks>
    Public Property LogToGeneral As Boolean
        Set(value As Boolean)
            _LogToGeneral = value
        End Set
        Get
            Return _LogToGeneral
        End Get
    End Property

    ''' <summary>
    ''' Starts with the cursor on the Report root, so messages logged before any Start call are
    ''' appended directly under Report.
    ''' </summary>
    Public Sub New()
        LogToGeneral = False
        _xmlDoc = New XmlDocument
        _xmlDoc.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?><Report></Report>")
        _currentNode = _xmlDoc.DocumentElement
    End Sub

    ''' <summary>
    ''' Values for IconName attributes, passed to SetItemResult or StatusIcon. NONE is the same
    ''' empty string that SetItemResult uses by default.
    ''' </summary>
    Public Class IconNames
        Public Const [ERROR] As String = "error"
        Public Const NONE As String = ""
        Public Const CONDITION_MATCH As String = "condition_match"
        Public Const CONDITION_NOT_MATCH As String = "condition_not_match"
        Public Const ACTION_NOTHING As String = "action_nothing"
        Public Const ACTION_CHANGED As String = "action_changed"
        Public Const ACTION_POSTACTION As String = "action_postaction"
        Public Const INFO As String = "info"
        Public Const WARNING As String = "warning"
        Public Const COMPLETE As String = "complete"
        Public Const ERROR_BIG As String = "errorBig"
        Public Const WARNING_BIG As String = "warningBig"
        Public Const SUCCESS_BIG As String = "successBig"
    End Class

    ''' <summary>
    ''' The cursor is the target of SetItemDescription, SetItemResult, WriteInfo, WriteWarning and
    ''' WriteError. Every Start method and SetCurrentNode moves it.
    ''' </summary>
    Private _currentNode As XmlNode
    ''' <summary>
    ''' The anchor for StartRule and WriteRecipientInfo. It stays on the last started recipient
    ''' while the cursor moves deeper.
    ''' </summary>
    Private _currentRecipient As XmlNode
    Private _currentRule As XmlNode
    Private _LogToGeneral As Boolean
#Region "Report Writing"
    ''' <summary>
    ''' The first call creates the Recipients section. The new element becomes both the cursor and
    ''' the recipient anchor, so later rules still attach here after the cursor has moved into a
    ''' condition.
    ''' </summary>
    Public Sub StartRecipient(email As String)
        Dim recipNode As XmlNode = _xmlDoc.CreateElement("Recipient")
        recipNode.Attributes.Append(_xmlDoc.CreateAttribute("Email"))
        recipNode.Attributes("Email").Value = email
        _currentNode = Recipients.AppendChild(recipNode)
        _currentRecipient = _currentNode
        _log.Debug("Recipient:{0}", email)
    End Sub

    ''' <summary>
    ''' Appends under the current recipient without moving the cursor. StartRecipient must have run
    ''' first, or the anchor is Nothing and AppendChild throws. The text is formatted once for the
    ''' node and again for the log.
    ''' </summary>
    Public Sub WriteRecipientInfo(name As String, format As String, ParamArray args As Object())
        Dim recipInfoNode As XmlNode = _xmlDoc.CreateElement("RecipientInfo")
        recipInfoNode.Attributes.Append(_xmlDoc.CreateAttribute("Name"))
        recipInfoNode.Attributes("Name").Value = name
        recipInfoNode.InnerText = LogManager.SafeFormat(format, args)
        _currentRecipient.AppendChild(recipInfoNode)
        _log.Debug("Recipient info:{0}:{1}", name, LogManager.SafeFormat(format, args))
    End Sub


    ''' <summary>
    ''' Nests the rule under the current recipient rather than under the cursor, so a second rule
    ''' started after a condition is a sibling of the first. Direction defaults to the literal
    ''' Unknown.
    ''' </summary>
    Public Sub StartRule(rule As String, Optional direction As String = "Unknown")
        Dim ruleNode As XmlNode = _xmlDoc.CreateElement("Rule")
        ruleNode.Attributes.Append(_xmlDoc.CreateAttribute("Name"))
        ruleNode.Attributes("Name").Value = rule
        ruleNode.Attributes.Append(_xmlDoc.CreateAttribute("Direction"))
        ruleNode.Attributes("Direction").Value = direction
        _currentNode = _currentRecipient.AppendChild(ruleNode)
        _currentRule = _currentNode
        _log.Debug("Start rule:{0}({1})", rule, direction)
    End Sub

    ''' <summary>
    ''' Needs a prior StartRule, because the condition is appended to the current rule whatever the
    ''' cursor points at.
    ''' </summary>
    Public Sub StartCondition(description As String)
        Dim condNode As XmlNode = _xmlDoc.CreateElement("Condition")
        ' The cursor moves before SetItemDescription runs, which is why the description lands on
        ' the new condition and not on the previous node.
        _currentNode = _currentRule.AppendChild(condNode)
        SetItemDescription(description)
        _log.Debug("Start condition:{0}", description)
    End Sub

    ''' <summary>
    ''' Sets the description for the current condition/action
    ''' </summary>
    ''' <param name="description"></param>
    ''' <remarks></remarks>
    Public Sub SetItemDescription(description As String)
        ' Does nothing when the cursor is Nothing. Otherwise it creates the attribute on first use
        ' and overwrites it on later calls, so the last description wins.
        If _currentNode IsNot Nothing Then
            If _currentNode.Attributes("Description") Is Nothing Then _currentNode.Attributes.Append(_xmlDoc.CreateAttribute("Description"))
            _currentNode.Attributes("Description").Value = description
        End If
    End Sub

    ''' <summary>
    ''' Sets the result ([Blank], true or false) of the current condition
    ''' </summary>
    ''' <param name="result"></param>
    ''' <remarks></remarks>
    Public Sub SetItemResult(result As String, Optional iconName As String = "")
        ' Writes Result and IconName together. A call without an icon resets IconName to an empty
        ' string, even if an earlier call set one.
        If _currentNode IsNot Nothing Then
            If _currentNode.Attributes("Result") Is Nothing Then _currentNode.Attributes.Append(_xmlDoc.CreateAttribute("Result"))
            _currentNode.Attributes("Result").Value = result

            If _currentNode.Attributes("IconName") Is Nothing Then _currentNode.Attributes.Append(_xmlDoc.CreateAttribute("IconName"))
            _currentNode.Attributes("IconName").Value = iconName
        End If
    End Sub

    Public Sub StartAction(description As String)
        Dim condNode As XmlNode = _xmlDoc.CreateElement("Action")
        condNode.Attributes.Append(_xmlDoc.CreateAttribute("Description"))
        condNode.Attributes("Description").Value = description
        _currentNode = _currentRule.AppendChild(condNode)
        _log.Debug("Start action:{0}", description)
    End Sub

    ''' <summary>
    ''' Uses the element name Action but places it in the document-level PostActions section, so no
    ''' recipient or rule is needed. The cursor moves there while the rule anchor stays where it
    ''' was.
    ''' </summary>
    Public Sub StartPostAction(description As String)
        Dim condNode As XmlNode = _xmlDoc.CreateElement("Action")
        condNode.Attributes.Append(_xmlDoc.CreateAttribute("Description"))
        condNode.Attributes("Description").Value = description
        _currentNode = PostActions.AppendChild(condNode)
        _log.Debug("Start post action:{0}", description)
    End Sub

    ''' <summary>
    ''' Goes to the Technical section regardless of the cursor. The message must not be Nothing,
    ''' because its ToString is called.
    ''' </summary>
    Public Sub WriteTechnicalInfo(name As String, message As Object)
        Dim techInfoNode As XmlNode = _xmlDoc.CreateElement("TechnicalInfo")
        techInfoNode.Attributes.Append(_xmlDoc.CreateAttribute("Name"))
        techInfoNode.Attributes("Name").Value = name
        techInfoNode.InnerText = message.ToString
        Technical.AppendChild(techInfoNode)
        _log.Debug("{0}:{1}", name, message)
    End Sub

    Public Sub WriteTechnicalInfo(name As String, format As String, ParamArray args As Object())
        Dim techInfoNode As XmlNode = _xmlDoc.CreateElement("TechnicalInfo")
        techInfoNode.Attributes.Append(_xmlDoc.CreateAttribute("Name"))
        techInfoNode.Attributes("Name").Value = name
        techInfoNode.InnerText = LogManager.SafeFormat(format, args)
        Technical.AppendChild(techInfoNode)
        _log.Debug("{0}:{1}", name, LogManager.SafeFormat(format, args))
    End Sub

    Public Sub WriteGeneralInfo(name As String, message As String)
        Dim genInfoNode As XmlNode = _xmlDoc.CreateElement("GeneralInfo")
        genInfoNode.Attributes.Append(_xmlDoc.CreateAttribute("Name"))
        genInfoNode.Attributes("Name").Value = name
        genInfoNode.InnerText = message
        General.AppendChild(genInfoNode)
        _log.Debug("{0}:{1}", name, message)
    End Sub

    ''' <summary>
    ''' Builds the same GeneralInfo element as WriteGeneralInfo but puts it in the Log section.
    ''' LogMessage uses it when LogToGeneral is set.
    ''' </summary>
    Public Sub WriteLogInfo(name As String, message As String)
        Dim genInfoNode As XmlNode = _xmlDoc.CreateElement("GeneralInfo")
        genInfoNode.Attributes.Append(_xmlDoc.CreateAttribute("Name"))
        genInfoNode.Attributes("Name").Value = name
        genInfoNode.InnerText = message
        LogNode.AppendChild(genInfoNode)
        _log.Debug("{0}:{1}", name, message)
    End Sub

    Public Sub WriteGeneralInfoFormat(name As String, format As String, ParamArray args As Object())
        Dim genInfoNode As XmlNode = _xmlDoc.CreateElement("GeneralInfo")
        genInfoNode.Attributes.Append(_xmlDoc.CreateAttribute("Name"))
        genInfoNode.Attributes("Name").Value = name
        genInfoNode.InnerText = LogManager.SafeFormat(format, args)
        General.AppendChild(genInfoNode)
        _log.Debug("{0}:{1}", name, LogManager.SafeFormat(format, args))
    End Sub

    ''' <summary>
    ''' Appends an Info element under the cursor, which is the Report root or whatever node was
    ''' selected last. Within this class it is reached only from LogMessage.
    ''' </summary>
    Private Sub WriteInfo(format As String, ParamArray args As Object())
        Dim message As XmlNode = _xmlDoc.CreateElement("Info")
        message.InnerText = LogManager.SafeFormat(format, args)
        _currentNode.AppendChild(message)
        _log.Debug("{0}", LogManager.SafeFormat(format, args))
    End Sub

    ''' <summary>
    ''' Works like WriteInfo but writes a Warning element, sets HasWarnings for good and echoes at
    ''' Warn level.
    ''' </summary>
    Private Sub WriteWarning(format As String, ParamArray args As Object())
        Dim message As XmlNode = _xmlDoc.CreateElement("Warning")
        message.InnerText = LogManager.SafeFormat(format, args)
        _currentNode.AppendChild(message)
        _hasWarnings = True
        _log.Warn("{0}", LogManager.SafeFormat(format, args))
    End Sub

    Private Sub WriteError(format As String, ParamArray args As Object())
        Dim message As XmlNode = _xmlDoc.CreateElement("Error")
        message.InnerText = LogManager.SafeFormat(format, args)
        _currentNode.AppendChild(message)
        _hasErrors = True
        _log.Error("{0}", LogManager.SafeFormat(format, args))
    End Sub

    ''' <summary>
    ''' The exception text always goes to the Exceptions section, not to the cursor. The Select only
    ''' picks the echo level, and levels not listed are not echoed.
    ''' </summary>
    Private Sub WriteException(exception As Exception, level As LogLevel)
        Dim message As XmlNode = _xmlDoc.CreateElement("Exception")
        message.InnerText = LogManager.FormatExceptionString(exception, True, True, True)
        Exceptions.AppendChild(message)

        Select Case level
            ' Only the Error level sets HasErrors here. Fatal reaches HasErrors through WriteError
            ' in LogMessage, unless LogToGeneral is set.
            Case LogLevel.Error
                _hasErrors = True
                _log.Error(exception, "")
            Case LogLevel.Debug
                _log.Debug(exception, "")
            Case LogLevel.Fatal
                _log.Fatal(exception, "")
            Case LogLevel.Information
                _log.Info(exception, "")
            Case LogLevel.Trace
                _log.Trace(exception, "")
            Case LogLevel.Warning
                _log.Warn(exception, "")
        End Select
    End Sub

#End Region

#Region "Report Generation"
    ''' <summary>
    ''' Generates a report using the specified xsl template
    ''' </summary>
    ''' <param name="xslTransform"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GenerateReport(xslTransform As XslCompiledTransform) As String
        ' Serializes the current tree to markup and feeds that to the transform, so the output
        ' reflects every write made so far. The transformed text comes back as one string.
        Dim result As String
        Using textWriter As New StringWriter
            Using xmlTextWriter As New XmlTextWriter(textWriter)
                xslTransform.Transform(New XmlTextReader(New StringReader(_xmlDoc.InnerXml)), xmlTextWriter)
            End Using
            ' Read after the inner Using has disposed the XML writer, so its buffered output has
            ' already reached the StringWriter.
            result = textWriter.GetStringBuilder.ToString
        End Using
        Return result
    End Function

    ''' <summary>
    ''' A per-instance cache of the built-in transform, filled on the first call to the
    ''' parameterless GenerateReport.
    ''' </summary>
    Private _defaultXslTransform As XslCompiledTransform

    ''' <summary>
    ''' Generates a report using the in-built xsl template.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GenerateReport() As String
        ' The embedded XSLT resource is read and compiled only once per report. A missing resource
        ' gives a Nothing stream, which the StreamReader constructor rejects.
        If _defaultXslTransform Is Nothing Then
            Dim xsltString = New StreamReader(GetType(MessageReport).Assembly.GetManifestResourceStream("GALVENO.MailPolicy.Core.XSLTMessageReport.xslt")).ReadToEnd()
            _defaultXslTransform = New XslCompiledTransform
            _defaultXslTransform.Load(New XmlTextReader(New StringReader(xsltString)))
        End If

        Return GenerateReport(_defaultXslTransform)
    End Function
#End Region

#Region "Node Getters"
    ''' <summary>
    ''' Each section getter below creates its element and appends it to Report the first time it is
    ''' read, so sections that are never touched are absent from the XML.
    ''' </summary>
    Private _exceptions As XmlNode
    Private ReadOnly Property Exceptions As XmlNode
        Get
            If _exceptions Is Nothing Then
                _exceptions = _xmlDoc.CreateElement("Exceptions")
                _xmlDoc.DocumentElement.AppendChild(_exceptions)
            End If
            Return _exceptions
        End Get
    End Property

    Private _general As XmlNode
    Private ReadOnly Property General As XmlNode
        Get
            If _general Is Nothing Then
                _general = _xmlDoc.CreateElement("General")
                _xmlDoc.DocumentElement.AppendChild(_general)
            End If
            Return _general
        End Get
    End Property

    Private _technical As XmlNode
    Private ReadOnly Property Technical As XmlNode
        Get
            If _technical Is Nothing Then
                _technical = _xmlDoc.CreateElement("Technical")
                _xmlDoc.DocumentElement.AppendChild(_technical)
            End If
            Return _technical
        End Get
    End Property

    Private _postActions As XmlNode
    Private ReadOnly Property PostActions As XmlNode
        Get
            If _postActions Is Nothing Then
                _postActions = _xmlDoc.CreateElement("PostActions")
                _xmlDoc.DocumentElement.AppendChild(_postActions)
            End If
            Return _postActions
        End Get
    End Property

    Private _recipients As XmlNode
    Private ReadOnly Property Recipients As XmlNode
        Get
            If _recipients Is Nothing Then
                _recipients = _xmlDoc.CreateElement("Recipients")
                _xmlDoc.DocumentElement.AppendChild(_recipients)
            End If
            Return _recipients
        End Get
    End Property

    Private _logNode As XmlNode
    ''' <summary>
    ''' Public, unlike the other sections. Reading it creates the Log section, and passing it to
    ''' SetCurrentNode sends later cursor writes there.
    ''' </summary>
    Public ReadOnly Property LogNode As XmlNode
        Get
            If _logNode Is Nothing Then
                _logNode = _xmlDoc.CreateElement("Log")
                _xmlDoc.DocumentElement.AppendChild(_logNode)
            End If
            Return _logNode
        End Get
    End Property

    ''' <summary>
    ''' Redirects the cursor for later item and log writes. Passing Nothing turns SetItemDescription
    ''' and SetItemResult into no-ops, while WriteInfo, WriteWarning and WriteError would then
    ''' throw.
    ''' </summary>
    Public Sub SetCurrentNode(node As XmlNode)
        _currentNode = node
    End Sub
#End Region

#Region "Report properties"
    ''' <summary>
    ''' Report-level metadata is kept as attributes on the Report root. The attribute is created
    ''' when absent and overwritten otherwise, and GetProperty reads a missing one as String.Empty.
    ''' </summary>
    Private Sub SetProperty(name As String, value As String)
        If _xmlDoc.DocumentElement.Attributes(name) Is Nothing Then
            _xmlDoc.DocumentElement.Attributes.Append(_xmlDoc.CreateAttribute(name))
        End If
        _xmlDoc.DocumentElement.Attributes(name).Value = value
    End Sub

    Private Function GetProperty(name As String) As String
        Dim node As XmlNode = _xmlDoc.DocumentElement.Attributes(name)
        If node Is Nothing Then Return String.Empty

        Return node.Value
    End Function

    Public Property Title As String
        Set(value As String)
            SetProperty("Title", value)
        End Set
        Get
            Return GetProperty("Title")
        End Get
    End Property

    Public Property MainHeader As String
        Set(value As String)
            SetProperty("MainHeader", value)
        End Set
        Get
            Return GetProperty("MainHeader")
        End Get
    End Property

    Public Property Status As String
        Get
            Return GetProperty("StatusDescription")
        End Get
        Set(value As String)
            SetProperty("StatusDescription", value)
        End Set
    End Property

    ''' <summary>
    ''' Uses the attribute name IconName, like the items do, but on the root element, so it never
    ''' collides with SetItemResult. Status is likewise stored as StatusDescription.
    ''' </summary>
    Public Property StatusIcon As String
        Get
            Return GetProperty("IconName")
        End Get
        Set(value As String)
            SetProperty("IconName", value)
        End Set
    End Property


    ''' <summary>
    ''' The write methods set these flags and nothing clears them, so once a warning or error is
    ''' logged the flag stays True for the life of the report.
    ''' </summary>
    Private _hasWarnings As Boolean = False
    Private _hasErrors As Boolean = False

    Public ReadOnly Property HasErrors As Boolean
        Get
            Return _hasErrors
        End Get
    End Property

    Public ReadOnly Property HasWarnings As Boolean
        Get
            Return _hasWarnings
        End Get
    End Property
#End Region

#Region "ILogger Implementation"
    ''' <summary>
    ''' Writes the exception first, then the message. With LogToGeneral the message, plus the
    ''' exception text a second time, become timestamped Log entries and the cursor is ignored.
    ''' Otherwise Error and Fatal go to WriteError, Warning goes to WriteWarning, and every other
    ''' level goes to WriteInfo.
    ''' </summary>
    Public Sub LogMessage(level As LogLevel, exception As System.Exception, format As String, ParamArray args As Object()) Implements ILogger.LogMessage
        If exception IsNot Nothing Then WriteException(exception, level)

        If LogToGeneral Then
            'Write errors and info to general
            WriteLogInfo(DateTime.Now.ToString("HH:mm:ss"), LogManager.SafeFormat(format, args))
            If exception IsNot Nothing Then WriteLogInfo(DateTime.Now.ToString("HH:mm:ss"), LogManager.FormatExceptionString(exception, True, True, True))
        Else
            'Write to respective tabs
            Select Case level
                Case LogLevel.Error, LogLevel.Fatal
                    WriteError(format, args)
                Case LogLevel.Warning
                    WriteWarning(format, args)
                Case Else
                    WriteInfo(format, args)
            End Select
        End If
    End Sub
#End Region

End Class
