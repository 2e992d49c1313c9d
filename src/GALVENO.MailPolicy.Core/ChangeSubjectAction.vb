' Rewrites the message subject from a template, "@@subject" by default. Date tokens are expanded
' here first, and the remaining macros are expanded through the context's MacroStringBuilder. The
' result goes to both the Subject and Thread-Topic headers, and the old and new subjects are
' reported.
Imports System.Runtime.Serialization
Imports GALVENO.MailPolicy.Core.Logging

<Serializable()> <DataContract()>
Public Class ChangeSubjectAction
    Inherits Action

    Public Shared Log As ILogger = LogManager.GetLogger("ChangeSubjectAction")

    Public Sub New()
        NewSubject = "@@subject"
    End Sub

    Private _NewSubject As String
    <DataMember()>
    Public Property NewSubject() As String
        Get
            Return _NewSubject
        End Get
        Set(ByVal value As String)
            _NewSubject = value
        End Set
    End Property


    Protected Overrides Function GetDescription() As String
        Return "change subject"
    End Function

    Public Overrides ReadOnly Property IsEmpty As Boolean
        Get
            Return String.IsNullOrEmpty(NewSubject)
        End Get
    End Property

    Public Overrides ReadOnly Property IsContentRelated As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsRecipientRelated() As Boolean
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Performs the action on the context's message
    ''' </summary>
    Public Overrides Function PerformAction(ByVal context As IRuleContext) As ActionResult
        If context.ReadOnly Then Return ActionResult.Nothing

        Dim oldSubject = context.Message.GetHeaderValue("Subject")
        Dim resultSubject = ""

        Dim count As Integer = 99
        Dim c As Integer = 0
        Dim subjectText As String = NewSubject
        ' Each pass replaces the first "@@date(...)" token, or every bare "@@date". The counter
        ' caps the loop at 99 passes, so text that keeps producing "@@date" cannot loop forever.
        Do While subjectText.Contains("@@date")
            c = c + 1
            Dim d As Date = Now.Date
            Dim e As String = String.Empty
            If subjectText.Contains("@@date(") Then
                Dim startIndex As Integer = subjectText.IndexOf("@@date(")
                ' The format is the text between the first '(' and the next ')', with double
                ' quotes removed, so "@@date("yyyy-MM-dd")" becomes the current time formatted as
                ' yyyy-MM-dd.
                Dim endIndex As Integer = subjectText.IndexOf(")", startIndex)
                If endIndex > -1 Then
                    Try
                        e = subjectText.Substring(startIndex, endIndex + 1 - startIndex)
                        Dim spos As Integer = e.IndexOf("(")
                        Dim epos As Integer = e.IndexOf(")")
                        Dim dateFormat As String = e.Substring(spos + 1, epos - 1 - spos)
                        dateFormat = dateFormat.Replace("""", String.Empty)
                        subjectText = subjectText.Replace(e, Now.ToString(dateFormat))
                    Catch ex As Exception
                        ' An invalid format falls back to today's date converted to a string by
                        ' the current culture, and the error is logged.
                        subjectText = subjectText.Replace(e, d)
                        Log.Error("Exception: " & ex.Message)
                    End Try
                Else
                    ' With no closing parenthesis, every "@@date", including the one before '(',
                    ' becomes today's date, and the '(' and what follows it stay in place.
                    subjectText = subjectText.Replace("@@date", d)
                End If
            Else
                subjectText = subjectText.Replace("@@date", d)
            End If
            If c = count Then Exit Do
        Loop

        ' The subject written below is whatever BuildTextString leaves in resultSubject.
        context.MacroStringBuilder.BuildTextString(subjectText, resultSubject)
        context.Message.SetHeaderValue("Subject", resultSubject)
        context.Message.SetHeaderValue("Thread-Topic", resultSubject)
        context.MessageReport.Info("Message subject changed from '{0}' to {1}",
                                   oldSubject, resultSubject)
        Return ActionResult.MessageChanged
    End Function
End Class
