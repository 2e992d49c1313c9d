' Times a scope with a Stopwatch started at construction, optionally split into named phases, and
' delivers the results on Dispose. StartProcess closes the previous phase and opens a new one.
' Dispose closes the last phase and then calls the constructor's callback with either the total
' elapsed time or the Stopwatcher itself, so ProcessList can be read. Each instance reports once;
' later Dispose calls do nothing.
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class Stopwatcher
    Implements IDisposable

    Private _func As Action(Of TimeSpan)
    Private _funcW As Action(Of Stopwatcher)
    Private _timer As Diagnostics.Stopwatch
    ''' <summary>
    ''' Stays Nothing until a named phase ends, so a callback must allow for a null list when no
    ''' phase was recorded.
    ''' </summary>
    Public ProcessList As List(Of ItemTime)
    Private _lastProcess As String
    ''' <summary>
    ''' Offset on the shared stopwatch where the current phase began; a phase's duration is the
    ''' current Elapsed minus this value.
    ''' </summary>
    Private _lastProcessStartTime As TimeSpan

    Public Sub New(func As Action(Of TimeSpan))
        _timer = Diagnostics.Stopwatch.StartNew
        _lastProcess = Nothing
        _func = func
    End Sub

    Public Sub New(func As Action(Of Stopwatcher))
        _timer = Diagnostics.Stopwatch.StartNew
        _lastProcess = Nothing
        _funcW = func
    End Sub

    Private Sub EndProcess()
        ' Nothing is recorded when no phase is open or its name is empty, so StartProcess("")
        ' closes the previous phase without opening a recorded one.
        If Not String.IsNullOrEmpty(_lastProcess) Then
            If ProcessList Is Nothing Then
                ProcessList = New List(Of ItemTime)
            End If

            ' Example: StartProcess("parse") at 120 ms followed by StartProcess("send") at 450 ms
            ' records parse as 330 ms.
            ProcessList.Add(New ItemTime(_lastProcess, _timer.Elapsed.Subtract(_lastProcessStartTime)))
        End If
    End Sub

    Public ReadOnly Property Elapsed As TimeSpan
        Get
            Return _timer.Elapsed
        End Get
    End Property

    Public Sub StartProcess(name As String)
        EndProcess()

        _lastProcess = name
        _lastProcessStartTime = _timer.Elapsed

    End Sub

    Private Class ProcessTreeItem
        Implements System.IDisposable

        Public Sub New()
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                Me.disposedValue = True
            End If
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class

    Public Structure ItemTime

        Public Name As String
        Public Time As TimeSpan

        Public Sub New(name As String, time As TimeSpan)
            Me.Name = name
            Me.Time = time
        End Sub

        Public Overrides Function ToString() As String
            ' The mm component covers minutes 0–59 only: a 330 ms phase prints
            ' "parse:00:00.3300000 sec", while a phase of 1 h 2 min 5 s prints "02:05.0000000"
            ' with the hour dropped.
            Return String.Format("{0}:{1:mm\:ss\.fffffff} sec", Name, Time)
        End Function

    End Structure

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The open phase is closed before the callbacks run, so ProcessList is complete
                ' when the Stopwatcher callback reads it.
                EndProcess()

                If _func IsNot Nothing Then
                    _func(_timer.Elapsed)
                End If
                If _funcW IsNot Nothing Then
                    _funcW(Me)
                End If
                ' Elapsed and StartProcess dereference the timer, so using the object after
                ' Dispose throws.
                _timer = Nothing
                _func = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
