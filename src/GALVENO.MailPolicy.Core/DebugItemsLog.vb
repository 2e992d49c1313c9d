' Collects labelled debug entries as "label:value" strings and joins them in ToString, so one log
' line can carry many diagnostic facts.
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class DebugItemsLog
    Private _items As List(Of String)

    Public Sub New()
        _items = New List(Of String)
    End Sub

    ''' <summary>
    ''' The value is evaluated inside the Try, so if the delegate throws, an entry is still added
    ''' with text from errMessageActon or else the exception message; only an exception thrown by
    ''' errMessageActon itself reaches the caller.
    ''' </summary>
    Public Sub TryAdd(item As String, itemToEvaluate As Func(Of String), Optional errMessageActon As Func(Of Exception, String) = Nothing)
        Try
            _items.Add(String.Format("{0}:{1}", item, itemToEvaluate.Invoke()))
        Catch ex As Exception
            If errMessageActon IsNot Nothing Then
                _items.Add(String.Format("{0}:{1}", item, errMessageActon.Invoke(ex)))
            Else
                _items.Add(String.Format("{0}:{1}", item, ex.Message))
            End If
        End Try
    End Sub

    Public Sub AddFormat(item As String, format As String, ByVal ParamArray args() As Object)
        _items.Add(String.Format("{0}:{1}", item, Logging.LogManager.SafeFormat(format, args)))
    End Sub

    Public Sub Add(item As String, message As Object)
        _items.Add(String.Format("{0}:{1}", item, Logging.LogManager.SafeFormat("{0}", message)))
    End Sub

    Public Overrides Function ToString() As String
        ' Example: entries "a:1" and "b:2" give "a:1; b:2", and an empty log gives an empty
        ' string.
        Return String.Join("; ", _items.ToArray())
    End Function
End Class
